''' <summary>
''' Status of a purchase request line.
''' </summary>
Public Enum ePurchaseRequestLineStatus
    Entered = 1
    Approved = 2
    Sourced = 3
    Completed = 4
    Cancelled = 5
End Enum
