''' <summary>
''' Represents the different types of frequencies that can be set
''' </summary>
Public Enum eFrequencyType
    ''' <summary>
    ''' Second is 0, so a default value reads as Second; Year is 6.
    ''' </summary>
    Second = 0
    Minute
    Hour
    Day
    Week
    Month
    Year
End Enum
