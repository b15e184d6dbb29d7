Imports System.Xml
Imports jallaLia.Contracts

Public Class Update
    Implements Contracts.IUpdate

    ''' <summary>
    ''' This is Nothing when built with the parameterless constructor or from a missing node, and
    ''' every property then returns 0 or String.Empty.
    ''' </summary>
    Private _Update As XmlElement = Nothing

    ''' <summary>
    ''' creates new instance.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' creates new instance from xml node
    ''' </summary>
    ''' <param name="Element">xml node containing a "update" node</param>
    Public Sub New(ByVal Element As System.Xml.XmlElement)
        _Update = Element
    End Sub

    ''' <summary>
    ''' gets the product update discount value
    ''' </summary>
    Public ReadOnly Property Discount As Double Implements IUpdate.Discount
        Get
            If _Update Is Nothing Then
                Return 0.00
            Else
                Dim fDiscount As Double = 0.00

                ' The discount is parsed with the current culture. TryParse writes 0 on failure,
                ' so a non-numeric discount reads as 0.
                Double.TryParse(Activator.GetAttribute(_Update, AttributeNameDiscount).Value, fDiscount)
                Return fDiscount
            End If
        End Get
    End Property

    ''' <summary>
    ''' gets the product update price value
    ''' </summary>
    Public ReadOnly Property Price As Double Implements IUpdate.Price
        Get
            If _Update Is Nothing Then
                Return 0.00
            Else
                Dim fPrice As Double = 0.00

                ' The same rule as Discount applies: current culture, and 0 when unparsable.
                Double.TryParse(Activator.GetAttribute(_Update, AttributeNamePrice).Value, fPrice)

                Return fPrice
            End If
        End Get
    End Property

    ''' <summary>
    ''' gets the product update ident value
    ''' </summary>
    Public ReadOnly Property UpdateIdent As String Implements IUpdate.UpdateIdent
        Get
            If _Update Is Nothing Then
                Return String.Empty
            Else
                Return Activator.GetAttribute(_Update, UpdateIdentAttribute).Value
            End If
        End Get
    End Property
End Class
