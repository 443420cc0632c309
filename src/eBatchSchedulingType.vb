''' <summary>
''' Batch scheduling strategies. Undefined, at 0, is the default, and the others run 1 to 3.
''' </summary>
Public Enum eBatchSchedulingType
    Undefined = 0
    PlanOverManyDaysLeaveCurrent = 1
    ForceIntoSingleShift = 2
    MoveAnyExistingForward = 3
End Enum
