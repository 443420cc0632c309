''' <summary>
''' Physical status of a customer order, numbered as eCustOrdPhysicalStatus (Deleted 12 as in ICS_Enums.enumCustomerOrderPhysicalStatus).
''' </summary>
Public Enum eCustomerOrderPhysicalStatus
    Created = 1
    Picking = 3
    PartPickComplete = 4
    PickComplete = 5
    Despatched = 6
    Dispatched = 6
    Delivered = 7
    Cancelled = 8
    Deleted = 12
End Enum
