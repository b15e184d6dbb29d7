''' <summary>
''' Update terms for a product: the update identifier plus its price and discount.
''' </summary>
Public Interface IUpdate
    ReadOnly Property UpdateIdent As String
    ReadOnly Property Price As Double
    ReadOnly Property Discount As Double
End Interface
