Imports jallaLia.Activator
Imports jallaLia.Contracts
Imports Xunit

Public Class jallaLiaDongleActivatorTests

    Private ReadOnly Product As New Product(jallaLiaActivatorTests.Sample("product9.xml"))
    Private ReadOnly Installation As New Installation(IActivator.EVersion.V9, jallaLiaActivatorTests.Sample("installation.xml"))
    Private ReadOnly Crypt As New ActivationCrypt("Example")

    <Fact>
    Public Sub ProductCodeEndsWithTheChallengesTryDays()
        ' The params are separated by %%; the product code is the IDs followed by a four-digit
        ' suffix these params set: 9925 here, 9100 for a fifth value of 1296, and 9990 when none
        ' are given.
        Dim provider As IActivationProvider = Example.Program.NewProvider("dongle", Product, Installation, "5%%30%%10%%365%%77%%patch%%x%%4")
        Dim ids As String = Product.ProductID(Crypt) & Installation.InstallID(Crypt) & Installation.GroupHash(Crypt, IValidationKey.EKeyType.ktDongle)
        Assert.Equal(ids & "9925", provider.ProductCode)
        ' ActivationHash is the hex form of the integer hash of the hashed product ID joined to
        ' that suffix.
        Assert.Equal(Hex(Crypt.GetIntHash(Crypt.GetHash(Product.ProductID(Crypt) & "9925"))), provider.ActivationHash)
        Assert.Equal(IActivator.EActivationType.atDongle, provider.ActivationType)
        Assert.Equal(ids & "9100", Example.Program.NewProvider("dongle", Product, Installation, "5%%30%%10%%365%%1296").ProductCode)
        Assert.Equal(ids & "9990", Example.Program.NewProvider("dongle", Product, Installation, "").ProductCode)
    End Sub

    <Fact>
    Public Sub NonNumericParamsRaiseExceptTheDepots()
        ' A non-numeric first or fifth value raises InvalidCastException, while text from the
        ' sixth value on is accepted.
        Assert.Throws(Of InvalidCastException)(Function() Example.Program.NewProvider("dongle", Product, Installation, "x%%30"))
        Assert.Throws(Of InvalidCastException)(Function() Example.Program.NewProvider("dongle", Product, Installation, "1%%2%%3%%4%%x"))
        Assert.NotNull(Example.Program.NewProvider("dongle", Product, Installation, "1%%2%%3%%4%%5%%p%%x%%y"))
    End Sub

    <Fact>
    Public Sub ActivationCodeCheckEvalAndVersion()
        Dim provider As IActivationProvider = Example.Program.NewProvider("dongle", Product, Installation, "5%%30%%10%%365%%77")
        ' The date info is written with Date.ToString, so the expected text follows the current
        ' culture; the code ends with the dongle product code.
        Assert.Equal("P-100|INST-2|ActivationCrypt|atDongle|itDate|" & New Date(2027, 1, 2).ToString() & "|1|False|True|" & provider.ProductCode, provider.ActivationCode(IActivator.EInfoType.itDate, New Date(2027, 1, 2), 1, False, True))
        Assert.Equal("-1", provider.CheckEval(Installation.Activations(0), 1))
        Assert.Equal("0", provider.CheckEval(Installation.Activations(0), 4))
        ' Version ends in the class name and three dot-separated numbers of two, two and five
        ' digits.
        Assert.Matches("jallaLiaDongleActivator\.\d\d\.\d\d\.\d{5}$", provider.Version)
    End Sub

End Class
