''' <summary>
''' A parameter's status as its FlagField1 holds it.
''' </summary>
Public Enum enumParameterStatus
    psACTIVE = 1
End Enum
