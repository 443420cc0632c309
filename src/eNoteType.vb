''' <summary>
''' What a note is attached to.
''' </summary>
Public Enum eNoteType
    Undefined = 0
    BatchCard = 1
    ShiftNotes = 2
End Enum
