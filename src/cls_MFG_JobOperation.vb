''' <summary>
''' Plain record for one operation of a job, tied to the job by JobID, to a BOM node by BOMNodeID
''' and to a routing operation by RoutingOpID. String fields start empty rather than Nothing.
''' ActualHours and WastagePercentApplied are Decimal while the other hour and cost fields are
''' Double. _Offsite defaults to No.
''' </summary>
Public Class cls_MFG_JobOperation

    Public ID As Long
    Public OperationNo As Integer
    Public WorkCentreID As Long
    Public OperationDesc As String = ""
    Public SetupHours As Double
    Public FabricationHours As Double
    Public ActualSetupHours As Double
    Public ActualFabHours As Double
    Public JobID As Long
    Public BOMNodeID As Long
    Public ProductID As Long
    Public Quantity As Double
    Public ProductDesc As String = ""
    Public RoutingOpID As Long
    Public ProcessUnitCost As Double
    Public ProcessTotalCost As Double
    Public StartDate As Date
    Public EndDate As Date
    Public ActualHours As Decimal
    Public OperationStatusID As Long
    Public BlockText As String = "" '18597
    Public OriginalProductID As Long = 0 '18596
    Public WastagePercentApplied As Decimal = 0 '18596
    Public MoveTo As String = "" '19476
    Public DrawingReference As String = "" '19455
    Public _OperationStatusCode As String = "" '19947
    Public _WorkCentreCode As String = "" '20499
    Public _Offsite As DBConnector.YesNoType = DBConnector.YesNoType.No '20499


End Class
