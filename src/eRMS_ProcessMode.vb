''' <summary>
''' Mode of a records-management process.
''' </summary>
Public Enum eRMS_ProcessMode
    Undefined = 0
End Enum
