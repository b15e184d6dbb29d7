' Stand-in for the host's own client service worker, which other workers resolve: it answers
' command 1514 with the Base64 text of the client XML file it was given.
Imports System.IO
Imports ClientService.Contracts
Imports log4net
Imports ObjectFactory.Contracts

Public Class ClientWorker
    Inherits BaseWorker

    Private ReadOnly _ClientFile As FileInfo

    Public Sub New(ByVal clientFile As FileInfo)
        _ClientFile = clientFile
        _IsInit = True
    End Sub

    Public Overrides Sub DoWork(ByVal Message As IMessage, ByRef Data As String)
        If Message.CommandID <> 1514 Then Throw New NotSupportedException()
        Data = Convert.ToBase64String(File.ReadAllBytes(_ClientFile.FullName))
    End Sub

    Public Overrides Function RunBeforeInit(ByVal factory As IObjectFactory, ByVal configFile As FileInfo, ByVal log As ILog, ByVal cmdOptions As ICmdOptions) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub Initialize(ByVal Name As String, ByVal Type As Integer, ByVal Factory As IObjectFactory, ByVal ConfigFile As FileInfo, ByVal GlobalSettings As ISettings)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function RunAfterInit() As Boolean
        Throw New NotSupportedException()
    End Function

End Class
