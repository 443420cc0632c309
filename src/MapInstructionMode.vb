''' <summary>
''' Mapping instruction modes 0 to 7 are explicit. Replace and its two character modes follow
''' implicitly as 8, 9 and 10.
''' </summary>
Public Enum MapInstructionMode
    DestinationTable = 0
    DestinationField = 1
    Command = 2
    SourceTable = 3
    SourceField = 4
    ConstantValue = 5
    MapFormatCode = 6
    Complete = 7
    Replace
    ReplaceOldCharacter
    ReplaceNewCharacter
End Enum
