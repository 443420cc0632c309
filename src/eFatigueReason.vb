''' <summary>
''' Fatigue reasons. Unknown is 0, then OverMaxWorkHours at 1 through NotConsecutive at 6.
''' </summary>
Public Enum eFatigueReason
    Unknown = 0
    OverMaxWorkHours
    FirstRestTooLate
    LessThanMinRest
    NotEnoughRestBlocks
    OverMaxLongHours
    NotConsecutive
End Enum
