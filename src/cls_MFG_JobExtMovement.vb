''' <summary>
''' Records ready, offsite, processed and surplus quantities for one job operation, with a required
''' date.
''' </summary>
Public Class cls_MFG_JobExtMovement
    Public ID As Long
    Public JobID As Long
    Public OperationID As Long
    Public ReadyQty As Double
    Public OffsiteQty As Double
    Public ProcessedQty As Double
    Public SurplusQty As Double
    Public DateRequired As Date
End Class
