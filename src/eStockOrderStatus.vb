''' <summary>
''' STOCK_ORDER_STATUS codes (NumField1) met while a stock order is receipted through the server
''' queue: Created is the entered state (StockOrderStatus.Entered); ReceiptedInternally marks an
''' order whose receipt is already saved.
''' </summary>
Public Enum eStockOrderStatus
    Created = 1
    ReceiptedInternally = 9
End Enum
