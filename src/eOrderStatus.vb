''' <summary>
''' A customer order's physical status as its Param row's NumField1 holds it (the
''' CUSTOMER_ORDER_PHYSICAL_STATUS codes of eCustOrdPhysicalStatus): the states in which an
''' order is still open.
''' </summary>
Public Enum eOrderStatus
    New_Order = 1
    ReadyToProcess = 2
    Processing = 3
    ReadyToDespatch = 5
    UnderReview = 10
End Enum
