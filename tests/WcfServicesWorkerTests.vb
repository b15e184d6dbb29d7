Imports System.IO
Imports System.Text
Imports ClientService.Contracts
Imports ClientService.Worker.WcfServices
Imports Xunit

Public Class WcfServicesWorkerTests

    ''' <summary>
    ''' Read once when the class is first used; SamplesDir is a property rather than a field, so its
    ''' value is computed on demand and does not depend on the order of the shared initialisers.
    ''' </summary>
    Private Shared ReadOnly SampleConfig As String = File.ReadAllText(Path.Combine(SamplesDir, "LizenzService_Config.xml"))

    Private Shared ReadOnly Property SamplesDir As String
        Get
            Return SamplePath("licence")
        End Get
    End Property

    ''' <summary>
    ''' Writes the given text, or the sample when none is passed, as LizenzService_Config.xml and
    ''' puts client.xml beside it; File.Copy is called without overwrite, so it throws if that
    ''' folder already holds a client.xml.
    ''' </summary>
    Private Shared Function NewConfig(Optional ByVal text As String = Nothing) As FileInfo
        Dim config As FileInfo = TempFile(If(text, SampleConfig), "LizenzService_Config.xml")
        File.Copy(Path.Combine(SamplesDir, "client.xml"), Path.Combine(config.DirectoryName, "client.xml"))
        Return config
    End Function

    ''' <summary>
    ''' The worker answers in data itself, so the string left in data after DoWork is what each test
    ''' compares; request goes into the Message and defaults to False, which for command 2 yields an
    ''' empty answer.
    ''' </summary>
    Private Shared Function Run(ByVal worker As Worker, ByVal commandId As Integer, ByVal data As String, Optional ByVal request As Boolean = False) As String
        worker.DoWork(New Message(commandId, request), data)
        Return data
    End Function

    ''' <summary>
    ''' Builds a configuration holding nothing but sections/CmdList, so ConnectionSettings sees only
    ''' the given add entries.
    ''' </summary>
    Private Shared Function CommandsOf(ByVal cmdList As String) As ConnectionSettings
        Dim config As FileInfo = TempFile("<c><sections><CmdList>" & cmdList & "</CmdList></sections></c>")
        Return New ConnectionSettings(New ConfigReader.Reader(config), New Security.SecurityStandIn())
    End Function

    <Fact>
    Public Sub CommandListReadsTheCmdListSection()
        Dim settings As ConnectionSettings = CommandsOf("<add ID='1' Cmd='RemoteRequest'/><add ID='5' Cmd='AppUpdate'/>")
        Assert.Equal("AppUpdate", settings.CommandList()(5))
        Assert.Equal("1:RemoteRequest, 5:AppUpdate", settings.StringCommandList())

        ' Bad entries fail only when CommandList() is called, not when the settings are built: a
        ' non-numeric ID raises InvalidCastException, a repeated ID raises ArgumentException, and
        ' an empty list gives an empty string.
        Assert.Throws(Of InvalidCastException)(Function() CommandsOf("<add ID='x' Cmd='a'/>").CommandList())
        Assert.Throws(Of ArgumentException)(Function() CommandsOf("<add ID='1' Cmd='a'/><add ID='1' Cmd='b'/>").CommandList())
        Assert.Equal(String.Empty, CommandsOf("").StringCommandList())
    End Sub

    <Fact>
    Public Sub LifecycleRepairsTheTeileAndRegistersTheClient()
        Dim config As FileInfo = NewConfig()
        Dim worker As Worker = Example.Program.StartWorker(config)

        Assert.True(worker.IsInit)
        Dim doc As New Xml.XmlDocument
        doc.Load(config.FullName)
        ' translate lowercases only G, S, T, A and R, which are all the letters of g2start, so
        ' G2Start, g2Start or G2START each match, and a second entry in any casing would push the
        ' count to 2.
        Dim g2start = doc.SelectNodes("/LizenzService/Teile/Teil[translate(@Name,'GSTART','gstart')='g2start']")
        Assert.Equal(1, g2start.Count)
        Assert.Equal("True", DirectCast(g2start(0), Xml.XmlElement).GetAttribute("Visible"))
        ' Starting the worker must have registered a client under this key in the ServiceLocator.
        Assert.NotNull(ServiceLocator.Resolve(Of LizenzService.Contracts.IWCFClient)("689209083", Nothing))
    End Sub

    <Fact>
    Public Sub AMissingLicenceConfigIsCopiedFromTheDefault()
        Dim config As FileInfo = NewConfig()
        ' With the file gone, StartWorker has to recreate it from the default before it can run
        ' commands.
        config.Delete()
        Dim worker As Worker = Example.Program.StartWorker(config)

        Assert.True(File.Exists(config.FullName))
        Assert.Contains("<Teil Name=""G2Start""", File.ReadAllText(config.FullName))
        Assert.Equal("3332:x", Run(worker, 332, "x"))
    End Sub

    <Fact>
    Public Sub RemoteRequestsAnswerWhenAskedToWait()
        Dim worker As Worker = Example.Program.StartWorker(NewConfig())
        ' With the wait flag set, the second part Lizenz is answered as the path
        ' /LizenzService/Lizenz, the third part is kept and the trailing hello is dropped.
        Assert.Equal("7|/LizenzService/Lizenz|689207087Get", Run(worker, 1, "7|Lizenz|689207087Get|hello", True))
        ' Command 2 drops the Request/DoNothing marker and the x, answers the Get part as
        ' 689207087Get like command 1, and keeps the payload as a fourth part; without a payload
        ' the answer ends after the Get part.
        Assert.Equal("7|/LizenzService/Lizenz|689207087Get|payload", Run(worker, 2, "7|Lizenz|Request/DoNothing|x|Get|payload", True))
        Assert.Equal(String.Empty, Run(worker, 2, "7|Lizenz|Request/DoNothing|x|Get|payload"))
        Assert.Equal("7|/LizenzService/Lizenz|689207087Get", Run(worker, 2, "7|Lizenz|Request/DoNothing|x|Get", True))
        ' Neither message type marker, or too few parts: the error's stack trace comes back as hex.
        Assert.StartsWith("Err:", Run(worker, 1, "7|Lizenz|Get|x"))
        Assert.StartsWith("Err:", Run(worker, 1, "7|689207087Get|x"))
    End Sub

    <Fact>
    Public Sub CommandsAnswerAsTheWorkerSays()
        Dim config As FileInfo = NewConfig()
        Dim worker As Worker = Example.Program.StartWorker(config)

        Assert.Equal("689205506", Run(worker, 4, "insert into t values (1)"))

        Dim update As String = Run(worker, 5, "9.0.0")
        Assert.StartsWith("3004:", update)
        ' The answer is 3004: followed by Base64, so Substring(5) skips exactly those five
        ' characters before decoding the UTF-8 client XML, whose Version is the data sent.
        Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><Client Version=""9.0.0"" Name=""Workstation-1"" />", Encoding.UTF8.GetString(Convert.FromBase64String(update.Substring(5))))

        ' Command 101 splits its data at | into file name, folder and content and writes the file;
        ' with a single part it answers Err: instead.
        Assert.Equal("689205506", Run(worker, 101, "hello.txt|" & config.DirectoryName & "|content"))
        Assert.Equal("content", File.ReadAllText(Path.Combine(config.DirectoryName, "hello.txt")))
        Assert.StartsWith("Err:", Run(worker, 101, "only-a-name"))

        Assert.Equal("3544:ping, My Name: WcfServices", Run(worker, 32, "ping"))
        ' Command 200 Base64-decodes its data and answers the part before the @, here first.
        Assert.Equal("first", Run(worker, 200, Convert.ToBase64String(Encoding.UTF8.GetBytes("first@second"))))
        Assert.Equal("3305:data", Run(worker, 305, "data"))
        Assert.Equal("data", Run(worker, 310, "data"))

        Dim proxy As String = New ProxySettings With {.ProxyUrl = "http://proxy.local:8080/"}.Serialize()
        ' The exact error text from the XPath evaluation is pinned; data that is not a serialised
        ' ProxySettings also answers with Err:.
        Assert.Equal("Err:Expression must evaluate to a node-set.", Run(worker, 400, proxy))
        Assert.StartsWith("Err:", Run(worker, 400, "no proxy"))
    End Sub

    <Fact>
    Public Sub AServerErrorReachesTheCaller()
        Dim worker As Worker = Example.Program.StartWorker(NewConfig())
        ' Setting Failure on the registered client's responder makes its server calls fail, and
        ' both commands pass the message on as Err: plus the text.
        ServiceLocator.Resolve(Of LizenzService.Contracts.IWCFClient)("689209083", Nothing).Responder.Failure = "disk full"
        Assert.Equal("Err:disk full", Run(worker, 4, "insert into t values (1)"))
        Assert.Equal("Err:disk full", Run(worker, 5, "9.0.0"))
    End Sub

    <Fact>
    Public Sub VerifyWarnsWhenNothingVerifiedTheApplication()
        Dim folder As String = Path.GetDirectoryName(GetType(Worker).Assembly.Location)
        ' The marker lies in a PGFotos folder next to the Worker assembly and holds a version
        ' text.
        Dim marker As String = String.Concat(folder, "\PGFotos\lastUpdateIsOkey.txt")
        Directory.CreateDirectory(Path.Combine(folder, "PGFotos"))
        File.WriteAllText(marker, "8.0.1")
        Try
            ' Clearing first means only messages from this start are checked.
            Log.Clear()
            Example.Program.StartWorker(NewConfig(), verify:=True)
            Assert.True(Logged("Could not verify the Application!"))
            Assert.False(Logged("Verify is done."))
        Finally
            ' Deleted in Finally so a failed assertion does not leave the marker behind for other
            ' tests.
            File.Delete(marker)
        End Try
    End Sub

    <Fact>
    Public Sub EmptyDataAndAnUninitialisedWorker()
        Dim config As FileInfo = NewConfig()
        Dim worker As Worker = Example.Program.StartWorker(config)
        Log.Clear()
        ' Empty data for command 4 gives an empty answer and logs 689207277 rather than raising.
        Assert.Equal(String.Empty, Run(worker, 4, String.Empty))
        Assert.True(Logged("689207277"))
        Assert.Equal(String.Empty, Run(worker, 1, String.Empty, True))
        Assert.True(Logged("No data for RemoteRequest received!"))

        ' Passing False yields a worker that is not initialised; Substring(4) drops the Err:
        ' prefix before StringFromHex decodes the rest.
        Dim fresh As Worker = Example.Program.StartWorker(config, False)
        Dim answer As String = Run(fresh, 32, "ping")
        Assert.StartsWith("Err:", answer)
        Assert.Contains("DoWork", New ClientServiceHost.Core().StringFromHex(answer.Substring(4)))
        Assert.True(Logged("WcfServices is not initialized!"))
    End Sub

End Class
