''' <summary>
''' Pairs an EActivationType value with a name string.
''' </summary>
Public Interface IActivationType
    ReadOnly Property Value As IActivator.EActivationType
    ReadOnly Property Name As String
End Interface
