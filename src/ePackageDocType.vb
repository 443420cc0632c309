''' <summary>
''' Document a package number belongs to.
''' </summary>
Public Enum ePackageDocType
    SalesOrder = 1
    PurchaseOrder = 2
    StockReceipt = 3
    CustomerOrder = 4
    BatchCard = 5
    MFGJob = 6
End Enum
