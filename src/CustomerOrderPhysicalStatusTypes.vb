''' <summary>
''' The NumField1 of a CUSTOMER_ORDER_PHYSICAL_STATUS row (of an order or a bulk pick slip),
''' numbered as eCustOrdPhysicalStatus where the stage is the same.
''' </summary>
Public Enum CustomerOrderPhysicalStatusTypes
    OrderReceived = 1
    CarrierConfirmed = 2
    PickConfirmed = 5
    DespatchConfirmed = 6
    CustomerOrderClosed = 7
    PickComplete = 20
    BulkPickAssignedComplete = 21
End Enum
