''' <summary>
''' PURCHASE_ORDER_STATUS values.
''' </summary>
Public Enum ePurchaseOrderStatus
    Entered = 1
    Created = 2
    Authorised = 3
    Receipted = 4
    Cancelled = 5
    Forecast = 6
End Enum
