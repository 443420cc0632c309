''' <summary>
''' Operational consignment states. Negative values mark Pending, Exception and Cancelled, and
''' Entered is 0. Values appear out of order in the source (Runsheet 20 and WebDraft 30 come before
''' InTransitFull 14), so go by number, not position. Values 28 and 29 have no member.
''' </summary>
Public Enum eConsignOperStatus
    Pending = -3
    Exception = -2
    Cancelled = -1
    Entered = 0
    Scheduled = 1
    Confirmed = 2
    Manifested = 3
    Arrived = 4
    Delivered = 5
    POD = 6
    NoPOD = 7
    AccountingOnly = 8
    StuckUp = 9
    OnHold = 10
    ContainersRequired = 11
    ContainersSupplied = 12
    ContainerReturnRequired = 13
    Runsheet = 20
    WebDraft = 30
    InTransitFull = 14
    InTransitPartial = 15
    Invoiced = 16
    DocCreated = 17
    Picked = 18
    Despatched = 19
    InTransit = 21
    Created = 22
    Required = 23
    Completed = 24
    NoneSet = 25
    InCustomerStore = 26
    NonDeliv = 27
End Enum
