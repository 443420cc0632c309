''' <summary>
''' Sync progress states with display text held in Description attributes. Undefined is 0,
''' ReadyToSync through PartiallyCompleted run implicitly from 1 to 6, and Error jumps to 9, leaving
''' 7 and 8 unassigned.
''' </summary>
Public Enum SyncStatus
    <System.ComponentModel.Description("Undefined")> Undefined = 0
    <System.ComponentModel.Description("Ready to sync")> ReadyToSync
    <System.ComponentModel.Description("Processing GET")> ProcessingGet
    <System.ComponentModel.Description("Processing POST")> ProcessingPost
    <System.ComponentModel.Description("Completed")> Completed
    <System.ComponentModel.Description("Waiting on dependants")> WaitingDependants
    <System.ComponentModel.Description("Partially Completed")> PartiallyCompleted
    <System.ComponentModel.Description("Errors")> [Error] = 9
End Enum
