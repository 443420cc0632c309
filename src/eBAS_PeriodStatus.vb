''' <summary>
''' BAS period state: OPEN is 1 and CLOSED is 2, so 0 matches neither.
''' </summary>
Public Enum eBAS_PeriodStatus
    OPEN = 1
    CLOSED = 2
End Enum
