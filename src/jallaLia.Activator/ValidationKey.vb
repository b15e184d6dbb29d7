' Wraps one validation key XML element. Every property reads its attribute on each access through
' Activator.GetAttribute, and Value can also write it back into the element.
Imports System.Xml

Public Class ValidationKey
    Implements Contracts.IValidationKey

    Private _Key As XmlElement = Nothing

    Public Sub New(ByVal Element As System.Xml.XmlElement)
        _Key = Element
    End Sub

    Public ReadOnly Property ForHash As Boolean Implements Contracts.IValidationKey.ForHash
        Get
            ' 0 gives False and any other number gives True; a non-numeric value throws on CInt.
            ' Installation.KeysHash includes the key only when this is True.
            Return CInt(Activator.GetAttribute(_Key, AttributeNameHash).Value) <> 0
        End Get
    End Property

    Public ReadOnly Property KeySource As Integer Implements Contracts.IValidationKey.KeySource
        Get
            Return Activator.GetAttribute(_Key, AttributeNameKeySource).Value
        End Get
    End Property

    Public ReadOnly Property KeyType As Contracts.IValidationKey.EKeyType Implements Contracts.IValidationKey.KeyType
        Get
            ' The attribute string is converted implicitly to the enum's number, so it must hold a
            ' numeric value.
            Return Activator.GetAttribute(_Key, AttributeNameKeyType).Value
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Contracts.IValidationKey.Name
        Get
            Return Activator.GetAttribute(_Key, AttributeNameName).Value
        End Get
    End Property

    Public ReadOnly Property Source As Integer Implements Contracts.IValidationKey.Source
        Get
            Return Activator.GetAttribute(_Key, AttributeNameSource).Value
        End Get
    End Property

    Public Property Value As Object Implements Contracts.IValidationKey.Value
        Get
            Return Activator.GetAttribute(_Key, AttributeNameValue).Value
        End Get
        Set(ByVal value As Object)
            ' Writes straight into the attribute, so the owning installation's Data and its
            ' GroupHash and KeysHash results change with it.
            Activator.GetAttribute(_Key, AttributeNameValue).Value = value
        End Set
    End Property
End Class
