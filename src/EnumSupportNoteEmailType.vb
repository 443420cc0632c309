''' <summary>
''' Support note email reasons, explicitly numbered 1 to 3.
''' </summary>
Public Enum EnumSupportNoteEmailType
    NewEntry = 1
    Overdue = 2
    Closed = 3
End Enum
