Imports System.Xml

Public Class ActivationType
    Implements Contracts.IActivationType

    Private _ActivationType As XmlElement = Nothing

    Public Sub New(ByVal Element As XmlElement)
        _ActivationType = Element
    End Sub

    ''' <summary>
    ''' The attribute holds the numeric enum value.
    ''' </summary>
    Public ReadOnly Property Value As Contracts.IActivator.EActivationType Implements Contracts.IActivationType.Value
        Get
            ' Read on every access; a missing attribute comes back empty from
            ' Activator.GetAttribute, and CInt of an empty string throws InvalidCastException.
            Return CInt(Activator.GetAttribute(_ActivationType, AttributeNameValue).Value)
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Contracts.IActivationType.Name
        Get
            ' Gives an empty string when the element has no name attribute.
            Return Activator.GetAttribute(_ActivationType, AttributeNameName).Value
        End Get
    End Property
End Class
