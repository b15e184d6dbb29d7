Imports System.IO
Imports ClientService.Core
Imports Xunit

''' <summary>
''' Builds Settings over a temporary config file and checks the port read, which falls back and
''' logs, and the port write, whose effects are seen through files and the shared log4net appender.
''' </summary>
Public Class ClientServiceCoreTests

    ' The section and key names are hidden strings, so the port read falls back to its hidden
    ' default, which is no Integer: it is logged and reads as 0.
    <Fact>
    Public Sub SettingsReadAndWriteThePort()
        Dim file As FileInfo = TempFile("<configuration><sections><Service><add name='Port' value='8512'/></Service></sections></configuration>")
        Dim settings As New Settings(Example.Program.NewFactory(), New ConfigReader.Reader(file))
        ' The appender is shared by all tests, so earlier events are cleared before these checks.
        Log.Clear()

        Assert.Equal(String.Empty, settings.ServiceName)
        Assert.Equal(String.Empty, DirectCast(settings, ClientService.Contracts.ISettings).ServiceName)
        Assert.Equal(0, settings.ServicePort)
        Assert.Contains(Log.GetEvents(), Function(e) e.Level Is log4net.Core.Level.Error AndAlso TypeOf e.ExceptionObject Is OverflowException)

        Dim before As String = IO.File.ReadAllText(file.FullName)
        settings.ServicePort = 9000
        ' Writing the port leaves a second file, named from the config path plus that suffix,
        ' holding the content from before, and the config itself stays as it was.
        Assert.Equal(before, IO.File.ReadAllText(file.FullName & "3935293867"))
        Assert.Contains(Log.GetEvents(), Function(e) e.Level Is log4net.Core.Level.Warn AndAlso CStr(e.MessageObject) = "75371809252")
        Assert.Equal(before, IO.File.ReadAllText(file.FullName))

        settings.ServicePort = 9001
        Assert.Contains(Log.GetEvents(), Function(e) CStr(e.MessageObject) = "9030783045" & file.FullName & "3935293867" & "9030783897")
    End Sub

    <Fact>
    Public Sub SettingsNeedAReader()
        ' Without a reader the constructor fails with NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() New Settings(Example.Program.NewFactory(), Nothing))
    End Sub

End Class
