''' <summary>
''' What a monthly schedule does on a day the month lacks.
''' </summary>
Public Enum eShortMonthDayAction
    Undefined = 0
    Skip = 1
    LastDay = 2
    SecondLastDay = 3
    FirstDayOfNextMonth = 4
    NoShortMonthAdjust = 5
End Enum
