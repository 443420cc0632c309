''' <summary>
''' Which date prices a sales order.
''' </summary>
Public Enum eSalesPriceField
    OrderDate = 1
End Enum
