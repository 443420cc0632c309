''' <summary>
''' Kind of task action.
''' </summary>
Public Enum eTaskActionType
    Undefined = 0
End Enum
