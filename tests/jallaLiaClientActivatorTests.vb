Imports jallaLia.Activator
Imports jallaLia.Contracts
Imports Xunit

Public Class jallaLiaClientActivatorTests

    ''' <summary>
    ''' Instance fields, so xUnit builds a fresh Product, Installation and Crypt for each fact; the
    ''' key Example must be the one the provider hashes with, or the expected values below would
    ''' differ.
    ''' </summary>
    Private ReadOnly Product As New Product(jallaLiaActivatorTests.Sample("product9.xml"))
    Private ReadOnly Installation As New Installation(IActivator.EVersion.V9, jallaLiaActivatorTests.Sample("installation.xml"))
    Private ReadOnly Crypt As New ActivationCrypt("Example")

    <Fact>
    Public Sub ProductCodeIsTheAgreedCodeForDemoElseIdsAndHashes()
        ' The demo parameter makes ProductCode the installation's own code PC-0815; any other
        ' value concatenates product ID, install ID, the ktNone group hash and the keys hash.
        Assert.Equal("PC-0815", Example.Program.NewProvider("client", Product, Installation, "Demo").ProductCode)
        Dim provider As IActivationProvider = Example.Program.NewProvider("client", Product, Installation, "full")
        Assert.Equal(Product.ProductID(Crypt) & Installation.InstallID(Crypt) & Installation.GroupHash(Crypt, IValidationKey.EKeyType.ktNone) & Installation.KeysHash(Crypt), provider.ProductCode)
        Assert.Equal(IActivator.EActivationType.atHardware, provider.ActivationType)
    End Sub

    <Fact>
    Public Sub ActivationCodeComesFromTheHandler()
        Dim provider As IActivationProvider = Example.Program.NewProvider("client", Product, Installation, "demo")
        ' The handler joins with | the product and install idents, the crypt class, the activation
        ' and info types, info, modules, the demo and deactivated flags, and the product code.
        Assert.Equal("P-100|INST-2|ActivationCrypt|atHardware|itCount|30|5|True|False|PC-0815", provider.ActivationCode(IActivator.EInfoType.itCount, 30, 5, True, False))
    End Sub

    <Fact>
    Public Sub ActivationHashIsTheHexTextOfProductIdAndKeysHash()
        Dim hash As String = Example.Program.NewProvider("client", Product, Installation, "").ActivationHash
        Assert.NotEmpty(hash)
        Assert.Equal(Crypt.String2Hex(Product.ProductID(Crypt) & Installation.KeysHash(Crypt)), hash)
    End Sub

    <Fact>
    Public Sub CheckEvalAndVersion()
        Dim provider As IActivationProvider = Example.Program.NewProvider("client", Product, Installation, "")
        Dim activation As IActivation = Installation.Activations(0)
        ' For this activation CheckEval answers -1 for 1 and 0 for 2, and without a second
        ' argument it answers as for 1.
        Assert.Equal("-1", provider.CheckEval(activation, 1))
        Assert.Equal("0", provider.CheckEval(activation, 2))
        Assert.Equal("-1", provider.CheckEval(activation))
        Assert.Contains("jallaLiaClientActivator", provider.Version)
    End Sub

End Class
