''' <summary>
''' Assigns the codes 1 to 27, without gaps, to order states: the first eleven by position after
''' Entered, the rest explicitly. Zero, the default of an unset variable, matches no member.
''' </summary>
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
    Deleted = 12
    OpenPickTickets = 13
    Awaiting_Picking = 14
    Unallocated = 15
    Allocated = 16
    Complete = 17
    DespatchNoteCreated = 18
    FundingConfirmed = 19
    BulkPickComplete = 20
    BulkPickAssignedComplete = 21
    OnHold = 22
    FailedCourierPickup = 23
    PartAllocated = 24
    Composing = 25
    Checking = 26
    ReadyForDespatch = 27
End Enum
