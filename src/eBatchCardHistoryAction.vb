''' <summary>
''' Batch card history actions numbered 1 to 7.
''' </summary>
Public Enum eBatchCardHistoryAction
    Created = 1
    Updated = 2
    Completed = 3
    Cancelled = 4
    PartialCompletion = 5
    CostUpdate = 6
    ReverseCompletion = 7
End Enum
