''' <summary>
''' Status of a putaway.
''' </summary>
Public Enum ePutawayStatus
    Issued = 1
    Cancelled = 2
    Actioned = 3
End Enum
