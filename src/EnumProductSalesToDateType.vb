''' <summary>
''' Sales-to-date period. Implicit values make MonthToDate 0 and YearToDate 1.
''' </summary>
Public Enum EnumProductSalesToDateType
    MonthToDate
    YearToDate
End Enum
