''' <summary>
''' Plain data record for one part used on a job, keeping picked and used quantities separately,
''' with no methods or checks.
''' </summary>
Public Class cls_MFG_JobPartsUsed
    Public ID As Long
    Public JobID As Long
    Public ProductID As Long
    Public UOMID As Long
    Public SerialBatch As String = ""
    Public GradeID As Long
    Public UseByDate As Date
    Public MfgDate As Date
    Public PickedQty As Decimal
    Public UsedQty As Decimal
    Public WorkCentreID As Long


    ''' <summary>
    ''' Starts as No, so a new record counts as an inventory item unless this is set.
    ''' </summary>
    Public _NonInventoryItem As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _ReasonID As Long
End Class
