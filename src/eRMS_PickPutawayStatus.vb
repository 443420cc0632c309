''' <summary>
''' Status of a records-management pick or putaway.
''' </summary>
Public Enum eRMS_PickPutawayStatus
    Open = 1
    Complete = 2
    Cancelled = 3
    Processing = 4
End Enum
