''' <summary>
''' Which cost a cost update uses; 0 means none chosen.
''' </summary>
Public Enum eMFGCostUpdateGroup
    Theoretical = 1
    Actual = 2
    Average = 3
End Enum
