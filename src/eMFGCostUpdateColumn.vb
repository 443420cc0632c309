''' <summary>
''' Column a manufacturing cost update writes.
''' </summary>
Public Enum eMFGCostUpdateColumn
    Undefined = 0
End Enum
