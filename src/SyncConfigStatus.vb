''' <summary>
''' Sync configuration validity, Valid at 0 and Error at 1, each with Description text attached.
''' </summary>
Public Enum SyncConfigStatus
    <System.ComponentModel.Description("Valid")> Valid = 0
    <System.ComponentModel.Description("Error")> [Error]
End Enum
