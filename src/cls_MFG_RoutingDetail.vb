Imports DBConnector

Public Class cls_MFG_RoutingDetail


    Public ID As Long
    Public BOMID As Long
    Public IssueNo As Integer
    ''' <summary>
    ''' A new instance starts as the active default entry that debits material and credits finished
    ''' goods; set these to NO explicitly where that does not apply.
    ''' </summary>
    Public DefaultEntry As YesNoType = DBConnector.YesNoType.Yes
    Public BatchSize As Double
    Public WarehouseID As Long
    Public FGWarehouseID As Long
    Public BudgetHours As Double
    Public BudgetAmount As Double
    Public DebitMaterial As YesNoType = DBConnector.YesNoType.Yes
    Public CreditFinishedGoods As YesNoType = DBConnector.YesNoType.Yes
    Public Notes As String = ""
    Public LastUpdated As Date
    Public Active As YesNoType = DBConnector.YesNoType.Yes
    Public WorkCentreID As Long
    ''' <summary>
    ''' Created with the instance so it is never Nothing on a new object, whereas OperationLines
    ''' stays Nothing until assigned.
    ''' </summary>
    Public BOMDetails As cls_MFG_BOM = New cls_MFG_BOM
    Public OperationLines As cls_MFG_RoutingOperation()  'This is to be set and act as a local cache   Only.
    Public _UsedInJob As Boolean   'This property is used when creating a new Job Record.   It is false
    'unless the instance is retrieved from a job record.

    'This is used to set the property values when called by the Routing Screen.  It is not a screen object
    'and is there for convenience.
    Public _OriginalID As Long
    Public _OriginalIssueNo As Integer
    Public _MakeOldInactive As Boolean
    Public _MakeNewVersion As Boolean

End Class
