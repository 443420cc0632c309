''' <summary>
''' Depreciation methods, implicitly numbered from Straight_Line at 1 to Manual at 5.
''' </summary>
Public Enum eDepreciationMethod
    Straight_Line = 1
    DoubleDeclining
    Declining
    SumOfYears
    Manual
End Enum
