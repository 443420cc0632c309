''' <summary>
''' Fatigue schemes: STD is 1 and BFM is 2.
''' </summary>
Public Enum eFatigueScheme
    STD = 1
    BFM
End Enum
