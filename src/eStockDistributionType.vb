''' <summary>
''' Stock movement a distribution is made for.
''' </summary>
Public Enum eStockDistributionType
    PurchaseOrderReceived = 1
    PurchaseOrderInvoiced = 2
    PurchaseOrderTransfer = 3
    SalesOrderTransfer = 4
    StockRevaluation = 5
End Enum
