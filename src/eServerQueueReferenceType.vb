''' <summary>
''' Document a server queue entry refers to.
''' </summary>
Public Enum eServerQueueReferenceType
    CustomerOrder = 1
    CustomerOrderBulkPick = 2
    StockOrder = 3
    PurchaseOrder = 4
    Consignment = 5
    LabelVerification = 6
    ReallocateReservations = 7
End Enum
