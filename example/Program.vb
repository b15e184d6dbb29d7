Imports System.IO
Imports ClientService.Contracts
Imports log4net

' The example host: one subcommand a job, each prints what the job returned.
Public Module Program

    Function Main(ByVal args As String()) As Integer
        log4net.Config.BasicConfigurator.Configure()
        If args.Length = 0 Then
            Console.WriteLine("usage: Example <job> <args>  (see README.md)")
            Return 2
        End If
        Try
            Select Case args(0).ToLower
                Case "config" : RunConfig(args)
                Case "proxy" : RunProxy(args)
                Case "settings" : RunSettings(args)
                Case "commands" : RunCommands(args)
                Case "worker" : RunWorker(args)
                Case Else
                    Console.WriteLine("unknown job: " & args(0))
                    Return 2
            End Select
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.GetType.Name & ": " & ex.Message)
            Return 1
        End Try
    End Function

    ' config <file> <section> <key> [type]
    Sub RunConfig(ByVal args As String())
        Dim reader As New ConfigReader.Reader(New FileInfo(args(1)), Sub(ex) Console.WriteLine("handler: " & ex.Message))
        If args.Length > 4 Then
            Dim t As Type = Type.GetType("System." & args(4), True, True)
            Dim getValue = GetType(ConfigReader.Contracts.IConfigReader).GetMethods.First(Function(m) m.Name = "GetValue" AndAlso m.IsGenericMethod).MakeGenericMethod(t)
            Dim fallback As Object = If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            Dim value As Object = getValue.Invoke(reader, New Object() {args(2), args(3), fallback})
            Console.WriteLine(args(3) & " = " & CStr(value) & " (" & t.Name & ")")
        Else
            Console.WriteLine(args(3) & " = " & reader.GetValue(args(2), args(3), "(default)"))
        End If
    End Sub

    ' The host's factory: what the parts resolve, registered by type.
    Function NewFactory() As ObjectFactory.Factory
        Dim factory As New ObjectFactory.Factory
        factory.Register(Of ILog)(Function(a) LogManager.GetLogger(CType(a(0), Type)))
        Return factory
    End Function

    ' commands <licenceconfig>
    Sub RunCommands(ByVal args As String())
        Dim settings As New ClientService.Worker.WcfServices.ConnectionSettings(New ConfigReader.Reader(New FileInfo(args(1))), New Security.SecurityStandIn())
        For Each entry In settings.CommandList()
            Console.WriteLine(entry.Key & " = " & entry.Value)
        Next
        Console.WriteLine(settings.StringCommandList())
    End Sub

    ' The host's part for the WCF services worker: registrations, settings, options and the
    ' lifecycle calls. The host's own client worker reads client.xml beside the licence config.
    Function StartWorker(ByVal licenceConfig As FileInfo, Optional ByVal runAfterInit As Boolean = True) As ClientService.Worker.WcfServices.Worker
        Dim factory As ObjectFactory.Factory = NewFactory()
        factory.Register(Of Security.Contracts.ISecurity)(Function(a) New Security.SecurityStandIn())
        factory.Register(Of ConfigReader.Contracts.IConfigReader)(Function(a) New ConfigReader.Reader(CType(a(0), FileInfo)))
        factory.Register(Of ICore)(Function(a) New ClientServiceHost.Core())
        factory.Register(Of IServiceWorker)(Function(a) New ClientServiceHost.ClientWorker(New FileInfo(Path.Combine(licenceConfig.DirectoryName, "client.xml"))))
        Dim worker As New ClientService.Worker.WcfServices.Worker
        Dim log As ILog = LogManager.GetLogger("Host")
        Console.WriteLine("RunBeforeInit: " & worker.RunBeforeInit(factory, licenceConfig, log, New ClientService.Core.Options(True)))
        worker.Initialize("WcfServices", 1, factory, licenceConfig, New ClientService.Core.Settings(factory, New ConfigReader.Reader(licenceConfig)))
        If runAfterInit Then Console.WriteLine("RunAfterInit: " & worker.RunAfterInit())
        Console.WriteLine("client registered: " & factory.ContainsKey("689209083"))
        Return worker
    End Function

    ' worker <licenceconfig> <commandId> <data> [request]
    Sub RunWorker(ByVal args As String())
        Dim worker = StartWorker(New FileInfo(args(1)))
        Dim data As String = args(3)
        worker.DoWork(New Message(CInt(args(2)), args.Length > 4 AndAlso args(4) = "request"), data)
        Console.WriteLine("answer: " & data)
    End Sub

    ' proxy <url> [user] [password]
    Sub RunProxy(ByVal args As String())
        Dim ps As New ProxySettings With {.ProxyUrl = args(1), .UseProxyCredantials = args.Length > 2}
        If args.Length > 2 Then ps.UserName = args(2)
        If args.Length > 3 Then ps.PassWord = args(3)
        Dim text As String = ps.Serialize()
        Console.WriteLine("serialized: " & text)
        Dim back As ProxySettings = ProxySettings.Deserialize(text)
        Console.WriteLine("host: " & back.HostName & ", port: " & back.Port & ", credentials: " & back.UseProxyCredantials & ", user: " & back.UserName & ", password: " & back.PassWord)
    End Sub

    ' settings <configfile> [newport]
    Sub RunSettings(ByVal args As String())
        Dim settings As New ClientService.Core.Settings(NewFactory(), New ConfigReader.Reader(New FileInfo(args(1))))
        Console.WriteLine("ServiceName: " & settings.ServiceName)
        Console.WriteLine("ServicePort: " & settings.ServicePort)
        If args.Length > 2 Then
            settings.ServicePort = CInt(args(2))
            Console.WriteLine("ServicePort after set: " & settings.ServicePort)
        End If
    End Sub

End Module
