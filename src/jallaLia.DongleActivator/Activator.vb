Imports System.Runtime.InteropServices
Imports jallaLia.Contracts

Public Class Activator
    Implements IActivationProvider

#Region " Members "

    Private Crypt As ICrypt = Nothing
    Private Product As IProduct = Nothing
    Private Installation As IInstallation = Nothing

    Private _ActivationHash$ = String.Empty

    Private _hcDist%
    Private _maxTestDays%
    Private _maxUsers%
    Private _licDays%
    ''' <summary>
    ''' Read from the fifth Params item; TryDays turns it into the four-character tail of
    ''' ProductCode and ActivationHash.
    ''' </summary>
    Private _challenge%

    Private _Patch$
    Private _depoLibrary%
    Private _depoCompany%

    Private _ProductID As IActivationProvider.ProductId
    Private _ClientID As IActivationProvider.ClientId
    Private ActivationHandler As IActivator.ActivationHandler = Nothing
    Private ModulesCheck As IActivator.CheckModules = Nothing

#End Region

#Region " Constructor "
    Sub New(ByVal Crypt As ICrypt, ByVal Product As IProduct, ByVal Installation As IInstallation, ByVal ProductID As IActivationProvider.ProductId, ByVal ClientID As IActivationProvider.ClientId, ByVal ActivationHandler As IActivator.ActivationHandler, ByVal CheckModules As IActivator.CheckModules, ByVal Params$)
        Try
            Me.Crypt = Crypt
            Me.Product = Product
            Me.Installation = Installation
            _ProductID = ProductID
            _ClientID = ClientID
            Me.ActivationHandler = ActivationHandler
            Me.ModulesCheck = CheckModules

            ' Params holds up to eight items separated by "%%"; if items are missing from the end,
            ' their fields stay at 0 or Nothing, and items past the eighth are ignored.
            Dim itms() = Split(Params, "%%")
            ' The first four items go through Dlg; the fifth is converted directly, so a
            ' non-numeric challenge throws.
            If itms.Length > 0 Then _hcDist = Dlg(itms(0))
            If itms.Length > 1 Then _maxTestDays = Dlg(itms(1))
            If itms.Length > 2 Then _maxUsers = Dlg(itms(2))
            If itms.Length > 3 Then _licDays = Dlg(itms(3))
            If itms.Length > 4 Then _challenge = CInt(itms(4))
            If itms.Length > 5 Then _Patch = itms(5)

            If itms.Length > 6 Then
                ' The seventh and eighth items are used only when IsNumeric accepts them, so bad
                ' text there is skipped without an exception.
                If IsNumeric(itms(6)) Then
                    _depoLibrary = CInt(itms(6))
                End If
            End If
            ' UBound(itms) >= 7 is the same test as itms.Length > 7.
            If UBound(itms) >= 7 Then
                If IsNumeric(itms(7)) Then
                    _depoCompany = CInt(itms(7))
                End If
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Prepends "1" before converting, so leading zeros survive as digits: "05" gives 105 and "5"
    ''' gives 15, and an empty item gives 1.
    ''' </summary>
    Private Function Dlg(ByVal C$) As Integer
        Return CInt("1" & C)
    End Function

#End Region

#Region " Functions "

#Region " Eval, Code "
    Public ReadOnly Property ActivationHash As String Implements IActivationProvider.ActivationHash
        Get
            ' Hashes the product ID joined with TryDays, reduces that hash to an integer with
            ' GetIntHash, and formats the integer as uppercase hexadecimal with VB's Hex.
            Return Hex(Crypt.GetIntHash(Crypt.GetHash(_ProductID(Crypt, Product) & TryDays())))
        End Get
    End Property

    Public ReadOnly Property ActivationType As IActivator.EActivationType Implements IActivationProvider.ActivationType
        Get
            Return IActivator.EActivationType.atDongle
        End Get
    End Property

    Public Function CheckEval(ByVal Activation As IActivation, Optional ByVal ModulMask As Integer = 0) As String Implements IActivationProvider.CheckEval
        Try
            ' A true module check yields the encrypted text of -1 and a false one that of 0; the
            ' integers reach EncryptString through implicit conversion.
            If ModulesCheck(ModulMask, Activation.ModulesValue) Then
                Return Crypt.EncryptString(-1)
            Else
                Return Crypt.EncryptString(0)
            End If
        Catch
            Throw
        End Try
    End Function

    Private Function PadLeft(ByVal S$, ByVal Digits%, ByVal PadChar$) As String
        Do While S.Length < Digits : S = PadChar & S : Loop
        Return S
    End Function
    Private Function GroupValue() As String
        ' Asks the installation for its group hash with the dongle key type.
        Return Installation.GroupHash(Crypt, IValidationKey.EKeyType.ktDongle)
    End Function

    Private Function TryDays() As String
        ' NumToAlpha text of the challenge in base 36, left-padded with "9" to at least four
        ' characters, so "AB" becomes "99AB"; longer text is kept whole.
        Dim Ch$ = Crypt.NumToAlpha(_challenge, 36)
        Do While Ch.Length < 4 : Ch = "9" & Ch : Loop
        Return Ch
    End Function

    Public ReadOnly Property ProductCode As String Implements IActivationProvider.ProductCode
        Get
            ' Recomputed on every read from the product ID, client ID, dongle group hash and
            ' TryDays, joined without separators.
            Return _ProductID(Crypt, Product) & _ClientID(Crypt, Installation) & GroupValue() & TryDays()
        End Get
    End Property

    Public ReadOnly Property Version As String Implements IActivationProvider.Version
        Get
            With New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
                ' Two-digit major and minor numbers and a five-digit build, e.g. version 1.2.345
                ' gives DirectoryPath\AssemblyName.01.02.00345.
                Return .DirectoryPath & "\" & .AssemblyName & "." & .Version.Major.ToString("00") & "." &
                    .Version.Minor.ToString("00") & "." & .Version.Build.ToString("00000")
            End With
        End Get
    End Property
#End Region

#Region " Generate "
    Public Function ActivationCode(ByVal InfoType As jallaLia.Contracts.IActivator.EInfoType, ByVal Info As Object, ByVal Modules% _
                                   , ByVal IsDemo As Boolean, ByVal Deactivated As Boolean) As String Implements jallaLia.Contracts.IActivationProvider.ActivationCode
        ' Passes the fixed dongle activation type and a freshly computed ProductCode to the
        ' injected handler; unlike the client provider, it stores nothing.
        Return ActivationHandler(Product, Installation, Crypt, ActivationType, InfoType, Info, Modules, IsDemo, Deactivated, ProductCode)
    End Function
#End Region

#End Region

End Class
