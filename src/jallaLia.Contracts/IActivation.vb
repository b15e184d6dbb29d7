''' <summary>
''' Describes one activation record: its type and info, demo and deactivated flags, codes, licence
''' number and enabled modules, with Serialize turning it into a string.
''' </summary>
Public Interface IActivation
    Property GUID As String
    Property ActivationType As IActivator.EActivationType
    Property InfoType As IActivator.EInfoType
    Property Info As Object
    Property IsDemo As Boolean
    Property Deactivated As Boolean
    Property ProductCode As String
    Property ActivationCode As String
    Property LicenceNumber As String
    Property Params As String
    ReadOnly Property Modules As Collections.Generic.IList(Of IModule)
    ReadOnly Property ModulesValue As Integer
    ''' <summary>
    ''' Modules and ModulesValue are read-only properties, so this method is the interface's way to
    ''' set the modules value, and it takes the IProduct as well.
    ''' </summary>
    Sub SetModulesValue(Product As IProduct, ModulesValue As Integer)
    Function Serialize() As String
End Interface
