Imports DBConnector
Imports ManageParameters

''' <summary>
''' Plans one batch card, or a selection of existing plans, onto the shifts of a work centre as
''' FML_BatchCardPlan rows. clsMasterBatchPlanning plans each card of a master batch through it,
''' and clsPlanMoveScheduledItems moves cards and plans with it.
''' With _UseWriteFileBuffer the new rows go into CurrentSchedules with ID 0 and the caller writes
''' them out (clsPlanningCommon.WriteOutBufferCurrentSchedules); without it they are written at
''' once. The shift load is read from CurrentSchedules, which is loaded here when not handed in.
''' </summary>
Public Class clsBatchPlanning

    ''' <summary>
    ''' Days after the first shift day that are searched for a free shift before planning gives up.
    ''' </summary>
    Private Const MAX_DAYS_TO_SEARCH As Integer = 366

    Private _eScheduleContents As eBatchSchedulingContents = eBatchSchedulingContents.Undefined
    Private _eScheduleType As eBatchSchedulingType = eBatchSchedulingType.Undefined
    Private _eScheduleFlags As eBatchSchedulingFlags = 0

    Private _lBatchCardID As Long
    Private _lBatchCardPlanID As Long
    Private _lBatchPlanHeaderID As Long
    Private _lTopMostMasterBatchID As Long
    Private _iDependencyDepth As Integer
    Private _lToWorkCentreID As Long
    Private _lToShiftID As Long
    Private _dtPossibleStart As Nullable(Of Date)
    Private _dtShiftCanStart As Nullable(Of Date)
    Private _dtMustBeReady As Nullable(Of Date)
    Private _decPrepareForQuantity As Decimal

    Private _bGenerateINFOMessages As Boolean = True
    Private _bGenerateWARNMessages As Boolean = True
    Private _bScheduleOfRealProduction As Boolean

    Private _dtvCurrentSchedules As DataView
    Private _alErrorMessages As New ArrayList
    Private _gldtPlannedStartDates As New List(Of Date)
    Private _gldtPlannedShiftStart As New List(Of Date)
    Private _gldecPlannedDuration As New List(Of Decimal)
    Private _gltypPlannedShifts As New List(Of cls_Shift)
    Private _gllPlannedNewBatchPlanIDs As New List(Of Long)
    Private _gltypShiftsToTidy As New List(Of clsShiftPlanning.clsShiftToTidy)
    Private _glLeaveLockedMasterBatchIDs As New List(Of Long)
    Private _glLeaveLockedBatchCardIDs As New List(Of Long)

    ''' <summary>
    ''' Rows added to CurrentSchedules by the current run, taken out again when the run fails.
    ''' </summary>
    Private _gldrwAddedRows As New List(Of DataRow)
    ''' <summary>
    ''' Rows of CurrentSchedules marked deleted by the current run, restored when the run fails.
    ''' </summary>
    Private _gldrwRemovedRows As New List(Of DataRow)
    ''' <summary>
    ''' The earliest time the next block may start; each placed block moves it to its own end.
    ''' </summary>
    Private _dtCursor As Date

    '-- Warning ID lists: an ID already listed gives no second WARN message.
    Public _ProcedureWarnings As New List(Of Long)
    Public _FormulaWarnings As New List(Of Long)
    Public _UnavailableDateWarnings As New List(Of Long)
    Public _PreferredShiftWarnings As New List(Of Long)
    Public _WorkCentreFixedCapacityWarnings As New List(Of Long)
    Public _WorkCentreFixedCapacityCannotFitShift As New List(Of clsPlanningCommon.clsWCShift)

    '-- Buffers handed in and read back by the callers, filled here as records are needed.
    Public _Buffer_Shifts As SortedDictionary(Of Long, cls_Shift)
    Public _Buffer_BatchCards As SortedDictionary(Of Long, cls_FML_BatchCard)
    Public _Buffer_BatchCardPlan As SortedDictionary(Of Long, cls_FML_BatchCardPlan)
    Public _Buffer_Procedures As SortedDictionary(Of Long, cls_FML_Procedure)
    Public _Buffer_FMWorkCentres As SortedDictionary(Of Long, List(Of cls_FML_FMWorkCentre))
    Public _Buffer_ProcFinProd As SortedDictionary(Of Long, SortedDictionary(Of Long, cls_FML_ProcedureFinProduct))
    Public _Buffer_UnavailableDates As SortedDictionary(Of Date, List(Of cls_UnavailableDates))
    Public _Buffer_CompletionsByShift As SortedDictionary(Of Long, DataSet)
    Public _Buffer_WorkCentres As SortedDictionary(Of Long, cls_MFG_WorkCentre)
    ''' <summary>
    ''' True: planned rows go into CurrentSchedules with ID 0 for the caller to write out.
    ''' </summary>
    Public _UseWriteFileBuffer As Boolean = False

#Region "Constructors"

    Public Sub New(ByVal ScheduleType As eBatchSchedulingType, ByVal typConnection As clsConnectionVars)
        Me.New(eBatchSchedulingContents.Undefined, ScheduleType, typConnection)
    End Sub

    Public Sub New(ByVal ScheduleContents As eBatchSchedulingContents, ByVal ScheduleType As eBatchSchedulingType, ByVal typConnection As clsConnectionVars)
        Try
            _eScheduleContents = ScheduleContents
            _eScheduleType = ScheduleType
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Properties"

    Public Property ScheduleContents() As eBatchSchedulingContents
        Get
            Return _eScheduleContents
        End Get
        Set(ByVal Value As eBatchSchedulingContents)
            _eScheduleContents = Value
        End Set
    End Property

    Public Property ScheduleFlags() As eBatchSchedulingFlags
        Get
            Return _eScheduleFlags
        End Get
        Set(ByVal Value As eBatchSchedulingFlags)
            _eScheduleFlags = Value
        End Set
    End Property

    Public Property BatchCardID() As Long
        Get
            Return _lBatchCardID
        End Get
        Set(ByVal Value As Long)
            _lBatchCardID = Value
        End Set
    End Property

    ''' <summary>
    ''' The existing plan to move. 0 plans the whole batch card.
    ''' </summary>
    Public Property BatchCardPlanID() As Long
        Get
            Return _lBatchCardPlanID
        End Get
        Set(ByVal Value As Long)
            _lBatchCardPlanID = Value
        End Set
    End Property

    ''' <summary>
    ''' The header written on new plans. A move of a plan that has a header sets it from that plan.
    ''' </summary>
    Public Property BatchPlanHeaderID() As Long
        Get
            Return _lBatchPlanHeaderID
        End Get
        Set(ByVal Value As Long)
            _lBatchPlanHeaderID = Value
        End Set
    End Property

    Public Property TopMostMasterBatchID() As Long
        Get
            Return _lTopMostMasterBatchID
        End Get
        Set(ByVal Value As Long)
            _lTopMostMasterBatchID = Value
        End Set
    End Property

    Public Property DependencyDepth() As Integer
        Get
            Return _iDependencyDepth
        End Get
        Set(ByVal Value As Integer)
            _iDependencyDepth = Value
        End Set
    End Property

    ''' <summary>
    ''' The destination work centre. 0 lets planning take the formula's work centre; afterwards it
    ''' holds the work centre planned on.
    ''' </summary>
    Public Property ToWorkCentreID() As Long
        Get
            Return _lToWorkCentreID
        End Get
        Set(ByVal Value As Long)
            _lToWorkCentreID = Value
        End Set
    End Property

    ''' <summary>
    ''' The destination shift, tried first even when the work centre does not list it.
    ''' </summary>
    Public Property ToShiftID() As Long
        Get
            Return _lToShiftID
        End Get
        Set(ByVal Value As Long)
            _lToShiftID = Value
        End Set
    End Property

    ''' <summary>
    ''' The earliest time a block may start.
    ''' </summary>
    Public Property DatePossibleStart() As Nullable(Of Date)
        Get
            Return _dtPossibleStart
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _dtPossibleStart = Value
        End Set
    End Property

    ''' <summary>
    ''' The earliest shift start looked at.
    ''' </summary>
    Public Property DateShiftCanStart() As Nullable(Of Date)
        Get
            Return _dtShiftCanStart
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _dtShiftCanStart = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, planning fails if a block would end after it.
    ''' </summary>
    Public Property DateMustBeReady() As Nullable(Of Date)
        Get
            Return _dtMustBeReady
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _dtMustBeReady = Value
        End Set
    End Property

    ''' <summary>
    ''' The total quantity of this product being prepared, checked against the work centre's
    ''' batch size. For a real schedule it replaces the card's own quantity.
    ''' </summary>
    Public Property PrepareForQuantity() As Decimal
        Get
            Return _decPrepareForQuantity
        End Get
        Set(ByVal Value As Decimal)
            _decPrepareForQuantity = Value
        End Set
    End Property

    Public Property GenerateINFOMessages() As Boolean
        Get
            Return _bGenerateINFOMessages
        End Get
        Set(ByVal Value As Boolean)
            _bGenerateINFOMessages = Value
        End Set
    End Property

    Public Property GenerateWARNMessages() As Boolean
        Get
            Return _bGenerateWARNMessages
        End Get
        Set(ByVal Value As Boolean)
            _bGenerateWARNMessages = Value
        End Set
    End Property

    Public Property CurrentSchedules() As DataView
        Get
            Return _dtvCurrentSchedules
        End Get
        Set(ByVal Value As DataView)
            _dtvCurrentSchedules = Value
        End Set
    End Property

    Public Property LeaveLocksForMasterBatch() As List(Of Long)
        Get
            Return _glLeaveLockedMasterBatchIDs
        End Get
        Set(ByVal Value As List(Of Long))
            _glLeaveLockedMasterBatchIDs = Value
        End Set
    End Property

    Public Property LeaveLocksForBatchCards() As List(Of Long)
        Get
            Return _glLeaveLockedBatchCardIDs
        End Get
        Set(ByVal Value As List(Of Long))
            _glLeaveLockedBatchCardIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' Messages of the last run, each starting ERROR:, WARN: or INFO:.
    ''' </summary>
    Public ReadOnly Property ErrorsEncountered() As ArrayList
        Get
            Return _alErrorMessages
        End Get
    End Property

    Public ReadOnly Property PlannedNumberOfBlocks() As Integer
        Get
            Return _gldtPlannedStartDates.Count
        End Get
    End Property

    ''' <summary>
    ''' Start of each block planned, in planning order.
    ''' </summary>
    Public ReadOnly Property PlannedStartDates() As List(Of Date)
        Get
            Return _gldtPlannedStartDates
        End Get
    End Property

    ''' <summary>
    ''' Start of the shift of each block planned.
    ''' </summary>
    Public ReadOnly Property PlannedShiftStart() As List(Of Date)
        Get
            Return _gldtPlannedShiftStart
        End Get
    End Property

    ''' <summary>
    ''' Hours of each block planned.
    ''' </summary>
    Public ReadOnly Property PlannedDuration() As List(Of Decimal)
        Get
            Return _gldecPlannedDuration
        End Get
    End Property

    Public ReadOnly Property PlannedShifts() As List(Of cls_Shift)
        Get
            Return _gltypPlannedShifts
        End Get
    End Property

    ''' <summary>
    ''' IDs of plans written to the database by this instance.
    ''' </summary>
    Public ReadOnly Property PlannedNewBatchPlanIDs() As List(Of Long)
        Get
            Return _gllPlannedNewBatchPlanIDs
        End Get
    End Property

    ''' <summary>
    ''' Shifts that plans left or joined, for the caller to lay out again.
    ''' </summary>
    Public ReadOnly Property ShiftsToTidy() As List(Of clsShiftPlanning.clsShiftToTidy)
        Get
            Return _gltypShiftsToTidy
        End Get
    End Property

    ''' <summary>
    ''' True when the batch card is already in production or cannot be scheduled, so its schedule
    ''' is the real one and was left as it is.
    ''' </summary>
    Public ReadOnly Property ScheduleOfRealProduction() As Boolean
        Get
            Return _bScheduleOfRealProduction
        End Get
    End Property

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Plans BatchCardID (or moves BatchCardPlanID) over the free time of the work centre's shifts,
    ''' splitting a block across shifts where ScheduleType allows it. With ConfirmRealSchedule it
    ''' plans nothing and checks the card's existing plans against what is still to make.
    ''' decBalance receives the card's planned quantity less the quantity still required: with
    ''' ConfirmRealSchedule a positive value is planned quantity no longer needed (already made);
    ''' otherwise it is 0 after success and minus the unplanned quantity after a failure.
    ''' </summary>
    Public Function FindBatchSchedule(ByVal typConnection As clsConnectionVars, ByRef decBalance As Decimal) As Boolean
        Dim bSuccess As Boolean = False
        Try
            ResetRun()
            Select Case _eScheduleContents
                Case eBatchSchedulingContents.Undefined
                    _alErrorMessages.Add("ERROR: Schedule Contents undefined" & vbCrLf)
                Case eBatchSchedulingContents.ConfirmRealSchedule
                    bSuccess = ConfirmRealSchedule(decBalance, typConnection)
                Case Else
                    bSuccess = PlanSelection(False, 0, decBalance, typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Moves the whole selection (every plan in _Buffer_BatchCardPlan, or every card in
    ''' _Buffer_BatchCards for the batch card contents) to ToWorkCentreID from the given shift on.
    ''' Each item is placed whole after what the shift already holds, even past the shift end, and
    ''' the next item follows it. decQuantityToSkip is a quantity at the start of the selection
    ''' that is left where it is.
    ''' </summary>
    Public Function ForceBatchSchedule(ByVal typConnection As clsConnectionVars, ByVal decQuantityToSkip As Decimal) As Boolean
        Dim bSuccess As Boolean = False
        Try
            ResetRun()
            Dim decBalance As Decimal = 0
            If _eScheduleContents = eBatchSchedulingContents.Undefined Or _eScheduleContents = eBatchSchedulingContents.ConfirmRealSchedule Then
                _alErrorMessages.Add("ERROR: Schedule Contents cannot be forced" & vbCrLf)
            Else
                bSuccess = PlanSelection(True, decQuantityToSkip, decBalance, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Makes the batch card's existing plans match the quantity still required, by the balance
    ''' FindBatchSchedule gave with ConfirmRealSchedule: a positive balance is taken off the
    ''' earliest plans, durations shrinking in proportion, and a negative one is added to the last
    ''' plan. A card without plans has nothing to align. With bUpdateBatchCardLinks the card and
    ''' master batch schedule dates are updated afterwards. decBalance is 0 after success.
    ''' </summary>
    Public Function AlignRealSchedule(ByRef decBalance As Decimal, ByVal bUpdateBatchCardLinks As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typBatchCard As cls_FML_BatchCard = GetBatchCard(_lBatchCardID, typConnection)
            If typBatchCard Is Nothing Then Return False
            If Not CheckLocks(typBatchCard, typConnection) Then Return False

            Dim glPlans As List(Of cls_FML_BatchCardPlan) = GetPlans(" WHERE [BatchCardID] = @BatchCardID ORDER BY [BatchDateTime], [ID]", New Hashtable From {{"@BatchCardID", typBatchCard.ID}}, typConnection)
            If glPlans.Count = 0 OrElse Math.Abs(decBalance) < 0.001D Then
                decBalance = 0
                Return True
            End If

            bSuccess = True
            If decBalance > 0 Then
                Dim decToRemove As Decimal = decBalance
                For Each typPlan As cls_FML_BatchCardPlan In glPlans
                    If decToRemove <= 0 Then Exit For
                    Dim decPlanQty As Decimal = ToBatchCardUOM(CDec(typPlan.Quantity), typPlan.UOMID, typBatchCard, typConnection)
                    AddShiftToTidy(typPlan.ShiftStartDate, typPlan.WorkCentreID, typPlan.ShiftID, typPlan.WarehouseID)
                    If decPlanQty <= decToRemove Then
                        decToRemove -= decPlanQty
                        bSuccess = clsBatchCardPlan.Delete_FML_BatchCardPlan(typPlan, typConnection)
                    Else
                        ' Example: a plan of 100 over 4 hours less 30 leaves 70 over 2.8 hours.
                        typPlan.DurationHours = typPlan.DurationHours * CDbl((decPlanQty - decToRemove) / decPlanQty)
                        typPlan.Quantity = typPlan.Quantity * CDbl((decPlanQty - decToRemove) / decPlanQty)
                        decToRemove = 0
                        bSuccess = clsBatchCardPlan.UpdateFML_BatchCardPlan(typPlan, typConnection)
                    End If
                    If Not bSuccess Then Exit For
                Next
            Else
                ' The shortfall joins the last plan: same day, shift and work centre, so the
                ' insert is merged into that plan.
                Dim typLast As cls_FML_BatchCardPlan = glPlans.Last
                Dim decLastQty As Decimal = ToBatchCardUOM(CDec(typLast.Quantity), typLast.UOMID, typBatchCard, typConnection)
                Dim typExtra As cls_FML_BatchCardPlan = CType(typLast.Clone, cls_FML_BatchCardPlan)
                Dim decExtraQty As Decimal = -decBalance
                typExtra.ID = 0
                typExtra.UOMID = typBatchCard.UOMID
                typExtra.Quantity = CDbl(decExtraQty)
                If decLastQty > 0 Then
                    typExtra.DurationHours = typLast.DurationHours * CDbl(decExtraQty / decLastQty)
                Else
                    typExtra.DurationHours = CDbl(clsBatchCard.GetBatchCardTimeDuration(typBatchCard, typConnection, decExtraQty))
                End If
                If typLast.UOMID <> typBatchCard.UOMID Then
                    typExtra.UOMID = typLast.UOMID
                    typExtra.Quantity = CDbl(clsUnitOfMeasure.GetUnitOfMeasureQty(typBatchCard.UOMID, typLast.UOMID, typBatchCard.ProductID, decExtraQty, typConnection))
                End If
                bSuccess = clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(typExtra, typConnection, _gllPlannedNewBatchPlanIDs)
                AddShiftToTidy(typLast.ShiftStartDate, typLast.WorkCentreID, typLast.ShiftID, typLast.WarehouseID)
            End If

            If bSuccess Then
                decBalance = 0
                If bUpdateBatchCardLinks Then
                    bSuccess = UpdateBatchCardLinks(typBatchCard, 0, typConnection)
                End If
            Else
                _alErrorMessages.Add(String.Format("ERROR: Schedule of Batch Card {0} not aligned", typBatchCard.BatchNumber) & vbCrLf)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Deletes the plans of BatchCardID (with BatchCardID 0, every plan under lTopMostMasterBatchID).
    ''' With bUpdateSchedule the shifts the plans left are laid out again and the schedule dates of
    ''' the batch card, its master batch and lTopMostMasterBatchID (or the card's own top-most
    ''' master batch when 0) are updated. Returns True when nothing was there to delete.
    ''' </summary>
    Public Function ClearSchedules(ByVal bUpdateSchedule As Boolean, ByVal lTopMostMasterBatchID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sWhere As String = ""
            Dim hshParameters As New Hashtable
            If _lBatchCardID > 0 Then
                sWhere = " [BatchCardID] = @BatchCardID "
                hshParameters("@BatchCardID") = _lBatchCardID
            End If
            If _lBatchCardID = 0 AndAlso lTopMostMasterBatchID > 0 Then
                sWhere = " [TopMostMasterBatchID] = @TopMostMasterBatchID "
                hshParameters("@TopMostMasterBatchID") = lTopMostMasterBatchID
            End If
            If sWhere = "" Then Return True

            ' The plans are read first so their shifts can be tidied once they are gone.
            Dim glPlans As List(Of cls_FML_BatchCardPlan) = GetPlans(" WHERE " & sWhere, hshParameters, typConnection)
            If glPlans.Count = 0 Then Return True

            bSuccess = typConnection.dbcConnector.ExecSQL(clsBatchCardPlan.GetSQL_Delete_FML_BatchCardPlan(sWhere, typConnection), hshParameters)
            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            For Each typPlan As cls_FML_BatchCardPlan In glPlans
                AddShiftToTidy(typPlan.ShiftStartDate, typPlan.WorkCentreID, typPlan.ShiftID, typPlan.WarehouseID)
                RemoveFromBuffer(typPlan.ID)
            Next

            If bUpdateSchedule Then
                For Each typTidy As clsShiftPlanning.clsShiftToTidy In _gltypShiftsToTidy
                    If Not (New clsShiftPlanning).TidyShiftPlan(typTidy.dtShiftStart, typTidy.lWorkCentreID, typTidy.lShiftID, typConnection) Then
                        bSuccess = False
                    End If
                Next
                If _lBatchCardID > 0 Then
                    Dim typBatchCard As cls_FML_BatchCard = clsPlanningCommon.GetBatchCardFromBuffer(_lBatchCardID, _Buffer_BatchCards, typConnection, True)
                    If Not UpdateBatchCardLinks(typBatchCard, lTopMostMasterBatchID, typConnection) Then bSuccess = False
                ElseIf Not clsBatchCardPlan.UpdateTopLevelMasterBatchWithSchedule(typConnection, lTopMostMasterBatchID, typConnection.dbcConnector.IsInTransaction()) Then
                    bSuccess = False
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' How far decQuantity lies from the nearest whole multiple of decMultiple, always 0 or more.
    ''' Example: 1050 with 500 gives 50, 980 with 500 gives 20. A multiple of 0 or less gives 0.
    ''' </summary>
    Public Shared Function GetMultipleOfDifference(ByVal decQuantity As Decimal, ByVal decMultiple As Decimal, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            If decMultiple <= 0 Then Return 0
            Return Math.Abs(decQuantity - Math.Round(decQuantity / decMultiple, MidpointRounding.AwayFromZero) * decMultiple)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

#End Region

#Region "Planning"

    ''' <summary>
    ''' Clears the results of an earlier run on this instance.
    ''' </summary>
    Private Sub ResetRun()
        _alErrorMessages.Clear()
        _gldtPlannedStartDates.Clear()
        _gldtPlannedShiftStart.Clear()
        _gldecPlannedDuration.Clear()
        _gltypPlannedShifts.Clear()
        _gldrwAddedRows.Clear()
        _gldrwRemovedRows.Clear()
        _bScheduleOfRealProduction = False
    End Sub

    ''' <summary>
    ''' Compares the card's existing plans with the quantity still to make. Fills the Planned
    ''' lists from those plans. True when they match within 0.001.
    ''' </summary>
    Private Function ConfirmRealSchedule(ByRef decBalance As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typBatchCard As cls_FML_BatchCard = GetBatchCard(_lBatchCardID, typConnection)
            If typBatchCard Is Nothing Then Return False

            Dim decRequired As Decimal = CDec(typBatchCard.Quantity)
            If _decPrepareForQuantity > 0 Then decRequired = _decPrepareForQuantity
            decRequired -= typBatchCard.QtyCompleted
            If decRequired < 0 Then decRequired = 0

            Dim decPlanned As Decimal = 0
            Dim glPlans As List(Of cls_FML_BatchCardPlan) = GetPlans(" WHERE [BatchCardID] = @BatchCardID ORDER BY [BatchDateTime], [ID]", New Hashtable From {{"@BatchCardID", typBatchCard.ID}}, typConnection)
            For Each typPlan As cls_FML_BatchCardPlan In glPlans
                decPlanned += ToBatchCardUOM(CDec(typPlan.Quantity), typPlan.UOMID, typBatchCard, typConnection)
                AddPlanned(typPlan.BatchDateTime, typPlan.ShiftStartDate, CDec(typPlan.DurationHours), GetShift(typPlan.ShiftID, typConnection))
            Next

            _bScheduleOfRealProduction = typBatchCard.QtyCompleted > 0
            decBalance = decPlanned - decRequired
            If Math.Abs(decBalance) < 0.001D Then
                decBalance = 0
                Return True
            End If
            If _bGenerateINFOMessages Then
                _alErrorMessages.Add(String.Format("INFO: Batch Card {0} has {1:n3} planned against {2:n3} still required", typBatchCard.BatchNumber, decPlanned, decRequired) & vbCrLf)
            End If
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Plans the items the contents name. bForce places each item whole (ForceBatchSchedule);
    ''' otherwise PlanOverManyDaysLeaveCurrent and MoveAnyExistingForward split a block over the
    ''' free time of several shifts and ForceIntoSingleShift keeps it whole in the first shift.
    ''' On failure the rows added to CurrentSchedules are taken out again.
    ''' </summary>
    Private Function PlanSelection(ByVal bForce As Boolean, ByVal decQuantityToSkip As Decimal, ByRef decBalance As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bSuccess As Boolean = True
            decBalance = 0

            _dtCursor = If(_dtPossibleStart.HasValue, _dtPossibleStart.Value, If(_dtShiftCanStart.HasValue, _dtShiftCanStart.Value, Today))

            Select Case _eScheduleContents
                Case eBatchSchedulingContents.MoveUplannedBatchCards, eBatchSchedulingContents.MoveWholeBatchCards, eBatchSchedulingContents.MoveAllRelatedBatchCards
                    Dim gllCardIDs As New List(Of Long)
                    If bForce AndAlso _Buffer_BatchCards IsNot Nothing Then
                        gllCardIDs.AddRange(_Buffer_BatchCards.Keys)
                    Else
                        gllCardIDs.Add(_lBatchCardID)
                    End If
                    For Each lCardID As Long In gllCardIDs
                        bSuccess = PlanBatchCard(lCardID, True, bForce, decQuantityToSkip, decBalance, typConnection)
                        If Not bSuccess Then Exit For
                    Next

                Case eBatchSchedulingContents.MoveExistingPlans
                    Dim gllPlanIDs As New List(Of Long)
                    If bForce AndAlso _Buffer_BatchCardPlan IsNot Nothing Then
                        gllPlanIDs.AddRange(_Buffer_BatchCardPlan.Keys)
                    Else
                        gllPlanIDs.Add(_lBatchCardPlanID)
                    End If
                    For Each lPlanID As Long In gllPlanIDs
                        bSuccess = MovePlan(lPlanID, bForce, decQuantityToSkip, decBalance, typConnection)
                        If Not bSuccess Then Exit For
                    Next

                Case Else
                    ' MasterBatchLevel, and a single plan handed in with any other contents.
                    If _lBatchCardPlanID > 0 Then
                        bSuccess = MovePlan(_lBatchCardPlanID, bForce, decQuantityToSkip, decBalance, typConnection)
                    Else
                        bSuccess = PlanBatchCard(_lBatchCardID, False, bForce, decQuantityToSkip, decBalance, typConnection)
                    End If
            End Select

            If Not bSuccess Then
                For Each drwRow As DataRow In _gldrwAddedRows
                    If drwRow.RowState <> DataRowState.Detached Then drwRow.Table.Rows.Remove(drwRow)
                Next
                For Each drwRow As DataRow In _gldrwRemovedRows
                    If drwRow.RowState = DataRowState.Deleted Then drwRow.RejectChanges()
                Next
                _gldrwAddedRows.Clear()
                _gldrwRemovedRows.Clear()
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Plans what is still to make of one batch card. With bReplaceExisting its current plans are
    ''' taken off the shifts first and deleted once the new ones are placed. A card that cannot be
    ''' scheduled (completed, cancelled, in production) is left as it is.
    ''' </summary>
    Private Function PlanBatchCard(ByVal lBatchCardID As Long, ByVal bReplaceExisting As Boolean, ByVal bForce As Boolean, ByRef decQuantityToSkip As Decimal, ByRef decBalance As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typBatchCard As cls_FML_BatchCard = GetBatchCard(lBatchCardID, typConnection)
            If typBatchCard Is Nothing Then Return False

            Dim bInProduction As Boolean = False
            If Not clsPlanningCommon.CanBatchCardBeScheduled(typBatchCard, typConnection, bInProduction) Then
                _bScheduleOfRealProduction = True
                If _bGenerateINFOMessages Then
                    _alErrorMessages.Add(String.Format("INFO: Batch Card {0} cannot be scheduled in its current status and is left as it is", typBatchCard.BatchNumber) & vbCrLf)
                End If
                Return True
            End If
            If bInProduction Then _bScheduleOfRealProduction = True

            If _eScheduleContents <> eBatchSchedulingContents.MasterBatchLevel Then
                If Not CheckLocks(typBatchCard, typConnection) Then Return False
            End If

            Dim glOldPlans As New List(Of cls_FML_BatchCardPlan)
            If bReplaceExisting And _eScheduleContents <> eBatchSchedulingContents.MoveUplannedBatchCards Then
                glOldPlans = clsBatchCardPlan.GetFML_BatchCardPlans(typBatchCard.ID, typConnection)
                For Each typPlan As cls_FML_BatchCardPlan In glOldPlans
                    RemoveFromBuffer(typPlan.ID)
                Next
            End If

            Dim decQuantity As Decimal = CDec(typBatchCard.Quantity) - typBatchCard.QtyCompleted
            If decQuantityToSkip > 0 Then
                Dim decSkipped As Decimal = Math.Min(decQuantityToSkip, decQuantity)
                decQuantity -= decSkipped
                decQuantityToSkip -= decSkipped
            End If
            If decQuantity <= 0 Then Return True

            Dim typFMWorkCentre As cls_FML_FMWorkCentre = GetFMWorkCentre(typBatchCard, typConnection)
            If typFMWorkCentre Is Nothing Then Return False

            Dim decHours As Decimal = GetHours(typBatchCard, decQuantity, typConnection)

            If _lTopMostMasterBatchID = 0 Then _lTopMostMasterBatchID = typBatchCard._TopMostMasterBatchID
            Dim lHeaderID As Long = _lBatchPlanHeaderID
            If lHeaderID = 0 AndAlso glOldPlans.Count > 0 Then lHeaderID = glOldPlans(0).BatchPlanHeaderID
            Dim iDepth As Integer = _iDependencyDepth
            If iDepth = 0 AndAlso glOldPlans.Count > 0 Then iDepth = glOldPlans(0).DependencyDepth

            Dim decUnplanned As Decimal = 0
            If Not PlaceQuantity(typBatchCard, typFMWorkCentre, decQuantity, decHours, typBatchCard.UOMID, lHeaderID, iDepth, bForce, decUnplanned, typConnection) Then
                decBalance -= decUnplanned
                _alErrorMessages.Add(String.Format("ERROR: Batch Card {0} not scheduled", typBatchCard.BatchNumber) & vbCrLf)
                Return False
            End If

            ' The old plans are deleted only once the new ones are in place.
            For Each typPlan As cls_FML_BatchCardPlan In glOldPlans
                If Not clsBatchCardPlan.Delete_FML_BatchCardPlan(typPlan, typConnection) Then Return False
                AddShiftToTidy(typPlan.ShiftStartDate, typPlan.WorkCentreID, typPlan.ShiftID, typPlan.WarehouseID)
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Takes one existing plan off its shift (deleting it; the caller re-inserts it if the move
    ''' fails) and places its quantity and hours at the destination.
    ''' </summary>
    Private Function MovePlan(ByVal lPlanID As Long, ByVal bForce As Boolean, ByRef decQuantityToSkip As Decimal, ByRef decBalance As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typPlan As cls_FML_BatchCardPlan
            If _Buffer_BatchCardPlan IsNot Nothing AndAlso _Buffer_BatchCardPlan.ContainsKey(lPlanID) Then
                typPlan = _Buffer_BatchCardPlan(lPlanID)
            Else
                typPlan = clsBatchCardPlan.GetFML_BatchCardPlan(lPlanID, typConnection)
            End If
            If typPlan.ID = 0 Then
                _alErrorMessages.Add(String.Format("ERROR: Batch Card Plan ID {0} not found", lPlanID) & vbCrLf)
                Return False
            End If

            Dim typBatchCard As cls_FML_BatchCard = clsPlanningCommon.GetBatchCardFromBuffer(typPlan.BatchCardID, _Buffer_BatchCards, typConnection, True)
            If Not CheckLocks(typBatchCard, typConnection) Then Return False

            Dim decQuantity As Decimal = CDec(typPlan.Quantity)
            Dim decHours As Decimal = CDec(typPlan.DurationHours)
            If decQuantityToSkip > 0 Then
                If decQuantity <= decQuantityToSkip Then
                    ' Already made: the plan stays where it is.
                    decQuantityToSkip -= decQuantity
                    Return True
                End If
                decHours = decHours * (decQuantity - decQuantityToSkip) / decQuantity
                decQuantity -= decQuantityToSkip
                decQuantityToSkip = 0
            End If

            If Not typConnection.dbcConnector.ExecSQL(clsBatchCardPlan.GetSQL_Delete_FML_BatchCardPlan(typPlan, typConnection)) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            RemoveFromBuffer(typPlan.ID)
            AddShiftToTidy(typPlan.ShiftStartDate, typPlan.WorkCentreID, typPlan.ShiftID, typPlan.WarehouseID)

            If _lBatchPlanHeaderID = 0 Then _lBatchPlanHeaderID = typPlan.BatchPlanHeaderID
            If _lTopMostMasterBatchID = 0 Then _lTopMostMasterBatchID = typPlan.TopMostMasterBatchID

            Dim typFMWorkCentre As cls_FML_FMWorkCentre = GetFMWorkCentre(typBatchCard, typConnection)
            If typFMWorkCentre Is Nothing Then Return False

            Dim decUnplanned As Decimal = 0
            If Not PlaceQuantity(typBatchCard, typFMWorkCentre, decQuantity, decHours, typPlan.UOMID, typPlan.BatchPlanHeaderID, typPlan.DependencyDepth, bForce, decUnplanned, typConnection) Then
                decBalance -= decUnplanned
                _alErrorMessages.Add(String.Format("ERROR: Plan of Batch Card {0} not moved", typBatchCard.BatchNumber) & vbCrLf)
                Return False
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Splits the quantity into blocks no larger than the work centre's MaxQuantity and places
    ''' each block from the cursor on. decUnplanned receives what could not be placed.
    ''' </summary>
    Private Function PlaceQuantity(ByVal typBatchCard As cls_FML_BatchCard, ByVal typFMWorkCentre As cls_FML_FMWorkCentre, ByVal decQuantity As Decimal, ByVal decHours As Decimal, ByVal lUOMID As Long, ByVal lHeaderID As Long, ByVal iDepth As Integer, ByVal bForce As Boolean, ByRef decUnplanned As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typWorkCentre As cls_MFG_WorkCentre = GetWorkCentre(typFMWorkCentre.WorkCentreID, typConnection)
            If typWorkCentre Is Nothing OrElse typWorkCentre.ID = 0 Then
                _alErrorMessages.Add(String.Format("ERROR: Work Centre ID {0} not found", typFMWorkCentre.WorkCentreID) & vbCrLf)
                decUnplanned = decQuantity
                Return False
            End If
            Dim gltypShifts As List(Of cls_Shift) = GetWorkCentreShifts(typWorkCentre, typConnection)
            If gltypShifts.Count = 0 Then
                _alErrorMessages.Add(String.Format("ERROR: Work Centre {0} has no shift to plan on", typWorkCentre.Code) & vbCrLf)
                decUnplanned = decQuantity
                Return False
            End If

            LoadCurrentSchedules(typWorkCentre.ID, typConnection)

            ' Batch size rules, in the work centre's capacity unit.
            Dim decCapacityQty As Decimal = decQuantity
            If typFMWorkCentre.CapacityUOMID > 0 AndAlso typFMWorkCentre.CapacityUOMID <> lUOMID Then
                decCapacityQty = clsUnitOfMeasure.GetUnitOfMeasureQty(lUOMID, typFMWorkCentre.CapacityUOMID, typBatchCard.ProductID, decQuantity, typConnection)
            End If
            Dim bFixedCapacity As Boolean = typFMWorkCentre.MinQuantity > 0 AndAlso typFMWorkCentre.MinQuantity = typFMWorkCentre.MaxQuantity
            Dim decSizeCheckQty As Decimal = If(_decPrepareForQuantity > 0 AndAlso _eScheduleContents = eBatchSchedulingContents.MasterBatchLevel, _decPrepareForQuantity, decCapacityQty)
            If bFixedCapacity AndAlso GetMultipleOfDifference(decSizeCheckQty, CDec(typFMWorkCentre.MinQuantity), typConnection) > 0.1D Then
                AddWarningOnce(_WorkCentreFixedCapacityWarnings, typWorkCentre.ID, String.Format("WARN: Work Centre {0} runs batches of {1:n3}; {2:n3} is not a whole number of them", typWorkCentre.Code, typFMWorkCentre.MinQuantity, decSizeCheckQty))
            End If

            Dim iBlocks As Integer = 1
            If typFMWorkCentre.MaxQuantity > 0 AndAlso decCapacityQty > CDec(typFMWorkCentre.MaxQuantity) Then
                iBlocks = CInt(Math.Ceiling(decCapacityQty / CDec(typFMWorkCentre.MaxQuantity) - 0.000001D))
            End If

            _lToWorkCentreID = typWorkCentre.ID
            For iBlock As Integer = 1 To iBlocks
                Dim decBlockQty As Decimal = decQuantity / iBlocks
                Dim decBlockHours As Decimal = decHours / iBlocks
                Dim decLeftQty As Decimal = 0
                If Not PlaceBlock(typBatchCard, typWorkCentre, gltypShifts, decBlockQty, decBlockHours, lUOMID, lHeaderID, iDepth, bForce, bFixedCapacity, decLeftQty, typConnection) Then
                    decUnplanned = decLeftQty + decBlockQty * (iBlocks - iBlock)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Walks the days and the work centre's shifts from the cursor. A shift is skipped when it
    ''' does not start on that weekday, is unavailable, or (unless forced) has no free time left.
    ''' A block starts where the shift's existing plans end. When splitting is allowed the part
    ''' that fits is placed and the rest carried to the next shift; otherwise the block goes whole
    ''' into the first shift with room for it, or into the first shift at all when forced.
    ''' </summary>
    Private Function PlaceBlock(ByVal typBatchCard As cls_FML_BatchCard, ByVal typWorkCentre As cls_MFG_WorkCentre, ByVal gltypShifts As List(Of cls_Shift), ByVal decQuantity As Decimal, ByVal decHours As Decimal, ByVal lUOMID As Long, ByVal lHeaderID As Long, ByVal iDepth As Integer, ByVal bForce As Boolean, ByVal bFixedCapacity As Boolean, ByRef decLeftQty As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bSingleShift As Boolean = bForce OrElse _eScheduleType = eBatchSchedulingType.ForceIntoSingleShift
            Dim bSplit As Boolean = Not bSingleShift AndAlso Not bFixedCapacity
            Dim dtFirstDay As Date = If(_dtShiftCanStart.HasValue, _dtShiftCanStart.Value.Date, _dtCursor.Date)
            If _dtCursor.Date > dtFirstDay Then dtFirstDay = _dtCursor.Date
            ' A shift that runs over midnight may have begun the day before the cursor.
            dtFirstDay = dtFirstDay.AddDays(-1)

            decLeftQty = decQuantity
            If _Buffer_UnavailableDates Is Nothing Then LoadUnavailableDates(dtFirstDay, typConnection)

            For iDay As Integer = 0 To MAX_DAYS_TO_SEARCH
                Dim dtDay As Date = dtFirstDay.AddDays(iDay)
                For Each typShift As cls_Shift In gltypShifts
                    Dim dtShiftStart As Date = dtDay.Add(typShift.StartTime.TimeOfDay)
                    If _dtShiftCanStart.HasValue AndAlso dtShiftStart < _dtShiftCanStart.Value Then Continue For
                    Dim decShiftHours As Decimal = GetShiftHours(typShift, typConnection)
                    Dim dtShiftEnd As Date = dtShiftStart.AddHours(CDbl(decShiftHours))
                    If dtShiftEnd <= _dtCursor Then Continue For
                    If Not clsShift.DoesShiftRunOnDayOfWeek(typShift, dtShiftStart, typConnection) Then Continue For

                    Dim lUnavailableID As Long = 0
                    If Not clsUnavailableDates.ThisDayUnavailable(dtShiftStart.Date, typBatchCard.WarehouseID, typWorkCentre.ID, typShift, _Buffer_UnavailableDates, typConnection, lUnavailableID) Then
                        If lUnavailableID > 0 Then
                            AddWarningOnce(_UnavailableDateWarnings, lUnavailableID, String.Format("WARN: Work Centre {0} shift {1} is unavailable on {2:d}", typWorkCentre.Code, typShift.Code, dtShiftStart.Date))
                        End If
                        Continue For
                    End If

                    Dim dtStart As Date = GetShiftFreeFrom(typWorkCentre.ID, typShift.ID, dtShiftStart)
                    If dtStart < _dtCursor Then dtStart = _dtCursor
                    Dim decFreeHours As Decimal = CDec(dtShiftEnd.Subtract(dtStart).TotalHours)
                    If _dtMustBeReady.HasValue AndAlso dtStart > _dtMustBeReady.Value Then Exit For

                    If bSplit Then
                        If decFreeHours < 0.01D Then Continue For
                        If decHours <= decFreeHours Then
                            If Not AddPlan(typBatchCard, typWorkCentre.ID, typShift, dtShiftStart, dtStart, decLeftQty, decHours, lUOMID, lHeaderID, iDepth, typConnection) Then Return False
                            decLeftQty = 0
                            Return True
                        End If
                        ' Example: 10 hours for 500 with 4 free hours places 200 over 4 hours here.
                        Dim decPartQty As Decimal = decLeftQty * decFreeHours / decHours
                        If Not AddPlan(typBatchCard, typWorkCentre.ID, typShift, dtShiftStart, dtStart, decPartQty, decFreeHours, lUOMID, lHeaderID, iDepth, typConnection) Then Return False
                        decLeftQty -= decPartQty
                        decHours -= decFreeHours
                    Else
                        If decHours > decShiftHours AndAlso bFixedCapacity Then
                            Dim typWCShift As New clsPlanningCommon.clsWCShift(typWorkCentre.ID, typShift.ID, typConnection)
                            AddWarningOnce(_WorkCentreFixedCapacityCannotFitShift, typWCShift, String.Format("WARN: A batch of Work Centre {0} takes {1:n2} hours and cannot fit shift {2}", typWorkCentre.Code, decHours, typShift.Code))
                        End If
                        ' A block longer than any shift goes into the first empty shift.
                        Dim bFits As Boolean = decHours <= decFreeHours OrElse (decHours > decShiftHours AndAlso decFreeHours >= decShiftHours - 0.01D)
                        If bSingleShift OrElse bFits Then
                            If Not AddPlan(typBatchCard, typWorkCentre.ID, typShift, dtShiftStart, dtStart, decLeftQty, decHours, lUOMID, lHeaderID, iDepth, typConnection) Then Return False
                            decLeftQty = 0
                            Return True
                        End If
                    End If
                Next
                If _dtMustBeReady.HasValue AndAlso dtDay > _dtMustBeReady.Value Then Exit For
            Next

            If _dtMustBeReady.HasValue Then
                _alErrorMessages.Add(String.Format("ERROR: Batch Card {0} cannot be ready by {1:d} at Work Centre {2}", typBatchCard.BatchNumber, _dtMustBeReady.Value, typWorkCentre.Code) & vbCrLf)
            Else
                _alErrorMessages.Add(String.Format("ERROR: No free shift found for Batch Card {0} at Work Centre {1}", typBatchCard.BatchNumber, typWorkCentre.Code) & vbCrLf)
            End If
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Records one block: into CurrentSchedules with ID 0 under _UseWriteFileBuffer, otherwise
    ''' into FML_BatchCardPlan (and the view with its new ID). Fails when it would end after
    ''' DateMustBeReady.
    ''' </summary>
    Private Function AddPlan(ByVal typBatchCard As cls_FML_BatchCard, ByVal lWorkCentreID As Long, ByVal typShift As cls_Shift, ByVal dtShiftStart As Date, ByVal dtStart As Date, ByVal decQuantity As Decimal, ByVal decHours As Decimal, ByVal lUOMID As Long, ByVal lHeaderID As Long, ByVal iDepth As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dtEnd As Date = dtStart.AddHours(CDbl(decHours))
            If _dtMustBeReady.HasValue AndAlso dtEnd > _dtMustBeReady.Value Then
                _alErrorMessages.Add(String.Format("ERROR: Batch Card {0} would end {1:g}, after the ready date {2:g}", typBatchCard.BatchNumber, dtEnd, _dtMustBeReady.Value) & vbCrLf)
                Return False
            End If

            Dim typPlan As New cls_FML_BatchCardPlan
            With typPlan
                .BatchPlanHeaderID = lHeaderID
                .WarehouseID = typBatchCard.WarehouseID
                .TopMostMasterBatchID = If(_lTopMostMasterBatchID > 0, _lTopMostMasterBatchID, typBatchCard._TopMostMasterBatchID)
                .DependencyDepth = iDepth
                .BatchCardID = typBatchCard.ID
                .WorkCentreID = lWorkCentreID
                .ShiftID = typShift.ID
                .ShiftStartDate = dtShiftStart
                .BatchDateTime = dtStart
                .DurationHours = CDbl(decHours)
                .Quantity = CDbl(decQuantity)
                .UOMID = lUOMID
            End With

            If Not _UseWriteFileBuffer Then
                If Not clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(typPlan, typConnection, _gllPlannedNewBatchPlanIDs) Then Return False
            End If
            If _dtvCurrentSchedules IsNot Nothing Then
                _gldrwAddedRows.Add(AddBufferRow(typPlan, typBatchCard))
            End If

            AddPlanned(dtStart, dtShiftStart, decHours, typShift)
            AddShiftToTidy(dtShiftStart, lWorkCentreID, typShift.ID, typBatchCard.WarehouseID)
            _dtCursor = dtEnd
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region "Schedule buffer"

    ''' <summary>
    ''' Loads the plans of the work centre from the day before the cursor when no view was handed
    ''' in, with the columns of clsBatchCardPlan.GetSQL_FML_BatchCardPlan.
    ''' </summary>
    Private Sub LoadCurrentSchedules(ByVal lWorkCentreID As Long, ByVal typConnection As clsConnectionVars)
        Try
            If _dtvCurrentSchedules IsNot Nothing Then Exit Sub
            Dim sWhere As String = " WHERE [WorkCentreID] = @WorkCentreID AND [ShiftStartDate] >= @From"
            sWhere &= " ORDER BY WorkCentreID, ShiftStartDate, ShiftID, BatchDateTime"
            _dtvCurrentSchedules = typConnection.dbcConnector.GetDataView(clsBatchCardPlan.GetSQL_FML_BatchCardPlan(typConnection, sWhere, 0),
                                                                          New Hashtable From {{"@WorkCentreID", lWorkCentreID}, {"@From", _dtCursor.Date.AddDays(-1)}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The end of the last plan in the work centre's shift on that day, or the shift start when
    ''' the shift is empty.
    ''' </summary>
    Private Function GetShiftFreeFrom(ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal dtShiftStart As Date) As Date
        Dim dtFreeFrom As Date = dtShiftStart
        If _dtvCurrentSchedules Is Nothing Then Return dtFreeFrom
        For Each drwRow As DataRow In _dtvCurrentSchedules.Table.Rows
            If drwRow.RowState = DataRowState.Deleted Or drwRow.RowState = DataRowState.Detached Then Continue For
            If Val(drwRow("WorkCentreID").ToString) <> lWorkCentreID OrElse Val(drwRow("ShiftID").ToString) <> lShiftID Then Continue For
            If IsDBNull(drwRow("ShiftStartDate")) OrElse IsDBNull(drwRow("BatchDateTime")) Then Continue For
            If CDate(drwRow("ShiftStartDate")).Date <> dtShiftStart.Date Then Continue For
            Dim dtEnd As Date = CDate(drwRow("BatchDateTime")).AddHours(Val(drwRow("DurationHours").ToString))
            If dtEnd > dtFreeFrom Then dtFreeFrom = dtEnd
        Next
        Return dtFreeFrom
    End Function

    Private Function AddBufferRow(ByVal typPlan As cls_FML_BatchCardPlan, ByVal typBatchCard As cls_FML_BatchCard) As DataRow
        Dim dtbTable As DataTable = _dtvCurrentSchedules.Table
        Dim drwRow As DataRow = dtbTable.NewRow()
        Dim hshValues As New Hashtable
        hshValues("ID") = typPlan.ID
        hshValues("BatchPlanHeaderID") = typPlan.BatchPlanHeaderID
        hshValues("WarehouseID") = typPlan.WarehouseID
        hshValues("TopMostMasterBatchID") = typPlan.TopMostMasterBatchID
        hshValues("DependencyDepth") = typPlan.DependencyDepth
        hshValues("BatchCardID") = typPlan.BatchCardID
        hshValues("WorkCentreID") = typPlan.WorkCentreID
        hshValues("ShiftID") = typPlan.ShiftID
        hshValues("BatchDateTime") = typPlan.BatchDateTime
        hshValues("ShiftStartDate") = typPlan.ShiftStartDate
        hshValues("DurationHours") = typPlan.DurationHours
        hshValues("Quantity") = typPlan.Quantity
        hshValues("UOMID") = typPlan.UOMID
        hshValues("FormulaID") = typBatchCard.FormulaID
        hshValues("StatusID") = typBatchCard.StatusID
        hshValues("QtyCompleted") = typBatchCard.QtyCompleted
        hshValues("ParentBatchCardID") = typBatchCard.ParentBatchCardID
        hshValues("FMWorkCentreID") = typBatchCard.FMWorkCentreID
        hshValues("ProductID") = typBatchCard.ProductID
        For Each dePair As DictionaryEntry In hshValues
            If dtbTable.Columns.Contains(CStr(dePair.Key)) Then drwRow(CStr(dePair.Key)) = dePair.Value
        Next
        dtbTable.Rows.Add(drwRow)
        Return drwRow
    End Function

    ''' <summary>
    ''' Marks the plan's row in CurrentSchedules deleted, so its time is free for planning.
    ''' </summary>
    Private Sub RemoveFromBuffer(ByVal lPlanID As Long)
        If _dtvCurrentSchedules Is Nothing OrElse lPlanID <= 0 Then Exit Sub
        For Each drwRow As DataRow In _dtvCurrentSchedules.Table.Rows
            If drwRow.RowState = DataRowState.Deleted Or drwRow.RowState = DataRowState.Detached Then Continue For
            If Val(drwRow("ID").ToString) = lPlanID Then
                drwRow.Delete()
                If drwRow.RowState = DataRowState.Deleted Then _gldrwRemovedRows.Add(drwRow)
                Exit For
            End If
        Next
    End Sub

    Private Sub AddShiftToTidy(ByVal dtShiftStart As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal lWarehouseID As Long)
        For Each typTidy As clsShiftPlanning.clsShiftToTidy In _gltypShiftsToTidy
            If typTidy.dtShiftStart = dtShiftStart AndAlso typTidy.lWorkCentreID = lWorkCentreID AndAlso typTidy.lShiftID = lShiftID Then Exit Sub
        Next
        Dim typNew As New clsShiftPlanning.clsShiftToTidy
        typNew.dtShiftStart = dtShiftStart
        typNew.lWorkCentreID = lWorkCentreID
        typNew.lShiftID = lShiftID
        typNew.lWarehouseID = lWarehouseID
        _gltypShiftsToTidy.Add(typNew)
    End Sub

    Private Sub AddPlanned(ByVal dtStart As Date, ByVal dtShiftStart As Date, ByVal decHours As Decimal, ByVal typShift As cls_Shift)
        _gldtPlannedStartDates.Add(dtStart)
        _gldtPlannedShiftStart.Add(dtShiftStart)
        _gldecPlannedDuration.Add(decHours)
        _gltypPlannedShifts.Add(typShift)
    End Sub

    ''' <summary>
    ''' Adds the WARN message (when those are wanted) for an item not yet in the warning list, and lists it.
    ''' </summary>
    Private Sub AddWarningOnce(Of T)(ByVal glWarned As List(Of T), ByVal Item As T, ByVal sMessage As String)
        If glWarned.Contains(Item) Then Exit Sub
        glWarned.Add(Item)
        If _bGenerateWARNMessages Then _alErrorMessages.Add(sMessage & vbCrLf)
    End Sub

#End Region

#Region "Records and buffers"

    ''' <summary>
    ''' The batch card from the buffer; Nothing, with an error, when it is not found.
    ''' </summary>
    Private Function GetBatchCard(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCard
        Dim typBatchCard As cls_FML_BatchCard = clsPlanningCommon.GetBatchCardFromBuffer(lBatchCardID, _Buffer_BatchCards, typConnection, True)
        If typBatchCard.ID <> 0 Then Return typBatchCard
        _alErrorMessages.Add(String.Format("ERROR: Batch Card ID {0} not found", lBatchCardID) & vbCrLf)
        Return Nothing
    End Function

    ''' <summary>
    ''' The formula's link to ToWorkCentreID when that is set (a bare link when the formula has
    ''' none there), else the card's own link, else the default link, else the first one.
    ''' Nothing, with an error, when the formula has no work centre.
    ''' </summary>
    Private Function GetFMWorkCentre(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As cls_FML_FMWorkCentre
        Try
            If _Buffer_FMWorkCentres Is Nothing Then _Buffer_FMWorkCentres = New SortedDictionary(Of Long, List(Of cls_FML_FMWorkCentre))
            If Not _Buffer_FMWorkCentres.ContainsKey(typBatchCard.FormulaID) Then
                _Buffer_FMWorkCentres.Add(typBatchCard.FormulaID, clsFMWorkCentre.GetAllFMWorkCentres(typBatchCard.FormulaID, typConnection, False))
            End If
            Dim gltypLinks As List(Of cls_FML_FMWorkCentre) = _Buffer_FMWorkCentres(typBatchCard.FormulaID).Where(Function(x) x.WorkCentreID > 0).ToList()

            If _lToWorkCentreID > 0 Then
                For Each typLink As cls_FML_FMWorkCentre In gltypLinks
                    If typLink.WorkCentreID = _lToWorkCentreID Then Return typLink
                Next
                Dim typBare As New cls_FML_FMWorkCentre
                typBare.FormulaID = typBatchCard.FormulaID
                typBare.WorkCentreID = _lToWorkCentreID
                Return typBare
            End If

            If gltypLinks.Count = 0 Then
                If Not _FormulaWarnings.Contains(typBatchCard.FormulaID) Then _FormulaWarnings.Add(typBatchCard.FormulaID)
                _alErrorMessages.Add(String.Format("ERROR: Formula {0} of Batch Card {1} has no work centre", typBatchCard.Formula.Code, typBatchCard.BatchNumber) & vbCrLf)
                Return Nothing
            End If
            For Each typLink As cls_FML_FMWorkCentre In gltypLinks
                If typLink.ID = typBatchCard.FMWorkCentreID AndAlso typLink.ID > 0 Then Return typLink
            Next
            For Each typLink As cls_FML_FMWorkCentre In gltypLinks
                If typLink.IsDefault = YesNoType.Yes Then Return typLink
            Next
            Return gltypLinks(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Private Function GetWorkCentre(ByVal lWorkCentreID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_WorkCentre
        Try
            If _Buffer_WorkCentres Is Nothing Then _Buffer_WorkCentres = New SortedDictionary(Of Long, cls_MFG_WorkCentre)
            If Not _Buffer_WorkCentres.ContainsKey(lWorkCentreID) Then
                _Buffer_WorkCentres.Add(lWorkCentreID, clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection))
            End If
            Return _Buffer_WorkCentres(lWorkCentreID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Private Function GetShift(ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars) As cls_Shift
        Try
            If _Buffer_Shifts Is Nothing Then _Buffer_Shifts = clsShift.GetAllShifts(typConnection)
            If _Buffer_Shifts.ContainsKey(lShiftID) Then Return _Buffer_Shifts(lShiftID)
            Return clsShift.GetShift(lShiftID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The work centre's shifts (only those with a positive preference under
    ''' HonourPreferredShifts, when it has any), with ToShiftID added; every active shift, with a
    ''' warning, when the work centre lists none. Ordered by start time.
    ''' </summary>
    Private Function GetWorkCentreShifts(ByVal typWorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As List(Of cls_Shift)
        Try
            If _Buffer_Shifts Is Nothing Then _Buffer_Shifts = clsShift.GetAllShifts(typConnection)
            Dim gllShiftIDs As New List(Of Long)
            Dim bHonour As Boolean = clsPlanningCommon.IsFlagSet(_eScheduleFlags, eBatchSchedulingFlags.HonourPreferredShifts, typConnection)
            Dim bAnyPositive As Boolean = typWorkCentre.PreferredShifts.Any(Function(x) x.Preference > 0)
            For Each typWCShift As cls_MFG_WorkCentreShift In typWorkCentre.PreferredShifts
                If bHonour AndAlso bAnyPositive AndAlso typWCShift.Preference <= 0 Then Continue For
                If Not gllShiftIDs.Contains(typWCShift.ShiftID) Then gllShiftIDs.Add(typWCShift.ShiftID)
            Next
            If gllShiftIDs.Count = 0 Then
                AddWarningOnce(_PreferredShiftWarnings, typWorkCentre.ID, String.Format("WARN: Work Centre {0} has no preferred shift; any shift is used", typWorkCentre.Code))
                For Each typShift As cls_Shift In _Buffer_Shifts.Values
                    If typShift.Active = YesNoType.Yes Then gllShiftIDs.Add(typShift.ID)
                Next
            End If
            If _lToShiftID > 0 AndAlso Not gllShiftIDs.Contains(_lToShiftID) Then gllShiftIDs.Add(_lToShiftID)

            Dim gltypShifts As New List(Of cls_Shift)
            For Each lShiftID As Long In gllShiftIDs
                Dim typShift As cls_Shift = GetShift(lShiftID, typConnection)
                If typShift IsNot Nothing AndAlso typShift.ID > 0 Then gltypShifts.Add(typShift)
            Next
            Return gltypShifts.OrderBy(Function(x) x.StartTime.TimeOfDay).ToList()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Working hours of a shift: its length less breaks, or its AutoScheduleMinutes.
    ''' </summary>
    Private Function GetShiftHours(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim typDated As cls_Shift = typShift.Clone(typConnection)
            clsShift.SetShiftActualStartFinishTimes(typDated, Today, typConnection)
            Return CDec(clsShift.GetShiftWorkHours(typDated, typConnection))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Hours to make the quantity at the procedure's rate for the product. A rate of 0 gives 0
    ''' hours and a procedure warning.
    ''' </summary>
    Private Function GetHours(ByVal typBatchCard As cls_FML_BatchCard, ByVal decQuantity As Decimal, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            If _Buffer_ProcFinProd Is Nothing Then _Buffer_ProcFinProd = New SortedDictionary(Of Long, SortedDictionary(Of Long, cls_FML_ProcedureFinProduct))
            If Not _Buffer_ProcFinProd.ContainsKey(typBatchCard.ProcedureID) Then
                _Buffer_ProcFinProd.Add(typBatchCard.ProcedureID, New SortedDictionary(Of Long, cls_FML_ProcedureFinProduct))
            End If
            Dim sdProducts As SortedDictionary(Of Long, cls_FML_ProcedureFinProduct) = _Buffer_ProcFinProd(typBatchCard.ProcedureID)
            If Not sdProducts.ContainsKey(typBatchCard.ProductID) Then
                Dim sSQL As String = clsProcedureFinProduct.GetSQL_FML_ProcedureFinProduct(typConnection, " WHERE [ProcedureID] = @ProcedureID AND [ProductID] = @ProductID")
                Dim dtsRate As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, New Hashtable From {{"@ProcedureID", typBatchCard.ProcedureID}, {"@ProductID", typBatchCard.ProductID}})
                sdProducts.Add(typBatchCard.ProductID, clsProcedureFinProduct.Populate_FML_ProcedureFinProduct(dtsRate, typConnection))
            End If
            Dim typRate As cls_FML_ProcedureFinProduct = sdProducts(typBatchCard.ProductID)
            If typRate Is Nothing OrElse typRate.UnitsPerHour <= 0 Then
                AddWarningOnce(_ProcedureWarnings, typBatchCard.ProcedureID, String.Format("WARN: Procedure of Batch Card {0} has no units per hour; planned with no duration", typBatchCard.BatchNumber))
                Return 0
            End If
            Return decQuantity / CDec(typRate.UnitsPerHour)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    Private Sub LoadUnavailableDates(ByVal dtFrom As Date, ByVal typConnection As clsConnectionVars)
        Try
            _Buffer_UnavailableDates = clsUnavailableDates.Get_AllUnavailableDates(typConnection, " WHERE [Active] = 1 AND TypeID = 1 AND DateDayUnavail >= " & typConnection.dbcConnector.Date2SQL(dtFrom.Date))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function ToBatchCardUOM(ByVal decQuantity As Decimal, ByVal lUOMID As Long, ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            If lUOMID = typBatchCard.UOMID OrElse lUOMID = 0 Then Return decQuantity
            Return clsUnitOfMeasure.GetUnitOfMeasureQty(lUOMID, typBatchCard.UOMID, typBatchCard.ProductID, decQuantity, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' False, with an error, when another user holds the batch card or its master batch, unless
    ''' the ID is in LeaveLocksForBatchCards or LeaveLocksForMasterBatch.
    ''' </summary>
    Private Function CheckLocks(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sUser As String = ""
            Dim sReference As String = ""
            If Not _glLeaveLockedBatchCardIDs.Contains(typBatchCard.ID) Then
                Dim lLockType As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.FML_BatchCard, ManageParameters.ReturnTypes.NumField1, False)
                If clsRecordLock.CheckLock(lLockType, typBatchCard.ID, False, typConnection, sUser, sReference, 0) = TrueFalseErrorType.True Then
                    _alErrorMessages.Add(String.Format("ERROR: Batch Card {0} is locked by {1}", typBatchCard.BatchNumber, sUser) & vbCrLf)
                    Return False
                End If
            End If
            If typBatchCard.MasterBatchID > 0 AndAlso Not _glLeaveLockedMasterBatchIDs.Contains(typBatchCard.MasterBatchID) AndAlso Not _glLeaveLockedMasterBatchIDs.Contains(typBatchCard._TopMostMasterBatchID) Then
                Dim lLockType As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.FML_MasterBatch, ManageParameters.ReturnTypes.NumField1, False)
                If clsRecordLock.CheckLock(lLockType, typBatchCard.MasterBatchID, False, typConnection, sUser, sReference, 0) = TrueFalseErrorType.True Then
                    _alErrorMessages.Add(String.Format("ERROR: Master Batch {0} of Batch Card {1} is locked by {2}", sReference, typBatchCard.BatchNumber, sUser) & vbCrLf)
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the new schedule onto the batch card, its master batch and the top-most master
    ''' batch, inside the open transaction when there is one.
    ''' </summary>
    Private Function UpdateBatchCardLinks(ByVal typBatchCard As cls_FML_BatchCard, ByVal lTopMostMasterBatchID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bInTransaction As Boolean = typConnection.dbcConnector.IsInTransaction()
            If lTopMostMasterBatchID = 0 Then lTopMostMasterBatchID = typBatchCard._TopMostMasterBatchID
            If Not clsBatchCardPlan.UpdateBatchCardsWithSchedule(typConnection, typBatchCard.ID, bInTransaction) Then Return False
            If typBatchCard.MasterBatchID > 0 AndAlso Not clsBatchCardPlan.UpdateMasterBatchWithSchedule(typConnection, typBatchCard.MasterBatchID, bInTransaction) Then Return False
            If lTopMostMasterBatchID > 0 AndAlso Not clsBatchCardPlan.UpdateTopLevelMasterBatchWithSchedule(typConnection, lTopMostMasterBatchID, bInTransaction) Then Return False
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

    ''' <summary>The plans that sWhere selects with its parameters, each read as clsBatchCardPlan reads them.</summary>
    Private Shared Function GetPlans(ByVal sWhere As String, ByVal hshParameters As Hashtable, ByVal typConnection As clsConnectionVars) As List(Of cls_FML_BatchCardPlan)
        Dim glPlans As New List(Of cls_FML_BatchCardPlan)
        Dim dtsPlans As DataSet = typConnection.dbcConnector.GetDataSet(clsBatchCardPlan.GetSQL_FML_BatchCardPlan(typConnection, sWhere), hshParameters)
        If typConnection.dbcConnector.DatasetIsEmpty(dtsPlans) = TrueFalseErrorType.Error Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return glPlans
        End If
        For iRow As Integer = 0 To dtsPlans.Tables(0).Rows.Count - 1
            glPlans.Add(clsBatchCardPlan.Populate_FML_BatchCardPlan(dtsPlans, typConnection, iRow))
        Next
        Return glPlans
    End Function

End Class
