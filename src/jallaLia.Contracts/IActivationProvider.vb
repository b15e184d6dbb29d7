''' <summary>
''' Contract for the code source of one activation type: it reports its type, version, product code
''' and hash, builds an activation code from the activation fields, and evaluates an activation
''' through CheckEval.
''' </summary>
Public Interface IActivationProvider
    ''' <summary>
    ''' Like IInstallation.InstallID and IProduct.ProductID, these delegates take the ICrypt
    ''' alongside the object they identify.
    ''' </summary>
    Delegate Function ClientId(ByVal Crypt As ICrypt, ByVal Installation As IInstallation) As String
    Delegate Function ProductId(ByVal Crypt As ICrypt, ByVal Product As IProduct) As String
    ReadOnly Property ActivationType As IActivator.EActivationType
    ReadOnly Property Version As String
    ReadOnly Property ProductCode As String
    ReadOnly Property ActivationHash As String
    Function ActivationCode(ByVal InfoType As IActivator.EInfoType, ByVal Info As Object, ByVal Modules As Integer, ByVal IsDemo As Boolean, ByVal Deactivated As Boolean) As String
    Function CheckEval(ByVal Activation As IActivation, Optional ByVal ModulMask As Integer = 0) As String
End Interface
