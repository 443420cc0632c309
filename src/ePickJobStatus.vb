''' <summary>
''' Status of a manufacturing pick job.
''' </summary>
Public Enum ePickJobStatus
    PickGenerated = 1
    Issued = 2
End Enum
