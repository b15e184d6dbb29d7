''' <summary>
''' A product module with name, index, integer value, types and price; Clone returns an XmlElement
''' rather than an IModule.
''' </summary>
Public Interface IModule
    ReadOnly Property Name As String
    ReadOnly Property Index As Integer
    ReadOnly Property Value As Integer
    ReadOnly Property Types As Integer
    ReadOnly Property Price As Double
    Function Clone() As System.Xml.XmlElement
End Interface
