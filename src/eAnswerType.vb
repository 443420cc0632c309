''' <summary>
''' Answer kinds, explicitly numbered 1 to 6. A value of 0 matches no member.
''' </summary>
Public Enum eAnswerType
    Text = 1
    YesNo = 2
    Numeric = 3
    Range = 4
    SingleMultipleChoice = 5
    ManyMultipleChoice = 6
End Enum
