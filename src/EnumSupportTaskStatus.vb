''' <summary>
''' Support task state. Open is 0, which is also the unset default, and Closed is 1.
''' </summary>
Public Enum EnumSupportTaskStatus
    Open = 0
    Closed = 1
End Enum
