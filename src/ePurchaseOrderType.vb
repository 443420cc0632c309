''' <summary>
''' PURCHASE_ORDER_TYPE values.
''' </summary>
Public Enum ePurchaseOrderType
    SundryOrder = 1
    Indent = 2
    StockTransfer = 10
    Consignment = 4
End Enum
