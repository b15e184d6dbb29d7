namespace Security.Contracts
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Security;
    # region interface

    public interface ISecurity
    {
        #region Codierung, Base64 Strings, Byte Strings, Nums and Timestamps

        /// <summary>
        /// Each member's numeric value is the radix passed to AlphaToNum and NumToAlpha, so
        /// renumbering a member changes the digits produced.
        /// </summary>
        public enum CodeBase
        {
            dual = 2,
            oktal = 8,
            dezimal = 10,
            hexadezimal = 16,
            AlphaNumGroß = 33,
            AlphaNumGroßUndKlein = 57
        };

        /// <summary>
        /// codiert String-Bytes nach Base64
        /// </summary>
        /// <param name="data">zu codierende Daten</param>
        /// <returns>codierter String</returns>
        string ToBase64(string data);

        /// <summary>
        /// codiert Byte-Array nach Base64
        /// </summary>
        /// <param name="data">zu codierende Daten</param>
        /// <returns>codierter String</returns>
        string ToBase64(byte[] data);

        /// <summary>
        /// decodiert String mit Base64 nach Byte-Array
        /// </summary>
        /// <param name="data">codierte Daten</param>
        /// <returns>decodierte Bytes</returns>
        byte[] FromBase64(string data);
        
        /// <summary>
        /// decodiert Byte-Array in String-Bytes mit Base64
        /// </summary>
        /// <param name="data">codiertes Byte-Array</param>
        /// <returns>decodierter String</returns>
        string FromBase64(byte[] data);

        /// <summary>
        /// Counterpart of NumToAlpha. The result is a long, so the text must use the same CodeBase
        /// it was written with.
        /// </summary>
        long AlphaToNum(String alphaNum, CodeBase codeBase);

        string NumToAlpha(long num, CodeBase codeBase);

        #endregion

        #region Hash-Funktionen

        byte[] GetHash(byte[] data);

        string GetHash(string data);
        
        int GetIntHash(string data);
        #endregion

        #region Signaturen

        byte[] SignData(byte[] data, string privateKey);
        
        bool VerifyData(byte[] data, byte[] signature, string publicKey);
        
        string GetPrivateKey();
        
        string GetPublicKey();
        
        /// <summary>
        /// Both keys come back through the ref parameters, so the caller's input values are not
        /// used as inputs.
        /// </summary>
        void CreateKeyPair(ref string privateKey, ref string publicKey);

        #endregion
        #region Asymetrische Verschlüsselung

        /// <summary>
        /// Takes the public half of a pair made by CreateKeyPair, and Decrypt needs the matching
        /// private half.
        /// </summary>
        byte[] Encrypt(byte[] data, string publicKey);
        
        byte[] Decrypt(byte[] data, string privateKey);
        #endregion
        #region Symetrische Verschlüsselung

        string GetCryptKey();
        
        /// <summary>
        /// Expects a key in the form returned by GetCryptKey, and DecryptData needs the same key.
        /// </summary>
        byte[] EncryptData(byte[] data, string cryptKey);
        
        byte[] DecryptData(byte[] data, string cryptKey);
        #endregion

        string EncryptLevel1(string Data, string Key);

        string DecryptLevel1(string Data, string Key);

        string CryptERR(string Msg, string CryptMsg, string Key);

        #region SecString Funktionen

        string DecryptString(string source);
        
        string EncryptString(string source);

        byte[] GetBytes(String source);
        
        string GetString(byte[] bytes);
        
        string Bytes2Hex(byte[] bytes);
        
        byte[] Hex2Bytes(String source);
        /// <summary>
        /// Konvertiert ein SecString-Wert in eine String
        /// </summary>
        /// <param name="value">zu konvertierender SecString-Wert</param>
        /// <returns>String-Wert, bei unglültiger Eingabe null</returns>
        string SecureStringToString(System.Security.SecureString value);

        /// <summary>
        /// Konvertiert ein Stringt-Wert in einen SecString-Wert
        /// </summary>
        /// <param name="value">zu konvertierender String</param>
        /// <returns>ein SecString-Wert, bei unglültiger Eingabe null</returns>
        SecureString StringToSecureString(String value);
        #endregion

        #region Sicheres Fragen und Antworten


        /// <summary>
        /// Salt is passed by ref, so writing a question can set the salt that ReadQuestion,
        /// WriteAnswer and ReadAnswer must then share.
        /// </summary>
        string WriteQuestion(System.Guid ObjID, string Key, ref System.Guid Salt, string Question, string Data);

        /// <summary>
        /// Token is passed by ref, so the caller's token string may be replaced while its ID is
        /// read.
        /// </summary>
        Guid GetQuestionID(ref string Token);

        string ReadQuestion(System.Guid ObjID, string Key, ref System.Guid Salt, ref string Question, string Token);

        /// <summary>
        /// Unlike the question methods, the answer side takes Salt by value and reuses the salt
        /// agreed for the question.
        /// </summary>
        string WriteAnswer(System.Guid ObjID, string Key, Guid Salt, string Answer, string Data);

        string ReadAnswer(System.Guid ObjID, string Key, System.Guid Salt, ref string Answer, string Token);

        #endregion
    }

    #endregion    // interface
}
