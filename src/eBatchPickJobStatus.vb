''' <summary>
''' Batch pick job states numbered 1 to 3: generated, issued and completed.
''' </summary>
Public Enum eBatchPickJobStatus
    PickGenerated = 1
    Issued = 2
    Completed = 3
End Enum
