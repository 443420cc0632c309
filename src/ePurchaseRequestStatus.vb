''' <summary>
''' Status of a purchase request.
''' </summary>
Public Enum ePurchaseRequestStatus
    Entered = 1
    Approved = 2
    Completed = 3
    Cancelled = 4
End Enum
