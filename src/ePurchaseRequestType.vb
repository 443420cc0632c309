''' <summary>
''' Kind of purchase request.
''' </summary>
Public Enum ePurchaseRequestType
    StockRequest = 1
    SundryRequest = 2
End Enum
