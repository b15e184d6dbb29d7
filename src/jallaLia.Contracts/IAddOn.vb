''' <summary>
''' An add-on reduced to one product identifier string, as listed by IBundle.AddOns.
''' </summary>
Public Interface IAddOn
    ReadOnly Property ProductIdent As String
End Interface
