''' <summary>
''' Kind of routing operation line: the NumField1 of its ROUTING_OPERATION_TYPE row, as clsRoutingOperation reads
''' it (1 a product, 2 a standard comment, 3 the line's own text).
''' </summary>
Public Enum eRoutingOperationType
    Product = 1
    StandardComment = 2
    FreeComment = 3
End Enum
