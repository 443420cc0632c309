''' <summary>
''' GL period states: FUTURE is 0 (the default), OPEN 1 and CLOSED 2.
''' </summary>
Public Enum eGL_Period_Status
    FUTURE = 0
    OPEN = 1
    CLOSED = 2
End Enum
