''' <summary>
''' Kind of routing operation line.
''' </summary>
Public Enum eRoutingOperationType
    FreeComment = 1
End Enum
