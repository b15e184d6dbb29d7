// Stand-in for the outside ISecurity implementation that the client service host registers:
// the members this repository calls work (Base64 and text bytes, UTF-8); the others throw.
using System;
using System.Security;
using System.Text;
using Security.Contracts;

namespace Security
{
    /// <summary>
    /// Implements ISecurity with just two working members: GetBytes encodes the text as UTF-8, and
    /// FromBase64(byte[]) reads the bytes as ASCII Base64 text, decodes them, and returns the
    /// result as a UTF-8 string, so input that is not valid Base64 throws a FormatException from
    /// Convert.FromBase64String; every other member throws NotSupportedException whatever its
    /// arguments.
    /// </summary>
    public class SecurityStandIn : ISecurity
    {
        public byte[] GetBytes(string source) => Encoding.UTF8.GetBytes(source);
        public string FromBase64(byte[] data) => Encoding.UTF8.GetString(Convert.FromBase64String(Encoding.ASCII.GetString(data)));

        public string ToBase64(string data) => throw new NotSupportedException();
        public string ToBase64(byte[] data) => throw new NotSupportedException();
        public byte[] FromBase64(string data) => throw new NotSupportedException();
        public long AlphaToNum(string alphaNum, ISecurity.CodeBase codeBase) => throw new NotSupportedException();
        public string NumToAlpha(long num, ISecurity.CodeBase codeBase) => throw new NotSupportedException();
        public byte[] GetHash(byte[] data) => throw new NotSupportedException();
        public string GetHash(string data) => throw new NotSupportedException();
        public int GetIntHash(string data) => throw new NotSupportedException();
        public byte[] SignData(byte[] data, string privateKey) => throw new NotSupportedException();
        public bool VerifyData(byte[] data, byte[] signature, string publicKey) => throw new NotSupportedException();
        public string GetPrivateKey() => throw new NotSupportedException();
        public string GetPublicKey() => throw new NotSupportedException();
        public void CreateKeyPair(ref string privateKey, ref string publicKey) => throw new NotSupportedException();
        public byte[] Encrypt(byte[] data, string publicKey) => throw new NotSupportedException();
        public byte[] Decrypt(byte[] data, string privateKey) => throw new NotSupportedException();
        public string GetCryptKey() => throw new NotSupportedException();
        public byte[] EncryptData(byte[] data, string cryptKey) => throw new NotSupportedException();
        public byte[] DecryptData(byte[] data, string cryptKey) => throw new NotSupportedException();
        public string EncryptLevel1(string Data, string Key) => throw new NotSupportedException();
        public string DecryptLevel1(string Data, string Key) => throw new NotSupportedException();
        public string CryptERR(string Msg, string CryptMsg, string Key) => throw new NotSupportedException();
        public string DecryptString(string source) => throw new NotSupportedException();
        public string EncryptString(string source) => throw new NotSupportedException();
        public string GetString(byte[] bytes) => throw new NotSupportedException();
        public string Bytes2Hex(byte[] bytes) => throw new NotSupportedException();
        public byte[] Hex2Bytes(string source) => throw new NotSupportedException();
        public string SecureStringToString(SecureString value) => throw new NotSupportedException();
        public SecureString StringToSecureString(string value) => throw new NotSupportedException();
        public string WriteQuestion(Guid ObjID, string Key, ref Guid Salt, string Question, string Data) => throw new NotSupportedException();
        public Guid GetQuestionID(ref string Token) => throw new NotSupportedException();
        public string ReadQuestion(Guid ObjID, string Key, ref Guid Salt, ref string Question, string Token) => throw new NotSupportedException();
        public string WriteAnswer(Guid ObjID, string Key, Guid Salt, string Answer, string Data) => throw new NotSupportedException();
        public string ReadAnswer(Guid ObjID, string Key, Guid Salt, ref string Answer, string Token) => throw new NotSupportedException();
    }
}
