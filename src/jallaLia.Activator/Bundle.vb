Imports System.Xml

Public Class Bundle
    Implements Contracts.IBundle
    ''' <summary>
    ''' Built in the constructor by Activator.Convert from the 'addons' child node; AddOns hands out
    ''' this same list instance, not a copy.
    ''' </summary>
    Private mAddOns As IList(Of Contracts.IAddOn)
    Private mElement As XmlElement = Nothing

    Public Sub New(ByVal Element As XmlElement)
        mElement = Element
        mAddOns = New List(Of Contracts.IAddOn)
        ' SelectSingleNode returns Nothing when the element has no 'addons' child, and that
        ' Nothing is passed on to Convert as is.
        Activator.Convert(Of AddOn, Contracts.IAddOn)(mElement.SelectSingleNode("addons"), mAddOns)
    End Sub

    ''' <summary>
    ''' The properties look their node up again through Activator.GetNodeValue on every access
    ''' instead of caching the text.
    ''' </summary>
    Public ReadOnly Property Description As String Implements Contracts.IBundle.Description
        Get
            Return Activator.GetNodeValue(mElement, "description").Value
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Contracts.IBundle.Name
        Get
            Return Activator.GetNodeValue(mElement, "name").Value
        End Get
    End Property

    Public ReadOnly Property Price As Double Implements Contracts.IBundle.Price
        Get
            Dim ret As Double = 0
            ' TryParse uses the current culture and leaves ret at 0 when the text does not parse,
            ' so a malformed price reads as 0.
            Double.TryParse(Activator.GetNodeValue(mElement, "price").Value, ret)
            Return ret
        End Get
    End Property

    Public ReadOnly Property Unit As String Implements Contracts.IBundle.Unit
        Get
            Return Activator.GetNodeValue(mElement, "unit").Value
        End Get
    End Property

    Public ReadOnly Property Value As Integer Implements Contracts.IBundle.Value
        Get
            Dim ret As Integer = 0
            ' As with Price, text that is not a whole number, e.g. '2.5', fails to parse and reads
            ' as 0.
            Integer.TryParse(Activator.GetNodeValue(mElement, "value").Value, ret)
            Return ret
        End Get
    End Property

    Public ReadOnly Property AddOns As IList(Of Contracts.IAddOn) Implements Contracts.IBundle.AddOns
        Get
            Return mAddOns
        End Get
    End Property
End Class
