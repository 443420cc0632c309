''' <summary>
''' Groupings for asset value summaries, numbered 1 to 5.
''' </summary>
Public Enum eAssetValueSummaryType
    Category = 1
    Product = 2
    Department = 3
    Location = 4
    GLLocation = 5
End Enum
