''' <summary>
''' Physical status of a sales order.
''' </summary>
Public Enum eSalesOrdPhysicalStatus
    Forecast = 0
    Entered = 1
    Confirmed = 2
    OnOrder = 3
    OrderSent = 4
    PickJobGenerated = 5
    PartPicked = 6
    Picked = 7
    Despatched = 8
    Dispatched = 9
    Dispatched_PartialReturnToStock = 10
    Dispatched_ReturnedToStock = 11
    OutDespatch = 12
    ShortDespatch = 13
    OverDespatch = 14
    InTransit = 15
    Delivered = 16
    Invoiced = 17
    Statemented = 18
    Cancelled = 19
End Enum
