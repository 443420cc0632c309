Public Enum eCustOrdPhysicalStatus
    Entered = 1
    Confirmed
    PickJobGenerated
    PartPicked
    Picked
    Despatched
    Delivered
    Cancelled
    InTransit
    ''' <summary>
    ''' Brackets escape the identifier; its value is 10 by position.
    ''' </summary>
    [Exception]
    Merged
End Enum
