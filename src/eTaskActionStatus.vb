''' <summary>
''' Status of a task action.
''' </summary>
Public Enum eTaskActionStatus
    Undefined = 0
End Enum
