Imports System.IO
Imports System.Xml

Namespace Contracts

    Public Interface IConfigReader
        ''' <summary>
        ''' The handler type for ExHandler, which receives an exception as its only argument.
        ''' </summary>
        Delegate Sub ExceptionHandler(ByVal ex As Exception)
        ReadOnly Property ConfigFile As FileInfo
        ''' <summary>
        ''' Write-only, so a caller can replace the handler but cannot read it back.
        ''' </summary>
        WriteOnly Property ExHandler As ExceptionHandler
        Sub Reload()
        Function GetSection(ByVal section As String) As XmlNode
        Function GetValues(ByVal section As String) As Dictionary(Of String, String)
        Function GetValue(ByVal section As String, ByVal key As String, ByVal [default] As String) As String
        ''' <summary>
        ''' The typed form of GetValue; RunConfig reaches it by reflection when the type is known
        ''' only at run time.
        ''' </summary>
        Function GetValue(Of T)(ByVal section As String, ByVal key As String, ByVal [default] As T) As T
    End Interface

    Public Interface IConfigReaderGeneric
        ''' <summary>
        ''' Each key's value is paired with its Type.
        ''' </summary>
        Function GetValues(ByVal section As String) As Dictionary(Of String, Tuple(Of Object, Type))
    End Interface

End Namespace
