''' <summary>
''' Physical status of a sales order (the NumField1 of its SALES_ORDER_PHYSICAL_STATUS row), numbered as
''' DBStructure's code reads them: 1 and 2 before picking, 1 to 4 open, 6 despatched, 6, 7 and 10 gone, 9 forecast.
''' </summary>
Public Enum eSalesOrdPhysicalStatus
    Entered = 1
    Confirmed = 2
    PickJobGenerated = 3
    PartPicked = 4
    Picked = 5
    Despatched = 6
    Delivered = 7
    Cancelled = 8
    Forecast = 9
    InTransit = 10
    OnOrder = 11
    OrderSent = 12
    Dispatched = 13
    Dispatched_PartialReturnToStock = 14
    Dispatched_ReturnedToStock = 15
    OutDespatch = 16
    ShortDespatch = 17
    OverDespatch = 18
    Invoiced = 19
    Statemented = 20
    Action = 21
    Complete = 22
End Enum
