''' <summary>
''' CUSTOMER_ORDER_PHYSICAL_STATUS codes (NumField1) of an order's stock allocation: a fully
''' allocated order is eCustOrdPhysicalStatus.Allocated.
''' </summary>
Public Enum CustomerOrderPhyStatus
    FullyAllocated = 16
    PartAllocated = 24
End Enum
