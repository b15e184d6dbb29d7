Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Converts XML elements to and from an encrypted text form. Encode compresses the markup with
''' zlib, adds a length header and an object type name, and encrypts the result with a key derived
''' from the constructor's CryptKey through the CryptoAPI. It then wraps the ciphertext in the
''' chosen transfer format; Decode runs the same steps in reverse.
''' </summary>
Public Class CodecV8
    Implements Contracts.ICodec
    Private Declare Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextA" (ByRef phProv As Integer, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptReleaseContext Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptGetProvParam Lib "advapi32.dll" (ByVal hProv As Long, ByVal dwParam As Long, _
                 ByVal pbData As Integer, ByVal pdwDataLen As Long, ByVal dwFlags As Long) As Long
    Private Declare Function CryptCreateHash Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hKey As Integer, ByVal dwFlags As Integer, ByRef phHash As Integer) As Integer
    Private Declare Function CryptDeriveKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hBaseData As Integer, ByVal dwFlags As Integer, ByRef phKey As Integer) As Integer
    Private Declare Function CryptDestroyHash Lib "advapi32.dll" (ByVal hHash As Integer) As Integer
    Private Declare Function CryptDestroyKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function CryptEncrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, _
                  ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer, _
                  ByVal dwBufLen As Integer) As Integer
    Private Declare Function CryptDecrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, _
                  ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer) As Integer
    Private Declare Function CryptExportKey Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hExpKey As Integer, ByVal dwBlobType As Integer, _
                  ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer) As Integer
    Private Declare Function CryptGenKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal dwFlags As Integer, _
                    ByRef phKey As Integer) As Integer
    Private Declare Function CryptGetUserKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwKeySpec As Integer, ByRef phUserKey As Integer) As Integer
    Private Declare Function CryptGetHashParam Lib "advapi32.dll" (ByVal hHash As Integer, ByVal dwParam As Integer, ByVal pbData As String, ByRef dwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptSetHashParam Lib "advapi32.dll" (ByVal hHash As Integer, ByVal dwParam As Integer, ByVal pbData As String, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptHashData Lib "advapi32.dll" (ByVal hHash As Integer, ByVal pbData As String, ByVal dataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptSignHash Lib "advapi32.dll" Alias "CryptSignHashA" (ByVal hHash As Integer, ByVal dwKeySpec As Integer, ByVal sDescription As String, ByVal dwFlags As Integer, ByVal sSignature As String, ByRef dwSigLen As Integer) As Integer
    Private Declare Function CryptVerifySignature Lib "advapi32.dll" Alias "CryptVerifySignatureA" (ByVal hHash As Integer, ByVal Signature As String, ByVal SigLen As Integer, ByVal hPubKey As Integer, ByVal szDescription As String, ByVal dwFlags As Integer) As Integer

    Private Declare Function GetLastError Lib "kernel32" () As Integer

    Private Declare Function GlobalAlloc Lib "kernel32" _
            (ByVal uFlags As Integer, ByVal dwBytes As Integer) As Integer

    Private Declare Function GlobalFree Lib "kernel32" _
            (ByVal hMem As Integer) As Integer

    Private Declare Function GlobalLock Lib "kernel32" _
            (ByVal hMem As Integer) As Integer

    Private Declare Function GlobalUnlock Lib "kernel32" _
            (ByVal hMem As Integer) As Integer

    ''' <summary>
    ''' zlib's compress and uncompress return 0 on success and write the real output length back
    ''' through the ByRef SizeOf argument, which the Compress and UnCompress wrappers rely on.
    ''' </summary>
    <DllImport("zlib.DLL", EntryPoint:="compress")>
    Private Shared Function ZlibCompress(ByVal CompressedData() As Byte, ByRef SizeOf As Integer,
                                         ByVal UncompressedData() As Byte, ByVal SizeOfUncompressedData As Integer) As Integer
    End Function

    <DllImport("zlib.DLL", EntryPoint:="uncompress")>
    Private Shared Function ZlibUncompress(ByVal UncompressedData() As Byte, ByRef SizeOf As Integer,
                                           ByVal CompressedData() As Byte, ByVal SizeOfCompressedData As Integer) As Integer
    End Function

    Private Declare Function GetAID Lib "gidReg.dll" Alias "grGetAID" (ByVal PubKey As String, ByVal HDDSerial As String, ByVal MAC As String) As Short

    ''' <summary>
    ''' mSource and mResult carry input and output between the public string methods and
    ''' Encrypter8Ex/Decrypter8, so each call replaces the values left by the previous one on this
    ''' instance.
    ''' </summary>
    Private mSource As String = String.Empty  'source
    Private mResult As String = String.Empty  'result
    Private mCryptKey As String = String.Empty  'key
    Private mReserved As String = String.Empty
    ''' <summary>
    ''' Set to 0 at the start of Encrypter8Ex and Decrypter8, and to 1 only after their handles have
    ''' been released.
    ''' </summary>
    Private mStatus As Integer = 0
    Private mInitialized As Boolean = False
    Private ConvTable(255) As Long

    ''' <summary>
    ''' The key string is kept as given and hashed afresh on every encrypt or decrypt call.
    ''' </summary>
    Public Sub New(ByVal CryptKey As String)
        mCryptKey = CryptKey
        ConvTable = NewCrcTable()
        mInitialized = True
    End Sub

    ''' <summary>
    ''' The CRC-32 lookup table; ActivationCrypt uses the same one.
    ''' </summary>
    Friend Shared Function NewCrcTable() As Long()
        Dim ConvTable(255) As Long
        ' For each byte value 0 to 255, eight rounds shift the value right one bit and XOR in the
        ' constant when the bit shifted out was 1; the &H7FFFFFFF masks keep the shifted value
        ' within 31 bits of the 64-bit Long.
        For I As Integer = 0 To 255
            Dim V1 As Long = I
            For K As Integer = 0 To 7
                If V1 And 1 Then
                    V1 = ((V1 And &HFFFFFFFE) \ 2 And &H7FFFFFFF) Xor &HEDB88320
                Else
                    V1 = (V1 \ 2) And &H7FFFFFFF
                End If
            Next
            ConvTable(I) = V1
        Next
        Return ConvTable
    End Function

    Private Sub Source(ByVal Value As String)
        mSource = Value
    End Sub

    Private Function Result() As String
        Result = mResult
    End Function

    ''' <summary>
    ''' Decrypts mSource into mResult with a symmetric key derived from a hash of mCryptKey.
    ''' Encrypter8Ex uses the same provider, hash algorithm and key algorithm, which is what lets
    ''' the two round-trip.
    ''' </summary>
    Private Sub Decrypter8()
        Dim hHash As Integer 'Hash handle
        Dim hProv As Integer 'Provider handle
        Dim hCryptKey As Integer 'CryptKey handle
        Dim hExchangeKey As Integer
        Try
            mStatus = 0
            ' Cleared first, so a failed CryptDecrypt leaves Result() empty instead of returning
            ' the previous call's output.
            mResult = String.Empty
            Dim clear As String
            Dim DataLen As Integer 'Length of data in buffer
            ' A zero return from each CryptoAPI call means failure and is turned into an
            ' ApplicationException naming the failed step.
            If CryptAcquireContext(hProv, String.Empty, "Microsoft Enhanced Cryptographic Provider v1.0", 1, &HF0000000) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Decrypter8: Unable to acquire a Cryptographic Context!")
            End If
            If CryptCreateHash(hProv, 32771, 0, 0, hHash) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Decrypter8: Unable to create a hash value for the password!")
            End If
            If CryptHashData(hHash, mCryptKey, Len(mCryptKey), 0) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Decrypter8: Unable to hash the password!")
            End If
            'rc4
            If CryptDeriveKey(hProv, 26625, hHash, 0, hCryptKey) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Decrypter8: Unable to derive the cryptographic(symetric) key from the hash created with the password!")
            End If
            ' The hash is only needed to derive the key, so it is released at once and zeroed so
            ' the cleanup block does not destroy it a second time.
            Call CryptDestroyHash(hHash)
            hHash = 0
            DataLen = Len(mSource)
            ' The buffer is created at the source's length and LSet copies the source into it.
            ' CryptDecrypt then works in place and writes the plaintext length back into DataLen,
            ' and Mid keeps only that many characters.
            clear = New String(vbNullChar, DataLen)
            clear = LSet(mSource, Len(clear))
            ' Final is 1, so the whole string is processed as one complete message.
            If CryptDecrypt(hCryptKey, 0, 1, 0, clear, DataLen) <> 0 Then
                mResult = Mid(clear, 1, DataLen)
            End If
        Catch
            Throw
        End Try
        ' Each handle is destroyed only when it is non-zero, so handles that were never created
        ' are skipped.
        Try
            If hCryptKey Then Call CryptDestroyKey(hCryptKey)
            If hExchangeKey Then Call CryptDestroyKey(hExchangeKey)
            If hHash Then Call CryptDestroyHash(hHash)
            If hProv Then Call CryptReleaseContext(hProv, 0)
            mStatus = 1
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Encrypts mSource into mResult with the same key derivation as Decrypter8; unlike Decrypter8,
    ''' a failed encryption throws instead of leaving mResult empty.
    ''' </summary>
    Private Sub Encrypter8Ex()
        Dim hHash As Integer
        Dim hProv As Integer
        Dim clear As String
        Dim hCryptKey As Integer
        Dim DataLen As Integer
        Dim BufLen As Integer
        Dim hExchangeKey As Integer
        Try
            mStatus = 0
            If CryptAcquireContext(hProv, String.Empty, "Microsoft Enhanced Cryptographic Provider v1.0", 1, &HF0000000) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Encrypter8Ex: Unable to acquire a Cryptographic Context!")
            End If
            If CryptCreateHash(hProv, 32771, 0, 0, hHash) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Encrypter8Ex: Unable to create a hash value for the password!")
            End If
            If CryptHashData(hHash, mCryptKey, Len(mCryptKey), 0) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Encrypter8Ex: Unable to hash the password!")
            End If
            If CryptDeriveKey(hProv, 26625, hHash, 0, hCryptKey) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Encrypter8Ex: Unable to derive the cryptographic(symetric) key from the hash created with the password!")
            End If

            Call CryptDestroyHash(hHash)
            hHash = 0
            DataLen = Len(mSource)
            ' BufLen, the capacity passed to CryptEncrypt, equals the source length, so the
            ' ciphertext must fit in as many characters as the plaintext or CryptEncrypt returns 0
            ' and the method throws.
            BufLen = DataLen
            clear = New String(vbNullChar, BufLen)
            clear = LSet(mSource, Len(clear))
            If CryptEncrypt(hCryptKey, 0, 1, 0, clear, DataLen, BufLen) = 0 Then
                Throw New ApplicationException(Me.GetType().Name & ".Encrypter8Ex: Unable to encrypt the buffer!")
            End If
            ' DataLen now holds the ciphertext length reported back by CryptEncrypt.
            mResult = Mid(clear, 1, DataLen)
        Catch
            Throw
        End Try
        Try
            If hCryptKey Then Call CryptDestroyKey(hCryptKey)
            If hExchangeKey Then Call CryptDestroyKey(hExchangeKey)
            If hHash Then Call CryptDestroyHash(hHash)
            If hProv Then Call CryptReleaseContext(hProv, 0)
            mStatus = 1
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Both overloads use Encoding.Default, the system ANSI code page, so strings produced here
    ''' must be turned back into bytes with that same encoding.
    ''' </summary>
    Private Function StrConv(ByRef str As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(str)
    End Function

    Private Function StrConv(ByRef str() As Byte) As String
        Return System.Text.Encoding.Default.GetString(str)
    End Function

    ''' <summary>
    ''' Compresses UnCompByteArray with zlib and returns the compressed length, or -1 on failure. If
    ''' the caller passed an array, it receives the trimmed output. If it passed Nothing, the output
    ''' replaces UnCompByteArray and CompByteArray is set back to Nothing.
    ''' </summary>
    Private Function Compress(ByRef UnCompByteArray As Byte(), ByRef CompByteArray As Byte()) As Integer
        Dim SizeOfUnCompressedData As Long = UBound(UnCompByteArray) + 1 'Uncompressed data
        Dim sz_a As Integer
        Dim NewArr As Boolean
        If CompByteArray Is Nothing Then NewArr = False Else NewArr = True
        sz_a = UBound(UnCompByteArray) + 1
        ' The output buffer is made larger than the input for data that does not shrink: 1000
        ' input bytes give 1000 + 10 + 12 = 1022, and ReDim to upper bound 1022 allocates 1023
        ' bytes.
        sz_a = CInt(sz_a + sz_a * 0.01 + 12) 'define size
        ReDim CompByteArray(sz_a)
        ' sz_a goes in as the buffer size and comes back as the actual compressed length.
        If ZlibCompress(CompByteArray, sz_a, UnCompByteArray, UBound(UnCompByteArray) + 1) = 0 Then
            If NewArr Then    'array was NOT empty
                ReDim Preserve CompByteArray(sz_a - 1) 'new size = compressed data size
            Else
                ReDim UnCompByteArray(sz_a - 1)
                Array.Copy(CompByteArray, UnCompByteArray, sz_a)
                CompByteArray = Nothing
            End If
            Return sz_a
        Else  'compress Error
            ' The input array is left untouched here, so Compress(String) then returns its input
            ' only passed through the encoding round trip.
            Return -1
        End If
    End Function

    ''' <summary>
    ''' SizeOfUnCompressedData is the expected output length. The buffer gets the same 1% + 12
    ''' margin, and the length zlib writes back is what the function returns. As in Compress, a
    ''' non-Nothing CompByteArray receives the output trimmed to that length; otherwise the output
    ''' replaces UnCompByteArray.
    ''' </summary>
    Private Function UnCompress(ByRef UnCompByteArray As Byte(),
                       ByVal SizeOfUnCompressedData As Integer, ByRef CompByteArray As Byte()) As Integer
        Dim sz_a As Integer
        Dim NewArr As Boolean
        sz_a = CInt(SizeOfUnCompressedData + SizeOfUnCompressedData * 0.01 + 12) 'define size
        If CompByteArray Is Nothing Then NewArr = False Else NewArr = True
        ReDim CompByteArray(sz_a)
        ' When the data does not fit the sized buffer, or is not valid zlib data, zlib reports an
        ' error and -1 is returned with UnCompByteArray unchanged.
        If ZlibUncompress(CompByteArray, SizeOfUnCompressedData, UnCompByteArray, UBound(UnCompByteArray) + 1) = 0 Then
            If NewArr Then
                ReDim Preserve CompByteArray(SizeOfUnCompressedData - 1)
            Else
                ReDim UnCompByteArray(SizeOfUnCompressedData - 1)
                Array.Copy(CompByteArray, UnCompByteArray, SizeOfUnCompressedData)
                CompByteArray = Nothing
            End If
            Return SizeOfUnCompressedData
        Else  'uncompress Error
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Relies on the Nothing-output case of the array Compress, which moves the compressed bytes
    ''' into UnCompByteArray; those bytes are returned decoded with Encoding.Default.
    ''' </summary>
    Private Function Compress(ByVal Str As String) As String
        Dim UnCompByteArray() As Byte
        Dim CompByteArray() As Byte
        Try
            UnCompByteArray = StrConv(Str)
            CompByteArray = Nothing
            Compress(UnCompByteArray, CompByteArray)
            Return StrConv(UnCompByteArray)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' SizeOfStr must be the original uncompressed length from the header. CompByteArray is
    ''' allocated first so that the array UnCompress leaves the trimmed output in it, and that array
    ''' is returned as text.
    ''' </summary>
    Private Function UnCompress(ByVal Str As String, ByVal SizeOfStr As Integer) As String
        Dim UnCompByteArray() As Byte
        Dim CompByteArray() As Byte
        Try
            UnCompByteArray = StrConv(Str)
            ReDim CompByteArray(SizeOfStr)
            UnCompress(UnCompByteArray, SizeOfStr, CompByteArray)
            Return StrConv(CompByteArray)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Serializes the whole owner document, not just this element, into the header form read by
    ''' StringToXmlElement: total length, '|', uncompressed length, '/', compressed text. For
    ''' example, a 1500-character document compressing to 400 characters gives '404|1500/' plus the
    ''' data, since 404 = 4 digits + 400.
    ''' </summary>
    Private Function XmlElementToString(ByVal xml As XmlElement) As String
        Try
            Dim str As String = xml.OwnerDocument.OuterXml
            Dim strlen As Long = str.Length 'Uncompressed data
            str = Compress(str)
            Dim len_str As Long = CStr(strlen).Length + str.Length
            Return len_str.ToString & "|" & strlen.ToString & "/" & str
        Catch
            Throw
        End Try
    End Function

    Private Function StringToXmlElement(ByVal str As String) As XmlElement
        Dim pipe_pos As Integer, slash_pos As Integer
        Dim len As Integer
        Dim strlen As Long
        Dim doc As New XmlDocument
        Dim res As XmlElement = Nothing
        Dim s As String
        Try
            ' InStr is 1-based and returns 0 when the character is absent; the first '/' is the
            ' header's, because only digits come before it.
            pipe_pos = InStr(str, "|", CompareMethod.Binary)
            slash_pos = InStr(str, "/", CompareMethod.Binary)
            ' The pipe may not be the first character, and at least one character must sit between
            ' pipe and slash; anything else is rejected as a bad format.
            If pipe_pos > 1 Then
                If slash_pos > pipe_pos + 1 Then
                    'convert string to long
                    strlen = CLng(Left(str, pipe_pos - 1))
                    ' Tracing '404|1500/xyz': pipe_pos is 4 and slash_pos is 9, so the middle
                    ' number is Mid(str, 5, 4) = '1500' and the compressed text starts at position
                    ' 10. Only this middle number is used, as the uncompressed size, and
                    ' non-numeric text makes CInt throw.
                    len = CInt(Mid(str, pipe_pos + 1, (slash_pos) - pipe_pos - 1))
                    Dim temps As String = Mid(str, slash_pos + 1)
                    s = UnCompress(temps, len)
                    ' With no resolver, LoadXml does not fetch external DTDs or entities that the
                    ' text refers to.
                    doc.XmlResolver = Nothing
                    doc.LoadXml(s)
                    res = doc.DocumentElement
                    Return res
                Else
                    Throw New Exception("bad format!")
                End If
            Else '|' not found
                Throw New Exception("bad format!")
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Input and output pass through the shared mSource and mResult fields, so each call replaces
    ''' the state left by the previous one.
    ''' </summary>
    Public Function EncryptString(ByVal Str As String) As String Implements Contracts.ICodec.EncryptString
        Try
            Source(Str)
            Encrypter8Ex()
            Return Result()
        Catch
            Throw
        End Try
    End Function

    Public Function DecryptString(ByVal Str As String) As String Implements Contracts.ICodec.DecryptString
        Try
            Source(Str)
            Decrypter8()
            Return Result()
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Undoes Encode: the transfer format is stripped first, and any other Format leaves Buffer as
    ''' is. The text is then decrypted; its first 32 characters name the object type, and the rest
    ''' is the length header and compressed XML. A decrypted text shorter than 32 characters makes
    ''' Substring throw, and an unknown type name throws.
    ''' </summary>
    Public Function Decode(ByVal Buffer As String, ByVal Format As Contracts.IActivator.ETransferFormat, ByRef ObjType As Contracts.IActivator.EObjectType) As XmlElement Implements Contracts.ICodec.Decode
        Try
            Dim ElementNode As XmlElement = Nothing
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
                ElementNode = StringToXmlElement(Buffer.Substring(32))
            Else
                Throw New Exception("Unknown object type detected: ")
            End If
            Return ElementNode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the type name, a length header and the compressed OuterXml of the element alone, then
    ''' encrypts that and wraps it in the transfer format; an unlisted Format returns an empty
    ''' string. Decode splits the type name off at 32 characters, so GetObjectTypeName must yield
    ''' exactly that many.
    ''' </summary>
    Public Function Encode(ByVal ObjectType As Contracts.IActivator.EObjectType, ByVal ObjectNode As XmlElement, ByVal Format As Contracts.IActivator.ETransferFormat) As String Implements Contracts.ICodec.Encode
        Try
            Dim stringelement As String = ObjectNode.OuterXml
            Dim strlen As Integer = Len(stringelement)
            Dim b64 As String = Compress(stringelement)
            ' The first header number is the digit count of strlen plus the uncompressed length,
            ' e.g. 4 + 1500 = 1504 for a 1500-character element; StringToXmlElement reads only the
            ' second number.
            Dim len_b64 As Integer = CStr(strlen).Length + stringelement.Length
            b64 = EncryptString(ObjectTypeMapper.GetObjectTypeName(ObjectType) & len_b64.ToString & "|" & strlen.ToString & "/" & b64)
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
End Class
