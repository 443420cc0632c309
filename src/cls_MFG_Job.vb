''' <summary>
''' Holds the data of one manufacturing job as public fields, with no behaviour of its own. Child
''' records sit in arrays (Processes, OperationLines, CompletionLines, ScrapLines, VarianceLines,
''' ExternalMovementLines) that start as Nothing. CompletionPartsUsed, _SubJobs, BOMDetails and
''' RoutingDetails are created with each instance, so they start non-null. clsMFGJobVariance fills
''' VarianceLines from the database and, when saving, copies ID into each line's JobID.
''' DebitMaterial and CreditFinishedGoods start as Yes, and the other YesNoType flags start as No.
''' </summary>
Public Class cls_MFG_Job
    Public ID As Long
    Public JobNumber As String = ""
    Public ProductID As Long
    Public BOMID As Long
    Public RoutingID As Long
    Public SpecialJobFlag As Integer
    Public Quantity As Double 'Quantity to be completed
    Public OriginalQuantity As Double 'Original Quantity to be completed
    Public DateEntered As Date
    Public JobDate As Date
    Public DateRequired As Date
    Public ScheduledStartDate As Date
    Public ScheduledFinishDate As Date
    Public DateCompleted As Date
    Public WarehouseID As Long
    Public FGWarehouseID As Long
    Public BudgetHours As Double
    Public BudgetAmount As Double
    Public ActualHours As Double
    Public ActualHoursEntered As Double
    Public LabourRate As Double
    Public ActualAmount As Double
    Public DebitMaterial As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public CreditFinishedGoods As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public StatusID As Long
    Public LastUpdated As Date
    Public LastUserID As Long
    Public EnteredByID As Long
    Public Drawing As String = "" 'Drawing Reference
    Public Notes As String = "" 'Notes
    Public OutstandingQuantity As Double 'Quantity to be completed
    Public CompletedQuantity As Double
    Public RunNumber As Integer
    Public RunReference As String
    Public PrintVersion As Integer 'Print Version
    Public SalesOrderLineID As Long
    Public TotalLabourCost As Double
    Public TotalOverheadCost As Double
    Public TotalMaterialCost As Double
    Public TotalExternalProcCost As Double
    Public LastCompletionDate As Date  '20282 -'Track Job Completion Date
    Public ActivePickJobID As Long '20520 Track Picking Jobs
    Public PickedQty As Double '20520 Track Picking Jobs
    Public WorkCentreID As Long 'Work centre used in Job History
    Public ParentJobID As Long
    Public TopMostJobID As Long ' 20925
    Public ChassisID As Long
    Public ExternalJobID As Long ' 21124 - Track External Job

    Public RequestCompletion As Integer '21404
    Public RequestCompletionDate As Date '21404
    Public RequestCompletionUserID As Long '21404
    Public UseParentWorkCentre As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public RequireDateRecalc As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public IsRunReleased As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ProductionSequence As Long = 0
    Public RunJobSequence As Long = 0

    Public Processes() As cls_MFG_BOMProcess
    Public BOMDetails As cls_MFG_BOM = New cls_MFG_BOM
    Public RoutingDetails As cls_MFG_RoutingDetail = New cls_MFG_RoutingDetail

    Public OperationLines() As cls_MFG_JobOperation
    Public CompletionLines() As cls_MFG_JobCompleteLine
    Public ScrapLines() As cls_MFG_JobScrap
    Public VarianceLines() As cls_MFG_JobVariance
    Public ExternalMovementLines() As cls_MFG_JobExtMovement
    Public CompletionPartsUsed As New System.Collections.Generic.List(Of cls_MFG_JobPartsUsed)
    Public _OutstandingPartsView As DataView

    Public _PreviousStatusID As Long
    Public _PreviousFGWarehouseID As Long
    Public _PreviousWarehouseID As Long
    Public _PreviousQuantity As Double
    Public _PreviousOutstanding As Double
    Public _PreviousChassisID As Long
    Public _NewChassisNo As String

    Public _CreateSubJob As Boolean
    Public _CreateAllLevels As Boolean
    Public _UseExistingStock As Boolean
    Public _SubJobs As New System.Collections.Generic.List(Of cls_MFG_Job)
    Public _bSkipWIPBin As Boolean = False
    Public _iLevel As Integer = 0

End Class
