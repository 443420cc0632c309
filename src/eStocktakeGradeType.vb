''' <summary>
''' Which graded stock a count covers.
''' </summary>
Public Enum eStocktakeGradeType
    AllGrades = 1
    GradedOnly = 2
    UnGradedOnly = 3
    SpecifiedGrade = 4
End Enum
