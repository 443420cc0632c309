''' <summary>
''' Email log status codes numbered 1 to 5, with no member at 0.
''' </summary>
Public Enum EnumEmailLogStatus
    Pending = 1
    InProgress = 2
    Complete = 3
    Fail = 4
    Incomplete = 5
End Enum
