Imports System.Text

Module TextEncoding
    ''' <summary>
    ''' Encodes and decodes through UTF-16 or UTF-8 bytes; text must be decoded with the same
    ''' encoding that produced it.
    ''' </summary>
    Public Function EncodeUnicodeBase64(s As String) As String
        Return Convert.ToBase64String(Encoding.Unicode.GetBytes(s))
    End Function
    Public Function EncodeUtf8Base64(s As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(s))
    End Function

    Public Function DecodeUtf8Base64(s As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(s))
    End Function
    Public Function DecodeUnicodeBase64(s As String) As String
        Return Encoding.Unicode.GetString(Convert.FromBase64String(s))
    End Function

    ''' <summary>
    ''' Reads two hex digits per character, so "4142" gives "AB" and an odd trailing digit is
    ''' ignored; input that is not valid hex is returned unchanged.
    ''' </summary>
    Function HexToString(ByVal Numbers As String) As String
        Dim i As Long = 0
        Dim myResult As New System.Text.StringBuilder(Numbers.Length \ 2 + 1)
        Try
            For i = 0 To (Numbers.Length \ 2) - 1
                myResult.Append(Chr(CInt("&H" & Numbers.Substring(CInt(i) * 2, 2))))
            Next i
            Return myResult.ToString
        Catch
            Return Numbers
        End Try
    End Function

    ''' <summary>
    ''' Writes each character's Asc code in hex padded to two digits, so "AB" gives "4142".
    ''' </summary>
    Function StringToHex(ByVal Numbers As String) As String
        Dim i As Long = 0
        Dim myResult As New System.Text.StringBuilder(Numbers.Length * 2)
        For i = 0 To Numbers.Length - 1
            myResult.Append(Hex(Asc(Numbers.Substring(CInt(i), 1))).PadLeft(2, "0"c))
        Next i
        Return myResult.ToString
    End Function

End Module
