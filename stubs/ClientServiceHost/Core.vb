' Stand-in for the client service host program's core (ICore): the hex helpers that workers call
' work; the rest of the host is not in this repository and throws.
Imports System.IO
Imports System.Text
Imports ClientService.Contracts
Imports ObjectFactory.Contracts

''' <summary>
''' Converts text to hex and back through UTF-8. HexFromString writes each byte as two upper-case
''' digits, so "A" gives "41". StringFromHex reads the digits in pairs, drops a trailing odd digit,
''' and decodes the bytes. Dispose does nothing.
''' </summary>
Public Class Core
    Implements ICore

    Public Event OnCanceledByError(ex As Exception) Implements ICore.OnCanceledByError

    ''' <summary>
    ''' Two hex digits a UTF-8 byte.
    ''' </summary>
    Public Function HexFromString(ByVal Str As String) As String Implements ICore.HexFromString
        Return String.Concat(Encoding.UTF8.GetBytes(Str).Select(Function(b) b.ToString("X2")))
    End Function

    Public Function StringFromHex(ByVal HexStr As String) As String Implements ICore.StringFromHex
        Dim bytes(HexStr.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(HexStr.Substring(i * 2, 2), 16)
        Next
        Return Encoding.UTF8.GetString(bytes)
    End Function

    Public ReadOnly Property ConfigFile As FileInfo Implements ICore.ConfigFile
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property Factory As IObjectFactory Implements ICore.Factory
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property Settings As ISettings Implements ICore.Settings
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property CommonDocuments As DirectoryInfo Implements ICore.CommonDocuments
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Function Initialize(ByVal runAsService As Boolean, ByVal portFinder As ISettings.PortFinder, ByVal cmdOptions As ICmdOptions) As Boolean Implements ICore.Initialize
        Throw New NotSupportedException()
    End Function

    Public Function CheckController(ByVal serviceName As String, ByVal fileName As String) As Boolean Implements ICore.CheckController
        Throw New NotSupportedException()
    End Function

    Public Sub SendRequestExtern(ByVal port As Integer, ByVal clientFile As FileInfo) Implements ICore.SendRequestExtern
        Throw New NotSupportedException()
    End Sub

    Public Sub SendRequestIntern(ByVal port As Integer, ByVal clientFile As FileInfo) Implements ICore.SendRequestIntern
        Throw New NotSupportedException()
    End Sub

    Public Function NumToAlphaNum(ByVal lNum As Long, ByVal iSystem As Integer) As String Implements ICore.NumToAlphaNum
        Throw New NotSupportedException()
    End Function

    Public Function AlphaToNum(ByVal AlphaNum As String, ByVal iSystem As Integer) As Long Implements ICore.AlphaToNum
        Throw New NotSupportedException()
    End Function

    Public Function RepairHex(ByVal hexStr As String) As String Implements ICore.RepairHex
        Throw New NotSupportedException()
    End Function

    Public Sub Dispose() Implements ICore.Dispose
    End Sub

End Class
