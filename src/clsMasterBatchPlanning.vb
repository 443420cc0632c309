Imports ICS_Enums
Imports CommonLibrary
Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters
Imports ICS_Security
Imports ICSGrid
Imports System.Windows.Forms

Public Class clsMasterBatchPlanning
    Private _eScheduleContents As eBatchSchedulingContents = eBatchSchedulingContents.Undefined
    Private _eSchedudeType As eBatchSchedulingType = eBatchSchedulingType.Undefined
    Private _eScheduleFlags As eBatchSchedulingFlags = eBatchSchedulingFlags.Undefined

    Private _typProdPlanDefaults As clsDefaultValueVar
    Private _dAltWorkCentreWeighting As Double = 50

    Private _lMasterBatchID As Long
    Private _DateSalesOrderDue As Nullable(Of Date)
    Private _EarliestStartDate As Nullable(Of Date)
    Private _typMasterBatch As cls_FML_MasterBatch
    Private _typAdvance As clsBatchPlanAdvanceDays
    Private _iFGSalesOrderLeadTime As Integer = 0

    Private _alBatches As New List(Of clsBatchesToPlan)
    Private _dtBeginSchedule As Date
    Private _dtEndSchedule As Date

    '=========================================================
    '-- Buffers 
    Private _sdBuffer_Shift As SortedDictionary(Of Long, cls_Shift)
    ''' <summary>
    ''' The master batch the batch card buffers were loaded for. 0 forces a reload.
    ''' </summary>
    Private _lBufferBatchCardLoadedForMasterBatchID As Long
    Private _sdBuffer_BatchCard As SortedDictionary(Of Long, cls_FML_BatchCard)
    Private _sdBuffer_Procedure As SortedDictionary(Of Long, cls_FML_Procedure)
    Private _sdBuffer_FMWorkCentre As SortedDictionary(Of Long, List(Of cls_FML_FMWorkCentre))
    Private _sdBuffer_UnavailableDate As SortedDictionary(Of Date, List(Of cls_UnavailableDates))
    Private _sdBuffer_ProcFinProd As SortedDictionary(Of Long, SortedDictionary(Of Long, cls_FML_ProcedureFinProduct))
    Private _sdBuffer_WorkCentre As SortedDictionary(Of Long, cls_MFG_WorkCentre)
    Private _sdBuffer_CompletionsByShift As SortedDictionary(Of Long, DataSet)
    ''' <summary>
    ''' Existing BatchCardPlan rows, read once per run and handed to each clsBatchPlanning.
    ''' </summary>
    Private _dtvCurrentSchedules As DataView

    Private _bGenerateWARNMessages As Boolean = True
    Private _bGenerateINFOMessages As Boolean = True
    Private _alErrorMessages As New ArrayList()
    Private _alInitializationMessages As New ArrayList()

    ''' <summary>
    ''' Warning ID lists gathered across all batch cards, merged without duplicates so each warning
    ''' is listed once.
    ''' </summary>
    Private _gllProcedureWarn As New List(Of Long)
    Private _gllFormulaWarn As New List(Of Long)
    Private _gllUnavailableDateWarn As New List(Of Long)
    Private _gllWarn_NoPreferredShift_WCWarn As New List(Of Long)
    Private _gllWarn_WCFixedCapacityWarn As New List(Of Long)
    Private _gltypWarn_WCFixedCapacityCannotFitShiftWarn As New List(Of clsPlanningCommon.clsWCShift)

    ''' <summary>
    ''' Turned off by InitializeScheduling when no due date is set.
    ''' </summary>
    Private _bMoveCloseToDueDate As Boolean = True
    Private _dtActualStartDate As Date
    ''' <summary>
    ''' True when a run stopped before changing any schedule.
    ''' </summary>
    Private _bCanceledWithoutChange As Boolean = False

    '==================================================

    Private _lMasterBatch_RecLockType As Long
    Private _lBatchCard_RecLockType As Long
    Private _lWorkCentreBusyScheduling_RecLockType As Long
    Private _lWorkCentreEdit_RecLockType As Long

    ''' <summary>
    ''' Work centres locked by this run. Also limits which current schedules are read.
    ''' </summary>
    Private _glWorkCentresID As New List(Of Long)
    ''' <summary>
    ''' Parent master batches whose locks CheckBatchRecordLocks does not check.
    ''' </summary>
    Private _glLeaveLockedMasterBatchIDs As New List(Of Long)

    '=========================================================
    '-- Batch Plan Header table
    Private _lBatchPlanHeaderID As Long

    Private _prgProgressBar As ProgressBar = Nothing
    Private _lblProgress As Label = Nothing

    ''' <summary>
    ''' Initializes a new instance of the <see cref="clsMasterBatchPlanning"/> class.
    ''' </summary>
    ''' <param name="ScheduleContentType">Type of the schedule content.</param>
    ''' <param name="typConnection">The connection.</param>
    Public Sub New(ByVal ScheduleContentType As eBatchSchedulingContents, _
                    ByVal typConnection As clsConnectionVars _
                    )
        ' ScheduleType is not set here, and InitializeScheduling fails until the caller sets it.
        Try
            ' initialize class
            InitClass(typConnection)
            ' initialize Master Batch Planning Specific vars
            ' set the schedule type ( batch card/master batch/subrecipe )
            ScheduleContents = ScheduleContentType
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="clsMasterBatchPlanning"/> class.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    Private Sub New(ByVal typConnection As clsConnectionVars)
        ' Leaves ScheduleContents Undefined, which InitializeScheduling rejects.
        Try
            InitClass(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the record lock type IDs, creates _typAdvance and may add ConsecutiveSchedules to
    ''' ScheduleFlags. A failure is reported and leaves the remaining fields unset, and
    ''' DefaultAdvanceDays then throws on the Nothing _typAdvance.
    ''' </summary>
    Private Sub InitClass(ByVal typConnection As clsConnectionVars)
        Try
            ' initialize defaults for the production planning function
            If _typProdPlanDefaults Is Nothing Then
                _typProdPlanDefaults = New clsDefaultValueVar(typConnection, "PRODUCTION_PLANNING")
            End If

            ' Record lock types
            _lMasterBatch_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 155, CType(4, ManageParameters.ReturnTypes), False)
            _lBatchCard_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 105, CType(4, ManageParameters.ReturnTypes), False)
            _lWorkCentreBusyScheduling_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 177, CType(4, ManageParameters.ReturnTypes), False)
            _lWorkCentreEdit_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 95, CType(4, ManageParameters.ReturnTypes), False)

            'Initialise the batch purpose advance days class for checking 
            'configured advance days per batch purpose
            _typAdvance = New clsBatchPlanAdvanceDays(typConnection)

            ' Set Schedule Flags as defaults
            'read flags from defaults instead parameters
            '-- Get Consecutive Schedules flag
            If Val(_typProdPlanDefaults.GetValue("CONSECUTIVE_SCHEDULING", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, CType(1, DBConnector.YesNoType), CType(6, ManageParameters.ReturnTypes)) Then
                ' Or keeps any flags already set.
                ScheduleFlags = ScheduleFlags Or eBatchSchedulingFlags.ConsecutiveSchedules
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Gets or sets the date sales order due.
    ''' </summary>
    ''' <value>The date sales order due.</value>
    Public Property DateSalesOrderDue() As Nullable(Of Date)
        Get
            Return _DateSalesOrderDue
        End Get
        Set(ByVal Value As Date?)
            _DateSalesOrderDue = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether to move close to due date.
    ''' </summary>
    ''' <value>
    ''' 	<c>true</c> if move close to due date; otherwise, <c>false</c>.
    ''' </value>
    Default Public Property ScheduleCloseToDueDate(ByVal typConnection As clsConnectionVars) As Boolean
        Get
            ' The typConnection argument only serves error reporting in the setter, so the value
            ' is the same for any argument.
            Return _bMoveCloseToDueDate
        End Get
        Set(ByVal Value As Boolean)
            Try
                _bMoveCloseToDueDate = Value
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the date production schedule may start.
    ''' </summary>
    ''' <value>The date possible start.</value>
    Public Property DatePossibleStart() As Nullable(Of Date)
        Get
            Return _EarliestStartDate
        End Get
        Set(ByVal Value As Date?)
            _EarliestStartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the master batch ID.
    ''' </summary>
    ''' <value>The master batch ID.</value>
    Public Property MasterBatchID() As Long
        Get
            Return _lMasterBatchID
        End Get
        Set(ByVal Value As Long)
            _lMasterBatchID = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes through to the _typAdvance created in InitClass.
    ''' </summary>
    Public Property DefaultAdvanceDays() As Integer
        Get
            Return _typAdvance.DefaultAdvanceDays
        End Get
        Set(ByVal Value As Integer)
            _typAdvance.DefaultAdvanceDays = Value
        End Set
    End Property

#Region "Progress Bar/Label"

    ''' <summary>
    ''' Gets or sets the progress bar.
    ''' </summary>
    ''' <value>The progress bar.</value>
    Public Property ProgressBar() As ProgressBar
        Get
            Return _prgProgressBar
        End Get
        Set(ByVal Value As ProgressBar)
            _prgProgressBar = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the progress label.
    ''' </summary>
    ''' <value>The progress label.</value>
    Public Property ProgressLabel() As Label
        Get
            Return _lblProgress
        End Get
        Set(ByVal Value As Label)
            _lblProgress = Value
        End Set
    End Property

#End Region


    ''' <summary>
    '''   Sets the type of the schedule content.
    ''' </summary>
    ''' <value>The type of the schedule content.</value>
    Public Property ScheduleContents() As eBatchSchedulingContents
        Get
            Return _eScheduleContents
        End Get
        Set(ByVal Value As eBatchSchedulingContents)
            _eScheduleContents = Value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets the type of the schedule.
    ''' </summary>
    ''' <value>The type of the schedule.</value>
    Public Property ScheduleType() As eBatchSchedulingType
        Get
            Return _eSchedudeType
        End Get
        Set(ByVal Value As eBatchSchedulingType)
            _eSchedudeType = Value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets the schedule flags.
    ''' </summary>
    ''' <value>The schedule flags.</value>
    Public Property ScheduleFlags() As eBatchSchedulingFlags
        Get
            Return _eScheduleFlags
        End Get
        Set(ByVal Value As eBatchSchedulingFlags)
            _eScheduleFlags = Value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets a value indicating whether [generate WARN messages].
    ''' </summary>
    ''' <value><c>true</c> if [generate WARN messages]; otherwise, <c>false</c>.</value>
    Public Property GenerateWARNMessages() As Boolean
        Get
            Return _bGenerateWARNMessages
        End Get
        Set(ByVal Value As Boolean)
            _bGenerateWARNMessages = Value
        End Set
    End Property

    ''' <summary>
    '''   Gets or sets a value indicating whether [generate INFO messages].
    ''' </summary>
    ''' <value><c>true</c> if [generate INFO messages]; otherwise, <c>false</c>.</value>
    Public Property GenerateINFOMessages() As Boolean
        Get
            Return _bGenerateINFOMessages
        End Get
        Set(ByVal Value As Boolean)
            _bGenerateINFOMessages = Value
        End Set
    End Property

    ''' <summary>
    '''   Returns the array list of errors encountered.
    ''' </summary>
    ''' <value>The errors encountered.</value>
    Public Property ErrorsEncountered() As ArrayList
        Get
            Return _alErrorMessages
        End Get
        Private Set(ByVal Value As ArrayList)
            _alErrorMessages = Value
        End Set
    End Property

    ''' <summary>
    '''   Returns the actual date to start Subrecipe Activities
    ''' </summary>
    ''' <value>The actual start date.</value>
    Public ReadOnly Property ActualStartDate() As Date
        Get
            ' Set only after a successful plan, to the first planned start of the run.
            Return _dtActualStartDate
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating whether [canceled no change].
    ''' </summary>
    ''' <value><c>true</c> if [canceled no change]; otherwise, <c>false</c>.</value>
    Public ReadOnly Property CanceledNoChange() As Boolean
        Get
            Return _bCanceledWithoutChange
        End Get
    End Property

    ''' <summary>
    '''   Returns the elapsed time to plan schedule.
    ''' </summary>
    ''' <value>The elapsed time to plan schedule.</value>
    Public ReadOnly Property ElapsedTimeToPlanSchedule( _
                                                            ByVal typConnection As clsConnectionVars) As TimeSpan
        Get
            ' Meaningful only after a successful AllocateMasterBatchSchedule, because
            ' _dtEndSchedule is set only then.
            Try
                'Return the elapsed time to plan schedule
                Return _dtEndSchedule.Subtract(_dtBeginSchedule)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' List of Masterbatch Ids for locked records, which will not be changed
    ''' </summary>
    ''' <value>List of Masterbatch Ids for locked records.</value>
    Public Property LeaveLocksForMasterBatch() As List(Of Long)
        Get
            ' The setter replaces the list instance.
            Return _glLeaveLockedMasterBatchIDs
        End Get
        Set(ByVal Value As List(Of Long))
            _glLeaveLockedMasterBatchIDs = Value
        End Set
    End Property

    'This function checks if there is a lock on any workcentre currently 
    'being used in the schedule
    ''' <summary>
    '''   Checks the work centre record locks.
    ''' </summary>
    ''' <param name="bShowMessageIfLocked">if set to <c>true</c> [B show message if locked].</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function CheckWorkCentreRecordLocks( _
                                        ByVal bShowMessageIfLocked As Boolean, _
                                        ByVal typConnection As clsConnectionVars _
                                        ) As Boolean

        ' Runs two passes over the same work centres, one per lock type, and each pass visits a
        ' work centre once. Reads _sdBuffer_FMWorkCentre, so LoadBatchCardDetailBuffers must have
        ' run first. Any CheckLock result other than FALSE, including ERROR, counts as locked.
        ' Returns True when nothing is locked.
        Dim bWorkCentreLocked As Boolean = False

        Try
            Dim sUser As String = String.Empty
            Dim sWorkCentre As String = String.Empty
            Dim Msg As New Text.StringBuilder("")

            'Check if any workcentre used in the schedule is locked
            Dim gllWorkCentresID As New List(Of Long)
            For Each fwc As List(Of cls_FML_FMWorkCentre) In _sdBuffer_FMWorkCentre.Values
                For Each cFMWorkCentre As cls_FML_FMWorkCentre In fwc
                    If Not (gllWorkCentresID.Contains(cFMWorkCentre.WorkCentreID)) Then
                        gllWorkCentresID.Add(cFMWorkCentre.WorkCentreID)

                        'Check whether the workcentre record is locked by other user
                        If (clsRecordLock.CheckLock(_lWorkCentreBusyScheduling_RecLockType, _
                                                cFMWorkCentre.WorkCentreID, _
                                                False, _
                                                typConnection, _
                                                sUser, _
                                                sWorkCentre, _
                                                0) <> DBConnector.TrueFalseErrorType.False) Then
                            Msg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_13", New String() {sWorkCentre, sUser}) & vbCrLf)
                            bWorkCentreLocked = True
                        End If

                    End If
                Next
            Next
            ' Reset so that the second pass visits every work centre again.
            gllWorkCentresID.Clear()

            'Check if any workcentre used in the schedule is already being 
            'scheduled by another user
            For Each fwc As List(Of cls_FML_FMWorkCentre) In _sdBuffer_FMWorkCentre.Values
                For Each cFMWorkCentre As cls_FML_FMWorkCentre In fwc
                    If Not (gllWorkCentresID.Contains(cFMWorkCentre.WorkCentreID)) Then
                        gllWorkCentresID.Add(cFMWorkCentre.WorkCentreID)

                        'Check whether the workcentre record is locked by other user
                        If (clsRecordLock.CheckLock(_lWorkCentreEdit_RecLockType, _
                                                cFMWorkCentre.WorkCentreID, _
                                                False, _
                                                typConnection, _
                                                sUser, _
                                                sWorkCentre, _
                                                0) <> DBConnector.TrueFalseErrorType.False) Then
                            Msg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_14", New String() {sWorkCentre, sUser}) & vbCrLf)
                            bWorkCentreLocked = True
                        End If

                    End If
                Next
            Next

            If bWorkCentreLocked And bShowMessageIfLocked Then
                typConnection.chlHandler.Msg_Handler(Msg.ToString, vbExclamation)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        'Return True if record not locked
        Return Not (bWorkCentreLocked)
    End Function

    ''' <summary>
    '''   Locks down workcentres for the duration of the schedule so that no other Scheduling user can alter
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function LockDownWorkCentres(ByVal typConnection As clsConnectionVars) As Boolean

        ' Fills _glWorkCentresID, which LoadBufferCurrentSchedules later uses to limit the
        ' schedules it reads, so this must run before that load. bSuccess becomes True once any
        ' work centre has been passed to LockRecord, whatever LockRecord returns. With no formula
        ' work centres it returns False, and planning is cancelled.
        Dim bSuccess As Boolean = False

        Try
            'Insert lock for each workcentre used in the schedule, so that no other 
            'Scheduling user can alter
            _glWorkCentresID.Clear()
            For Each fwc As List(Of cls_FML_FMWorkCentre) In _sdBuffer_FMWorkCentre.Values
                For Each cFMWorkCentre As cls_FML_FMWorkCentre In fwc
                    If Not (_glWorkCentresID.Contains(cFMWorkCentre.WorkCentreID)) Then
                        ' Uses the _WorkCentre attached by FillFormulaWorkCentres.
                        clsRecordLock.LockRecord(_lWorkCentreBusyScheduling_RecLockType, cFMWorkCentre.WorkCentreID, typConnection, cFMWorkCentre._WorkCentre.Code)
                        _glWorkCentresID.Add(cFMWorkCentre.WorkCentreID)
                        bSuccess = True
                    End If
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    '''   Unlocks previously locked workcentres 
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function UnLockWorkCentres(ByVal typConnection As clsConnectionVars) As Boolean

        ' Unlocks every entry in the buffer, so a work centre used by several formulas is unlocked
        ' once per formula. Returns the result of the last call only, and False when the buffer is
        ' empty.
        Dim bSuccess As Boolean = False

        Try
            For Each fwc As List(Of cls_FML_FMWorkCentre) In _sdBuffer_FMWorkCentre.Values
                For Each cFMWorkCentre As cls_FML_FMWorkCentre In fwc
                    bSuccess = clsRecordLock.UnLockRecord(_lWorkCentreBusyScheduling_RecLockType, cFMWorkCentre.WorkCentreID, typConnection)
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    '''   Checks the batch record locks.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns>True if not locked otherwise False</returns>
    Private Function CheckBatchRecordLocks(ByVal typConnection As clsConnectionVars) As Boolean
        ' Shows one message listing every lock found and returns False if there is any. Each batch
        ' card is checked first. Then each parent master batch is checked, except MasterBatchID
        ' itself and the IDs in LeaveLocksForMasterBatch. Any CheckLock result other than FALSE,
        ' including ERROR, counts as locked.
        Dim bNotLocked As Boolean = True

        Try
            Dim sUser As String = String.Empty
            Dim sBatchCard As String = String.Empty
            Dim Msg As New Text.StringBuilder("")
            Dim alMasterBatchInBatchToPlan As New ArrayList

            'Check if record already locked by another user
            For i As Integer = 0 To _alBatches.Count - 1
                'Batch Card
                If (clsRecordLock.CheckLock(_lBatchCard_RecLockType, _
                                        _alBatches(i).lBatchCardID, _
                                        False, _
                                        typConnection, _
                                        sUser, _
                                        sBatchCard, _
                                        0) <> DBConnector.TrueFalseErrorType.False) Then
                    Msg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_2", New String() {sBatchCard, sUser}) & vbCrLf)
                    bNotLocked = False
                End If

                ' get a list of all the parents of the batch cards we wish to schedule
                If Not alMasterBatchInBatchToPlan.Contains(_sdBuffer_BatchCard(_alBatches(i).lBatchCardID).MasterBatchID) AndAlso _
                   _lMasterBatchID <> _sdBuffer_BatchCard(_alBatches(i).lBatchCardID).MasterBatchID Then
                    alMasterBatchInBatchToPlan.Add(_sdBuffer_BatchCard(_alBatches(i).lBatchCardID).MasterBatchID)
                End If
            Next

            'Check if parent master batch locked by another user
            For i As Integer = 0 To alMasterBatchInBatchToPlan.Count - 1
                If Not _glLeaveLockedMasterBatchIDs.Contains(CLng(alMasterBatchInBatchToPlan(i))) Then
                    ' Master Batch
                    If (clsRecordLock.CheckLock(_lMasterBatch_RecLockType, _
                                            CLng(alMasterBatchInBatchToPlan(i)), _
                                            False, _
                                            typConnection, _
                                            sUser, _
                                            sBatchCard, _
                                            0) <> DBConnector.TrueFalseErrorType.False) Then
                        Msg.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_1", New String() {sBatchCard, sUser}) & vbCrLf)
                        bNotLocked = False
                    End If
                End If
            Next

            'Not locked
            If Not bNotLocked Then
                typConnection.chlHandler.Msg_Handler(Msg.ToString, vbExclamation)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        'Return True if record not locked
        Return bNotLocked
    End Function

    ''' <summary>
    '''   Checks the status of batch cards and issues warning if completed/cancelled
    '''   batch cards are present
    ''' </summary>
    ''' <param name="DoNotShowMessage">if set to <c>true</c> [dont show message].</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function CheckStatusOfBatchCards( _
                                       ByVal DoNotShowMessage As Boolean, _
                                       ByVal typConnection As clsConnectionVars) As Boolean

        'check if user wants to continue schdeuling
        Dim bContinueScheduling As Boolean = True

        Try
            ' Sets bDoNotChange on every batch. A card rejected by CanBatchCardBeScheduled with
            ' bStatusCannotSchedule False is marked bDoNotChange and counted. A card rejected with
            ' bStatusCannotSchedule True stays changeable. Only the counted cards decide whether
            ' anything is left to plan.
            Dim bStatusCannotSchedule As Boolean
            Dim lCancelledCardCount As Long = 0 'check in case all batches are cancelled/completed

            For i As Integer = 0 To _alBatches.Count - 1
                'if status is not planned,ready to run,queued
                If Not clsPlanningCommon.CanBatchCardBeScheduled(_alBatches(i), typConnection, bStatusCannotSchedule) Then
                    If bStatusCannotSchedule = True Then
                        _alBatches(i).bDoNotChange = False
                    Else
                        _alBatches(i).bDoNotChange = True
                        lCancelledCardCount += 1
                    End If
                Else
                    _alBatches(i).bDoNotChange = False
                End If
            Next

            If Not DoNotShowMessage Then
                'if all cards cancelled/completed, don't ask for scheduling,
                'just display message to user that no batch card
                'in schedule is eligible for planning
                If lCancelledCardCount = _alBatches.Count Then
                    ' With no batches both counts are 0, so an empty master batch also stops here
                    ' with this message.
                    typConnection.chlHandler.MLMsg_Handler("clsMasterBatchPlanning_6", (MsgBoxStyle.Question Or MsgBoxStyle.YesNo), New String() {_typMasterBatch.BatchNumber})
                    bContinueScheduling = False
                End If
            Else
                ' Silent mode, used while the buffers load. The same rule applies without a
                ' message.
                If lCancelledCardCount = _alBatches.Count Then
                    bContinueScheduling = False
                Else
                    bContinueScheduling = True
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try

        Return bContinueScheduling
    End Function

    ''' <summary>
    '''   Initializes the class and buffers for planning.
    ''' </summary>
    ''' <returns></returns>
    Private Function InitializeScheduling(ByVal typConnection As clsConnectionVars) As Boolean
        ' Checks the settings, loads the buffers and checks locks. Returns True only when batches
        ' exist and nothing is locked. The first four checks return before ErrorsEncountered is
        ' cleared, so their message is added to any messages left from an earlier run.
        Dim bSuccess As Boolean = False   'until we have been initialized it shouldn't show as canceled
        Try
            If ScheduleContents = eBatchSchedulingContents.Undefined Then
                _alErrorMessages.Add("ERROR: Schedule Contents undefined" & vbCrLf)
                Return False
            End If
            If ScheduleType = eBatchSchedulingType.Undefined Then
                _alErrorMessages.Add("ERROR: Schedule Type undefined" & vbCrLf)
                Return False
            End If
            If MasterBatchID = 0 Then
                _alErrorMessages.Add("ERROR: Master Batch ID is zero" & vbCrLf)
                Return False
            End If
            If Not DatePossibleStart.HasValue Then
                _alErrorMessages.Add("ERROR: DatePossibleStart not set" & vbCrLf)
                Return False
            End If

            _bCanceledWithoutChange = False

            'Clear error messages and WARN generated due to Master Batch Scheduling
            ErrorsEncountered.Clear()

            'Clear Initialization messages
            _alInitializationMessages.Clear()

            'Clear common warnings common for all popppers
            '-- Formula
            _gllFormulaWarn.Clear()
            '-- Procedure
            _gllProcedureWarn.Clear()
            '-- UnavailableDates
            _gllUnavailableDateWarn.Clear()
            '-- WorkCentre preferred shift
            _gllWarn_NoPreferredShift_WCWarn.Clear()
            '-- Workcentre fixed capacity 
            _gllWarn_WCFixedCapacityWarn.Clear()
            '-- WorkCentre fixed capacity cannot fit shift
            _gltypWarn_WCFixedCapacityCannotFitShiftWarn.Clear()

            'Batch Planning Date Feature
            If DateSalesOrderDue.HasValue Then
                'Checks Due date is earlier than start date or not
                If DateSalesOrderDue.Value < DatePossibleStart.Value Then
                    _alErrorMessages.Add(String.Format("ERROR: Due date {0} is before start date {1}", DateSalesOrderDue.Value, DatePossibleStart.Value) & vbCrLf)
                    Return False
                End If
            End If

            ' Example: due 20 Jun with 5 FG advance days needs a start no later than 15 Jun, so a
            ' start of 16 Jun fails here.
            If DateSalesOrderDue.HasValue Then
                'Checks whether the alloted date to gen SO is before start date or not
                If DateSalesOrderDue.Value.AddDays(-1 * _typAdvance.GetAdvanceDays("FG", typConnection)) < DatePossibleStart.Value Then
                    _alErrorMessages.Add(String.Format("ERROR: Due date {0} minus {1} advance days required, is before start date {2}", DateSalesOrderDue.Value, _typAdvance.GetAdvanceDays("FG", typConnection), DatePossibleStart.Value) & vbCrLf)
                    Return False
                End If
            End If
            If GenerateINFOMessages And DateSalesOrderDue.HasValue Then
                'Displays the Due date as INFO messages during initial stages of scheduling
                _alErrorMessages.Add(String.Format("INFO: Sales Order Due on {0}", DateSalesOrderDue.Value) & vbCrLf)
            End If

            If Not DateSalesOrderDue.HasValue And ScheduleCloseToDueDate(typConnection) = True Then
                If GenerateWARNMessages Then
                    'Displays  move close to due date cannot be done
                    _alErrorMessages.Add(String.Format("WARN: Cannot move close to Sales Order Due date. No date set.") & vbCrLf)
                End If
                ' Switched off so that later code can rely on a due date whenever
                ' ScheduleCloseToDueDate is True.
                ScheduleCloseToDueDate(typConnection) = False
            End If

            'load buffers if master batch id has changed
            If Not LoadBatchCardDetailBuffers(typConnection) Then
                ' Each cancellation from here on sets CanceledNoChange, telling the caller that
                ' nothing was changed.
                Me._bCanceledWithoutChange = True
                Return False
            End If

            'validate the status of the batch cards contained in the master batch
            If Not CheckStatusOfBatchCards(False, typConnection) Then
                ' Rechecked with messages on. The load above ran this check silently, and only
                ' when the master batch had changed.
                Me._bCanceledWithoutChange = True
                Return False
            End If

            'Check if all batches not locked
            If Not CheckBatchRecordLocks(typConnection) Then
                Me._bCanceledWithoutChange = True
                Return False
            End If

            'Check if any workcentre used in schedule is locked
            If Not CheckWorkCentreRecordLocks(True, typConnection) Then
                Me._bCanceledWithoutChange = True
                Return False
            End If


            'Return true if batches found to schedule and proceed to schedule them
            If (_alBatches.Count = 0) Then
                _alErrorMessages.Add("ERROR: No Batches found to Schedule" & vbCrLf)
                bSuccess = False
            Else
                bSuccess = True
            End If

            If bSuccess Then
                'Load all shifts once if not loaded
                If (_sdBuffer_Shift Is Nothing) Then
                    ' Loaded only when no shift buffer exists yet.
                    _sdBuffer_Shift = clsShift.GetAllShifts(typConnection)
                End If
            End If

            'Keep track of all initialization messages
            _alInitializationMessages.AddRange(ErrorsEncountered)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function


#Region "Properties and methods"

    ''' <summary>
    '''   Creates an entry in FML_BatchPlanHeader table,
    '''   before each time a schedule is run.
    ''' </summary>
    ''' <param name="lBatchPlanHeaderID">The  batch plan header ID.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function CreateBatchPlanHeader(ByRef lBatchPlanHeaderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Inserts a new FML_BatchPlanHeader, or updates the one whose ID is passed in or found by
        ' ExistFML_BatchPlanHeader. lBatchPlanHeaderID holds the header ID afterwards. Needs
        ' _typMasterBatch loaded and DatePossibleStart set.
        Dim bSuccess As Boolean = False

        Try
            'Create new batch plan header if function is called from Allocate Master Batch Schedule
            Dim typBatchPlanHeader As New cls_FML_BatchPlanHeader

            'Load the existing batch plan header if lBatchPlanHeaderID is set
            If lBatchPlanHeaderID <> 0 Then
                typBatchPlanHeader = clsBatchPlanHeader.GetFML_BatchPlanHeader(lBatchPlanHeaderID, typConnection)
            Else
                'Get the current date and time
                typBatchPlanHeader.DateScheduleRun = Now()
                typBatchPlanHeader.ScheduledByUserID = typConnection.chlHandler.UserID
            End If

            'Master Batch ID
            If _typMasterBatch.TopMostMasterBatchID > 0 Then
                typBatchPlanHeader.TopMostMasterBatchID = _typMasterBatch.TopMostMasterBatchID
            Else
                ' A master batch with no top-most parent is its own top.
                typBatchPlanHeader.TopMostMasterBatchID = MasterBatchID

            End If
            typBatchPlanHeader.MasterBatchID = MasterBatchID
            typBatchPlanHeader.BatchCardID = 0

            If DateSalesOrderDue.HasValue Then
                typBatchPlanHeader.UsingDueDate = DateSalesOrderDue.Value.Date
            End If

            typBatchPlanHeader.UsingStartDate = DatePossibleStart.Value.Date

            If ScheduleCloseToDueDate(typConnection) = True Then
                ' Exactly one of UsingStartASAP and UsingHaveReadyBy is 1.
                typBatchPlanHeader.UsingStartASAP = 0 'No
                typBatchPlanHeader.UsingHaveReadyBy = 1 'Yes
            Else
                typBatchPlanHeader.UsingStartASAP = 1 'Yes
                typBatchPlanHeader.UsingHaveReadyBy = 0 'No
            End If


            clsBatchPlanHeader.ExistFML_BatchPlanHeader(typBatchPlanHeader, typConnection, lBatchPlanHeaderID)

            If lBatchPlanHeaderID = 0 Then
                bSuccess = clsBatchPlanHeader.InsertFML_BatchPlanHeader(typBatchPlanHeader, typConnection)
                ' Identity must be read straight after the insert on the same connector, before
                ' any other insert.
                lBatchPlanHeaderID = typConnection.dbcConnector.Identity

            Else
                typBatchPlanHeader.ID = lBatchPlanHeaderID
                typBatchPlanHeader.UpdatedByUserID = typConnection.chlHandler.UserID
                typBatchPlanHeader.DateScheduleUpdated = Now()
                bSuccess = clsBatchPlanHeader.UpdateFML_BatchPlanHeader(typBatchPlanHeader, typConnection)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function


#End Region

#Region "Batch Card Scheduler - Allocation Code Only"

    ''' <summary>
    '''   Allocates the master batch schedule.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Public Function AllocateMasterBatchSchedule(ByVal typConnection As clsConnectionVars) As Boolean

        ' The order of steps matters. Locks are checked and taken before old schedules are
        ' deleted. The header is written once the old schedules are gone. Current schedules are
        ' loaded after locking because that load is limited to the _glWorkCentresID filled by
        ' LockDownWorkCentres. Once taken, work centre locks are released in Finally on every
        ' path.
        Dim bSuccess As Boolean = False
        Dim bLockedWorkCentres As Boolean
        Try
            'Get starting time of Master Batch plan because locking workcentres can 
            'take time - different from the actual time taken to schedule
            _dtBeginSchedule = Now()

            '-- initialize the schedule i.e. load buffers and check basic requirements
            bSuccess = InitializeScheduling(typConnection)
            If Not bSuccess Then
                Exit Try
            End If

            '-- Locks down workcentres to prevent access while scheduling
            '   - this will not be quick
            bLockedWorkCentres = LockDownWorkCentres(typConnection)
            'Do not continue schedule if batch card is already being scheduled by 
            'another user
            If Not bLockedWorkCentres Then
                ' No work centre was locked, and nothing has been changed yet.
                Me._bCanceledWithoutChange = True
                ErrorsEncountered.Clear()
                Exit Try
            End If

            '-- Clear Master Batch Schedules before creating new master batch plan 
            bSuccess = ClearMasterBatchSchedules(True, typConnection, _lBatchPlanHeaderID)
            'If the operator does not wish to clear previous Batch Card Schedules
            'at this Work Centre, do not continue (and do not unlock the Work
            'Centre).
            If Not bSuccess Then
                ' The Finally block still releases the work centre locks taken above.
                Me._bCanceledWithoutChange = True
                ErrorsEncountered.Clear()
                Exit Try
            End If

            '-- create the header record for the schedule
            bSuccess = _
                CreateBatchPlanHeader(_lBatchPlanHeaderID, typConnection)
            If Not bSuccess Then
                Exit Try
            End If

            '-- Get Current Schedules for the allocated work centres, during the
            '   requested plan period - we get it once and use it over and over to 
            '   save DB calls
            LoadBufferCurrentSchedules(typConnection, True)
            '-- Generate Master Batch Plan for each batch and its subbatches
            bSuccess = ScheduleAllSubBatches(typConnection)
            ' On failure, the schedules of this master batch are deleted without a prompt and the
            ' buffers are marked for reload. The header record written above stays.
            If Not bSuccess Then
                'Clear current master batch schedule since failed to schedule batch and sub batches
                ClearSchedules(False, typConnection)
                Exit Try
            End If

            '-- Update links from BatchCardPlans to FML_BatchCard, FML_MasterBatch,FML_TopMostMasterBatch
            If bSuccess Then
                FixLinksToBatchAndMasterBatches(typConnection)
            End If

            'Get ending time of Master Batch plan
            _dtEndSchedule = Now()
            'Display the time taken to generate the master batch schedule
            'in the initial error list
            _alErrorMessages.Add(String.Format("Master batch scheduled OK in {0:n2} seconds", ElapsedTimeToPlanSchedule(typConnection).TotalSeconds))

            ' Reached only when every step above succeeded.
            bSuccess = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        Finally
            If bLockedWorkCentres Then
                UnLockWorkCentres(typConnection)
            End If
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    '''   Updates the links from BatchCardPlans to FML_BatchCard, FML_MasterBatch
    '''     , FML_TopMostMasterBatch
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    Private Sub FixLinksToBatchAndMasterBatches(ByVal typConnection As clsConnectionVars)
        ' Called only after a successful plan. Each update gets 0 and False, so its scope is
        ' decided inside clsBatchCardPlan.
        Try
            'store minutes scheduled for batch card planned to master batches
            'and minutes scheduled for each batch scheduled to batch cards
            clsBatchCardPlan.UpdateBatchCardsWithSchedule(typConnection, 0, False)

            clsBatchCardPlan.UpdateBatchCardWorkCentres(typConnection, 0, False)

            '-- Update the schedule of all of the subrecipes/subbatches that
            '   are to be produced as part of this master batch
            clsBatchCardPlan.UpdateMasterBatchWithSchedule(typConnection, 0, False)

            '-- Purely for information only - update the top level master batch with
            '   its schedule
            clsBatchCardPlan.UpdateTopLevelMasterBatchWithSchedule(typConnection, 0, False)

            'update the estimated due date field for BE card after being scheduled.
            clsBatchCardPlan.UpdateBatchCardWithEstimatedDueDate(typConnection, 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    'fill in datasets buffer :  BatchCard Details 

    ''' <summary>
    '''   Loads the batch card detail buffers.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function LoadBatchCardDetailBuffers(ByVal typConnection As clsConnectionVars) As Boolean

        ' Reloads all batch card buffers only when MasterBatchID differs from the one they were
        ' loaded for. The key is the master batch alone, so a new DatePossibleStart for the same
        ' master batch keeps the unavailable dates loaded for the old one. An empty master batch
        ' still returns True, because _alBatches is always a list.
        Dim sBatchCardIDs As String = String.Empty

        Try
            'only reload buffer if master batch has changed
            If _lBufferBatchCardLoadedForMasterBatchID <> MasterBatchID Then
                'get the master batch record
                _typMasterBatch = clsMasterBatch.GetFML_MasterBatch(MasterBatchID, typConnection, False)

                ' get a list of ALL the batch cards within the master batch - this enables us to 
                ' load ALL of the buffers at said master batch level
                _alBatches = FillListOfAllBatches(_typMasterBatch.ID, typConnection, False, sBatchCardIDs)

                'validate the status of the batch cards contained in the master batch
                ' this will set any batches that cannot be changed e.g. completed as flagged which 
                ' will cause them NOT to be cancelled and re-run when the schedule is run
                CheckStatusOfBatchCards(True, typConnection)

                'Fill in buffer : batch card details 
                _sdBuffer_BatchCard = FillBatchCardBuffer(_alBatches, sBatchCardIDs, typConnection)

                'Fill in buffer : Procedure details 
                _sdBuffer_Procedure = FillProcedureBuffer(sBatchCardIDs, typConnection)

                'Fill in buffer : Formula WorkCentre details 
                _sdBuffer_FMWorkCentre = FillFormulaWorkCentres(sBatchCardIDs, typConnection)

                'Fill in buffer : UnavailableDateBuffer
                _sdBuffer_UnavailableDate = FillUnavailableDateBuffer(DatePossibleStart, typConnection)

                'Loads the Buffer _sdBuffer_Shift that holds all the shifts
                _sdBuffer_Shift = clsShift.GetAllShifts(typConnection)

                'store the master batch id to avoid reload of buffer next time 
                'if the value if still the same
                _lBufferBatchCardLoadedForMasterBatchID = _typMasterBatch.ID

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return Not (_alBatches Is Nothing)
    End Function

    ''' <summary>
    ''' Groups formula work centres by FormulaID, keeping one entry per WorkCentreID within each
    ''' formula and loading its MFG_WorkCentre once per kept entry. sListOfBatchCardIDs is inserted
    ''' into an IN clause, so it must be a comma list of numeric IDs. An empty list returns an empty
    ''' buffer without a query.
    ''' </summary>
    Private Function FillFormulaWorkCentres(ByVal sListOfBatchCardIDs As String, ByVal typConnection As clsConnectionVars) As SortedDictionary(Of Long, List(Of cls_FML_FMWorkCentre))

        Dim aFMWCBuff As New SortedDictionary(Of Long, List(Of cls_FML_FMWorkCentre))

        Try
            Dim sSQL As String = ""

            If sListOfBatchCardIDs = "" Then
                Exit Try
            End If

            'collect the fmworkcentre records for this batch card for each 
            'WorkCentreId 
            sSQL = "SELECT [FML_FMWorkCentre].* "
            sSQL &= " FROM [FML_BatchCard] "
            sSQL &= " LEFT JOIN [FML_FMWorkCentre] ON [FML_FMWorkCentre].FormulaID = [FML_BatchCard].FormulaID "
            sSQL &= " WHERE [FML_BatchCard].ID IN (" & sListOfBatchCardIDs & ")"


            'get the record
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    Dim lrow As Long
                    For lrow = 0 To ds.Tables(0).Rows.Count - 1
                        Dim typFMWorkcentre As New cls_FML_FMWorkCentre
                        typFMWorkcentre = clsFMWorkCentre.Populate_FML_FMWorkCentre(ds, typConnection, lrow)

                        If aFMWCBuff.ContainsKey(typFMWorkcentre.FormulaID) Then
                            Dim bFound As Boolean = False

                            Dim lFmWCCount As List(Of cls_FML_FMWorkCentre) = _
                                                        aFMWCBuff.Item(typFMWorkcentre.FormulaID)
                            For Each FMWorkCentres As cls_FML_FMWorkCentre In lFmWCCount
                                If typFMWorkcentre.WorkCentreID = FMWorkCentres.WorkCentreID Then
                                    bFound = True
                                End If
                            Next

                            ' A repeated work centre within the same formula keeps its first row.
                            If Not bFound Then
                                typFMWorkcentre._WorkCentre = _
                                           clsWorkCentre.GetMFG_WorkCentre(typFMWorkcentre.WorkCentreID, typConnection)
                                lFmWCCount.Add(typFMWorkcentre)

                            End If

                        Else
                            Dim lFmWCCount As New List(Of cls_FML_FMWorkCentre)

                            'hook in the workcentre
                            typFMWorkcentre._WorkCentre = _
                                           clsWorkCentre.GetMFG_WorkCentre(typFMWorkcentre.WorkCentreID, typConnection)
                            lFmWCCount.Add(typFMWorkcentre)

                            aFMWCBuff.Add(typFMWorkcentre.FormulaID, _
                                   lFmWCCount)

                        End If
                    Next

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case DBConnector.TrueFalseErrorType.True
                    'no records found

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return aFMWCBuff
    End Function

    ''' <summary>
    ''' Keeps one entry per procedure ID, so batch cards that share a procedure share the entry.
    ''' </summary>
    Private Function FillProcedureBuffer(ByVal sListOfBatchCardIDs As String, ByVal typConnection As clsConnectionVars) As SortedDictionary(Of Long, cls_FML_Procedure)

        Dim aProcBuff As New SortedDictionary(Of Long, cls_FML_Procedure)

        Try
            Dim sSQL As String = ""

            If sListOfBatchCardIDs = "" Then
                Exit Try
            End If

            'collect the procedure records for this batch card 
            sSQL = "SELECT [FML_Procedure].* "
            sSQL &= " FROM [FML_BatchCard] "
            sSQL &= " LEFT JOIN [FML_Procedure] ON [FML_Procedure].ID = [FML_BatchCard].ProcedureID "
            sSQL &= " WHERE [FML_BatchCard].ID IN (" & sListOfBatchCardIDs & ")"

            'get the record
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    Dim lrow As Long
                    For lrow = 0 To ds.Tables(0).Rows.Count - 1
                        Dim typProcedure As New cls_FML_Procedure
                        If Not aProcBuff.ContainsKey(CLng(ds.Tables(0).Rows(lrow)("ID"))) Then
                            typProcedure = clsProcedure.Populate_FML_Procedure(ds, typConnection, lrow)
                            aProcBuff.Add(typProcedure.ID, typProcedure)
                        End If
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case DBConnector.TrueFalseErrorType.True
                    'no records found

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return aProcBuff
    End Function

    ''' <summary>
    ''' With a start date, only active TypeID 1 dates on or after that day are loaded. The
    ''' DATEADD/DATEDIFF pair strips the time, so a time later on the start day still counts.
    ''' Without a date, TypeID 1 dates are loaded whatever their Active value.
    ''' </summary>
    Public Function FillUnavailableDateBuffer( _
                            ByVal dtFromDate As Nullable(Of Date), _
                            ByVal typConnection As clsConnectionVars _
                            ) As SortedDictionary(Of Date, List(Of cls_UnavailableDates))
        Dim gsdUnavailableDateBuffer As New SortedDictionary(Of Date, List(Of cls_UnavailableDates))
        Try
            Dim strWhere As String = ""

            'Performance improvement : Restricting the records to be filled in buffer
            If dtFromDate.HasValue Then
                strWhere = " WHERE [Active] = 1 AND TypeID = 1 AND DATEADD(dd,0,DATEDIFF(DD,0,DateDayUnavail)) >= " & typConnection.dbcConnector.Date2SQL(dtFromDate.Value.Date)
            Else
                strWhere = " WHERE TypeId = 1"
            End If

            gsdUnavailableDateBuffer = _
                clsUnavailableDates.Get_AllUnavailableDates(typConnection, strWhere)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return gsdUnavailableDateBuffer
    End Function

    ''' <summary>
    ''' Reads the first row of FML_MasterBatchGetSubBatches. Column 0 is a comma list of batch card
    ''' IDs, and column 1 is a comma list of depths in the same positions. Entries are added in the
    ''' reverse order of that list. sBC_ID_List receives column 0 unchanged, and the buffer loaders
    ''' put it into IN clauses.
    ''' </summary>
    Public Shared Function FillListOfAllBatches(ByVal lMasterBatchID As Long, _
                          ByVal typConnection As clsConnectionVars, _
                          Optional ByVal bGetIDsOnly As Boolean = False, _
                          Optional ByRef sBC_ID_List As String = "" _
                          ) As List(Of clsBatchesToPlan)

        'lists the sequence of batches that need to be scheduled, and stores the level of dependency of each one
        Dim batches As New List(Of clsBatchesToPlan)

        Try
            ' A master batch ID of 0 returns an empty list without a query.
            If lMasterBatchID = 0 Then Exit Try

            'If the batch card has child batches, get the FG and its RM but not the tmMB
            'we need to loop thru the batch to find out of they have children
            Dim sSQL As String = "EXEC FML_MasterBatchGetSubBatches " & lMasterBatchID.ToString
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    Dim sBatches As String = CStr(ds.Tables(0).DefaultView(0)(0))
                    Dim sBatchDepths As String = CStr(ds.Tables(0).DefaultView(0)(1))
                    Dim myBatchArray() As String = sBatches.Split(","c)
                    Dim myDepthArray() As String = sBatchDepths.Split(","c)
                    ' Splitting an empty string gives one empty element, which here means no
                    ' batches.
                    If myBatchArray.Length = 1 And myBatchArray(0).Length = 0 Then
                        'there are no batches scheduled for this master batch
                        Exit Try
                    End If

                    'if the array is populated from the ending
                    'it will result in parents processed before children
                    Dim iTotalBatchCount = myBatchArray.Count - 1
                    For i As Integer = iTotalBatchCount To 0 Step -1

                        Dim bti As New clsBatchesToPlan
                        ' Parse throws on a non-numeric entry, and the depth list must be at least
                        ' as long as the ID list. Either failure is caught below and returns the
                        ' entries added so far, with sBC_ID_List left unset.
                        bti.lBatchCardID = Long.Parse(myBatchArray(i))
                        bti.iDepth = Integer.Parse(myDepthArray(i))
                        'Instantiate productgroupcode 
                        bti.sProductGroupCode = ""
                        bti.sBatchNumber = ""
                        batches.Add(bti)
                    Next
                    'getthe batchcardids
                    sBC_ID_List = sBatches
                    Exit Try

                Case DBConnector.TrueFalseErrorType.True
                    'there are no Master batches to plan
                    Exit Try

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Exit Try

            End Select

            'all subrecipes need to be scheduled
            'NB: the batch cards to be planned are sorted in descending order of depth of dependencies
            'i.e. parents come before children. This is to ensure that parents are scheduled before children
            'so that related activities in the whole master batch are scheduled from start
            'rather than just from the next preferred start date of the current child
            'i.e. all the activities of compatibles procedures that belong to different batch cards 
            'are run in tandem wherever possible
            'if BatchID is passed in then restrict the batches that the batch can be split into
            'NB we still need the ids of the MBs above this MB
            sSQL = " WHERE [MasterBatchID] = " & lMasterBatchID.ToString
            sSQL = clsBatchCard.GetSQL_FML_BatchCard(typConnection, sSQL)
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim plng As Long = CLng(ds.Tables(0).DefaultView(i).Item("ID"))
                Dim iCurrDepth As Integer = 1
                RecurseChildBatchCards(plng, bGetIDsOnly, iCurrDepth, batches, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try

        Return batches
    End Function

    ''' <summary>
    ''' The first query builds the dictionary of batch cards by ID, with the top-most master batch
    ''' fields and the formula code. Only when it returns rows does the second query set the product
    ''' flags, group, QA interval, status and completed quantity on the matching alBatchDetails
    ''' entries. Those entries are changed in place.
    ''' </summary>
    Private Shared Function FillBatchCardBuffer(ByVal alBatchDetails As List(Of clsBatchesToPlan), _
                                                    ByVal sListOfBatchCardIDs As String, _
                                                    ByVal typConnection As clsConnectionVars _
                                                    ) As SortedDictionary(Of Long, cls_FML_BatchCard)

        Dim bBatchCardsLoaded As Boolean
        Dim gBatchCard As New SortedDictionary(Of Long, cls_FML_BatchCard)

        Try
            Dim sSQL As String = ""

            If sListOfBatchCardIDs <> "" Then
                'get a dataset containing all the batchcards scheduled for this master batch
                sSQL = ""
                sSQL = "SELECT "
                sSQL &= " BC.* "
                'top most master batch notes instead of master batch notes in schedule view
                sSQL &= " ,ISNULL(MB.ID,0) AS TopMostMasterBatchID "
                sSQL &= " ,ISNULL(MB.Notes,'') AS TopMostMasterBatchNotes "
                sSQL &= " ,ISNULL(MB.BatchNumber,'') AS TopMostMasterBatchNumber "
                sSQL &= " ,[FML_Formula].Code AS FormulaCode "
                sSQL &= " FROM [FML_BatchCard] BC"
                sSQL &= " LEFT JOIN FML_BatchCard BCTOP ON BCTOP.ID = BC.TopMostBatchCardID "
                sSQL &= " LEFT JOIN FML_MasterBatch MB ON MB.ID = BCTOP .MasterBatchID "
                sSQL &= " LEFT JOIN [FML_Formula] ON [FML_Formula].ID = BC.FormulaID "
                sSQL &= " WHERE BC.ID IN (" & sListOfBatchCardIDs & ")"
                sSQL &= " ORDER BY BC.ID DESC "

                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                    Case DBConnector.TrueFalseErrorType.False
                        Dim lrow As Long
                        For lrow = 0 To ds.Tables(0).Rows.Count - 1
                            Dim lObjFMBC As New cls_FML_BatchCard
                            lObjFMBC = clsBatchCard.Populate_FML_BatchCard(ds, typConnection, lrow)

                            'display Formula Code in messages
                            lObjFMBC.Formula.Code = ds.Tables(0).Rows(lrow)("FormulaCode").ToString
                            ' IDs from one IN query on the primary key come back once each, so Add
                            ' does not meet a duplicate key.
                            gBatchCard.Add(lObjFMBC.ID, lObjFMBC)
                        Next lrow
                        bBatchCardsLoaded = True

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                            typConnection.dbcConnector.GetErrorException(), vbCritical)
                        Exit Try

                    Case DBConnector.TrueFalseErrorType.True
                        Exit Try
                End Select

                If bBatchCardsLoaded Then
                    sSQL = "SELECT [FML_BatchCard].* "
                    sSQL &= " ,[Param].FlagField1 "
                    sSQL &= " ,[Param].FlagField2 "
                    sSQL &= " ,[Param].FlagField3 "
                    sSQL &= " ,[Param].FlagField4 "
                    sSQL &= " ,[Product].ProductGroupID  "
                    sSQL &= " ,[Product].QATestInterval  "
                    'populate product code
                    sSQL &= " ,[Product].Code AS ProductCode  "

                    'product group code, needed for the next preferred start date for divided work centres
                    sSQL &= " ,[Param].Code As ProductGroupCode "
                    sSQL &= " FROM [FML_BatchCard] "
                    sSQL &= " LEFT JOIN [Product] ON [Product].ID = [FML_BatchCard].ProductID "
                    sSQL &= " LEFT JOIN [Param] ON [Param].ID = [Product].ProductGroupID "
                    sSQL &= " WHERE [FML_BatchCard].ID IN (" & sListOfBatchCardIDs & ")"
                    sSQL &= " ORDER BY [FML_BatchCard].ID DESC "

                    'get the record
                    ds = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                        Case DBConnector.TrueFalseErrorType.False
                            Dim lrow As Long
                            For lrow = 0 To ds.Tables(0).Rows.Count - 1
                                Dim lrow2 As Long
                                For lrow2 = 0 To alBatchDetails.Count - 1
                                    ' Linear search for each row, with Exit For after the first
                                    ' match. A card listed twice in alBatchDetails has only its
                                    ' first entry filled.
                                    If alBatchDetails(lrow2).lBatchCardID = _
                                                        ds.Tables(0).Rows(lrow)("ID") Then
                                        ' Any flag value above zero counts as set. Val of an empty
                                        ' field gives 0.
                                        alBatchDetails(lrow2).bIsFinishedGoods = _
                                                        Val(ds.Tables(0).Rows(lrow)("FlagField2").ToString) > 0
                                        alBatchDetails(lrow2).bIsPackaging = _
                                                        Val(ds.Tables(0).Rows(lrow)("FlagField3").ToString) > 0
                                        alBatchDetails(lrow2).bIsPrePack = _
                                                         Val(ds.Tables(0).Rows(lrow)("FlagField4").ToString) > 0
                                        alBatchDetails(lrow2).bIsRawMaterial = _
                                                         Val(ds.Tables(0).Rows(lrow)("FlagField1").ToString) > 0

                                        'This is used in Error, warning and information messages
                                        alBatchDetails(lrow2).sBatchNumber = _
                                                    CStr(ds.Tables(0).Rows(lrow)("BatchNumber"))

                                        'This is used in Error, warning and information messages
                                        alBatchDetails(lrow2).sProductGroupCode = _
                                                    ds.Tables(0).Rows(lrow)("ProductGroupCode").ToString

                                        'Get the Product ID
                                        alBatchDetails(lrow2).lProductGroupID = _
                                                    CLng(ds.Tables(0).Rows(lrow)("ProductGroupID").ToString)

                                        alBatchDetails(lrow2).iQATestInterval = _
                                                    CInt(Val(ds.Tables(0).Rows(lrow)("QATestInterval").ToString))


                                        'This is used in Error, warning and information messages
                                        alBatchDetails(lrow2).sProductCode = _
                                                    CStr(ds.Tables(0).Rows(lrow)("ProductCode"))

                                        'Get the StatusID
                                        alBatchDetails(lrow2).lStatusID = _
                                                    CLng(ds.Tables(0).Rows(lrow)("StatusID"))

                                        'Get the pending quantity
                                        alBatchDetails(lrow2).dCompletedQty = _
                                                    CDec(ds.Tables(0).Rows(lrow)("QtyCompleted"))

                                        Dim bIsBlend As String = _
                                            clsParamVar.GetValue(typConnection, _
                                                                 "PRODUCT_GROUP_FORMULA", _
                                                                 CType(4, ManageParameters.ReturnTypes), _
                                                                 alBatchDetails(lrow2).lProductGroupID, _
                                                                 CType(12, ManageParameters.ReturnTypes), _
                                                                 False, _
                                                                 False)


                                        Dim bIsPreWeigh As String = _
                                            clsParamVar.GetValue(typConnection, _
                                                                 "PRODUCT_GROUP_FORMULA", _
                                                                 CType(4, ManageParameters.ReturnTypes), _
                                                                 alBatchDetails(lrow2).lProductGroupID, _
                                                                 CType(11, ManageParameters.ReturnTypes), _
                                                                 False, _
                                                                 False)

                                        ' Only a parameter value of exactly 1 marks a batch as
                                        ' blend or pre-weigh.
                                        alBatchDetails(lrow2).bIsBlend = Val(bIsBlend) = 1
                                        alBatchDetails(lrow2).bIsPreWeigh = Val(bIsPreWeigh) = 1
                                        Exit For
                                    End If
                                Next lrow2
                            Next lrow
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                typConnection.dbcConnector.GetErrorException(), vbCritical)
                    End Select
                End If
            Else
                ' Reached only with an empty ID list. Each card is loaded on its own, and only
                ' sBatchNumber is set on the batch entry.
                Dim lObjFMBC As New cls_FML_BatchCard
                If Not alBatchDetails Is Nothing Then
                    Dim i As Integer
                    For i = 0 To alBatchDetails.Count - 1
                        lObjFMBC = clsBatchCard.GetFML_BatchCard(alBatchDetails(i).lBatchCardID, typConnection, False, False) '(ID, SQL table contents, Don't load Batch Card links, procedure information or procedure catches) 
                        alBatchDetails(i).sBatchNumber = lObjFMBC.BatchNumber
                        gBatchCard.Add(lObjFMBC.ID, lObjFMBC)
                    Next i
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return gBatchCard
    End Function

    ''' <summary>
    ''' Appends lBatchCardID, then, for a card with children, each child and its own children in
    ''' query order. iDepth is ByRef: it is raised by one before the children are visited, and
    ''' lowered by one after each card that has no children.
    ''' </summary>
    Private Shared Sub RecurseChildBatchCards(ByVal lBatchCardID As Long, _
                        ByVal bGetIDsOnly As Boolean, _
                        ByRef iDepth As Integer, _
                        ByRef alBatchDetailsArray As List(Of clsBatchesToPlan), _
                        ByVal typConnection As clsConnectionVars _
                        )
        'sub routine that recursively calls itself to identify all dependent batch cards

        Try

            Dim fmbc As New cls_FML_BatchCard
            Dim prod As New cls_Product
            Dim typBatchesToPlan As New clsBatchesToPlan

            'does the sub batch processes have a sub batch
            'get the id of the child 
            fmbc = clsBatchCard.GetFML_BatchCard(lBatchCardID, typConnection, False, False) '(ID, SQL table contents, Don't load Batch Card links, procedure information or procedure catches)
            'If the batch card has child batches, get the FG and its RM but not the tmMB
            'we need to loop thru the batch to find out of they have children
            If fmbc._HasChildren Then
                'we need to loop thru the batch to find out of they have children
                If Not bGetIDsOnly Then
                    'Protection against Nothing products
                    prod = clsProduct.GetProduct(typConnection, fmbc.ProductID, False, True)
                    'This call populate the productgroup id and return its code
                    'Note : If product is deleted, then productgroupid will be zero, therefore we are getting code as nothing
                    typBatchesToPlan.sProductGroupCode = _
                                    GetProductGroupCode(prod.ID, typBatchesToPlan.lProductGroupID, typConnection)
                Else
                    typBatchesToPlan.sProductGroupCode = ""
                End If

                'store the batch card details
                typBatchesToPlan.lBatchCardID = lBatchCardID
                typBatchesToPlan.iDepth = iDepth
                typBatchesToPlan.sBatchNumber = fmbc.BatchNumber
                alBatchDetailsArray.Add(typBatchesToPlan)

                'find out all children of this sub batch task
                'get the id of the child 
                Dim sWhere As String = " WHERE [ParentBatchCardID] = " & fmbc.ID
                Dim sSQL As String = clsBatchCard.GetSQL_FML_BatchCard(typConnection, sWhere)
                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                iDepth += 1 'increment the level of dependency for the next batch
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    'scan through child batches of the parent just compiled
                    Dim thischildid As Long = CLng(ds.Tables(0).DefaultView(i).Item("ID"))
                    'recurse(through) any sub batch cards that currently exist
                    RecurseChildBatchCards(thischildid, bGetIDsOnly, iDepth, alBatchDetailsArray, typConnection)

                Next i
            Else
                If Not bGetIDsOnly Then
                    'Protection against Nothing products
                    prod = clsProduct.GetProduct(typConnection, fmbc.ProductID, False, True)
                    'This call populate the productgroup id and return its code
                    'Note : If product is deleted, then productgroupid will be zero, therefore we are getting code as nothing
                    typBatchesToPlan.sProductGroupCode = _
                                    GetProductGroupCode(prod.ID, typBatchesToPlan.lProductGroupID, typConnection)
                Else
                    typBatchesToPlan.sProductGroupCode = ""
                End If

                'store the batch card details
                typBatchesToPlan.lBatchCardID = lBatchCardID
                typBatchesToPlan.iDepth = iDepth
                typBatchesToPlan.sBatchNumber = fmbc.BatchNumber
                alBatchDetailsArray.Add(typBatchesToPlan)

                iDepth -= 1 'reset back a level
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

#End Region

    Private Function ClearMasterBatchSchedules( _
                        ByVal bPromptIfExist As Boolean, _
                        ByVal typConnection As clsConnectionVars, _
                        Optional ByRef lBatchPlanHeaderID As Long = 0 _
                        ) As Boolean

        ' Deletes the BatchCardPlan rows of every batch card not flagged bDoNotChange. When such
        ' rows exist and bPromptIfExist is set, it asks first. Returns False when the operator
        ' answers No, when no card is eligible, or when the delete fails. lBatchPlanHeaderID
        ' receives the header ID found by the existence check, or 0 when no check ran.
        Dim bSuccess As Boolean
        Dim lHeaderID As Long

        Try
            Dim sListOfBatchCardIDs As String = ""
            Dim sSQL As String = ""

            If (_alBatches Is Nothing) OrElse (_alBatches.Count = 0) Then
                'buffers have not been loaded, must be a deletion
                If MasterBatchID = 0 Then
                    Return False
                End If
                If Not LoadBatchCardDetailBuffers(typConnection) Then
                    Return True
                End If
            End If

            Dim iListCount As Integer = 0
            ' Builds "[BatchCardID] IN (...)" without WHERE, and the same text serves both the
            ' existence check and the delete. Example: eligible cards 15 and 22 give [BatchCardID]
            ' IN (15,22).
            sSQL &= " [BatchCardID] IN ("

            For i As Integer = 0 To _alBatches.Count - 1
                If Not _alBatches.Item(i).bDoNotChange Then
                    If iListCount > 0 Then
                        sSQL &= ","
                    End If
                    sSQL &= CStr(_alBatches.Item(i).lBatchCardID)
                    iListCount += 1
                End If
            Next i
            sSQL &= ")"

            'if there is a message to show and batches exist
            If bPromptIfExist And iListCount > 0 Then
                Dim sWHERE As String = " WHERE " & sSQL
                If clsBatchCardPlan.ExistFML_BatchCardPlan( _
                                sWHERE, _
                                typConnection, _
                                0, _
                                0, _
                                0, _
                                lHeaderID, _
                                1) Then
                    If (typConnection.chlHandler.MLMsg_Handler("clsMasterBatchPlanning_1", (MsgBoxStyle.Question Or MsgBoxStyle.YesNo), _
                                                                New String() {_typMasterBatch.BatchNumber}) = MsgBoxResult.No) Then
                        Return False
                    End If
                End If
            End If

            ' With no eligible card no SQL is run and bSuccess stays False.
            If iListCount > 0 Then
                'exists so delete
                sSQL = clsBatchCardPlan.GetSQL_Delete_FML_BatchCardPlan(sSQL, typConnection)
                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            lBatchPlanHeaderID = lHeaderID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Clears all Schedules for the Master Batch
    ''' </summary>
    ''' <returns></returns>
    Public Function ClearSchedules( _
                        ByVal bPromptIfExist As Boolean, _
                        ByVal typConnection As clsConnectionVars _
                        ) As Boolean
        ' After a successful clear the buffers are marked for reload, so the next run reads fresh
        ' batch card data.
        Dim bSuccess As Boolean = False

        Try
            'load batches in master batch if not loaded already
            bSuccess = (LoadBatchCardDetailBuffers(typConnection))
            If bSuccess Then
                bSuccess = (ClearMasterBatchSchedules(bPromptIfExist, typConnection))
            End If
            'after clearing the schedule, use new code from the buffers
            If bSuccess Then
                RefreshBuffers(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function


    ''' <summary>
    ''' Only the key is reset. The buffers themselves stay until the next load replaces them.
    ''' </summary>
    Public Sub RefreshBuffers(ByVal typConnection As clsConnectionVars)
        'reset buffers so that the next call will reload them
        Try
            _lBufferBatchCardLoadedForMasterBatchID = 0 'reset the needed buffers
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    '''   Schedules all sub batches.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function ScheduleAllSubBatches(ByVal typConnection As clsConnectionVars) As Boolean

        Dim dStartDateStore As Nullable(Of Date)
        Dim dead As Nullable(Of Date)
        Dim dtActualEndDate As Date
        Dim dtActualStartDate As Date
        Dim bSuccess As Boolean = True
        Try
            Dim bProductHasChanged As Boolean = False
            Dim iCurrentBatchIncrement As Integer = 0

            Dim bMoveCloseToDueDate As Boolean = (ScheduleCloseToDueDate(typConnection))
            ' The time of day is dropped, so every pass starts at midnight of its start date.
            Dim dtStartDate As Date = DatePossibleStart.Value.Date

            ' Without a sales order due date dead stays empty, and AllocateSubBatches then skips
            ' both of its end-date checks.
            If DateSalesOrderDue.HasValue Then
                'Get the configured advance days for this sales order
                Call GetTopLevelFinishedProductSalesLeadTime(typConnection)
                ' The deadline for planning is the due date less the lead time of the top-level
                ' finished goods batch. Example: due 30 Jun with 3 days gives 27 Jun.
                dead = DateSalesOrderDue.Value.AddDays(_iFGSalesOrderLeadTime * -1)
            End If


            ' Retry loop for ScheduleCloseToDueDate. Each successful pass that still ends more
            ' than a day before the deadline moves the start date forward and plans again. When a
            ' pass fails after such a move, the loop goes back to the last start date that worked,
            ' turns moving off and plans once more at that date. A failure on the first pass ends
            ' the loop with bSuccess False. A success with moving off also ends it.
            While bSuccess

                ' Only True from the second pass on. The buffered current schedules go through
                ' RevertBufferCurrentSchedules before the same batches are planned again at the
                ' new start date.
                If bProductHasChanged Then

                    'update the schedule for the buffer of current schedules
                    'this way any updates caused by writing items for this product/subproduct group
                    'are available to the next one due to product grouping
                    If _dtvCurrentSchedules Is Nothing Then
                        ' With no buffered view loaded, the schedules of every batch card not
                        ' flagged bDoNotChange are deleted from the database without a prompt.
                        Call ClearMasterBatchSchedules(False, typConnection) 'clear all the schedules
                    End If

                    Call clsPlanningCommon.RevertBufferCurrentSchedules(_dtvCurrentSchedules, True, typConnection, 0)   'ignore backward time changes
                End If

                '-- now schedule AT THIS level
                bSuccess = AllocateSubBatches(dtStartDate, dead, dtActualEndDate, dtActualStartDate, typConnection)
                If bSuccess And bMoveCloseToDueDate Then
                    'time to advance the start date of the current schedules
                    Dim ts1 As TimeSpan = DateSalesOrderDue.Value.Subtract(dtActualEndDate)
                    ' dead always holds a value here. InitializeScheduling turns
                    ' ScheduleCloseToDueDate off when there is no due date, and dead is set
                    ' whenever a due date exists. Example: due 30 Jun with a lead time of 2 days
                    ' gives dead 28 Jun 00:00. An actual end of 20 Jun 10:00 then leaves a gap of
                    ' 7.58 days.
                    ts1 = dead.Value.Subtract(dtActualEndDate)
                    ' Stores the start date of this successful pass before it is moved on, so a
                    ' later failing pass can fall back to it.
                    dStartDateStore = New Nullable(Of Date)(dtStartDate)
                    ' A gap of one day or less counts as close enough, and the schedule just
                    ' planned is kept.
                    If Not (ts1.TotalDays > 1) Then Exit While

                    Dim lDaysToMoveBy As Integer = 1

                    ' The step is 1 day for a gap of up to 30 days and 7 days for anything above
                    ' 30, because Math.Min(7, gap) is 7 for every gap over 30. Example: a gap of
                    ' 45.2 days moves the start 7 days, and a gap of 12 days moves it 1 day.
                    If ts1.TotalDays > 60 Then lDaysToMoveBy = CInt(Math.Min(7, ts1.TotalDays))
                    If ts1.TotalDays > 30 Then lDaysToMoveBy = CInt(Math.Min(7, ts1.TotalDays))
                    iCurrentBatchIncrement += 1
                    ' Marks every later pass as a re-plan. That makes the next pass revert the
                    ' buffered current schedules first, and it makes the fall-back branch below
                    ' reachable.
                    bProductHasChanged = True
                    dtStartDate = dtStartDate.AddDays(lDaysToMoveBy)
                    'This error list has to be cleared each time sub batches are planned again
                    ErrorsEncountered.Clear()

                    '- Keep track of all initialization messages
                    ErrorsEncountered.AddRange(_alInitializationMessages)
                ElseIf bMoveCloseToDueDate And bProductHasChanged And Not bSuccess Then
                    ' Falls back to the last start date that planned successfully.
                    ' bMoveCloseToDueDate is switched off, so the pass that follows is the last
                    ' one.
                    dtStartDate = dStartDateStore.Value
                    bMoveCloseToDueDate = False
                    'This error list has to be cleared each time sub batches are planned again
                    ErrorsEncountered.Clear()

                    '- Keep track of all initialization messages
                    ErrorsEncountered.AddRange(_alInitializationMessages)

                    'Clear all common warning variables so that 
                    'common warning messages cannot be duplicated
                    '-- Procedure
                    _gllProcedureWarn.Clear()
                    '-- Formula
                    _gllFormulaWarn.Clear()
                    '-- WorkCentre preferred shift
                    _gllWarn_NoPreferredShift_WCWarn.Clear()
                    '-- UnavailableDates
                    _gllUnavailableDateWarn.Clear()

                    '-- Workcentre fixed capacity 
                    _gllWarn_WCFixedCapacityWarn.Clear()
                    '-- WorkCentre fixed capacity cannot fit shift
                    _gltypWarn_WCFixedCapacityCannotFitShiftWarn.Clear()

                    ' Forces one more pass at the fallen-back date. Without this the While
                    ' condition would end the loop on the failure, leaving nothing planned.
                    bSuccess = True
                Else
                    ' Success with moving off ends the loop here. A failure on the first pass
                    ' leaves bSuccess False, and the While condition stops it.
                    If bSuccess Then Exit While
                End If

            End While

            ' The buffered view is written out only when the loop ends in success. A failed run
            ' leaves the buffered rows unwritten.
            If bSuccess Then
                'this updates the buffered dataview with the end result of the last run of the schedules
                Call clsPlanningCommon.WriteOutBufferCurrentSchedules(_dtvCurrentSchedules, typConnection, Nothing, 0, False)

                ' ActualStartDate keeps its previous value when planning fails.
                _dtActualStartDate = dtActualStartDate
            End If

            'hides the progress bar and text
            If _prgProgressBar IsNot Nothing Then
                ' Hidden whether planning succeeded or failed.
                _prgProgressBar.Visible = False
                If _lblProgress IsNot Nothing Then
                    _lblProgress.Visible = False
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    '''   Gets the top level finished product sales lead time.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    Private Sub GetTopLevelFinishedProductSalesLeadTime(ByVal typConnection As clsConnectionVars)

        ' Takes the advance days of the first depth 1 finished goods batch in list order. With
        ' none, _iFGSalesOrderLeadTime keeps its previous value, which is 0 for a new instance.
        Try

            For iThisBC_Index As Integer = 0 To _alBatches.Count - 1

                '-- First batch card at depth 1 that satisfies this criteria
                ' that is the top most FG
                If 1 = _alBatches(iThisBC_Index).iDepth AndAlso _
                        _alBatches(iThisBC_Index).bIsFinishedGoods Then

                    _iFGSalesOrderLeadTime = _
                            _typAdvance.GetAdvanceDays(_alBatches(iThisBC_Index), typConnection)

                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''   Gets the total qty of this product from the current depth.
    ''' </summary>
    ''' <param name="iThisDepth">The i this depth.</param>
    ''' <param name="lProductID">The product ID.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function GetTotalQtyThisProduct( _
                            ByVal iThisDepth As Int32, _
                            ByVal lProductID As Long, _
                            ByVal typConnection As clsConnectionVars _
                            ) As Decimal
        ' Sums the quantity still to make for one product at one depth, and cards with nothing
        ' left add 0. Example: cards of 100 with 30 completed and of 50 with 60 completed give 70.
        Dim dQty As Decimal = 0

        Try
            Dim iThisBC_Index As Integer
            Dim typBC As cls_FML_BatchCard

            For iThisBC_Index = 0 To _alBatches.Count - 1

                If iThisDepth = _alBatches(iThisBC_Index).iDepth Then
                    If _sdBuffer_BatchCard(_alBatches(iThisBC_Index).lBatchCardID).ProductID = lProductID Then

                        typBC = _sdBuffer_BatchCard(_alBatches(iThisBC_Index).lBatchCardID)
                        If Convert.ToDouble(typBC.QtyCompleted) < typBC.Quantity Then
                            dQty += typBC.Quantity - Convert.ToDouble(typBC.QtyCompleted)
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try


        Return dQty
    End Function

    'fix up batch card links where necessary...deleted batch cards at lower levels can leave non-existent batch cards
    ' below this level

    ''' <summary>
    '''   Allocates the sub batches.
    ''' </summary>
    ''' <param name="dStartDate">The start date.</param>
    ''' <param name="dEndDate">The end date.</param>
    ''' <param name="dActualEndDate">The actual end date.</param>
    ''' <param name="dActualStartDate">The actual start date.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function AllocateSubBatches( _
                                    ByVal dStartDate As Date, _
                                    ByVal dEndDate As Nullable(Of Date), _
                                    ByRef dActualEndDate As Date, _
                                    ByRef dActualStartDate As Date, _
                                    ByVal typConnection As clsConnectionVars _
                                    ) As Boolean

        ' Plans every batch card once, each through its own clsBatchPlanning, deepest dependency
        ' level first and level 1 last. Start dates are chained: each card starts from where the
        ' one before it got to, plus advance days when a new level or master batch begins. Returns
        ' False as soon as one card cannot be planned or would finish after dEndDate.
        ' dActualEndDate and dActualStartDate are handed back to the caller.
        Dim bSuccess As Boolean = True

        Try
            Dim iThisBatchAdvanceDays As Integer = 0
            Dim iLastDependancyDepth As Integer

            Dim lLastThisBC_MasterBatchId As Long

            Dim bMasterBatchHasChanged As Boolean
            Dim bProductHasChanged As Boolean
            Dim blnProductChanged As Boolean

            Dim dtLastBatchTarget As Nullable(Of Date)
            Dim dtShiftCanStart As Nullable(Of Date)
            Dim dtStartOfLastBatch As Date
            Dim typActualStartDate As Nullable(Of Date)
            Dim typNewActivityStartDate As Nullable(Of Date)

            'Maximum Batch Card Depth
            Dim iMaxBatchCardDepth As Integer = GetMaximumBatchCardDepth(typConnection)

            Dim iBatchAdvanceDays As Integer
            Dim sInfoMsg As String = ""

            Dim typLastBC As clsBatchesToPlan

            'Instantiate the object for batch to plan
            typLastBC = New clsBatchesToPlan

            ' Before the first card is planned, both the target and the start of the last batch
            ' are the pass start date.
            dtLastBatchTarget = dStartDate
            dtStartOfLastBatch = dStartDate
            '-- shifts can start from the start day
            dtShiftCanStart = dStartDate.Date


            'Clear collection objects once stored into main collection
            'so that objects are not duplicated if more than one 
            'Formula/Procedure/unavaibledates are used in a master batch
            '-- Procedure
            _gllProcedureWarn.Clear()
            '-- Formula
            _gllFormulaWarn.Clear()
            '-- UnavailableDates
            _gllUnavailableDateWarn.Clear()
            '-- WorkCentre preferred shift
            _gllWarn_NoPreferredShift_WCWarn.Clear()
            '-- Workcentre fixed capacity 
            _gllWarn_WCFixedCapacityWarn.Clear()
            '-- WorkCentre fixed capacity cannot fit shift
            _gltypWarn_WCFixedCapacityCannotFitShiftWarn.Clear()


            '-- this loop calls the batch planning code for each batch card and sorts out start/end times etc
            If _alBatches.Count > 0 Then
                ' Without batches typLastBC stays a blank clsBatchesToPlan, so the finished goods
                ' check after the loop is False.
                typLastBC = _alBatches(0)  ' we choose the highest level for issuing of advanced days info
            End If

            Dim BuffLastMasterBatchID As Long
            Dim BuffLastProductID As Long
            'to show progress feature
            Dim lProgressCount As Integer
            Dim iProgressIncrement As Integer 'increment when pbrProgress is filled

            'Show progress
            'Load batch card information one by one allowing for dependency
            'schedule all batches that have the maximum dependency number, then the next highest, etc
            'until we get to 1 (the top and root level)

            'Setting up progress bar
            If _prgProgressBar IsNot Nothing Then
                'fix for the divide by zero exception when the progress bar has a maximum value of zero.
                _prgProgressBar.Value = 0
                _prgProgressBar.Minimum = 0
                ' Example: 12 batches with a maximum depth of 3 give a maximum of 36, because each
                ' depth walks the whole list once.
                _prgProgressBar.Maximum = (_alBatches.Count * iMaxBatchCardDepth)
                _prgProgressBar.Visible = True
                _prgProgressBar.Invalidate()
                _prgProgressBar.Update()

                'get the progress bar size to display the progress of process
                If _prgProgressBar.Maximum <= 100 Then
                    iProgressIncrement = 1
                Else
                    ' Above 100 steps the bar moves only every Maximum/100 batches. Example: a
                    ' Maximum of 360 gives an increment of 4 (3.6 rounded by CInt). A Maximum of
                    ' 250 gives 2, because CInt rounds 2.5 to even.
                    iProgressIncrement = CInt(_prgProgressBar.Maximum / 100)
                End If
                'set the progress bar caption and size
                If Not _lblProgress Is Nothing Then
                    If Not _lblProgress.Visible Then
                        _lblProgress.Visible = True
                        _lblProgress.Text = "Scheduling..."
                        _lblProgress.Invalidate()
                        _lblProgress.Update()
                    End If
                End If
            End If

            ' Every depth walks the whole of _alBatches, so the list order decides the order of
            ' cards within one level.
            For iDependancyDepth As Integer = iMaxBatchCardDepth To 1 Step -1

                ' True only for the first batch found at each depth. It is reset once that batch
                ' has been planned.
                blnProductChanged = True
                For iThisBC_Index As Integer = 0 To _alBatches.Count - 1

                    If _alBatches.Item(iThisBC_Index).iDepth = iDependancyDepth Then

                        'Show progress of scheduling
                        If (_prgProgressBar IsNot Nothing) Then

                            ' The position counts the whole-list passes already done for deeper
                            ' levels. Example: with 12 batches and a maximum depth of 3, index 5
                            ' at depth 2 gives 5 + 1 * 12 = 17.
                            lProgressCount = iThisBC_Index + (iMaxBatchCardDepth - iDependancyDepth) * _alBatches.Count
                            'increment the progress bar when required
                            If (lProgressCount Mod iProgressIncrement) = 0 Then
                                _prgProgressBar.Value = lProgressCount
                                _prgProgressBar.Invalidate()
                                _prgProgressBar.Update()
                            End If
                        End If

                        'master batch card may have changed
                        bMasterBatchHasChanged = (BuffLastMasterBatchID <> _sdBuffer_BatchCard(_alBatches(iThisBC_Index).lBatchCardID).MasterBatchID)
                        bProductHasChanged = (BuffLastProductID <> _sdBuffer_BatchCard(_alBatches(iThisBC_Index).lBatchCardID).ProductID)

                        ' Both stored IDs start at 0, so the first batch planned always counts as
                        ' a change of master batch and of product.
                        BuffLastMasterBatchID = _sdBuffer_BatchCard(_alBatches(iThisBC_Index).lBatchCardID).MasterBatchID
                        BuffLastProductID = _sdBuffer_BatchCard(_alBatches(iThisBC_Index).lBatchCardID).ProductID

                        ' Advance days are worked out only for the first batch of each level above
                        ' the deepest, or when the master batch changes. Every other batch runs on
                        ' with 0 advance days.
                        If (blnProductChanged And (iMaxBatchCardDepth <> iDependancyDepth)) Or bMasterBatchHasChanged Then

                            '-- Need at least 1 day to set up the schedule
                            If iMaxBatchCardDepth = 1 Then
                                iThisBatchAdvanceDays = 1
                            ElseIf typLastBC.bIsBlend And _alBatches.Item(iThisBC_Index).bIsBlend Then
                                If GenerateINFOMessages And IsFlagSet(eBatchSchedulingFlags.ConsecutiveSchedules, typConnection) Then
                                    _alErrorMessages.Add(String.Format("INFO: No advance days. Blend into Blend") & vbCrLf)
                                End If
                            ElseIf typLastBC.bIsPreWeigh And _alBatches.Item(iThisBC_Index).bIsPreWeigh Then
                                If GenerateINFOMessages And IsFlagSet(eBatchSchedulingFlags.ConsecutiveSchedules, typConnection) Then
                                    _alErrorMessages.Add(String.Format("INFO: No advance days. Pre-Weigh into Pre-Weigh") & vbCrLf)
                                End If
                            Else
                                'Get the advance days from batch card and assign it to the batch card
                                'being planned
                                iThisBatchAdvanceDays = iBatchAdvanceDays

                                ' iBatchAdvanceDays and sInfoMsg were set after the previous card
                                ' was planned. The wait applied here is therefore the advance days
                                ' of that earlier, deeper card, and so is the message.
                                If GenerateINFOMessages And Not sInfoMsg Is Nothing Then
                                    _alErrorMessages.Add(sInfoMsg)
                                End If
                            End If

                            ' A new level starts its shifts from the shift start of the last block
                            ' planned.
                            If typNewActivityStartDate.HasValue Then
                                dtShiftCanStart = typNewActivityStartDate
                            End If

                        Else
                            iThisBatchAdvanceDays = 0
                        End If

                        'At top level default advance days will be changed with configured advance days assigned by user in the popup, if situation permits
                        If dEndDate.HasValue And dtLastBatchTarget.HasValue Then
                            'Checking if the scheduling of subbatches is possible, then only proceed to the next batches
                            'If it is not possible, providing a message to the user before exit
                            Dim timespanNotPossible As TimeSpan = dEndDate.Value.Subtract(dtLastBatchTarget.Value.AddDays(iThisBatchAdvanceDays))
                            ' Example: an end date of 10 Jun 00:00, a last target of 8 Jun 14:00
                            ' and 2 advance days give 10 Jun 14:00. totalDays is then -0.58, so
                            ' this card fails before it is planned.
                            Dim totalDays As Double = timespanNotPossible.TotalDays
                            If totalDays < 0 Then
                                bSuccess = False
                                _alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} - {1} not scheduled", _
                                _alBatches.Item(iThisBC_Index).lBatchCardID, _
                                _alBatches.Item(iThisBC_Index).sBatchNumber) & vbCrLf)
                                Exit For
                            End If
                        End If

                        'Initialise new instance of  the BatchPlanning
                        'initialise Batch Contents as Master Batch Level
                        Dim typBCPlan As New clsBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, ScheduleType, typConnection)

                        'Schedule Flags Populated
                        typBCPlan.ScheduleFlags = Me.ScheduleFlags

                        'This is used to generate Info and Warning message
                        typBCPlan.GenerateINFOMessages = GenerateINFOMessages
                        typBCPlan.GenerateWARNMessages = GenerateWARNMessages

                        'Warning messages are disabled at batch level since it cannot be duplicated
                        'hence the list is copied from batch card planning class directly
                        '-- Procedure
                        typBCPlan._ProcedureWarnings = _gllProcedureWarn

                        '-- Formula
                        typBCPlan._FormulaWarnings = _gllFormulaWarn

                        '-- UnavailableDates
                        typBCPlan._UnavailableDateWarnings = _gllUnavailableDateWarn
                        '-- WorkCentre no preferred shift
                        typBCPlan._PreferredShiftWarnings = _gllWarn_NoPreferredShift_WCWarn

                        '-- WorkCentre fixed capacity 
                        typBCPlan._WorkCentreFixedCapacityWarnings = _gllWarn_WCFixedCapacityWarn

                        '-- WorkCentre fixed capacity cant fit shift
                        typBCPlan._WorkCentreFixedCapacityCannotFitShift = _gltypWarn_WCFixedCapacityCannotFitShiftWarn


                        ' populate buffers
                        typBCPlan._Buffer_Shifts = _sdBuffer_Shift
                        ' Buffers are handed in here and read back after planning, so what one
                        ' batch card loads is reused by the next.
                        typBCPlan._Buffer_BatchCards = _sdBuffer_BatchCard
                        typBCPlan._Buffer_Procedures = _sdBuffer_Procedure
                        typBCPlan._Buffer_FMWorkCentres = _sdBuffer_FMWorkCentre
                        typBCPlan._Buffer_ProcFinProd = _sdBuffer_ProcFinProd
                        typBCPlan._Buffer_UnavailableDates = _sdBuffer_UnavailableDate
                        typBCPlan._Buffer_CompletionsByShift = _sdBuffer_CompletionsByShift
                        typBCPlan._Buffer_WorkCentres = _sdBuffer_WorkCentre

                        'Current sql with parameter batchcard id / Product batch record ID

                        typBCPlan.CurrentSchedules = _dtvCurrentSchedules


                        typBCPlan._UseWriteFileBuffer = True
                        ' Every batch card must be in _sdBuffer_BatchCard. A missing key throws,
                        ' and the Catch marks the whole pass as failed.
                        typBCPlan.TopMostMasterBatchID = _sdBuffer_BatchCard(_alBatches.Item(iThisBC_Index).lBatchCardID)._TopMostMasterBatchID
                        typBCPlan.DependencyDepth = iDependancyDepth
                        'Need to give only batch card id to plan
                        typBCPlan.BatchCardID = _alBatches.Item(iThisBC_Index).lBatchCardID
                        'Pass BatchPlanHeaderID to clsBatchPlanning
                        typBCPlan.BatchPlanHeaderID = _lBatchPlanHeaderID

                        ' the next bit is quite important
                        ' if we are looking at consecutive schedules, then the masterbatch is planned 
                        ' a FULL day apart - see below
                        If IsFlagSet(eBatchSchedulingFlags.ConsecutiveSchedules, typConnection) Then
                            ' With consecutive schedules, a card with advance days waits that many
                            ' days after the previous target. With 0 advance days it starts at the
                            ' shift start carried over.
                            typBCPlan.DateMustBeReady = dEndDate
                            If iThisBatchAdvanceDays > 0 Then
                                ' Example: a previous target of 8 Jun 15:30 with 2 advance days
                                ' gives a possible start of 10 Jun 15:30.
                                If dtLastBatchTarget.HasValue Then typBCPlan.DatePossibleStart = dtLastBatchTarget.Value.AddDays(iThisBatchAdvanceDays)
                                If dtShiftCanStart.HasValue Then typBCPlan.DateShiftCanStart = dtShiftCanStart.Value.AddDays(iThisBatchAdvanceDays)
                            Else
                                If dtShiftCanStart.HasValue Then typBCPlan.DatePossibleStart = dtShiftCanStart
                                If dtShiftCanStart.HasValue Then typBCPlan.DateShiftCanStart = dtShiftCanStart
                            End If
                        ElseIf bProductHasChanged And (iDependancyDepth <> iLastDependancyDepth) Then
                            'This condition is executed most commonly
                            'e.g. if making bread then all the quantity of both buns and bread can be made
                            'first (or in a day) rather than as now, i.e.
                            'when a batch of bread is made, only the Wc will be blocked for that day and 
                            'the same Wc can be used to make the next day rather than by the end of the next day
                            ControlScheduleDates(typBCPlan, bProductHasChanged, dEndDate, dtStartOfLastBatch, typConnection)
                        ElseIf bProductHasChanged Then
                            ' The product changed within the same level, so dates are anchored to
                            ' the first start planned in this pass.
                            ControlScheduleDates(typBCPlan, bProductHasChanged, dEndDate, typActualStartDate.GetValueOrDefault(dtStartOfLastBatch), typConnection)
                        Else
                            ' Same product as the card before. dActualEndDate holds the last
                            ' planned start date, not an end, so this card runs on from there.
                            ControlScheduleDates(typBCPlan, bProductHasChanged, dEndDate, dActualEndDate, typConnection)
                        End If

                        'also set the number qty required at this lower level so that the workcentre solution is informed 
                        'the total of what is needed
                        'We should not be bothered if quantity has changed.
                        If bProductHasChanged Then
                            ' The total covers every card of this product at this depth, not just
                            ' this card. Example: cards still needing 70 and 50 give 120.
                            typBCPlan.PrepareForQuantity = GetTotalQtyThisProduct(iDependancyDepth, _
                                    _sdBuffer_BatchCard(_alBatches.Item(iThisBC_Index).lBatchCardID).ProductID, _
                                    typConnection)
                        End If

                        'Generating Batch schedules for each batch card
                        'add the list of batches failed to schedule at batch level
                        '-- this is where we actually get the next batch plan for the batchcard
                        'Parent of Sub Batch Card cannot not be scheduled if SubBatch Card not scheduled successfully
                        If typBCPlan.FindBatchSchedule(typConnection, 0D) Then

                            ' Errors and warnings are merged on both success and failure, so the
                            ' caller sees the messages from every card tried.
                            ErrorsEncountered.AddRange(typBCPlan.ErrorsEncountered)

                            Call MergeLists(_gllProcedureWarn, typBCPlan._ProcedureWarnings, typConnection)
                            Call MergeLists(_gllFormulaWarn, typBCPlan._FormulaWarnings, typConnection)
                            Call MergeLists(_gllUnavailableDateWarn, typBCPlan._UnavailableDateWarnings, typConnection)
                            Call MergeLists(_gllWarn_NoPreferredShift_WCWarn, typBCPlan._PreferredShiftWarnings, typConnection)
                            Call MergeLists(_gllWarn_WCFixedCapacityWarn, typBCPlan._WorkCentreFixedCapacityWarnings, typConnection)
                            Call MergeLists(_gltypWarn_WCFixedCapacityCannotFitShiftWarn, typBCPlan._WorkCentreFixedCapacityCannotFitShift, typConnection)

                            ' A card planned with no blocks leaves all carried dates unchanged.
                            If typBCPlan.PlannedNumberOfBlocks > 0 Then

                                'These date will be used for scheduling sub recipes

                                '-- Actual end date/start date scheduled
                                dActualEndDate = (typBCPlan.PlannedStartDates.Last)

                                ' Only the first block of the first card planned sets the pass
                                ' start, and ActualStartDate later comes from it.
                                If Not typActualStartDate.HasValue Then typActualStartDate = typBCPlan.PlannedStartDates.First

                                '-- Shift start and start date of this batch scheduled
                                dtShiftCanStart = typBCPlan.PlannedShiftStart.Last
                                dtStartOfLastBatch = typBCPlan.PlannedStartDates.First

                            End If

                        Else
                            bSuccess = False
                            'Keep track of all errors returned 
                            'No need to clear error list,it clears itself before planning any batch card
                            ErrorsEncountered.AddRange(typBCPlan.ErrorsEncountered)
                            'merge warning messages generated 
                            'by batch cards not planned at master batch level
                            Call MergeLists(_gllProcedureWarn, typBCPlan._ProcedureWarnings, typConnection)
                            Call MergeLists(_gllFormulaWarn, typBCPlan._FormulaWarnings, typConnection)
                            Call MergeLists(_gllUnavailableDateWarn, typBCPlan._UnavailableDateWarnings, typConnection)
                            Call MergeLists(_gllWarn_NoPreferredShift_WCWarn, typBCPlan._PreferredShiftWarnings, typConnection)
                            Call MergeLists(_gllWarn_WCFixedCapacityWarn, typBCPlan._WorkCentreFixedCapacityWarnings, typConnection)
                            Call MergeLists(_gltypWarn_WCFixedCapacityCannotFitShiftWarn, typBCPlan._WorkCentreFixedCapacityCannotFitShift, typConnection)

                            'Add message displayed in batch planning class to error list at scheduling page 
                            _alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} - {1} not scheduled", _
                                        _alBatches.Item(iThisBC_Index).lBatchCardID, _
                                        _alBatches.Item(iThisBC_Index).sBatchNumber) & vbCrLf)

                            Exit For
                        End If
                        'Since need to control subbatch dates at master batch level
                        Dim iBatchCardPlans = typBCPlan.PlannedNumberOfBlocks
                        Dim iPlannedDates = typBCPlan.PlannedStartDates.Count
                        ' The target is the end of the last block. Example: a last block starting
                        ' 8 Jun 09:00 with a duration of 6.5 hours gives 8 Jun 15:30. Schedules of
                        ' real production leave the target unchanged.
                        If typBCPlan.PlannedNumberOfBlocks > 0 AndAlso Not typBCPlan.ScheduleOfRealProduction Then
                            dtLastBatchTarget = (typBCPlan.PlannedStartDates.Last)
                            dtLastBatchTarget = dtLastBatchTarget.Value.AddHours(CDbl(typBCPlan.PlannedDuration.Last))
                            typNewActivityStartDate = typBCPlan.PlannedShiftStart.Last
                        End If

                        ' The same end-date test as before planning, now measured against the end
                        ' of the block just planned.
                        If dEndDate.HasValue And dtLastBatchTarget.HasValue And Not typBCPlan.ScheduleOfRealProduction Then
                            'Checking if the scheduling of subbatches is possible, then only proceed to the next batches
                            'If it is not possible, providing a message to the user before exit
                            Dim timespanNotPossible As TimeSpan = dEndDate.Value.Subtract(dtLastBatchTarget.Value.AddDays(iThisBatchAdvanceDays))
                            Dim totalDays As Double = timespanNotPossible.TotalDays
                            If totalDays < 0 Then
                                bSuccess = False
                                _alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} - {1} not scheduled", _
                                _alBatches.Item(iThisBC_Index).lBatchCardID, _
                                _alBatches.Item(iThisBC_Index).sBatchNumber) & vbCrLf)
                                Exit For
                            End If
                        End If
                        '-- Add the buffers to class level record object for next lap
                        _sdBuffer_ProcFinProd = typBCPlan._Buffer_ProcFinProd
                        _sdBuffer_CompletionsByShift = typBCPlan._Buffer_CompletionsByShift
                        _sdBuffer_UnavailableDate = typBCPlan._Buffer_UnavailableDates
                        _sdBuffer_Shift = typBCPlan._Buffer_Shifts
                        _sdBuffer_WorkCentre = typBCPlan._Buffer_WorkCentres

                        'reset the product changed flag for the rest of this depth
                        blnProductChanged = False

                        '-- We need the batch advance days, since what we are doing here is making sure
                        '   that the next lot of batch cards are scheduled ahead of the current batch card being planned
                        typLastBC = _alBatches(iThisBC_Index)

                        'A future day only needs to be scheduled ahead of another IF
                        'it is at the same master batch level - otherwise it is a run on
                        'GET advance days for this batch card
                        iBatchAdvanceDays = _typAdvance.GetAdvanceDays(typLastBC, typConnection)

                        'Compute advanced days
                        If iBatchAdvanceDays > 0 And IsFlagSet(eBatchSchedulingFlags.ConsecutiveSchedules, typConnection) Then
                            ' The message is held in sInfoMsg and added only when the next level
                            ' or master batch starts.
                            If iBatchAdvanceDays = 1 Then
                                sInfoMsg = String.Format("INFO: Advancing {0} day due to {1} in Batch {2}, Product {3}", _
                                                                    iBatchAdvanceDays, _
                                                                    _typAdvance.DescribeAdvanceDays(typLastBC, typConnection), _
                                                                    _alBatches(iThisBC_Index).sBatchNumber, _
                                                                    _alBatches(iThisBC_Index).sProductCode) & vbCrLf
                            Else
                                sInfoMsg = String.Format("INFO: Advancing {0} days due to {1} in Batch {2}, Product {3}", _
                                                                    iBatchAdvanceDays, _
                                                                    _typAdvance.DescribeAdvanceDays(typLastBC, typConnection), _
                                                                    _alBatches(iThisBC_Index).sBatchNumber, _
                                                                    _alBatches(iThisBC_Index).sProductCode) & vbCrLf
                            End If

                        End If

                        'set the last batchcard content level
                        iLastDependancyDepth = iDependancyDepth

                        ' last MB/P IDs
                        lLastThisBC_MasterBatchId = typBCPlan.ToWorkCentreID
                    End If
                Next
                '-- the next iteration of batches in the chain must be done on same day as last batch, thereby saving time
                '   and ensuring as many preceding (more important than next batches) activities have been scheduled.
                dtShiftCanStart = dtLastBatchTarget
                ' A failed card stops all remaining depths as well as the current one.
                If Not bSuccess Then
                    Exit For
                End If
            Next

            'Completes the progress bar
            If _prgProgressBar IsNot Nothing Then
                ' Filled to the maximum whether planning succeeded or not.
                _prgProgressBar.Value = _prgProgressBar.Maximum
                _prgProgressBar.Invalidate()
                _prgProgressBar.Update()
            End If

            'display warning based on the finished product sales lead time
            If typLastBC.bIsFinishedGoods And bSuccess Then
                Dim iNewActAdvanceDays As Integer
                iNewActAdvanceDays = _typAdvance.GetAdvanceDays(typLastBC, typConnection)
                If iNewActAdvanceDays > 0 Then
                    ' dActualEndDate is ByRef, so the caller measures its gap to the due date from
                    ' this shifted date. Example: a last planned start of 12 Jun with 2 advance
                    ' days gives 14 Jun.
                    dActualEndDate = dActualEndDate.AddDays(iNewActAdvanceDays)
                    If iNewActAdvanceDays = 1 Then
                        sInfoMsg = String.Format("INFO: Batch Card {0} {1} of {2} day results in the Date ready of {3:D}", _
                                                                    typLastBC.sBatchNumber, _
                                                                    _typAdvance.DescribeAdvanceDays(typLastBC, typConnection), _
                                                                    iNewActAdvanceDays, _
                                                                    dActualEndDate) & vbCrLf
                    Else
                        sInfoMsg = String.Format("INFO: Batch Card {0} {1} of {2} days results in the Date ready of {3:D}", _
                                                                    typLastBC.sBatchNumber, _
                                                                    _typAdvance.DescribeAdvanceDays(typLastBC, typConnection), _
                                                                    iNewActAdvanceDays, _
                                                                    dActualEndDate) & vbCrLf
                    End If

                    If GenerateINFOMessages And bSuccess And Not sInfoMsg Is Nothing Then
                        _alErrorMessages.Add(sInfoMsg)
                    End If
                End If

            End If

            If bSuccess And typActualStartDate.HasValue Then
                ' On failure dActualStartDate is left as the caller passed it.
                dActualStartDate = typActualStartDate.Value
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            ' Any exception counts as a failed pass, so the caller's fall-back logic still
            ' applies.
            bSuccess = False
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    '''   Controls the schedule dates.
    ''' </summary>
    ''' <param name="typBCPlan">The batch card plan class.</param>
    ''' <param name="bProductHasChanged">Has the product changed only.</param>
    ''' <param name="dEndDate">The latest  ready by date.</param>
    ''' <param name="dtnStartOfLastBatch">The start of last batch.</param>
    ''' <param name="typConnection">The connection.</param>
    Private Sub ControlScheduleDates( _
                            ByRef typBCPlan As clsBatchPlanning, _
                            ByVal bProductHasChanged As Boolean, _
                            ByVal dEndDate As Nullable(Of Date), _
                            ByVal dtnStartOfLastBatch As Date, _
                            ByVal typConnection As clsConnectionVars _
                            )
        ' Sets DatePossibleStart, DateShiftCanStart and DateMustBeReady on typBCPlan when
        ' consecutive schedules are off. On a product change, the start is taken from the buffered
        ' schedules of batches whose parent is this card. It is the latest of each formula's
        ' earliest BatchDateTime, or dtnStartOfLastBatch when there are no such rows.
        Dim dtLatestDate As Nullable(Of Date)
        Try
            Dim sSQL As String = ""

            If bProductHasChanged Then
                'if the product changed then new product type could be earlier
                'than the other batchcard versions in the schedule

                sSQL = " ParentBatchCardID = " & typBCPlan.BatchCardID

                'Discarding the activity start date
                _dtvCurrentSchedules.RowFilter = sSQL
                'Ensure that next schedule depends on earliest schedule entry
                If _dtvCurrentSchedules.Count > 0 Then
                    ' Sorting groups each formula's rows together, with its earliest BatchDateTime
                    ' first, and only that first row per formula is compared. Example: formula 7
                    ' with an earliest row of 9 Jun 09:00 and formula 8 with 10 Jun 07:00 give 10
                    ' Jun 07:00.
                    _dtvCurrentSchedules.Sort = " FormulaID, BatchDateTime "
                    Dim lFormulaIDStore As Long = 0
                    Dim lFormulaID As Long = CLng(_dtvCurrentSchedules(0)("FormulaID"))
                    For i As Integer = 0 To _dtvCurrentSchedules.Count - 1
                        If CLng(_dtvCurrentSchedules(i)("FormulaID")) <> lFormulaIDStore Then
                            If dtLatestDate.HasValue Then
                                If dtLatestDate < _dtvCurrentSchedules(i)("BatchDateTime") Then
                                    dtLatestDate = _dtvCurrentSchedules(i)("BatchDateTime")
                                End If
                            Else
                                dtLatestDate = _dtvCurrentSchedules(i)("BatchDateTime")
                            End If
                        End If
                        lFormulaIDStore = CLng(_dtvCurrentSchedules(i)("FormulaID"))
                    Next
                    _dtvCurrentSchedules.Sort = ""
                Else
                    dtLatestDate = dtnStartOfLastBatch
                End If
                ' The filter and sort are cleared because the same view is used by the next batch
                ' card and is written out at the end. A leftover filter would hide rows from both.
                _dtvCurrentSchedules.RowFilter = ""

                sSQL = " ID <=0 "
                _dtvCurrentSchedules.RowFilter = sSQL
                'Product Has Changed then last batch can't start before current batch can start
                'Problem due to a current schedule for the same shift having an end time. 
                If _dtvCurrentSchedules.Count > 0 Then
                    ' Any buffered row with an ID of zero or below pushes the start 8 hours later.
                    ' Example: 10 Jun 07:00 becomes 10 Jun 15:00.
                    dtLatestDate = dtLatestDate.Value.AddHours(8)
                End If
                _dtvCurrentSchedules.RowFilter = ""

                typBCPlan.DatePossibleStart = dtLatestDate.Value
                typBCPlan.DateShiftCanStart = dtLatestDate.Value
            Else
                dtLatestDate = dtnStartOfLastBatch
                typBCPlan.DatePossibleStart = dtLatestDate.Value
                typBCPlan.DateShiftCanStart = dtLatestDate.Value
            End If

            ' dEndDate is passed on every path, and it is empty when there is no sales order due
            ' date.
            typBCPlan.DateMustBeReady = dEndDate

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    '''   Gets the Product Group code.
    ''' </summary>
    ''' <param name="lProductID">The product ID.</param>
    ''' <param name="lProductGroupID">The product group ID.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Public Shared Function GetProductGroupCode( _
                     ByVal lProductID As Long, _
                     ByRef lProductGroupID As Long, _
                     ByVal typConnection As clsConnectionVars _
                     ) As String

        ' Returns the group code in the current language and sets lProductGroupID. An unknown
        ' product returns an empty string and leaves lProductGroupID unchanged. A product without
        ' a group gives 0 through Val.
        Dim sProductGroup As String = ""

        Try
            Dim sSQL As String = ""

            sSQL = " SELECT "
            sSQL &= "  [Product].[ID] "
            sSQL &= ", [Product].[ProductGroupID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_Group", "P_Group_ML", "ProductGroupCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_Group", "P_Group_ML", "ProductGroupDesc")
            sSQL &= " FROM [Product] "
            sSQL &= " LEFT JOIN Param AS P_Group ON P_Group.ID = Product.ProductGroupID "
            sSQL &= " LEFT JOIN Param_ML AS P_Group_ML ON (P_Group_ML.ParamID = P_Group.ID "
            sSQL &= " AND P_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            sSQL &= " WHERE Product.ID = " & lProductID.ToString

            'get the record
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    sProductGroup = ds.Tables(0).DefaultView(0)("ProductGroupCode").ToString()
                    lProductGroupID = CLng(Val(ds.Tables(0).DefaultView(0)("ProductGroupID").ToString()))
                Case DBConnector.TrueFalseErrorType.True
                    'ds is empty
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sProductGroup
    End Function

    'Get maximum batch card depth
    ''' <summary>
    '''   Gets the maximum batch card depth.
    ''' </summary>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Private Function GetMaximumBatchCardDepth( _
                                            ByVal typConnection As clsConnectionVars _
                                              ) As Integer
        ' Returns 0 for an empty list. That skips the depth loop and gives the progress bar a
        ' maximum of 0.
        Dim iDepth As Integer = 0
        Try

            For i As Integer = 0 To _alBatches.Count - 1
                If _alBatches(i).iDepth > iDepth Then
                    iDepth = _alBatches(i).iDepth
                End If
            Next i
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return iDepth

    End Function


    ''' <summary>
    '''   Merges the lists.
    ''' </summary>
    ''' <param name="gllLHSList">The LHS list.</param>
    ''' <param name="gllRHSList">The RHS list.</param>
    ''' <param name="typConnection">The connection.</param>
    Private Sub MergeLists( _
                ByRef gllLHSList As List(Of Long), _
                ByRef gllRHSList As List(Of Long), _
                ByVal typConnection As clsConnectionVars)
        ' Adds to gllLHSList each item it does not yet contain, keeping its order. Duplicates
        ' already in gllLHSList stay.
        Try
            'This function is used to merge the two lists and ensures 
            'all the value are present in left hand side list
            For Each lItem As Long In gllRHSList
                If Not (gllLHSList.Contains(lItem)) Then
                    gllLHSList.Add(lItem)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''   Merges the lists.
    ''' </summary>
    ''' <param name="gllLHSList">The LHS list.</param>
    ''' <param name="gllRHSList">The RHS list.</param>
    ''' <param name="typConnection">The connection.</param>
    Private Sub MergeLists( _
                    ByRef gllLHSList As List(Of clsPlanningCommon.clsWCShift), _
                    ByRef gllRHSList As List(Of clsPlanningCommon.clsWCShift), _
                    ByVal typConnection As clsConnectionVars)
        Try
            'This function is used to merge the two lists and ensures 
            'all the value are present in left hand side list
            For Each lItem As clsPlanningCommon.clsWCShift In gllRHSList
                ' Contains uses the Equals of clsWCShift to decide what is already present.
                If Not (gllLHSList.Contains(lItem)) Then
                    gllLHSList.Add(lItem)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub


    Public Function LoadSchedulesToGrid(ByRef grdToLoad As XtraDBGrid, _
                         ByVal typConnection As clsConnectionVars) As Boolean


        ' Lists all schedules of the master batch's batch cards. Uses _alBatches when the buffers
        ' belong to this master batch, and otherwise loads only the IDs. An empty list becomes
        ' WHERE 0=1, because IN () is not valid SQL.
        Dim bLoaded As Boolean = False

        Try

            Call InitializeGrid(grdToLoad, typConnection)

            'if no master batch id given then exit the sub
            If _lMasterBatchID = 0 Then
                ' An empty grid is still shown for master batch 0.
                Call ListScheduleInGrid(grdToLoad, "WHERE 0=1", typConnection)
                Return False
            End If

            Dim alAllBatches As New List(Of clsBatchesToPlan)
            Dim sWhere As String = ""

            'load batches in master batch if not loaded already
            If _lBufferBatchCardLoadedForMasterBatchID <> _lMasterBatchID Then
                alAllBatches = FillListOfAllBatches(_lMasterBatchID, typConnection, True)
            Else
                alAllBatches = _alBatches
            End If
            If alAllBatches Is Nothing Then
                Exit Try
            End If

            'build up the main part of the where clause
            sWhere = "WHERE BatchCardID IN ("
            For i As Integer = 0 To alAllBatches.Count - 1
                If i > 0 Then sWhere &= ","
                sWhere &= alAllBatches.Item(i).lBatchCardID.ToString
            Next i
            sWhere &= ")"

            If alAllBatches.Count = 0 Then
                'no batchcards in this Master batch then don't show any schedules
                sWhere = " WHERE 0=1 "
            End If

            'call the display sub
            Call ListScheduleInGrid(grdToLoad, sWhere, typConnection)
            bLoaded = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bLoaded
    End Function

    ''' <summary>
    '''   Loads the master batch schedule to grid.
    ''' </summary>
    ''' <param name="lMasterBatchID">The MasterBatchID.</param>
    ''' <param name="grdToLoad">The grd to load.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    Public Shared Function LoadMasterBatchScheduleToGrid(ByVal lMasterBatchID As Long, _
                         ByRef grdToLoad As XtraDBGrid, _
                         ByVal typConnection As clsConnectionVars _
                         ) As Boolean

        ' Returns True for any master batch other than 0, even when listing the schedules failed.
        Dim bSuccess As Boolean = True
        Try

            InitializeGrid(grdToLoad, typConnection)

            'if no master batch id given then exit the sub
            If lMasterBatchID = 0 Then
                ListScheduleInGrid(grdToLoad, "WHERE 0=1", typConnection)
                Return False
            End If

            Dim alAllBatches As New List(Of clsBatchesToPlan)
            Dim sWhere As String = ""

            alAllBatches = FillListOfAllBatches(lMasterBatchID, typConnection, True)

            'build up the main part of the where clause
            sWhere = "WHERE BatchCardID IN ("
            For i As Integer = 0 To alAllBatches.Count - 1
                If i > 0 Then sWhere &= ","
                sWhere &= alAllBatches.Item(i).lBatchCardID.ToString
            Next i
            sWhere &= ")"

            If alAllBatches.Count = 0 Then
                'no batchcards in this Master batch then don't show any schedules
                sWhere = " WHERE 0=1 "
            End If

            'call the display sub
            ListScheduleInGrid(grdToLoad, sWhere, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bSuccess
    End Function

    Private Shared Sub InitializeGrid( _
                            ByRef grdToInit As XtraDBGrid, _
                            ByVal typConnection As clsConnectionVars _
                            )
        ' Both grid loaders call this, so they show the same grdPlanBatchCards layout.
        Try
            'initialise the grid
            grdToInit.BeginUpdate()
            grdToInit.InitialiseGrid("grdPlanBatchCards", typConnection.dbcConnector, _
                                     typConnection.chlHandler) 'grid name in VB code
            grdToInit.EndUpdate()

            'select the full row
            grdToInit.SelectFullRow = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Shared Function ListScheduleInGrid( _
                            ByRef grdToFill As XtraDBGrid, _
                            ByVal sWhereClause As String, _
                            ByVal typConnection As clsConnectionVars _
                            ) As Boolean


        ' sWhereClause replaces %WhereClause% in the grid SQL, so it must carry its own WHERE.
        ' Always returns True.
        Try
            grdToFill.BeginUpdate()
            grdToFill.SQLVariables("%WhereClause%") = sWhereClause
            grdToFill.RefreshData(False)
            grdToFill.EndUpdate()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return True
    End Function

    Private Sub LoadBufferCurrentSchedules( _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bForceReload As Boolean = False _
                                        )
        ' Reads the existing BatchCardPlan rows once per run, so every batch card is planned
        ' against them without further queries. The window runs from one day before the start date
        ' to 10 days after the due date, or to one year after the start when there is no due date.
        ' Example: a start of 3 Jun and a due date of 20 Jun read 2 Jun to 30 Jun. Limited to
        ' _glWorkCentresID when that list has entries, and otherwise covers all work centres.
        Try
            If _dtvCurrentSchedules Is Nothing Or bForceReload Then
                Dim sWhere As String = ""
                Dim sSQL As String = ""

                'Save memory by only collecting current schedules in the start date range
                If Not DatePossibleStart.HasValue Then Exit Try

                sWhere &= " WHERE [ShiftStartDate] >= " & typConnection.dbcConnector.Date2SQL(DatePossibleStart.Value.Date.AddDays(-1))
                If DateSalesOrderDue.HasValue Then
                    sWhere &= " AND [ShiftStartDate] <= " & typConnection.dbcConnector.Date2SQL(DateSalesOrderDue.Value.Date.AddDays(10))
                Else
                    sWhere &= " AND [ShiftStartDate] <= " & typConnection.dbcConnector.Date2SQL(DatePossibleStart.Value.Date.AddYears(1))
                End If

                'collecting current schedules for selected workcentres
                If _glWorkCentresID.Count > 0 Then
                    Dim sWorkCentresID = String.Empty
                    For Each lID In _glWorkCentresID
                        If sWorkCentresID <> "" Then sWorkCentresID &= ","
                        sWorkCentresID &= lID.ToString
                    Next
                    sWhere &= " AND [WorkCentreID] IN (" & sWorkCentresID & ") "
                End If



                ' ORDER BY is appended to the WHERE text, so GetSQL_FML_BatchCardPlan must put
                ' sWhere at the end of its statement.
                sWhere &= " ORDER BY WorkCentreID,ShiftStartDate, ShiftID, BatchDateTime"
                sSQL = clsBatchCardPlan.GetSQL_FML_BatchCardPlan(typConnection, sWhere, 0)
                _dtvCurrentSchedules = typConnection.dbcConnector.GetDataView(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

#Region "Check Schedule Flag"

    ''' <summary>
    '''   Determines whether the flag is set for the current ScheduleFlags
    ''' </summary>
    ''' <param name="eFlagToCheck">The flag to check.</param>
    ''' <returns>
    '''   Returns True if flag set else returns false
    ''' </returns>
    Private Function IsFlagSet( _
                            ByVal eFlagToCheck As eBatchSchedulingFlags, _
                            ByVal typConnection As clsConnectionVars _
                            ) As Boolean
        Try
            Return clsPlanningCommon.IsFlagSet(ScheduleFlags, _
                                               eFlagToCheck, _
                                               typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        ' Reached only when the flag check throws.
        Return False
    End Function

#End Region


#Region "inner subclasses"

    'CLASS for storing batches to plan
    Public Class clsBatchesToPlan
        'holds the batches to plan and the dependancy level of the batch
        Public lBatchCardID As Long
        Public sProductGroupCode As String
        Public lProductGroupID As Long
        Public iQATestInterval As Integer
        Public bIsRawMaterial As Boolean
        Public bIsPackaging As Boolean
        ''' <summary>
        ''' Set from the product group flags in FillBatchCardBuffer, and only when that query
        ''' returns the card.
        ''' </summary>
        Public bIsFinishedGoods As Boolean
        Public bIsPrePack As Boolean
        Public bIsBlend As Boolean
        Public bIsPreWeigh As Boolean
        Public sBatchNumber As String
        Public sProductCode As String 'Product Batch Code 
        ''' <summary>
        ''' 1 is the top level, and children have higher values.
        ''' </summary>
        Public iDepth As Integer
        Public lStatusID As Long
        Public dCompletedQty As Decimal
        ''' <summary>
        ''' True for cards whose schedules are kept. ClearMasterBatchSchedules leaves them out.
        ''' </summary>
        Public bDoNotChange As Boolean
    End Class

#End Region

End Class
