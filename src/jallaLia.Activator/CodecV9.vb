Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Converts XML elements to and from encrypted text with Rijndael in CBC mode. Unlike CodecV8,
''' there is no compression or length header, only an object type name in front of the element's
''' markup.
''' </summary>
Public Class CodecV9
    Implements Contracts.ICodec

    ''' <summary>
    ''' The key and salt feed PasswordDeriveBytes with SHA1 and 2 iterations to produce a 256-bit
    ''' (32-byte) key. The 16-character vector below becomes a 16-byte IV, matching Rijndael's
    ''' default 128-bit block.
    ''' </summary>
    Private pvtECryptKey As String = String.Empty
    Private pvtESalt As String = String.Empty
    Private pvtHashName As String = "SHA1"
    Private pvtPasswordIterationCount As Integer = 2
    Private pvtIVector As String = "@1B2c3D4e5F6g7H8"
    Private pvtKeySize As Integer = 256
    Private ConvTable(255) As Integer

    Public Sub New(ByVal CryptKey As String)
        pvtECryptKey = CryptKey
    End Sub

    ''' <summary>
    ''' The output array is as long as the ciphertext, but padding removal makes the plaintext
    ''' shorter, so its tail stays zero and DecryptString finds the end at the first zero byte. For
    ''' example, 48 ciphertext bytes from a 40-byte plaintext leave bytes 40 to 47 at 0.
    ''' </summary>
    Private Function Decrypt(ByVal Buffer() As Byte) As Byte()
        Dim mstream As MemoryStream
        Dim Block As ICryptoTransform

        Dim initVectorBytes() As Byte
        Dim saltValueBytes() As Byte
        Dim passwordBytes() As Byte
        Dim derivedPassword As PasswordDeriveBytes
        Dim cstream As CryptoStream
        Dim keyBytes() As Byte
        Dim mgr As New RijndaelManaged

        initVectorBytes = Encoding.ASCII.GetBytes(Me.pvtIVector)
        saltValueBytes = Encoding.ASCII.GetBytes(Me.pvtESalt)
        passwordBytes = Buffer
        derivedPassword = New PasswordDeriveBytes(Me.pvtECryptKey, saltValueBytes, Me.pvtHashName,
                         Me.pvtPasswordIterationCount)
        ' The key is recomputed on every call from the same inputs, so Encrypt and Decrypt arrive
        ' at the same 32 bytes.
        keyBytes = derivedPassword.GetBytes(Me.pvtKeySize \ 8)
        mgr.Mode = CipherMode.CBC
        Block = mgr.CreateDecryptor(keyBytes, initVectorBytes)
        mstream = New MemoryStream(Buffer)
        cstream = New CryptoStream(mstream, Block, CryptoStreamMode.Read)
        Dim bytesOut(Buffer.Length - 1) As Byte
        cstream.Read(bytesOut, 0, bytesOut.Length)
        mstream.Close()
        cstream.Close()
        Return bytesOut
    End Function

    Private Function Encrypt(ByVal Buffer() As Byte) As Byte()
        Dim initVectorBytes() As Byte
        Dim saltValueBytes() As Byte
        Dim passwordBytes() As Byte
        Dim derivedPassword As PasswordDeriveBytes
        Dim keyBytes() As Byte
        Dim mgr As New RijndaelManaged
        initVectorBytes = Encoding.ASCII.GetBytes(Me.pvtIVector)
        saltValueBytes = Encoding.ASCII.GetBytes(Me.pvtESalt)
        passwordBytes = Buffer
        derivedPassword = New PasswordDeriveBytes(Me.pvtECryptKey, saltValueBytes, Me.pvtHashName,
                         Me.pvtPasswordIterationCount)
        keyBytes = derivedPassword.GetBytes(Me.pvtKeySize \ 8)
        mgr.Mode = CipherMode.CBC
        Dim Block As ICryptoTransform = mgr.CreateEncryptor(keyBytes, initVectorBytes)
        Dim mstream As New MemoryStream
        Dim cstream As New CryptoStream(mstream, Block, CryptoStreamMode.Write)
        cstream.Write(passwordBytes, 0, passwordBytes.Length)
        ' FlushFinalBlock writes the padded last block, which would otherwise be missing from
        ' mstream; with the default PKCS7 padding, a 40-byte input becomes 48 bytes.
        cstream.FlushFinalBlock()
        Dim encryptBytes() As Byte = mstream.ToArray
        mstream.Close()
        cstream.Close()
        Return encryptBytes
    End Function

    Private Function Marshal(ByVal element As XmlElement) As String
        Try
            Return element.OwnerDocument.OuterXml
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a deep copy of the parsed root element; with XmlResolver cleared, external DTDs and
    ''' entities are not fetched.
    ''' </summary>
    Private Function UnMarshal(ByVal XmlText As String) As XmlElement
        Dim doc As New XmlDocument
        Try
            doc.XmlResolver = Nothing
            doc.LoadXml(XmlText)
            Return CType(doc.DocumentElement.CloneNode(True), XmlElement)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Strips the transfer format, so what remains must be the Base64 text DecryptString expects.
    ''' It then decrypts, takes the first 32 characters as the type name and parses the rest as XML;
    ''' an unknown type returns Nothing instead of throwing.
    ''' </summary>
    Public Function Decode(ByVal Buffer As String, ByVal Format As Contracts.IActivator.ETransferFormat, ByRef ObjType As Contracts.IActivator.EObjectType) As XmlElement Implements Contracts.ICodec.Decode
        Try
            Dim LocalElement As XmlElement
            Select Case Format
                Case Contracts.IActivator.ETransferFormat.tfUncoded
                    Buffer = TextEncoding.DecodeUnicodeBase64(Buffer)
                Case Contracts.IActivator.ETransferFormat.tfUTF8
                    Buffer = TextEncoding.DecodeUtf8Base64(Buffer)
                Case Contracts.IActivator.ETransferFormat.tfHex
                    Buffer = TextEncoding.HexToString(Buffer)
            End Select
            Buffer = DecryptString(Buffer)
            ObjType = ObjectTypeMapper.ParseObjectType(Buffer.Substring(0, 32))
            If ObjType <> Contracts.IActivator.EObjectType.otUnknown Then
                LocalElement = UnMarshal(Buffer.Substring(32))
            Else
                Return Nothing
            End If
            Return LocalElement
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The type name and the element's OuterXml are joined and encrypted to Base64, and that Base64
    ''' text is wrapped again in the chosen transfer format; an unlisted Format yields an empty
    ''' string.
    ''' </summary>
    Public Function Encode(ByVal ObjectType As Contracts.IActivator.EObjectType, ByVal ObjectNode As XmlElement, ByVal Format As Contracts.IActivator.ETransferFormat) As String Implements Contracts.ICodec.Encode
        Try
            Dim b64 As String = EncryptString(ObjectTypeMapper.GetObjectTypeName(ObjectType) & ObjectNode.OuterXml)
            Select Case Format
                Case Contracts.IActivator.ETransferFormat.tfUncoded
                    Return TextEncoding.EncodeUnicodeBase64(b64)
                Case Contracts.IActivator.ETransferFormat.tfUTF8
                    Return TextEncoding.EncodeUtf8Base64(b64)
                Case Contracts.IActivator.ETransferFormat.tfHex
                    Return TextEncoding.StringToHex(b64)
                Case Else
                    Return String.Empty
            End Select
        Catch
            Throw
        End Try
    End Function

    Public Function DecryptString(ByVal Str As String) As String Implements Contracts.ICodec.DecryptString
        Try
            Dim bytesOut() As Byte = Decrypt(Convert.FromBase64String(Str))
            Dim endPos As Integer = 0
            ' If no zero byte is found, the loop ends with endPos = bytesOut.Length and the whole
            ' array is decoded; a zero byte inside the plaintext itself cuts the text short at
            ' that point.
            For endPos = 0 To bytesOut.Length - 1
                If bytesOut(endPos) = 0 Then
                    Exit For
                End If
            Next endPos
            Return Encoding.Default.GetString(bytesOut, 0, endPos)
        Catch
            Throw
        End Try
    End Function

    Public Function EncryptString(ByVal Str As String) As String Implements Contracts.ICodec.EncryptString
        Try
            ' With a null or empty key, the method returns an empty string instead of encrypting.
            If String.IsNullOrEmpty(Me.pvtECryptKey) Then
                Return String.Empty
            End If
            Return Convert.ToBase64String(Encrypt(Encoding.Default.GetBytes(Str)))
        Catch
            Throw
        End Try
    End Function

End Class
