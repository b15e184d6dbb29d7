' Central activation contract: it loads products and installations from hex or XML buffers,
' serializes them back, and creates, updates and splits activation codes. It also exposes string
' and hash helpers and an ICrypt through Crypt, while the code-building methods take an ICrypt as
' an argument. The nested enums give the shared vocabulary of versions, transfer formats, object
' kinds, activation types, info kinds and message levels. System.Xml is imported for the
' unqualified XmlElement used by XmlInstallation.
Imports System.Xml

Public Interface IActivator
    ''' <summary>
    ''' Takes the same arguments as GetActivationCode, plus an IInstallation right after the
    ''' product.
    ''' </summary>
    Delegate Function ActivationHandler(ByVal Product As IProduct, ByVal Installation As IInstallation, ByVal Crypt As ICrypt, ByVal ActivationType As EActivationType, ByVal InfoType As EInfoType, ByVal Info As Object, ByVal Modules As Integer, ByVal IsDemo As Boolean, ByVal Deactivated As Boolean, ByVal ProductCode As String) As String
    Delegate Function CheckModules(ByVal ModuleMask As Integer, ByVal Modules As Integer) As Boolean
    ''' <summary>
    ''' The underlying values equal the version numbers, so CInt(EVersion.V9) is 9.
    ''' </summary>
    Enum EVersion
        V8 = 8
        V9 = 9
    End Enum
    ''' <summary>
    ''' No explicit values are given, so tfUncoded is 0, tfHex is 1 and tfUTF8 is 2.
    ''' </summary>
    Enum ETransferFormat
        tfUncoded
        tfHex
        tfUTF8
    End Enum
    ''' <summary>
    ''' otUnknown takes the default value 0, and each single-object kind is followed by its
    ''' collection kind.
    ''' </summary>
    Enum EObjectType
        otUnknown
        otActivation
        otActivations
        otInstallation
        otInstallations
        otModul
        otModules
        otProduct
        otProducts
        otValidationKey
        otValidationKeys
    End Enum
    ''' <summary>
    ''' The values are distinct powers of two, so OR-ing them keeps each type on its own bit:
    ''' atHardware Or atOnline is 5, and (5 And atOnline) is non-zero.
    ''' </summary>
    Enum EActivationType
        atHardware = 1
        atDongle = 2
        atOnline = 4
        atHashValue = 8
        atDemonstration = 16
    End Enum
    ''' <summary>
    ''' Numbering starts at 1, so an EInfoType of 0 matches no member.
    ''' </summary>
    Enum EInfoType
        itDate = 1
        itTime = 2
        itCount = 3
    End Enum
    ''' <summary>
    ''' Powers of two like EActivationType; IMessageHandler.EMessageType declares the same names
    ''' with the same values.
    ''' </summary>
    Enum EMessageType
        msgProgress = 1
        msgInfo = 2
        msgWarning = 4
        msgError = 8
    End Enum
    Function AssemblyInfo() As String
    ''' <summary>
    ''' Write-only, so a key can be assigned here but not read back, while Crypt is read-only.
    ''' </summary>
    WriteOnly Property CryptKey As String
    ReadOnly Property Crypt As ICrypt
    Function DecodeHexBuffer(ByVal HexBuffer As String) As String
    Function EncodeXmlBuffer(ByVal XmlBuffer As String, ByVal ObjectType As EObjectType, ByVal Version As EVersion) As String
    ''' <summary>
    ''' The overloads accept the product either as a hex string or as an already parsed XmlElement.
    ''' </summary>
    Function LoadProduct(ByVal HexBuffer As String) As IProduct
    Function LoadProduct(ByVal XmlBuffer As System.Xml.XmlElement) As IProduct
    Function LoadInstallation(ByVal HexBuffer As String) As IInstallation
    ''' <summary>
    ''' The overloads serialize either an IInstallation object or its XML text, each for a target
    ''' EVersion.
    ''' </summary>
    Function SerializeInstallation(ByVal Installation As IInstallation, ByVal Version As EVersion) As String
    Function SerializeInstallation(ByVal XmlBuffer As String, ByVal Version As EVersion) As String
    ''' <summary>
    ''' ObjectGUID and ObjectType convert between an EObjectType and a GUID string in opposite
    ''' directions.
    ''' </summary>
    Function ObjectGUID(ByVal ObjectType As EObjectType) As String
    Function ObjectType(ByVal ObjectGUID As String) As EObjectType
    ''' <summary>
    ''' Unlike ActivationHandler, this takes no IInstallation, and the ICrypt comes in as an
    ''' argument.
    ''' </summary>
    Function GetActivationCode(ByVal Product As IProduct, ByVal Crypt As ICrypt, ByVal ActivationType As EActivationType, ByVal InfoType As EInfoType, ByVal Info As Object,
                                ByVal Modules As Integer, ByVal IsDemo As Boolean, ByVal Deactivated As Boolean, ByVal ProductCode As String) As String
    Function UpdateProductCode(ByVal ProductCode As String, ByVal Crypt As ICrypt, ByVal ActivationType As EActivationType, Optional ByVal Params As String = "") As String
    Function CreateActivation(ByVal Product As IProduct, ByVal Installation As IInstallation, ByVal ActivationType As EActivationType, ByVal Modules As Integer, ByVal InfoType As EInfoType,
                               ByVal Info As Object, ByVal IsDemo As Boolean, ByVal Deactivated As Boolean, ByVal LicenceNumber As String, Optional ByVal Params As String = "",
                               Optional ByVal ActivationGUID As String = "") As IActivation
    ''' <summary>
    ''' This overload takes the product and installation as hex buffers instead of objects.
    ''' </summary>
    Function CreateActivation(ByVal ProductHexBuffer As String, ByVal InstallHexBuffer As String, ByVal ActivationType As EActivationType, ByVal Modules As Integer, ByVal InfoType As EInfoType,
                               ByVal Info As Object, ByVal IsDemo As Boolean, ByVal Deactivated As Boolean, ByVal LicenceNumber As String, Optional ByVal Params As String = "",
                               Optional ByVal ActivationGUID As String = "") As IActivation
    ''' <summary>
    ''' Works on hex buffers and an activation GUID, and returns the whole IInstallation rather than
    ''' a single IActivation.
    ''' </summary>
    Function UpdateActivation(ByVal HexProductBuffer As String, ByVal HexInstallBuffer As String, ByVal ActivationType As EActivationType, ByVal Modules As Integer, ByVal InfoType As EInfoType,
                               ByVal Info As Object, ByVal IsDemo As Boolean, ByVal Deactivated As Boolean, ByVal GUID As String) As IInstallation
    ''' <summary>
    ''' The ByRef outputs mirror the activation fields that GetActivationCode takes, plus a
    ''' ReleaseKey, next to a Boolean result.
    ''' </summary>
    Function SplitActivationCode(ByVal ActivationCode As String, ByRef ReleaseKey As String, ByRef ActivationType As EActivationType, ByRef InfoType As EInfoType,
                                  ByRef Info As Object, ByRef Modules As Integer, ByRef IsDemo As Boolean, ByRef Deactivated As Boolean) As Boolean
    ''' <summary>
    ''' As the Default property, it can be read as activator(product) to get the product's hex
    ''' buffer.
    ''' </summary>
    Default ReadOnly Property ProductHexBuffer(ByVal Product As IProduct) As String
    ReadOnly Property InstallHexBuffer(ByVal Installation As IInstallation) As String
    ReadOnly Property XmlInstallation(ByVal Installation As IInstallation) As XmlElement
    Function ProductID(ByVal Product As IProduct) As String
    ''' <summary>
    ''' These helpers have the same names and signatures as ICrypt members; CRC32, EncryptString and
    ''' DecryptString appear on ICrypt but not here.
    ''' </summary>
    Function GetHash(ByVal Value As String) As String
    Function Hex2String(ByVal HexStr As String) As String
    Function String2Hex(ByVal Str As String) As String
    Function ActivationKey(ByVal RegistrationKey As String) As String
    Function NewGuid() As String
    Function AlphaToNum(ByVal AlphaNum As String, ByVal iSystem As Integer) As Long
    Function NumToAlpha(ByVal lNum As Long, ByVal iSystem As Integer) As String
    Function GetIntHash(ByVal StringToHash As String) As Integer
End Interface
