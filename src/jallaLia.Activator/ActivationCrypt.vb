Imports jallaLia.Contracts
Imports System.Text

''' <summary>
''' Implements ICrypt with CryptoAPI SHA hashing, a native key lookup in gidReg.dll, a table-driven
''' CRC32 and base 2 to 62 conversions. Each instance carries the application key and the CRC table
''' set by its constructor.
''' </summary>
Public NotInheritable Class ActivationCrypt
  Implements ICrypt

#Region " Declarations "

#Region " Win32 "

#Region " Private Const "
#End Region

#Region " Private Structures "
#End Region

#Region " Private Enums "
#End Region

#Region " Private Interfaces "
#End Region

#Region " Private Events "
#End Region

#Region " Private Delegates "
#End Region

#Region " Private Methods "

  'Get application guid
  Private Declare Function GetAID Lib "gidReg.dll" Alias "grGetAID" (ByVal key As String, ByVal AID As String, ByVal xKey As String) As Int16

  '//Acquires the crypto provider
  Private Declare Function CryptAcquireContext Lib "advapi32.dll" _
      Alias "CryptAcquireContextA" (ByRef phProv As Integer, _
                                    ByVal pszContainer As String, _
                                    ByVal pszProvider As String, _
                                    ByVal dwProvType As Integer, _
                                    ByVal dwFlags As Integer) As Integer

  '//Creates hash
  Private Declare Function CryptCreateHash Lib "advapi32.dll" _
      (ByVal hProv As Integer, _
       ByVal Algid As Integer, _
       ByVal hKey As Integer, _
       ByVal dwFlags As Integer, _
       ByRef phHash As Integer) As Integer

  '//Populates the hash with data
  Private Declare Function CryptHashData Lib "advapi32.dll" _
      (ByVal hHash As Integer, _
       ByVal pbData As String, _
       ByVal dwDataLen As Integer, _
       ByVal dwFlags As Integer) As Integer

  '//Gets the hash's value
  Private Declare Function CryptGetHashParam Lib "advapi32.dll" _
      (ByVal hHash As Integer, _
       ByVal dwParam As Integer, _
       ByVal pbData As String, _
       ByRef pdwDataLen As Integer, _
       ByVal dwFlags As Integer) As Integer

  '//Releases the key handle
  Private Declare Function CryptDestroyKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer

  '//Derives a key from the hash
  Private Declare Function CryptDeriveKey Lib "advapi32.dll" _
      (ByVal hProv As Integer, _
       ByVal Algid As Integer, _
       ByVal hBaseData As Integer, _
       ByVal dwFlags As Integer, _
       ByRef phKey As Integer) As Integer

  '//Releases the pointer to the hash
  Private Declare Function CryptDestroyHash Lib "advapi32.dll" _
      (ByVal hHash As Integer) As Integer
#End Region

#End Region

#Region " Internal "

#Region " Internal Interfaces "
#End Region

#Region " Internal Classes "

#End Region

#Region " Internal Structures "

#End Region

#Region " Internal Enums "
#End Region

#Region " Internal Events "
#End Region

#Region " Internal Delegates "
#End Region

#End Region

#Region " Private "

#Region " Private Interfaces "
#End Region

#Region " Private Classes "
#End Region

#Region " Private Structures "
#End Region

#Region " Private Enums "
#End Region

#Region " Private Events "
#End Region

#Region " Private Delegates "
#End Region

#End Region

#End Region

  ''' <summary>
  ''' Passed to the native key lookup in ActivationKey as its first argument.
  ''' </summary>
  Private appKey As String = String.Empty
  ''' <summary>
  ''' Guards CRC32; the constructor sets it, so the Err.Raise branch runs only if the table was
  ''' never filled.
  ''' </summary>
  Private crcInitialized As Boolean = False
  ''' <summary>
  ''' The 256-entry lookup CRC32 indexes with one byte per step; the constructor replaces it with
  ''' the table it builds.
  ''' </summary>
  Private crcTable(255) As Long

#Region " Construction "

  Public Sub New(ByVal key As String)
    MyBase.New()
    appKey = key
    crcTable = CodecV8.NewCrcTable()
    crcInitialized = True
  End Sub

#End Region

#Region " Private Methods "

#Region " CRC32 "
  ''' <summary>
  ''' Combines four bytes big-endian into one value. The high bit goes in through the Integer
  ''' literal &amp;H80000000, which is negative, so the result is the sign-extended 32-bit value,
  ''' the same form as the Integer it is compared with in CRC32.
  ''' </summary>
  Private Function GetCRC(ByVal a As Byte, ByVal b As Byte, ByVal c As Byte, ByVal d As Byte) As Long
    Dim dt As Long 'Note that the high bit of a has to be handled separately
    '//Then add in 8 bits at a time...
    If (a And &H80) Then
      dt = (((a And &H7F) * &H1000000) Or &H80000000) Or (b * &H10000) Or (c * &H100L) Or d
    Else
      dt = ((a * &H1000000) Or (b * &H10000) Or (c * &H100L) Or d)
    End If
    Return dt
  End Function

  ''' <summary>
  ''' Splits a value into its four low bytes, most significant first. The extra And &amp;HFF on a
  ''' drops the sign bits the negative &amp;HFF000000 mask lets through.
  ''' </summary>
  Private Sub GetBytes(ByVal gkey As Long, _
                       ByRef a As Byte, _
                       ByRef b As Byte, _
                       ByRef c As Byte, _
                       ByRef d As Byte)
    a = CType(((gkey And &HFF000000) \ &H1000000) And &HFF, Byte)
    b = CType((gkey And &HFF0000) \ &H10000, Byte)
    c = CType((gkey And &HFF00) \ &H100, Byte)
    d = CType(gkey And &HFF, Byte)
  End Sub
#End Region

#Region " Strings "
  Private Function String2Bytes(ByRef s As String) As Byte()
    Return Text.Encoding.Default.GetBytes(s)
  End Function

  Private Function Bytes2String(ByRef bt() As Byte) As String
    Return Text.Encoding.Default.GetString(bt)
  End Function
#End Region

#Region " SHA1 "

  ''' <summary>
  ''' Returns 0 when MyChar has exactly Scope characters and all are hex digits in either case, -1
  ''' for a wrong length, and -2 at the first non-hex character.
  ''' </summary>
  Private Function EncHexCharStr(ByVal MyChar As String, _
                              ByVal Scope As Integer) As Integer
    Dim i As Integer
    Dim MyUpperChar As String
    EncHexCharStr = 0
    If Len(MyChar) = Scope Then
      For i = 1 To Scope
        MyUpperChar = UCase(Mid(MyChar, i, 1))
        Select Case MyUpperChar
          Case "0", "1", "2", "3", "4", _
               "5", "6", "7", "8", "9", _
               "A", "B", "C", "D", "E", _
               "F"
            'do nothing
          Case Else
            Return -2
        End Select
      Next i
    Else
      Return -1
    End If
  End Function

  ''' <summary>
  ''' Hashes the string's ANSI bytes with SHA through CryptoAPI and returns the digest bytes as raw
  ''' characters, not hex text. Each failed step throws ApplicationException, prefixed with the
  ''' class name.
  ''' </summary>
  Public Function GetHash(ByVal str_input As String) As String Implements ICrypt.GetHash

    Const PROV_RSA_FULL As Integer = 1
    ' A verify context needs no key container, so the empty container and provider names are
    ' enough.
    Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000
    Const CALG_SHA As Integer = &H8004
    Const CALG_RC4 As Integer = &H6801
    Const HP_HASHVAL As Integer = 2

    Dim h As Integer
    Dim HexHash As String
    Dim HashingAlgo As Integer
    Dim HashLen As Integer
    Dim PubSesKey As Integer
    Dim hPriv As Integer
    Dim Success As Integer
    Dim hProv As Integer
    Dim ProviderName As String
    Dim ContainerName As String

    GetHash = String.Empty
    'Initialize varibles
    ContainerName = String.Empty
    ProviderName = String.Empty
    HexHash = String.Empty

    'Init provider
    Success = CryptAcquireContext(hProv, ContainerName, ProviderName, PROV_RSA_FULL, CRYPT_VERIFYCONTEXT)
    If Success = 0 Then
      Throw New ApplicationException(Me.GetType.Name & Resource.com_Activator_4)
    End If

    '//Select Crypto hash function
    HashingAlgo = CALG_SHA

    '//Create an empty hash
    Success = CryptCreateHash(hProv, HashingAlgo, 0, 0, h)
    If Success = 0 Then
      Throw New ApplicationException(Me.GetType.Name & Resource.com_Activator_5)
    End If

    '//Fill the hash with the content of the string to hash
    Success = CryptHashData(h, str_input, Len(str_input), 0)
    If Success = 0 Then
      Throw New ApplicationException(Me.GetType.Name & Resource.com_Activator_6)
    End If

    '//calculating Hash requires a determination of the length of the hash, so start by calculating the length
    Success = CryptGetHashParam(h, HP_HASHVAL, 1, HashLen, 0)

    '//then size the empty string
    HexHash = New String(vbNullChar, HashLen + 1)

    '//calculate the hash
    Success = CryptGetHashParam(h, HP_HASHVAL, HexHash, HashLen, 0)
    If Success = 0 Then
      Throw New ApplicationException(Me.GetType.Name & Resource.com_Activator_7)
    End If

    PubSesKey = 1

    If hPriv <> 0 Then
      CryptDestroyKey(hPriv)
    End If

    ' Derives an RC4 key from the finished hash; this does not change the returned digest.
    Success = CryptDeriveKey(hProv, CALG_RC4, h, PubSesKey, hPriv)
    If Success = 0 Then
      Throw New ApplicationException(Me.GetType.Name & Resource.com_Activator_8)
    End If

    '//Release handles (but don't need to release hProv handle)
    If h <> 0 Then
      CryptDestroyHash(h)
    End If

    GetHash = HexHash
  End Function

  ''' <summary>
  ''' Turns each pair of hex digits into one character through Chr: "4142" gives "AB". A trailing
  ''' odd digit is ignored, and a non-hex pair makes CInt throw.
  ''' </summary>
  Public Function Hex2String(ByVal hexString As String) As String Implements ICrypt.Hex2String
    Dim i As Long = 0
    Dim sb As StringBuilder = New StringBuilder(hexString.Length \ 2 + 1)

    Try
      For i = 0 To (hexString.Length \ 2 - 1)
        sb.Append(Chr(CInt("&H" & hexString.Substring(i * 2, 2))))
      Next

      Return sb.ToString
    Catch
      Throw
    End Try
  End Function

  ''' <summary>
  ''' The reverse of Hex2String: each character's Asc code is written as at least two hex digits, so
  ''' "AB" gives "4142".
  ''' </summary>
  Public Function String2Hex(ByVal value As String) As String Implements ICrypt.String2Hex
    Dim i As Long = 0
    Dim sb As New StringBuilder(value.Length * 2)

    For i = 0 To (value.Length - 1)
      sb.Append(Hex(Asc(value.Substring(i, 1))).PadLeft(2, "0"))
    Next

    Return sb.ToString
  End Function

#End Region

#End Region

#Region " Public "

#Region " Public Interfaces "
#End Region

#Region " Public Classes "
#End Region

#Region " Public Structures "
#End Region

#Region " Public Enums "
#End Region

#Region " Public Events "
#End Region

#Region " Public Delegates "
#End Region

#End Region

#Region " Public Methods "

#Region " Application Key "
  ''' <summary>
  ''' The user key must be exactly 16 hex digits, or Err.Raise reports a wrong length or a bad
  ''' character.
  ''' </summary>
  Public Function ActivationKey(ByVal userKey As String) As String Implements ICrypt.ActivationKey
    Dim result As String
    Select Case EncHexCharStr(userKey, 16)
      Case -1
        Err.Raise(vbObjectError + 4, Resource.com_Activator_9, Resource.com_Activator_10)
        result = String.Empty
      Case -2
        Err.Raise(vbObjectError + 5, Resource.com_Activator_9, Resource.com_Activator_10)
        result = String.Empty
      Case Else
        ' A 16-space buffer for the native call to write into. The function returns the contents
        ' of accID, not the call's status code.
        Dim accID As String = Space$(16)
        result = CStr(GetAID(appKey, userKey, accID))
        result = accID
    End Select
    Return result
  End Function

#End Region

#Region " CRC32 "

  ''' <summary>
  ''' Plain CRC of the whole array; nothing is checked.
  ''' </summary>
  Public Function CRC32(ByRef barr() As Char) As Integer Implements ICrypt.CRC32
    Return CRC32(barr, False)
  End Function


  Public Function CRC32(ByRef bytarr() As Char, ByVal ContainsCRC As Boolean) As Integer Implements ICrypt.CRC32
    Dim dw As Integer
    Dim i As Long
    Dim lngCRC As Long

    If Not crcInitialized Then
      Err.Raise(vbObjectError + 1, Resource.com_Activator_9, Resource.com_Activator_2)
    Else
      ' With ContainsCRC, the last four characters are left out of the sum. An array shorter than
      ' five characters exits and returns 0.
      Dim UpperBound As Long = UBound(bytarr)
      If ContainsCRC Then
        UpperBound -= 4
        If (UpperBound < LBound(bytarr)) Then Exit Function
      End If

      ' Starts from all ones. Each step shifts right by eight bits, with the mask keeping the sign
      ' from spreading, and XORs in the table entry. And binds tighter than Xor, so the index is
      ' Asc(char) Xor (low byte of lngCRC).
      lngCRC = -1
      For i = LBound(bytarr) To UpperBound
        lngCRC = (((lngCRC And &HFFFFFF00) \ &H100) And &HFFFFFF) Xor crcTable(Asc(bytarr(i)) Xor lngCRC And &HFF)
      Next
      ' Inverting the final register gives the CRC as a signed Integer.
      dw = CInt(Not (lngCRC))
      '//now, i = a byte after the UpperBound value
      If ContainsCRC Then

        '//Extract the last 32 bits from the array
        lngCRC = GetCRC(Asc(bytarr(i)), Asc(bytarr(i + 1)), Asc(bytarr(i + 2)), Asc(bytarr(i + 3)))

        '//Compare them
        dw = CInt(dw = lngCRC)

      End If
    End If
    Return dw
  End Function

#End Region

#Region " General Conversions "

  Public Function NewGuid() As String Implements ICrypt.NewGuid
    ' 32 uppercase hex digits, with the hyphens removed.
    Return Replace(UCase(System.Guid.NewGuid.ToString()), "-", String.Empty)
  End Function

  Public Function AlphaToNum(ByVal strSource As String, ByVal abase As Integer) As Long Implements ICrypt.AlphaToNum
    '--------------------------------------------------------------------------
    ' PURPOSE: Convert a string representing a number in any base number system
    '          to an equivalent long value
    '
    ' NOTES:  This function expects a valid string, or:-
    '         expect -1 if the base in use is out of range (2 - 62)
    '         or a character is not a digit or letter

    Dim lngResult As Long
    Dim lngValueByThis As Long
    Dim strSourceLetter As String

    ' -1 is what comes back for a base outside 2 to 62, an empty string or a character that is not
    ' a letter or digit.
    AlphaToNum = -1

    Try
      If abase > 62 Or abase < 2 Then Exit Function

      Do While True
        strSourceLetter = Mid(strSource, 1, 1)
        Select Case strSourceLetter
          Case "0" To "9"
            lngValueByThis = Convert.ToInt64(strSourceLetter)
          Case "A" To "Z"
            ' Digits map to 0 to 9, "A" to "Z" to 10 to 35 (Asc - 55), and "a" to "z" to 36 to 61
            ' (Asc - 61).
            lngValueByThis = Asc(strSourceLetter) - 55
          Case "a" To "z"
            lngValueByThis = Asc(strSourceLetter) - 61
          Case Else
            Exit Function
        End Select

        If Len(strSource) = 1 Then
          lngResult = lngResult + lngValueByThis
          Exit Do
        Else
          ' Multiplying both the running result and the digit by the base equals (result + digit)
          ' * base. Example, "123" in base 10: 10, then 120, then 120 + 3 = 123.
          lngValueByThis = lngValueByThis * abase
          lngResult = lngResult * abase
          lngResult = lngResult + lngValueByThis
          strSource = Mid(strSource, 2)
        End If
      Loop
      AlphaToNum = lngResult
    Catch
      Throw
    End Try

  End Function

  Public Function NumToAlpha(ByVal dblSource As Long, ByVal abase As Integer) As String Implements ICrypt.NumToAlpha

    Dim strResult As String = String.Empty
    Dim lngThisLetter As Decimal
    Dim lngRemainder As Decimal
    Dim lngAddLetter As Decimal

    NumToAlpha = String.Empty
    lngRemainder = New Decimal(dblSource)

    Try
      ' Returns an empty string for a base outside 2 to 62.
      If abase > 62 Or abase < 2 Then Exit Function

      Do While True
        ' Digits are taken from the lowest up and prepended, using the same letter ranges as
        ' AlphaToNum. Example, 61 in base 16: 61 mod 16 = 13 gives "D", then (61 - 13) / 16 = 3
        ' gives "3D".
        lngThisLetter = Decimal.Remainder(lngRemainder, New Decimal(abase))
        lngAddLetter = lngThisLetter
        Select Case lngAddLetter
          Case 0 To 9
            strResult = lngThisLetter & strResult
          Case 10 To 35
            strResult = Chr(55 + Convert.ToInt16(lngThisLetter)) & strResult
          Case Else
            strResult = Chr(61 + Convert.ToInt16(lngThisLetter)) & strResult
        End Select
        lngRemainder = System.Decimal.Subtract(lngRemainder, lngThisLetter)
        ' The loop ends once the digit has been subtracted and nothing is left, so 0 yields "0".
        If lngRemainder = 0 Then Exit Do
        lngRemainder = Convert.ToDecimal(lngRemainder / abase)
      Loop
      NumToAlpha = strResult
    Catch
      Throw
    End Try
  End Function

  Public Function GetIntHash(ByVal key As String) As Integer Implements ICrypt.GetIntHash
    Dim i As Integer
    Dim ch As Integer
    Dim hash As Integer
    Dim sum As Integer
    Try
      ' Example, "ab": "a" (97, odd) adds 97*1 + 97 = 194. For "b" the sum is 195, so ch becomes
      ' 98*2 + 195 = 391 and adds 391*2 + 391 = 1173. The hash is 1367.
      For i = 0 To key.Length - 1
        ch = Asc(key.Substring(i, 1))
        ' The running sum of character codes makes each even character's weight depend on
        ' everything before it.
        sum += ch
        If (ch Mod 2 = 0) Then
          ch = ch * 2 + sum
        End If
        hash += (ch * (i + 1)) + ch
      Next
      Return hash
    Catch
      Throw
    End Try
  End Function

#End Region

#Region " not implemented "

#Region " Crypt "
  ''' <summary>
  ''' Both methods hand their input back unchanged, so an encrypt-decrypt round trip returns the
  ''' original text.
  ''' </summary>
  Public Function EncryptString(ByVal plain As String) As String Implements ICrypt.EncryptString
    Return plain
  End Function

  Public Function DecryptString(ByVal cypher As String) As String Implements ICrypt.DecryptString
    Return cypher
  End Function
#End Region


#End Region

#End Region

End Class
