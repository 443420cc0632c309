''' <summary>
''' Kind of procedure line.
''' </summary>
Public Enum eProcedureLineType
    Product = 1
    STDComment = 2
    FreeComment = 3
End Enum
