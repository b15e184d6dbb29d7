Imports System.Xml

Public Class AddOn
    Implements Contracts.IAddOn
    Private mElement As XmlElement = Nothing

    Public Sub New(ByVal Element As XmlElement)
        mElement = Element
    End Sub

    Public ReadOnly Property ProductIdent As String Implements Contracts.IAddOn.ProductIdent
        Get
            ' Read afresh from the wrapped element on every access through Activator.GetNodeValue,
            ' so nothing is cached in this object.
            Return Activator.GetNodeValue(mElement, "product_ident").Value
        End Get
    End Property
End Class
