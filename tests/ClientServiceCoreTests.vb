Imports System.IO
Imports ClientService.Core
Imports log4net
Imports log4net.Appender
Imports Xunit

Public Class ClientServiceCoreTests

    Private Shared ReadOnly Log As New MemoryAppender

    Shared Sub New()
        log4net.Config.BasicConfigurator.Configure(Log)
    End Sub

    Friend Shared Function NewFactory() As ObjectFactory.Factory
        Dim factory As New ObjectFactory.Factory
        factory.Register(Of ILog)(Function(a) LogManager.GetLogger(CType(a(0), Type)))
        Return factory
    End Function

    ' The section and key names are hidden strings, so the port read falls back to its hidden
    ' default, which is no Integer: it is logged and reads as 0.
    <Fact>
    Public Sub SettingsReadAndWriteThePort()
        Dim file As New FileInfo(Path.GetTempFileName())
        IO.File.WriteAllText(file.FullName, "<configuration><sections><Service><add name='Port' value='8512'/></Service></sections></configuration>")
        Dim settings As New Settings(NewFactory(), New ConfigReader.Reader(file))
        Log.Clear()

        Assert.Equal(String.Empty, settings.ServiceName)
        Assert.Equal(String.Empty, DirectCast(settings, ClientService.Contracts.ISettings).ServiceName)
        Assert.Equal(0, settings.ServicePort)
        Assert.Contains(Log.GetEvents(), Function(e) e.Level Is Core.Level.Error AndAlso TypeOf e.ExceptionObject Is OverflowException)

        Dim before As String = IO.File.ReadAllText(file.FullName)
        settings.ServicePort = 9000
        Assert.Equal(before, IO.File.ReadAllText(file.FullName & "3935293867"))
        Assert.Contains(Log.GetEvents(), Function(e) e.Level Is Core.Level.Warn AndAlso CStr(e.MessageObject) = "75371809252")
        Assert.Equal(before, IO.File.ReadAllText(file.FullName))

        settings.ServicePort = 9001
        Assert.Contains(Log.GetEvents(), Function(e) CStr(e.MessageObject) = "9030783045" & file.FullName & "3935293867" & "9030783897")
    End Sub

    <Fact>
    Public Sub SettingsNeedAReader()
        Assert.Throws(Of NullReferenceException)(Function() New Settings(NewFactory(), Nothing))
    End Sub

End Class
