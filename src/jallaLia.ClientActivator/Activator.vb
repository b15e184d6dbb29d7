Option Strict On
Option Explicit On
Option Infer On

Imports System


Public Class Activator
    Implements jallaLia.Contracts.IActivationProvider

#Region "Private fields"

    ''' <summary>
    ''' One logger per Activator type; the hashes that make up the product code are written at Debug
    ''' level.
    ''' </summary>
    Private zLog As log4net.ILog = log4net.LogManager.GetLogger(GetType(Activator))

    Private zCrypt As jallaLia.Contracts.ICrypt = Nothing
    Private zProduct As jallaLia.Contracts.IProduct = Nothing
    Private zInstallation As jallaLia.Contracts.IInstallation = Nothing

    Private zParams As String = String.Empty
    ''' <summary>
    ''' Set by each ActivationCode call, so it holds the info type of the most recent call.
    ''' </summary>
    Private zInfoTyp As jallaLia.Contracts.IActivator.EInfoType
    ''' <summary>
    ''' True only when Params equals "demo" ignoring case; it switches ProductCode to the
    ''' installation's stored code.
    ''' </summary>
    Private zDemo As Boolean = False

    Private zProductID As jallaLia.Contracts.IActivationProvider.ProductId
    Private zClientID As jallaLia.Contracts.IActivationProvider.ClientId

    Private zActivationHandler As jallaLia.Contracts.IActivator.ActivationHandler = Nothing
    Private zCheckModules As jallaLia.Contracts.IActivator.CheckModules = Nothing

#End Region

#Region "New"

    Public Sub New(ByVal Crypt As jallaLia.Contracts.ICrypt,
                   ByVal Product As jallaLia.Contracts.IProduct,
                   ByVal Installation As jallaLia.Contracts.IInstallation,
                   ByVal ProductID As jallaLia.Contracts.IActivationProvider.ProductId,
                   ByVal ClientID As jallaLia.Contracts.IActivationProvider.ClientId,
                   ByVal ActivationHandler As jallaLia.Contracts.IActivator.ActivationHandler,
                   ByVal CheckModules As jallaLia.Contracts.IActivator.CheckModules,
                   ByVal Params As String
                  )

        Try
            zCrypt = Crypt
            zProduct = Product
            zInstallation = Installation

            zProductID = ProductID
            zClientID = ClientID

            zActivationHandler = ActivationHandler
            zCheckModules = CheckModules

            zParams = Params
            ' Params must not be Nothing, because calling ToLower on it would throw.
            zDemo = (Params.ToLower = "demo")
        Catch
            Throw
        End Try

    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Prepends Prefix until Value reaches Length, e.g. "7" with Length 3 gives "007"; a value that
    ''' is already long enough comes back unchanged, and a prefix of more than one character can
    ''' overshoot Length.
    ''' </summary>
    Private Function zFormatToLen(ByVal Value As String,
                                  ByVal Length As Integer,
                                  Optional ByVal Prefix As String = "0"
                                 ) As String

        Do While Value.Length < Length
            Value = Prefix + Value

        Loop

        Return (Value)

    End Function

    Private Function zGroupHash() As String

        Dim uGroupBinaryHash As String

        ' Passes ktNone as the key type, while the dongle provider passes ktDongle.
        uGroupBinaryHash = zInstallation.GroupHash(zCrypt, jallaLia.Contracts.IValidationKey.EKeyType.ktNone)
        zLog.Debug("Installation.GroupHash = " + uGroupBinaryHash)

        Return (uGroupBinaryHash)

    End Function

    Private Function zKeysSHA1Hash() As String

        Dim uKeysHash As String

        uKeysHash = zInstallation.KeysHash(zCrypt)
        zLog.Debug("Installation.KeysHash = " + uKeysHash)

        Return (uKeysHash)

    End Function

#End Region

#Region "IActivator"

    Public ReadOnly Property ProductCode As String Implements jallaLia.Contracts.IActivationProvider.ProductCode
        Get
            Dim uProductCode As String

            Try
                'Wenn der Code nur angezeigt wird, um ihn weitergeben zu können, dann vereinbarten Code nehmen.
                'Es soll nicht jedesmal eine neue Installation erkannt werden. z.B. bei Neuinstallationen.
                If (zDemo) Then
                    uProductCode = zInstallation.ProductCode
                Else
                    ' Recomputed on each read from four parts joined in this order with no
                    ' separator; each delegate and hash is evaluated again on every read.
                    uProductCode = zProductID(zCrypt, zProduct) + zClientID(zCrypt, zInstallation) + zGroupHash() + zKeysSHA1Hash()
                End If

            Catch
                Throw

            End Try

            Return (uProductCode)

        End Get
    End Property

    Public Function ActivationCode(ByVal InfoType As jallaLia.Contracts.IActivator.EInfoType,
                                   ByVal Info As Object,
                                   ByVal Modules As Integer,
                                   ByVal IsDemo As Boolean,
                                   ByVal Deactivated As Boolean
                                  ) As String Implements jallaLia.Contracts.IActivationProvider.ActivationCode
        Try
            ' Records the info type, then hands every input to the injected handler, together with
            ' this provider's hardware activation type and a freshly computed ProductCode.
            zInfoTyp = InfoType

            Return (zActivationHandler(zProduct, zInstallation, zCrypt, ActivationType, zInfoTyp, Info, Modules, IsDemo, Deactivated, ProductCode))

        Catch
            Throw

        End Try

    End Function

#End Region

#Region "IActivationProvider"

    Public ReadOnly Property ActivationHash As String Implements jallaLia.Contracts.IActivationProvider.ActivationHash
        Get
            Dim uActivatorHash As String

            ' Unlike ProductCode, uses only the product ID and the keys hash, with no client ID or
            ' group hash, and hex-encodes the joined text through String2Hex.
            uActivatorHash = zCrypt.String2Hex(zProductID(zCrypt, zProduct) + zKeysSHA1Hash())

            Return (uActivatorHash)

        End Get
    End Property

    Public ReadOnly Property ActivationType As jallaLia.Contracts.IActivator.EActivationType Implements jallaLia.Contracts.IActivationProvider.ActivationType
        Get
            ' Fixed for this provider; ActivationCode passes it on to the handler.
            Return (Contracts.IActivator.EActivationType.atHardware)

        End Get
    End Property

    Public Function CheckEval(ByVal Activation As jallaLia.Contracts.IActivation,
                              Optional ByVal ModulMask As Integer = 0
                             ) As String Implements jallaLia.Contracts.IActivationProvider.CheckEval

        Try
            ' The injected CheckModules delegate compares the requested mask with the activation's
            ' modules; the result leaves as the encrypted text "-1" for true or "0" for false.
            If (zCheckModules(ModulMask, Activation.ModulesValue)) Then
                Return (zCrypt.EncryptString(CStr(-1)))
            Else
                Return (zCrypt.EncryptString(CStr(0)))
            End If

        Catch
            Throw

        End Try

    End Function

    Public ReadOnly Property Version As String Implements jallaLia.Contracts.IActivationProvider.Version
        Get
            ' AssemblyInfo describes the assembly that contains this class, not the calling
            ' application.
            Dim uAssemblyInfo As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
            Dim uVersion As String

            ' Same shape as the dongle provider's Version (directory, assembly name, and the
            ' major, minor and build numbers), but its separators and number formats come from
            ' ResourceDecoder.GetString.
            uVersion = uAssemblyInfo.DirectoryPath + ResourceDecoder.GetString(1065893831) + uAssemblyInfo.AssemblyName + ResourceDecoder.GetString(1065893823) + uAssemblyInfo.Version.Major.ToString(ResourceDecoder.GetString(1065893809)) + ResourceDecoder.GetString(1065893802) + uAssemblyInfo.Version.Minor.ToString(ResourceDecoder.GetString(1065893809)) + ResourceDecoder.GetString(1065893802) + uAssemblyInfo.Version.Build.ToString(ResourceDecoder.GetString(1065893794))

            uAssemblyInfo = Nothing

            Return (uVersion)
        End Get
    End Property

#End Region

End Class
