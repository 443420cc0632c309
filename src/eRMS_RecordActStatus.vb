''' <summary>
''' Activity status of a record.
''' </summary>
Public Enum eRMS_RecordActStatus
    Open = 1
End Enum
