''' <summary>
''' Where a record currently is.
''' </summary>
Public Enum eRMS_RecordCurStatus
    Receipted = 1
    PutAway = 2
    InStorage = 3
    Picking = 4
    Picked = 5
    SignedOut = 6
    Transfer = 7
    Movement = 8
End Enum
