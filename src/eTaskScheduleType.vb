''' <summary>
''' How a task is scheduled.
''' </summary>
Public Enum eTaskScheduleType
    Undefined = 0
    RunManuallyOnRequest = 1
    IntervalSeconds = 2
    IntervalDailyRange = 3
    ''' <summary>
    ''' From 4 on, each even value is a day rule and the next odd value is its Interval range form,
    ''' for example DayOfMonth 6 and IntervalDOMRange 7.
    ''' </summary>
    DayOfWeek = 4
    IntervalDOWRange = 5
    DayOfMonth = 6
    IntervalDOMRange = 7
    NamedDayOfMonth = 8
    IntervalNamedDOMRange = 9
    LastDayOfMonth = 10
    IntervalLastDOMRange = 11
    LastNamedDayOfMonth = 12
    IntervalLastNamedDOMRange = 13
End Enum
