''' <summary>What a lookup box (AdvancedTextBox) shows of the record it holds.</summary>
Public Enum DisplayMode
    Undefined = 0
    ID = 1
    CodeOnly = 2
    DescriptionOnly = 3
    CodeAndDescription = 4
End Enum
