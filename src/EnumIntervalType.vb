''' <summary>
''' Interval units Day to Year, numbered 1 to 4, with no member at 0.
''' </summary>
Public Enum EnumIntervalType
    Day = 1
    Week = 2
    Month = 3
    Year = 4
End Enum
