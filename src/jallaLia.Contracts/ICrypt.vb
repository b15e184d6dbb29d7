''' <summary>
''' Groups the string primitives that activation work takes as an argument: hashing, hex conversion,
''' key derivation, CRC32 checksums, GUID creation, number-to-text conversion and string encryption.
''' </summary>
Public Interface ICrypt
    Function GetHash(ByVal Value As String) As String
    Function Hex2String(ByVal HexStr As String) As String
    Function String2Hex(ByVal Str As String) As String
    Function ActivationKey(ByVal RegistrationKey As String) As String
    ''' <summary>
    ''' Chars is passed ByRef, so an implementation may replace the caller's array; the overload
    ''' below adds a Check flag.
    ''' </summary>
    Function CRC32(ByRef Chars() As Char) As Integer
    Function CRC32(ByRef Chars() As Char, ByVal Check As Boolean) As Integer
    Function NewGuid() As String
    ''' <summary>
    ''' AlphaToNum and NumToAlpha take the same iSystem argument and convert between String and Long
    ''' in opposite directions.
    ''' </summary>
    Function AlphaToNum(ByVal AlphaNum As String, ByVal iSystem As Integer) As Long
    Function NumToAlpha(ByVal lNum As Long, ByVal iSystem As Integer) As String
    Function GetIntHash(ByVal StringToHash As String) As Integer
    Function EncryptString(ByVal Str As String) As String
    Function DecryptString(ByVal Str As String) As String
End Interface
