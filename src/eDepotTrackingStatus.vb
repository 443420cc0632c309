''' <summary>
''' Where a consignment line stands in depot tracking.
''' </summary>
Public Enum eDepotTrackingStatus
    OffsitePending = 1
    ArrivalBayPending = 2
    Completed = 3
    Cancelled = 4
End Enum
