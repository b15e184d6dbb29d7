''' <summary>
''' Read-only bundle data: name, unit, price, integer value, description and its list of IAddOn
''' entries.
''' </summary>
Public Interface IBundle
    ReadOnly Property Name As String
    ReadOnly Property Unit As String
    ReadOnly Property Price As Double
    ReadOnly Property Value As Integer
    ReadOnly Property Description As String
    ReadOnly Property AddOns As System.Collections.Generic.IList(Of IAddOn)
End Interface
