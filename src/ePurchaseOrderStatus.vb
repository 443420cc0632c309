''' <summary>
''' PURCHASE_ORDER_STATUS values.
''' </summary>
Public Enum ePurchaseOrderStatus
    Entered = 1
    Created = 6
    Authorised = 4
    Receipted = 2
    Cancelled = 3
    Forecast = 5
End Enum
