''' <summary>
''' A stock order's receipt status as its Param row's NumField1 holds it (the
''' STOCK_ORDER_STATUS codes of StockOrderStatus).
''' </summary>
Public Enum eReceiptStatus
    New_Stock_Order = 1
    Complete = 2
    Processing = 4
End Enum
