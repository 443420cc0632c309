''' <summary>
''' Stock movement a distribution is made for: WMS_StockDistribution.DocumentType, the
''' STOCK_DISTRIBUTION_DOC_TYPE parameter's NumField1. Numbered as DBStructure stores and compares
''' them: a sales order's rows are 1 and 2 (SalesOrderTransfer 2), a purchase order receipt's 3, 4
''' and 10 (PurchaseOrderReceived 3, PurchaseOrderTransfer 4, PurchaseOrderInvoiced 10, the type
''' an invoice's rows carry); 1 and 7 are also read by CancelJournal. The others take unused numbers.
''' </summary>
Public Enum eStockDistributionType
    SalesOrderTransfer = 2
    PurchaseOrderReceived = 3
    PurchaseOrderTransfer = 4
    StockRevaluation = 5
    SalesInvoice = 6
    PurchaseCredit = 8
    PurchaseReval = 9
    PurchaseOrderInvoiced = 10
    OtherIssue = 11
    OtherReceipt = 12
    SalesReturn = 13
    StockTaking = 14
    StockMovement = 15
    Reversal = 23
    StockRollback = 24
End Enum
