''' <summary>
''' Scheduling content options with gaps in their values: 0, 1, 4 to 7, and 10.
''' </summary>
Public Enum eBatchSchedulingContents
    Undefined = 0
    MasterBatchLevel = 1
    MoveUplannedBatchCards = 4
    MoveExistingPlans = 5
    MoveWholeBatchCards = 6
    MoveAllRelatedBatchCards = 7
    ConfirmRealSchedule = 10
End Enum
