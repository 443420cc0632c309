' A plain data holder with no methods: public fields for one master batch record, plus
' underscore-prefixed fields and a BatchLines array carrying related child batch card state.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ICSInterface

Public Class cls_FML_MasterBatch
	Public ID As Long
	''' <summary>
	''' Initialised to empty so a new instance never holds Nothing here; _TopMostMasterBatchNumber
	''' and _ChildBatchCardIDs have no initialiser and start as Nothing.
	''' </summary>
	Public BatchNumber As String = ""
	Public SalesOrderLineID As Long
	Public ProductID As Long
	Public FormulaID As Long
	Public FMWorkCentreID As Long
	Public ScheduleStartDate As Date
	Public ScheduleDueDate As Date
	Public Quantity As Double
	Public LastUpdated As Date
	Public ProcedureID As Long
	Public Notes As String = ""
	Public UOMID As Long
	Public StatusID As Long
	Public EnteredByID As Long
	Public EnteredDate As Date
	Public LastUserID As Long
    Public TopMostMasterBatchID As Long 'Used for reports to get the "where used" to find top BatchCards
    ''' <summary>
    ''' Starts at No, so a new instance is not flagged to skip scheduling unless set.
    ''' </summary>
    Public DoNotSchedule As DBConnector.YesNoType = DBConnector.YesNoType.No
    'START: get Children BatchCards/BatchLines
    Public BatchLines() As cls_FML_BatchCard
    Public _ParentBatchCardID As Long
    Public _MasterBatchLineNotScheduled As Boolean
    Public _ChildIsNotScheduled As Boolean
    Public _ChildHasAnyCompletions As Boolean
    Public _HasChildren As Boolean
    'Version 3.2.6
    Public _TopBatchNumber As String = String.Empty
    'Version 3.2.6
    Public _ChildLevel As Integer
    Public _IsForecast As Boolean
    Public _TopMostMasterBatchNumber As String
    'END: get Children BatchCards/BatchLines
    'VERSION: 3.4.2
    Public _ChildBatchCardIDs As String
    ''' <summary>
    ''' Held apart from Quantity and Notes; nothing in this class keeps the pairs in step.
    ''' </summary>
    Public _OrigQuantity As Double
    Public _OrigNotes As String = String.Empty
End Class
