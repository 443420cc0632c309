''' <summary>
''' Status of a records transfer.
''' </summary>
Public Enum eRMS_TransferStatus
    PickTransfer = 1
    PickMovement = 2
    Receipted = 3
    Completed = 4
    Cancelled = 5
    PutawayTransfer = 6
End Enum
