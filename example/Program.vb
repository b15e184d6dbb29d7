Imports System.IO
Imports ClientService.Contracts
Imports log4net
Imports jallaLia.Activator
Imports jallaLia.Contracts

' The example host: one subcommand a job, each prints what the job returned.
Public Module Program

    ''' <summary>
    ''' Exit codes are 2 for usage or an unknown job, 1 when a job throws, and 0 otherwise.
    ''' BasicConfigurator sends log4net output to the console.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        log4net.Config.BasicConfigurator.Configure()
        If args.Length = 0 Then
            Console.WriteLine("usage: Example <job> <args>  (see README.md)")
            Return 2
        End If
        Try
            ' Lower-casing makes job names case-insensitive.
            Select Case args(0).ToLower
                Case "config" : RunConfig(args)
                Case "proxy" : RunProxy(args)
                Case "settings" : RunSettings(args)
                Case "commands" : RunCommands(args)
                Case "worker" : RunWorker(args)
                Case "product" : RunProduct(args)
                Case "installation" : RunInstallation(args)
                Case "codec" : RunCodec(args)
                Case "crypt" : RunCrypt(args)
                Case "activation" : RunActivation(args)
                Case "activate" : RunActivate(args)
                Case "wmi", "wmi-namespaces", "wmi-classes" : RunWmi(args)
                Case "store" : RunStore(args)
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
        ' The lambda prints each exception the reader hands to its handler.
        Dim reader As New ConfigReader.Reader(New FileInfo(args(1)), Sub(ex) Console.WriteLine("handler: " & ex.Message))
        If args.Length > 4 Then
            ' The type name gets a "System." prefix, and ignoreCase is set, so "int32" resolves to
            ' System.Int32. throwOnError makes an unknown name throw.
            Dim t As Type = Type.GetType("System." & args(4), True, True)
            ' The generic GetValue(Of T) is picked by reflection because T is known only at run
            ' time. IConfigReader declares one generic GetValue, so First finds it.
            Dim getValue = GetType(ConfigReader.Contracts.IConfigReader).GetMethods.First(Function(m) m.Name = "GetValue" AndAlso m.IsGenericMethod).MakeGenericMethod(t)
            ' The default is a new instance for value types (0 for Int32, False for Boolean) and
            ' Nothing for reference types.
            Dim fallback As Object = If(t.IsValueType, System.Activator.CreateInstance(t), Nothing)
            Dim value As Object = getValue.Invoke(reader, New Object() {args(2), args(3), fallback})
            Console.WriteLine(args(3) & " = " & CStr(value) & " (" & t.Name & ")")
        Else
            ' Without a type argument, the string overload runs with "(default)" as its default
            ' argument.
            Console.WriteLine(args(3) & " = " & reader.GetValue(args(2), args(3), "(default)"))
        End If
    End Sub

    ' The host's factory: what the parts resolve, registered by type.
    Function NewFactory() As ObjectFactory.Factory
        ' Resolving ILog must pass a Type as the first argument, since the lambda casts a(0) to
        ' Type.
        Dim factory As New ObjectFactory.Factory
        factory.Register(Of ILog)(Function(a) LogManager.GetLogger(CType(a(0), Type)))
        Return factory
    End Function

    ' commands <licenceconfig>
    Sub RunCommands(ByVal args As String())
        ' ConnectionSettings keeps only the reader; the security object passed here is not stored.
        Dim settings As New ClientService.Worker.WcfServices.ConnectionSettings(New ConfigReader.Reader(New FileInfo(args(1))), New Security.SecurityStandIn())
        For Each entry In settings.CommandList()
            Console.WriteLine(entry.Key & " = " & entry.Value)
        Next
        Console.WriteLine(settings.StringCommandList())
    End Sub

    ' The host's part for the WCF services worker: registrations, settings, options and the
    ' lifecycle calls. The host's own client worker reads client.xml beside the licence config.
    Function StartWorker(ByVal licenceConfig As FileInfo, Optional ByVal runAfterInit As Boolean = True, Optional ByVal verify As Boolean = False) As ClientService.Worker.WcfServices.Worker
        ' Registrations come first, then RunBeforeInit, Initialize and, if asked, RunAfterInit, so
        ' the worker finds its dependencies in the factory at each step.
        Dim factory As ObjectFactory.Factory = NewFactory()
        factory.Register(Of Security.Contracts.ISecurity)(Function(a) New Security.SecurityStandIn())
        ' Resolving IConfigReader must pass the config FileInfo as the first argument.
        factory.Register(Of ConfigReader.Contracts.IConfigReader)(Function(a) New ConfigReader.Reader(CType(a(0), FileInfo)))
        factory.Register(Of ICore)(Function(a) New ClientServiceHost.Core())
        ' The client worker reads client.xml from the same folder as the licence config.
        factory.Register(Of IServiceWorker)(Function(a) New ClientServiceHost.ClientWorker(New FileInfo(Path.Combine(licenceConfig.DirectoryName, "client.xml"))))
        Dim worker As New ClientService.Worker.WcfServices.Worker
        Dim log As ILog = LogManager.GetLogger("Host")
        Console.WriteLine("RunBeforeInit: " & worker.RunBeforeInit(factory, licenceConfig, log, New ClientService.Core.Options(True) With {.Verify = verify}))
        worker.Initialize("WcfServices", 1, factory, licenceConfig, New ClientService.Core.Settings(factory, New ConfigReader.Reader(licenceConfig)))
        If runAfterInit Then Console.WriteLine("RunAfterInit: " & worker.RunAfterInit())
        ' Reports whether that key is in the factory once the lifecycle calls have run.
        Console.WriteLine("client registered: " & factory.ContainsKey("689209083"))
        Return worker
    End Function

    ' worker <licenceconfig> <commandId> <data> [request] [verify]
    Sub RunWorker(ByVal args As String())
        ' Verify is on when any argument from the fifth one onward is "verify", so it may take the
        ' place of "request".
        Dim worker = StartWorker(New FileInfo(args(1)), verify:=args.Skip(4).Contains("verify"))
        Dim data As String = args(3)
        ' DoWork takes Data ByRef, so the printed answer is what the worker wrote back into data.
        ' The command ID goes through CInt, and isRequest is set only by a literal "request".
        worker.DoWork(New Message(CInt(args(2)), args.Length > 4 AndAlso args(4) = "request"), data)
        Console.WriteLine("answer: " & data)
    End Sub

    ' proxy <url> [user] [password]
    Sub RunProxy(ByVal args As String())
        ' Credentials are switched on whenever a user is given, even without a password.
        Dim ps As New ProxySettings With {.ProxyUrl = args(1), .UseProxyCredantials = args.Length > 2}
        If args.Length > 2 Then ps.UserName = args(2)
        If args.Length > 3 Then ps.PassWord = args(3)
        Dim text As String = ps.Serialize()
        Console.WriteLine("serialized: " & text)
        ' The settings are serialized, read back, and the read-back fields printed, so the round
        ' trip can be compared with the input.
        Dim back As ProxySettings = ProxySettings.Deserialize(text)
        Console.WriteLine("host: " & back.HostName & ", port: " & back.Port & ", credentials: " & back.UseProxyCredantials & ", user: " & back.UserName & ", password: " & back.PassWord)
    End Sub

    ' settings <configfile> [newport]
    Sub RunSettings(ByVal args As String())
        Dim settings As New ClientService.Core.Settings(NewFactory(), New ConfigReader.Reader(New FileInfo(args(1))))
        Console.WriteLine("ServiceName: " & settings.ServiceName)
        Console.WriteLine("ServicePort: " & settings.ServicePort)
        If args.Length > 2 Then
            ' CInt throws on non-numeric text, which Main reports.
            settings.ServicePort = CInt(args(2))
            Console.WriteLine("ServicePort after set: " & settings.ServicePort)
        End If
    End Sub

    ''' <summary>
    ''' Returns the root element; XmlDocument.Load throws on a missing file or malformed XML.
    ''' </summary>
    Function LoadXml(ByVal file As String) As Xml.XmlElement
        Dim doc As New Xml.XmlDocument
        doc.Load(file)
        Return doc.DocumentElement
    End Function

    ' product <product.xml>
    Sub RunProduct(ByVal args As String())
        Dim product As New Product(LoadXml(args(1)))
        Console.WriteLine("product " & product.Ident & " " & product.Name & " " & product.Version & " (main version " & product.MainVersion() & "), icon " & product.IconIndex & ", picture " & product.Picture & ", price " & product.Price & " " & product.Unit & ", " & product.Description)
        Console.WriteLine("modules value " & product.ModulesValue)
        For Each m As IModule In product.Modules
            Console.WriteLine("  module " & m.Name & " index " & m.Index & " value " & m.Value & " types " & m.Types & " price " & m.Price)
        Next
        For Each t As IActivationType In product.ActivationTypes
            Console.WriteLine("  activation type " & t.Name & " = " & t.Value.ToString())
        Next
        For Each k As IValidationKey In product.ValidationKeys
            Console.WriteLine("  validation key " & k.Name & " type " & k.KeyType.ToString() & " for hash " & k.ForHash)
        Next
        For Each c As IInstallation In product.Clients
            Console.WriteLine("  installation " & c.Ident & " of " & c.ProductIdent & ", version " & c.Version.ToString() & ", " & c.Activations.Count & " activation(s)")
        Next
        For Each b As IBundle In product.Bundles
            Console.WriteLine("  bundle " & b.Name & " " & b.Price & " per " & b.Unit & ", value " & b.Value & ", " & b.Description & ", add-ons " & String.Join(",", b.AddOns.Select(Function(a) a.ProductIdent)))
        Next
        Console.WriteLine("  update " & product.Update.UpdateIdent & " price " & product.Update.Price & " discount " & product.Update.Discount)
    End Sub

    ' installation <installation.xml>
    Sub RunInstallation(ByVal args As String())
        ' The installation is always read as version 9 here, unlike RunActivate, which takes the
        ' version from the product.
        Dim installation As New Installation(IActivator.EVersion.V9, LoadXml(args(1)))
        Dim crypt As New ActivationCrypt("Example")
        Console.WriteLine("installation " & installation.Ident & " of " & installation.ProductIdent & ", product code " & installation.ProductCode)
        Console.WriteLine("InstallID " & installation.InstallID(crypt) & ", GroupHash " & installation.GroupHash(crypt, IValidationKey.EKeyType.ktHardware) & ", KeysHash " & installation.KeysHash(crypt))
        For Each a As IActivation In installation.Activations
            Console.WriteLine("  activation " & a.GUID & " " & a.ActivationType.ToString() & " " & a.InfoType.ToString() & " " & CStr(a.Info) & ", demo " & a.IsDemo & ", modules " & a.ModulesValue)
        Next
        installation.RemoveActivation(installation.Activations(0))
        ' Data is printed after each step, so the effect of each activation change on the
        ' serialized installation can be followed.
        Console.WriteLine("after RemoveActivation: " & installation.Data)
        installation.AddActivation(installation.Activations(0))
        Console.WriteLine("after AddActivation: " & installation.Data)
        installation.RemoveAllActivations()
        Console.WriteLine("after RemoveAllActivations: " & installation.Data)
    End Sub

    ' codec v8|v9 <key> <product.xml> [uncoded|hex|utf8]
    Sub RunCodec(ByVal args As String())
        ' Only the exact text "v8" selects CodecV8; any other value gives CodecV9. args(2) is the
        ' codec key.
        Dim codec As ICodec = If(args(1) = "v8", CType(New CodecV8(args(2)), ICodec), New CodecV9(args(2)))
        Dim product As New Product(LoadXml(args(3)))
        ' The format name is prefixed with "tf" and parsed case-insensitively, so "hex" gives
        ' tfHex. Without the argument, tfHex is used.
        Dim format As IActivator.ETransferFormat = If(args.Length > 4, [Enum].Parse(GetType(IActivator.ETransferFormat), "tf" & args(4), True), IActivator.ETransferFormat.tfHex)
        Dim encoded As String = codec.Encode(IActivator.EObjectType.otProduct, product.XmlProduct, format)
        Console.WriteLine("encoded: " & encoded)
        Dim objectType As IActivator.EObjectType
        Dim decoded As Xml.XmlElement = codec.Decode(encoded, format, objectType)
        Console.WriteLine("decoded " & objectType.ToString() & ": " & decoded.OuterXml)
        ' Prints True when the decoded XML text is identical to the product XML that was encoded.
        Console.WriteLine("same XML: " & (decoded.OuterXml = product.XmlProduct.OuterXml))
        Console.WriteLine("ToHexBuffer: " & product.ToHexBuffer(codec))
    End Sub

    ' crypt hash|hex|unhex|alpha|num|inthash|crc|crccheck|guid|key [value] [base]
    Sub RunCrypt(ByVal args As String())
        Dim crypt As New ActivationCrypt("Example")
        ' The value falls back to empty when it is missing; alpha and num also need the base in
        ' args(3).
        Dim value As String = If(args.Length > 2, args(2), String.Empty)
        Select Case args(1)
            ' GetHash returns the raw digest characters, so they are hex-encoded to be printable.
            Case "hash" : Console.WriteLine(crypt.String2Hex(crypt.GetHash(value)))
            Case "hex" : Console.WriteLine(crypt.String2Hex(value))
            Case "unhex" : Console.WriteLine(crypt.Hex2String(value))
            ' Example: "alpha 61 16" prints "3D", and "num 3D 16" prints 61.
            Case "alpha" : Console.WriteLine(crypt.NumToAlpha(CLng(value), CInt(args(3))))
            Case "num" : Console.WriteLine(crypt.AlphaToNum(value, CInt(args(3))))
            Case "inthash" : Console.WriteLine(crypt.GetIntHash(value))
            Case "crc" : Console.WriteLine(crypt.CRC32(value.ToCharArray()))
            ' Prints -1 when the last four characters hold the CRC of the characters before them,
            ' and 0 otherwise.
            Case "crccheck" : Console.WriteLine(crypt.CRC32(value.ToCharArray(), True))
            Case "guid" : Console.WriteLine(crypt.NewGuid())
            ' The brackets make any padding spaces in the returned key visible. Any other
            ' subcommand prints nothing.
            Case "key" : Console.WriteLine("[" & crypt.ActivationKey(value) & "]")
        End Select
    End Sub

    ' activation <product.xml> <modulesmask>
    Sub RunActivation(ByVal args As String())
        Dim product As New Product(LoadXml(args(1)))
        ' This needs at least one client with at least one activation in the product file.
        Dim activation As IActivation = product.Clients(0).Activations(0)
        Console.WriteLine("read: " & activation.Serialize())
        Console.WriteLine("ModulesValue: " & activation.ModulesValue)
        activation.SetModulesValue(product, CInt(args(2)))
        Console.WriteLine("after SetModulesValue(" & args(2) & "): ModulesValue " & activation.ModulesValue & ", modules " & String.Join(",", activation.Modules.Select(Function(m) m.Name)))
        Console.WriteLine("serialized: " & activation.Serialize())
    End Sub

    ' The activator host's part: the product, the installation, the library's crypt and the four
    ' delegates. The host's code generator is not in this repository, so the handler returns the
    ' values it is handed, joined as text.
    Function NewProvider(ByVal kind As String, ByVal product As IProduct, ByVal installation As IInstallation, ByVal params As String) As IActivationProvider
        Dim crypt As New ActivationCrypt("Example")
        ' The two ID delegates just forward to the product and the installation, with the crypt
        ' passed in.
        Dim productId As IActivationProvider.ProductId = Function(c, p) p.ProductID(c)
        Dim clientId As IActivationProvider.ClientId = Function(c, i) i.InstallID(c)
        ' The handler joins every value it receives with "|", so the output shows exactly what the
        ' activator handed over.
        Dim handler As IActivator.ActivationHandler = Function(p, i, c, type, infoType, info, modules, isDemo, deactivated, productCode) String.Join("|", p.Ident, i.Ident, c.GetType().Name, type, infoType, info, modules, isDemo, deactivated, productCode)
        ' True when every bit of mask is set in modules: mask 5 with modules 7 gives 5 And 7 = 5,
        ' so True; with modules 4, 4 And 5 = 4, so False.
        Dim checkModules As IActivator.CheckModules = Function(mask, modules) (modules And mask) = mask
        ' Only the exact text "dongle" picks the dongle activator; any other kind gets the client
        ' activator.
        If kind = "dongle" Then Return New jallaLia.DongleActivator.Activator(crypt, product, installation, productId, clientId, handler, checkModules, params)
        Return New jallaLia.ClientActivator.Activator(crypt, product, installation, productId, clientId, handler, checkModules, params)
    End Function

    ''' <summary>
    ''' The value is a Func, so it is evaluated inside the Try; one failing provider member prints
    ''' its exception and the following Show calls still run.
    ''' </summary>
    Sub Show(ByVal label As String, ByVal value As Func(Of String))
        Try
            Console.WriteLine(label & ": " & value())
        Catch ex As Exception
            Console.WriteLine(label & ": " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ' activate client|dongle <product.xml> <installation.xml> [params] [modulesmask]
    Sub RunActivate(ByVal args As String())
        Dim product As New Product(LoadXml(args(2)))
        ' The installation version comes from the product's main version, cast to EVersion.
        Dim installation As New Installation(CType(product.MainVersion(), IActivator.EVersion), LoadXml(args(3)))
        Dim provider As IActivationProvider = NewProvider(args(1), product, installation, If(args.Length > 4, args(4), String.Empty))
        ' The module mask defaults to 1 when it is not given.
        Dim mask As Integer = If(args.Length > 5, CInt(args(5)), 1)
        Show("ActivationType", Function() provider.ActivationType.ToString())
        Show("ProductCode", Function() provider.ProductCode)
        Show("ActivationHash", Function() provider.ActivationHash)
        Show("ActivationCode", Function() provider.ActivationCode(IActivator.EInfoType.itDate, New Date(2027, 12, 31), 5, False, False))
        ' This reads the installation's first activation, so the installation file needs at least
        ' one.
        Show("CheckEval(" & mask & ")", Function() provider.CheckEval(installation.Activations(0), mask))
        Show("Version", Function() provider.Version)
    End Sub

    ' wmi <repository.xml> <class> <properties> [host] | wmi-namespaces <repository.xml> |
    ' wmi-classes <repository.xml> <namespace>
    Sub RunWmi(ByVal args As String())
        ' Set for this process before any WMIScanner is created or used.
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", args(1))
        Select Case args(0)
            Case "wmi-namespaces"
                Console.WriteLine(String.Join(Environment.NewLine, New ClientService.Worker.KeyScanner.WMIScanner().GetNamespaces()))
            Case "wmi-classes"
                ' GetClasses is called on the type, while GetNamespaces needs an instance.
                Console.WriteLine(String.Join(Environment.NewLine, ClientService.Worker.KeyScanner.WMIScanner.GetClasses(args(2))))
            Case Else
                ' With a host argument, the scanner gets that host with an empty user and
                ' password.
                Dim scanner = If(args.Length > 4, New ClientService.Worker.KeyScanner.WMIScanner(args(4), String.Empty, String.Empty), New ClientService.Worker.KeyScanner.WMIScanner())
                AddHandler scanner.OnProperty, Sub(doc, className, name, value) Console.WriteLine(className & "." & name & " = " & CStr(value))
                ' Each property the scan reports reaches the OnProperty handler above and is
                ' printed as class.name = value.
                scanner.Scan(New Xml.XmlDocument, args(2), args(3))
        End Select
    End Sub

    ' store <key=value>...: each entry is stored under its dotted key, as ident and as partition.
    Sub RunStore(ByVal args As String())
        Dim store As New MemoryStore
        For Each entry As String In args.Skip(1)
            ' The key runs up to the first "=" and the value is everything after it: "a.b=x=y"
            ' stores "x=y" under "a.b". An entry with no "=" makes Substring throw.
            Dim key As String = entry.Split("="c)(0)
            ' The dotted key is used as both the ident and the partition.
            store.Store(entry.Substring(key.Length + 1), key, key)
        Next
        Dim tree As EntityStore.Contracts.EsNode = store.LoadAll()
        PrintNode(tree, String.Empty)
        For Each root As String In {String.Empty, "root"}
            ' Each node from ToList is cast to EsEntity; any other node type throws
            ' InvalidCastException.
            Console.WriteLine("ToList(""" & root & """): " & String.Join(", ", tree.ToList(root).Select(Function(n) n.Partition & ":" & n.SubPartition & "=" & CStr(CType(n, EntityStore.Contracts.EsEntity).value))))
        Next
    End Sub

    ''' <summary>
    ''' Entities print as leaf lines. Any other node prints its name with a slash and its partition,
    ''' then recurses with two more spaces of indent.
    ''' </summary>
    Sub PrintNode(ByVal node As EntityStore.Contracts.EsNode, ByVal indent As String)
        For Each child In node.Nodes
            If TypeOf child Is EntityStore.Contracts.EsEntity Then
                Console.WriteLine(indent & child.SubPartition & " = " & CStr(CType(child, EntityStore.Contracts.EsEntity).value))
            Else
                Console.WriteLine(indent & child.SubPartition & "/  (" & child.Partition & ")")
                PrintNode(child, indent & "  ")
            End If
        Next
    End Sub

End Module
