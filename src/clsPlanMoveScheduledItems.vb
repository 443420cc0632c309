''' <summary>
''' Moves or re-places selected batch card plans onto a chosen work centre, shift and start date,
''' and checks first whether the move can go ahead. A caller fills clsBatchesToMove with move items
''' taken from grid rows and sets ScheduleContents, ScheduleType and the To targets. It may then
''' call CanAnyPartsBeMoved or the query properties, which reload the related plans through
''' LoadAllMasterPlans, and finally calls MoveAllBatches. MoveAllBatches checks shift load, record
''' locks and capacity, locks the work centres, then rebuilds the plans inside a database
''' transaction and tidies shifts, stamps headers and refreshes links before committing.
''' GetAvailableShiftTime separately reports the free hours in one shift.
''' </summary>
Public Class clsPlanMoveScheduledItems
    ''' <summary>
    ''' Returns the hours still free in one shift on one work centre and day: the shift's working
    ''' minutes, converted to hours, minus the summed DurationHours of every plan booked there.
    ''' Example: OverallHours 8 and BreakMinutes 30 with AutoScheduleMinutes 0 give 450 minutes,
    ''' which is 7.5 hours; plans of 3 and 2 hours leave 2.5. A database error or exception is
    ''' reported through the handler and the result is 0.
    ''' </summary>
    Public Shared Function GetAvailableShiftTime(ByVal dtShiftStartOnDate As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        Dim sFilter As String
        Dim typShift As cls_Shift
        Dim dtsShifts As DataSet
        Dim decShiftHours As Decimal
        Dim dtsBatches As DataSet
        Dim decTotalHours As Decimal
        Dim decAvailableHours As Decimal

        Try
            decAvailableHours = 0

            sFilter = ""
            sFilter = " SELECT "
            sFilter = sFilter & " [DurationHours]"
            sFilter = sFilter & " ,Shift.OverallHours "
            sFilter = sFilter & " ,Shift.BreakMinutes "
            sFilter = sFilter & " ,Shift.AutoScheduleMinutes "
            sFilter = sFilter & " FROM [FML_BatchCardPlan] BCP "
            sFilter = sFilter & " LEFT JOIN Shift ON Shift.ID = BCP.ShiftID "
            sFilter = sFilter & " WHERE "
            sFilter = sFilter & " BCP.WorkCentreID = " & lWorkCentreID.ToString
            sFilter = sFilter & " AND BCP.ShiftID = " & lShiftID.ToString
            ' DATEADD/DATEDIFF strips the time part from the stored ShiftStartDate, so every plan
            ' starting on that calendar day matches whatever its start time.
            sFilter = sFilter & " AND DATEADD(dd,0,DATEDIFF(DD,0,BCP.[ShiftStartDate])) = " & typConnection.dbcConnector.Date2SQL(dtShiftStartOnDate)

            dtsBatches = typConnection.dbcConnector.GetDataSet(sFilter)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatches)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                ' With no plans booked, the shift length comes from the shift record instead of
                ' the joined rows. GetShiftWorkHours gives hours, and multiplying by 60 keeps
                ' decShiftHours in minutes like the row-based branch, so the division at the end
                ' works the same way. The loop below then runs zero times and the whole shift is
                ' returned as free.
                Case DBConnector.TrueFalseErrorType.True
                    typShift = New cls_Shift
                    typShift = clsShift.GetShift(lShiftID, typConnection)
                    decShiftHours = clsShift.GetShiftWorkHours(typShift, typConnection) * 60
            End Select

            decTotalHours = 0
            ' Every row's DurationHours is added, so two plans of 1.25 and 0.75 hours give
            ' decTotalHours 2.0. Val turns a null or blank cell into 0 rather than failing.
            For iIndex As Integer = 0 To dtsBatches.Tables(0).Rows.Count - 1
                decTotalHours = decTotalHours + Val(dtsBatches.Tables(0).Rows(iIndex)("DurationHours").ToString)

                ' The shift columns come from the join and repeat on every row, so only the first
                ' row is read for them. A non-zero AutoScheduleMinutes replaces the
                ' overall-minus-break figure: 420 gives 7 hours whatever the break.
                If iIndex = 0 Then
                    If Val(dtsBatches.Tables(0).Rows(iIndex)("AutoScheduleMinutes").ToString) = 0 Then
                        decShiftHours = Val(dtsBatches.Tables(0).Rows(iIndex)("OverallHours").ToString) * 60
                        decShiftHours = decShiftHours - Val(dtsBatches.Tables(0).Rows(iIndex)("BreakMinutes").ToString)
                    Else
                        decShiftHours = Val(dtsBatches.Tables(0).Rows(iIndex)("AutoScheduleMinutes").ToString)
                    End If
                End If
            Next

            ' decShiftHours holds minutes despite its name, hence the division by 60. An
            ' overbooked shift gives a negative result, for example 7.5 - 9 = -1.5.
            decAvailableHours = decShiftHours / 60.0 - decTotalHours

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decAvailableHours
    End Function

#Region "Class to Describe Batches to Move"
    ''' <remarks>Either use the Plan Header and Batch IDs which can then have their workcentres and dependency depths of BCPlan's updated... but this is risky as weits and products can be confused
    ''' OR use the BCPlanIDs themselves, into which the new destination plans are inserted...
    ''' </remarks>
    Public Class clsBatchesToMove
        ''' <summary>
        ''' Decides whether move items are matched by plan ID or by batch card ID in the selection,
        ''' time and query logic; Undefined makes MoveAllBatches throw.
        ''' </summary>
        Private _eScheduleContents As eBatchSchedulingContents = eBatchSchedulingContents.Undefined
        Private _eSchedudeType As eBatchSchedulingType = eBatchSchedulingType.Undefined
        ''' <summary>
        ''' A bit set passed unchanged to each clsBatchPlanning instance in ForceMoveSchedule and
        ''' tested through IsFlagSet.
        ''' </summary>
        Private _eScheduleFlags As eBatchSchedulingFlags = 0
        ''' <summary>
        ''' Nothing in this class changes it, so MoveAllBatches and OverLoadShiftCheck take their
        ''' plan-ID branches rather than the batch card ones.
        ''' </summary>
        Private _bUseBCPlanID As Boolean = True
        ''' <summary>
        ''' Set by CheckIfUnSelectedBatchParts during LoadAllMasterPlans and read through
        ''' SelectionHasMissingParts.
        ''' </summary>
        Private _bSelectionHasUnselectedBatches As Boolean = False
        ''' <summary>
        ''' Set by CheckIfUnSelectedRelatedBatches during LoadAllMasterPlans and read through
        ''' SelectionHasRelatedBatchCards.
        ''' </summary>
        Private _bSelectionHasRelatedBatchCards As Boolean = False
        ''' <summary>
        ''' Keyed by batch card ID as Long, holding a quantity per card. MoveAllBatches fills it,
        ''' and ForceIntoSingleShift and SpanMoveScheduleLeaveCurrent consume it row by row to skip
        ''' rows that are already covered.
        ''' </summary>
        Private _hstUniqueBatchCards As New Hashtable
        ''' <summary>
        ''' The move items; every IN list, lock check and status check is built from this list, so
        ''' items removed by CheckStatusOnMoveItems drop out of all later steps.
        ''' </summary>
        Private _gltypBatchesToMove As New List(Of clsMoveItem)
        ''' <summary>
        ''' Filled by CalculateTimeRequired on each load and returned by GetMoveItemsTotalTime.
        ''' </summary>
        Private _decTotalTimeOfMoveItems As Decimal
        ''' <summary>
        ''' Holds every plan under the selected top-most master batches, including plans the user
        ''' did not select, so AnalyseDependencies can see their neighbours.
        ''' </summary>
        Private _gltypBatchPlans As New List(Of clsFullPlanDetail)
        ''' <summary>
        ''' The IN list text last seen by LoadAllMasterPlans, compared there to decide whether a
        ''' reload can be skipped.
        ''' </summary>
        Private _sLastMasterIDsLoaded As String
        ''' <summary>
        ''' Plan objects keyed by ID and shared by reference with each clsBatchPlanning instance, so
        ''' they all read the same buffer; MoveAllBatches clears and refills it.
        ''' </summary>
        Private _sdBuffer_BatchCardPlan As New SortedDictionary(Of Long, cls_FML_BatchCardPlan)
        ''' <summary>
        ''' Schedule view handed to each clsBatchPlanning instance and replaced by the one it hands
        ''' back, so in SpanMoveScheduleLeaveCurrent each row sees the placements made for earlier
        ''' rows.
        ''' </summary>
        Private _dtvBufferSchedules As DataView
        ''' <summary>
        ''' Lower bound set by AnalyseDependencies only when it finds a value; otherwise the earlier
        ''' value stays.
        ''' </summary>
        Private _dteDependMinDate As Date?
        ''' <summary>
        ''' Upper bound set by AnalyseDependencies only when a value survives its checks.
        ''' </summary>
        Private _dteDependMaxDate As Date?
        ''' <summary>
        ''' Source work centres of the selected plans, loaded in AnalyseDependencies; these are the
        ''' centres whose record locks are checked, taken and released.
        ''' </summary>
        Private _glFROMWorkCentres As New List(Of cls_MFG_WorkCentre)
        ''' <summary>
        ''' These three lists hold the distinct values across the move items, rebuilt at the end of
        ''' each LoadAllMasterPlans; the GetDiscrete properties return a value only when a list has
        ''' exactly one entry.
        ''' </summary>
        Private _glFROMFMWorkCentreIDs As New List(Of Long)
        Private _glFROMFormulaIDs As New List(Of Long)
        Private _glFROMProductIDs As New List(Of Long)
        ''' <summary>
        ''' Batch cards keyed by ID, shared with clsBatchPlanning and with GetBatchCardFromBuffer so
        ''' each card is fetched once per run.
        ''' </summary>
        Private _sdBuffer_BatchCard As New SortedDictionary(Of Long, cls_FML_BatchCard)
        ''' <summary>
        ''' Shift slots whose plans change, each held once; TidyAffectedShiftList runs them before
        ''' commit, and MoveAllBatches clears the list at its start.
        ''' </summary>
        Private _glShiftsToTidy As New List(Of clsShiftPlanning.clsShiftToTidy)
        ''' <summary>
        ''' Parameter IDs resolved in InitClass and used as the lock type in every clsRecordLock
        ''' call of this class.
        ''' </summary>
        Private _lMasterBatch_RecLockType As Long
        Private _lBatchCard_RecLockType As Long
        Private _lWorkCentreBusyScheduling_RecLockType As Long
        Private _lWorkCentreEdit_RecLockType As Long
        ''' <summary>
        ''' IDs whose locks the caller already holds; the lock checks skip them and each
        ''' clsBatchPlanning instance gets a copy.
        ''' </summary>
        Private _glLeaveLockedMasterBatchIDs As New List(Of Long)
        Private _glLeaveLockedBatchCardIDs As New List(Of Long)
        Private _dtToDate As Date
        Private _lToWorkCentreID As Long
        ''' <summary>
        ''' Nothing for a Long is 0, which MoveAllBatches treats as no shift chosen.
        ''' </summary>
        Private _lToShiftID As Long = Nothing
        ''' <summary>
        ''' These three fields report where MoveAllBatches placed the work; they are set after the
        ''' chosen scheduling routine returns.
        ''' </summary>
        Private _dtMovedToDate As Nullable(Of Date)
        Private _typMovedToWorkCentre As New cls_MFG_WorkCentre
        Private _typMovedToShift As New cls_Shift
        ''' <summary>
        ''' Batch plan header IDs touched by the move, each added once, later stamped by
        ''' BatchPlanHeaderUpdates.
        ''' </summary>
        Private _glHeaderIDsToUpdate As New List(Of Long)
        ''' <summary>
        ''' IDs of plans created during the move; GetBatchCardPlanQuery builds its clause from them
        ''' when asked for the new destinations.
        ''' </summary>
        Private _gllPlannedNewBatchPlanIDs As New List(Of Long)
        ''' <summary>
        ''' Set when an original plan is written back after a scheduling routine failed for it.
        ''' </summary>
        Private _bSomeIDsHaveChanged As Boolean

        Private _prgProgressBar As ProgressBar = Nothing
        Private _lblProgress As Label = Nothing

        ''' <summary>
        ''' Every shift keyed by ID, loaded once in InitClass; MoveAllBatches and
        ''' SpanMoveScheduleLeaveCurrent read shifts from here by ID.
        ''' </summary>
        Private _sdAllShifts As SortedDictionary(Of Long, cls_Shift)

        ''' <summary>
        ''' Lets a caller see whether the pre-check ran; it is set even when that check then fails.
        ''' </summary>
        Private _bCanAnyPartsBeMoved_Called As Boolean = False

        ''' <summary>
        ''' Leaves ScheduleContents Undefined, so an object built this way cannot pass the guard in
        ''' MoveAllBatches until the contents are set.
        ''' </summary>
        Private Sub New(ByVal typConnection As clsConnectionVars)
            Try
                InitClass(typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The contents are set before InitClass so the whole object is ready in one step; any
        ''' failure is reported rather than thrown.
        ''' </summary>
        Public Sub New(ByVal MoveContents As eBatchSchedulingContents, ByVal typConnection As clsConnectionVars)
            Try
                Me.ScheduleContents = MoveContents
                InitClass(typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Resolves the four record lock types, sets the reload sentinel and loads all shifts; the
        ''' lock-checking and moving code depends on all of these.
        ''' </summary>
        Private Sub InitClass(ByVal typConnection As clsConnectionVars)
            Try
                ' The master batch and batch card lock types come from prmParameters directly,
                ' while the two work centre types go through clsParamVar.GetID; both search the
                ' RECORD_LOCK_TYPE parameter by NumField1.
                _lMasterBatch_RecLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, eRecordLockType.FML_MasterBatch, ManageParameters.SearchParam_SortByTypes.ID)
                _lBatchCard_RecLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, eRecordLockType.FML_BatchCard, ManageParameters.SearchParam_SortByTypes.ID)
                _lWorkCentreBusyScheduling_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.WorkCentreBusyScheduling, ManageParameters.ReturnTypes.NumField1, False)
                _lWorkCentreEdit_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.WorkCentreEdit, ManageParameters.ReturnTypes.NumField1, False)

                ' The sentinel cannot equal an IN list, which holds only digits and commas, so the
                ' first LoadAllMasterPlans call always loads.
                Me._sLastMasterIDsLoaded = "XXXXXX"

                ' MoveAllBatches reads this dictionary by ToShiftID, so shifts added after
                ' construction are not seen by this object.
                _sdAllShifts = clsShift.GetAllShifts(typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Property ScheduleContents() As eBatchSchedulingContents
            Get
                Return Me._eScheduleContents
            End Get
            Set(ByVal Value As eBatchSchedulingContents)
                Me._eScheduleContents = Value
            End Set
        End Property


        Public Property ScheduleType() As eBatchSchedulingType
            Get
                Return Me._eSchedudeType
            End Get
            Set(ByVal Value As eBatchSchedulingType)
                Me._eSchedudeType = Value
            End Set
        End Property


        Public Property ScheduleFlags() As eBatchSchedulingFlags
            Get
                Return Me._eScheduleFlags
            End Get
            Set(ByVal Value As eBatchSchedulingFlags)
                Me._eScheduleFlags = Value
            End Set
        End Property


        Public Property ToDate() As Date
            Get
                Return Me._dtToDate
            End Get
            Set(ByVal Value As Date)
                Me._dtToDate = Value
            End Set
        End Property


        Public Property ToWorkCentreID() As Long
            Get
                Return Me._lToWorkCentreID
            End Get
            Set(ByVal Value As Long)
                Me._lToWorkCentreID = Value
            End Set
        End Property


        Public Property ToShiftID() As Long
            Get
                Return Me._lToShiftID
            End Get
            Set(ByVal Value As Long)
                Me._lToShiftID = Value
            End Set
        End Property


        ''' <summary>
        ''' The setter replaces the list itself, so a list passed in is the one the move edits,
        ''' including removals by CheckStatusOnMoveItems.
        ''' </summary>
        Public Property BatchDetails() As List(Of clsMoveItem)
            Get
                Return Me._gltypBatchesToMove
            End Get
            Set(ByVal Value As List(Of clsMoveItem))
                Me._gltypBatchesToMove = Value
            End Set
        End Property


        ''' <summary>
        ''' Appends one move item per selected grid row, reading the IDs by column name; the
        ''' selection is not checked against items already in the list. A missing column or null
        ''' cell throws, which is reported, and the result is False with earlier rows already added.
        ''' </summary>
        Public Function AddSelectedRowsToBatchDetails(ByVal dgListing As ICSGrid.DBGrid, ByVal typConnection As clsConnectionVars) As Boolean
            Dim dvOrders As DataView

            Dim typItem As clsMoveItem
            Try
                ' The grid's DataSource has to be a DataView here, and each selected row value is
                ' used directly as an index into it.
                dvOrders = dgListing.DataSource

                For iIndex As Integer = 0 To dgListing.SelectedRows.Count - 1
                    typItem = New clsMoveItem
                    typItem.BatchCardID = dvOrders(dgListing.SelectedRows(iIndex))("BatchCardID")
                    typItem.TopMostMasterBatchID = dvOrders(dgListing.SelectedRows(iIndex))("TopMostMasterBatchID")
                    typItem.BatchCardPlanID = dvOrders(dgListing.SelectedRows(iIndex))("BatchCardPlanID")
                    typItem.WarehouseID = dvOrders(dgListing.SelectedRows(iIndex))("WarehouseID")
                    typItem.FormulaID = dvOrders(dgListing.SelectedRows(iIndex))("FormulaID")
                    typItem.ProductID = dvOrders(dgListing.SelectedRows(iIndex))("ProductID")
                    typItem.FMWorkCentreID = dvOrders(dgListing.SelectedRows(iIndex))("FMWorkCentreID")
                    typItem.StatusID = dvOrders(dgListing.SelectedRows(iIndex))("StatusID")

                    Me.BatchDetails.Add(typItem)
                Next

                Return True

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads the selected rows of the view through AddRowToBatchDetails and stops at the first
        ''' row that fails, returning False with the earlier rows still added.
        ''' </summary>
        Public Function AddSelectedRowsToBatchDetails(ByVal gdvView As ICSGrid.XtraDBGridView, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                Dim dvOrders As DataView = gdvView.DataSource
                Dim iRowHandle As Integer
                Dim iDataRow As Integer

                For iIndex As Integer = 0 To gdvView.SelectedRowsCount - 1
                    ' A row handle is the view's position, which can differ from the data position
                    ' once the view is sorted or filtered, so it is mapped to the DataView index
                    ' before reading.
                    iRowHandle = gdvView.GetSelectedRows()(iIndex)
                    iDataRow = gdvView.GetDataSourceRowIndex(iRowHandle)
                    If AddRowToBatchDetails(dvOrders(iDataRow), typConnection) = False Then
                        Return False
                    End If
                Next

                Return True

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads the plan ID from the BatchCardPlanID column.
        ''' </summary>
        Public Function AddRowToBatchDetails(ByVal dvrRowData As DataRowView, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                Return AddRowToBatchDetails(dvrRowData, False, typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' bUseIDforBatchCardPlan reads the plan ID from the ID column instead, for sources whose
        ''' rows are the plans themselves; every other field is read by the same column names either
        ''' way.
        ''' </summary>
        Public Function AddRowToBatchDetails(ByVal dvrRowData As DataRowView, ByVal bUseIDforBatchCardPlan As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
            Dim typItem As clsMoveItem

            Try
                typItem = New clsMoveItem
                typItem.BatchCardID = dvrRowData("BatchCardID")
                typItem.TopMostMasterBatchID = dvrRowData("TopMostMasterBatchID")
                If bUseIDforBatchCardPlan Then
                    typItem.BatchCardPlanID = dvrRowData("ID")
                Else
                    typItem.BatchCardPlanID = dvrRowData("BatchCardPlanID")
                End If
                typItem.WarehouseID = dvrRowData("WarehouseID")
                typItem.FormulaID = dvrRowData("FormulaID")
                typItem.ProductID = dvrRowData("ProductID")
                typItem.FMWorkCentreID = dvrRowData("FMWorkCentreID")
                typItem.StatusID = dvrRowData("StatusID")
                Me.BatchDetails.Add(typItem)

                Return True

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' One item per selected plan or batch card. Which ID matters depends on ScheduleContents:
        ''' MoveExistingPlans matches on BatchCardPlanID, and the batch card contents match on
        ''' BatchCardID.
        ''' </summary>
        Public Class clsMoveItem
            Public WarehouseID As Long
            Public BatchCardPlanID As Long
            Public BatchCardID As Long
            Public FormulaID As Long
            Public ProductID As Long
            Public FMWorkCentreID As Long
            Public TopMostMasterBatchID As Long
            Public StatusID As Long
            Public QtyCompleted As Decimal
        End Class

        ''' <summary>
        ''' Default indexed property, so obj(typConnection) reads it. It loads the plans first, so
        ''' the flag reflects the current move items.
        ''' </summary>
        Default Public ReadOnly Property SelectionHasMissingParts(ByVal typConnection As clsConnectionVars) As Boolean
            Get
                Try
                    LoadAllMasterPlans(typConnection)

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
                Return _bSelectionHasUnselectedBatches
            End Get
        End Property

        Public ReadOnly Property SelectionHasRelatedBatchCards(ByVal typConnection As clsConnectionVars) As Boolean
            Get
                Try
                    LoadAllMasterPlans(typConnection)

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
                Return _bSelectionHasRelatedBatchCards
            End Get
        End Property

        ''' <summary>
        ''' Loads first, then returns the dependency lower bound; Nothing when none was found or
        ''' when an exception is reported.
        ''' </summary>
        Public ReadOnly Property GetDependencyMinDate(ByVal typConnection As clsConnectionVars) As Date?
            Get
                Try
                    LoadAllMasterPlans(typConnection)

                    Return _dteDependMinDate

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End Get
        End Property

        Public ReadOnly Property GetDependencyMaxDate(ByVal typConnection As clsConnectionVars) As Date?
            Get
                Try
                    LoadAllMasterPlans(typConnection)

                    Return _dteDependMaxDate

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns the single source value when all move items share one and 0 otherwise. Example:
        ''' FMWorkCentreIDs 12, 12 give 12; 12, 15 give 0.
        ''' </summary>
        Public ReadOnly Property GetDiscreteFMWorkCentre(ByVal typConnection As clsConnectionVars) As Long
            Get
                Dim lReturnVal As Long = 0
                Try
                    LoadAllMasterPlans(typConnection)

                    If _glFROMFMWorkCentreIDs.Count = 1 Then
                        Return _glFROMFMWorkCentreIDs(0)
                    End If

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try

                Return lReturnVal
            End Get
        End Property

        ''' <summary>
        ''' Uses the work centres loaded by AnalyseDependencies, so a selection spread over two work
        ''' centres gives 0.
        ''' </summary>
        Public ReadOnly Property GetDiscreteWorkCentre(ByVal typConnection As clsConnectionVars) As Long
            Get
                Dim lReturnVal As Long = 0
                Try
                    LoadAllMasterPlans(typConnection)

                    If _glFROMWorkCentres.Count = 1 Then
                        Return _glFROMWorkCentres(0).ID
                    End If

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try

                Return lReturnVal
            End Get
        End Property

        ''' <summary>
        ''' Does not reload, so it returns the list as left by the last LoadAllMasterPlans, which is
        ''' empty before any load; callers get the live list, not a copy.
        ''' </summary>
        Public ReadOnly Property GetAllFormulaIDs(ByVal typConnection As clsConnectionVars) As List(Of Long)
            Get
                Try
                    Return _glFROMFormulaIDs

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End Get
        End Property

        Public ReadOnly Property GetDiscreteFormula(ByVal typConnection As clsConnectionVars) As Long
            Get
                Dim lReturnVal As Long = 0
                Try
                    LoadAllMasterPlans(typConnection)

                    If _glFROMFormulaIDs.Count = 1 Then
                        Return _glFROMFormulaIDs(0)
                    End If

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try

                Return lReturnVal
            End Get
        End Property

        Public ReadOnly Property GetDiscreteProduct(ByVal typConnection As clsConnectionVars) As Long
            Get
                Dim lReturnVal As Long = 0
                Try
                    LoadAllMasterPlans(typConnection)

                    If _glFROMProductIDs.Count = 1 Then
                        Return _glFROMProductIDs(0)
                    End If

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try

                Return lReturnVal
            End Get
        End Property

        ''' <summary>
        ''' Reloads, then returns the total hours from CalculateTimeRequired; the figure stays 0 for
        ''' contents that CalculateTimeRequired does not count.
        ''' </summary>
        Public ReadOnly Property GetMoveItemsTotalTime(ByVal typConnection As clsConnectionVars) As Decimal
            Get
                Try
                    LoadAllMasterPlans(typConnection)

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try

                Return _decTotalTimeOfMoveItems
            End Get
        End Property


        ''' <summary>
        ''' Only this class can replace the list, but callers get the live list and can read or
        ''' extend it.
        ''' </summary>
        Public Property PlannedNewBatchPlanIDs() As List(Of Long)
            Get
                Return Me._gllPlannedNewBatchPlanIDs
            End Get
            Private Set(ByVal Value As List(Of Long))
                Me._gllPlannedNewBatchPlanIDs = Value
            End Set
        End Property

        Public Property SomeValuesChanged() As Boolean
            Get
                Return Me._bSomeIDsHaveChanged
            End Get
            Private Set(ByVal Value As Boolean)
                Me._bSomeIDsHaveChanged = Value
            End Set
        End Property


        Public ReadOnly Property CanAnyPartsBeMoved_Called() As Boolean
            Get
                Return _bCanAnyPartsBeMoved_Called
            End Get
        End Property

        ''' <summary>
        ''' Runs the checks in order: field validation, plan load, record locks, then statuses,
        ''' reloading when statuses removed items. The first failure returns False after showing its
        ''' message. An exception is reported, and the result is still True.
        ''' </summary>
        Public Function CanAnyPartsBeMoved(ByVal typConnection As clsConnectionVars) As Boolean
            Dim bListHasChanged As Boolean

            Try
                bListHasChanged = False

                _bCanAnyPartsBeMoved_Called = True

                ' ValidateBatchDetails reports and returns False on the first item missing
                ' ProductID, StatusID or both plan and card IDs.
                If Me.ValidateBatchDetails(typConnection) = False Then
                    Return False
                End If
                ' The lock check reads _glFROMWorkCentres, which this load fills, so the load has
                ' to come before it.
                LoadAllMasterPlans(typConnection)

                If CheckLocksOnMoveItems(typConnection) = False Then
                    Return False
                End If

                ' Items whose status blocks scheduling are removed from the move list here, and
                ' the result is False once the list is empty.
                If CheckStatusOnMoveItems(bListHasChanged, typConnection) = False Then
                    Return False
                End If
                ' Removing items changes the IN lists, so the plans and all derived flags, dates
                ' and totals are rebuilt for the smaller selection.
                If bListHasChanged Then
                    LoadAllMasterPlans(typConnection)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Deletes the selected plans after the user confirms, with one statement built from their
        ''' IDs. It returns False when there are no items or the user answers No, otherwise the
        ''' ExecSQL result.
        ''' </summary>
        Public Function ClearSchedules(ByVal typConnection As clsConnectionVars) As Boolean
            Dim sSQL As String

            Dim glBatchCardPlanIDs As New List(Of Long)

            Try
                ClearSchedules = False

                LoadAllMasterPlans(typConnection)

                For Each sBatch As clsMoveItem In _gltypBatchesToMove
                    ' Each item is passed to CanStatusAllowScheduling, but every item's plan ID is
                    ' still added to the delete list below.
                    clsPlanningCommon.CanStatusAllowScheduling(sBatch, typConnection, False)
                    glBatchCardPlanIDs.Add(sBatch.BatchCardPlanID)
                Next
                If glBatchCardPlanIDs.Count = 0 Then
                    Exit Function
                End If
                ' A No answer leaves the plans untouched and the result False.
                If typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_18", MsgBoxStyle.Exclamation Or MsgBoxStyle.Critical Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Exit Function
                End If

                ' The WHERE text joins the plan IDs with commas, so plans 101 and 102 give " ID IN
                ' (101,102)".
                sSQL = clsBatchCardPlan.GetSQL_Delete_FML_BatchCardPlan(" ID IN (" & String.Join(",", glBatchCardPlanIDs.Select(Function(x) x.ToString).ToArray()) & ")", typConnection)

                ClearSchedules = typConnection.dbcConnector.ExecSQL(sSQL)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' One row of the LoadAllMasterPlans query: the plan plus the formula, product and sales
        ''' order delivery date joined to it.
        ''' </summary>
        Public Class clsFullPlanDetail
            Public typBCPlan As New cls_FML_BatchCardPlan
            Public FormulaID As Long
            Public ProductID As Long
            Public SalesOrderDeliveryDate As Nullable(Of Date)
        End Class

        ''' <summary>
        ''' These two lists are handed to each clsBatchPlanning instance and skipped by
        ''' CheckLocksOnMoveItems, so the caller has to fill them before the move.
        ''' </summary>
        Public Property LeaveLocksForMasterBatch() As List(Of Long)
            Get
                Return Me._glLeaveLockedMasterBatchIDs
            End Get
            Set(ByVal Value As List(Of Long))
                Me._glLeaveLockedMasterBatchIDs = Value
            End Set
        End Property

        Public Property LeaveLocksForBatchCards() As List(Of Long)
            Get
                Return Me._glLeaveLockedBatchCardIDs
            End Get
            Set(ByVal Value As List(Of Long))
                Me._glLeaveLockedBatchCardIDs = Value
            End Set
        End Property

        ''' <summary>
        ''' Optional; the scheduling routines show, update and hide it only when it has been set.
        ''' </summary>
        Public Property ProgressBar() As ProgressBar
            Get
                Return Me._prgProgressBar
            End Get
            Set(ByVal Value As ProgressBar)
                Me._prgProgressBar = Value
            End Set
        End Property

        Public Property ProgressLabel() As Label
            Get
                Return Me._lblProgress
            End Get
            Set(ByVal Value As Label)
                Me._lblProgress = Value
            End Set
        End Property

        ''' <summary>
        ''' Set by MoveAllBatches to the start date returned by the routine it ran, so it stays
        ''' Nothing until a move has been attempted.
        ''' </summary>
        Public ReadOnly Property MovedToDateShiftStart() As Nullable(Of Date)
            Get
                Return _dtMovedToDate
            End Get
        End Property

        Public ReadOnly Property MovedToWorkCentre() As cls_MFG_WorkCentre
            Get
                Return _typMovedToWorkCentre
            End Get
        End Property

        Public ReadOnly Property MovedToShift() As cls_Shift
            Get
                Return _typMovedToShift
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Works out the date window for the move from the plans around the selection. It fills
        ''' _glFROMWorkCentres with the source work centres, and sets _dteDependMinDate from the
        ''' nearest date before the selection and _dteDependMaxDate from the first later date it may
        ''' not pass, capped by the earliest sales order delivery date. It returns at once when no
        ''' plans were loaded.
        ''' </summary>
        Private Function AnalyseDependencies(ByVal typConnection As clsConnectionVars) As Boolean
            Dim iIndex As Integer
            Dim iDepth As Integer
            Dim bSelected As Boolean
            Dim bSelectedBatchFound As Boolean
            Dim bPreviousSelected As Boolean
            Dim bSelectedLastTime As Boolean
            Dim bMixedFormulas As Boolean

            Dim dteMinSelectedDate As Nullable(Of Date)
            Dim dteOtherDate As Nullable(Of Date)
            Dim dteMaxDate As Nullable(Of Date)
            Dim lFormulaID As Long

            Try
                If _gltypBatchPlans.Count = 0 Then
                    Exit Function
                End If

                ' Starts at 100 so that any matched plan with a smaller DependencyDepth lowers it;
                ' the second loop compares unselected plans against it.
                iDepth = 100
                bMixedFormulas = False

                Dim glFormulaIDs As New List(Of Long)
                Dim lFormDetails As String = ""

                bSelectedBatchFound = False
                ' For each move item, takes the first loaded plan with the same plan ID, adds its
                ' work centre to the distinct list and comma text, and leaves the inner loop on
                ' that match.
                For iPlanIndex As Integer = 0 To _gltypBatchesToMove.Count - 1
                    For iFillerIndex As Integer = 0 To _gltypBatchPlans.Count - 1
                        If _gltypBatchesToMove(iPlanIndex).BatchCardPlanID = _gltypBatchPlans(iFillerIndex).typBCPlan.ID Then
                            bSelectedBatchFound = True
                            ' glFormulaIDs holds work centre IDs in this loop, and the text built
                            ' beside it becomes the IN list for GetMFG_AllWorkCentres.
                            If glFormulaIDs.Contains(_gltypBatchPlans(iFillerIndex).typBCPlan.WorkCentreID) = False Then
                                glFormulaIDs.Add(_gltypBatchPlans(iFillerIndex).typBCPlan.WorkCentreID)
                                If lFormDetails <> "" Then
                                    lFormDetails = lFormDetails & ","
                                End If
                                lFormDetails = lFormDetails & _gltypBatchPlans(iFillerIndex).typBCPlan.WorkCentreID.ToString
                            End If
                            ' Only a plan whose depth is below the current minimum lowers iDepth;
                            ' a plan at an equal or greater depth leaves it unchanged.
                            If _gltypBatchPlans(iFillerIndex).typBCPlan.DependencyDepth < iDepth Then
                                iDepth = _gltypBatchPlans(iFillerIndex).typBCPlan.DependencyDepth
                                Exit For
                            Else
                                bSelectedBatchFound = False
                            End If
                            Exit For
                        End If
                    Next
                Next

                ' Cleared first so a selection with no matching plans leaves no work centres
                ' behind.
                _glFROMWorkCentres.Clear()
                If lFormDetails <> "" Then
                    Me._glFROMWorkCentres = clsWorkCentre.GetMFG_AllWorkCentres("WHERE [ID] IN (" & lFormDetails & ")", typConnection)
                End If

                'Batchplan is sorted by formulaid, batchdatetime
                For iIndex = 0 To _gltypBatchPlans.Count - 1

                    ' Rows arrive ordered by BatchDateTime from LoadAllMasterPlans, so this loop
                    ' walks the plans in time order.
                    If iIndex = 0 Then
                        lFormulaID = _gltypBatchPlans(iIndex).FormulaID
                    End If

                    ' First determine whether this element is one of those selected for the move:
                    bSelected = False
                    ' Under MoveExistingPlans a row is selected when its plan ID matches a move
                    ' item, under MoveWholeBatchCards when its batch card matches, and under any
                    ' other contents it is never selected.
                    For iPlanIndex As Integer = 0 To _gltypBatchesToMove.Count - 1
                        Select Case Me.ScheduleContents
                            Case eBatchSchedulingContents.MoveExistingPlans
                                If _gltypBatchesToMove(iPlanIndex).BatchCardPlanID = _gltypBatchPlans(iIndex).typBCPlan.ID Then
                                    bSelected = True
                                    Exit For
                                End If
                            Case eBatchSchedulingContents.MoveWholeBatchCards
                                If _gltypBatchesToMove(iPlanIndex).BatchCardID = _gltypBatchPlans(iIndex).typBCPlan.BatchCardID Then
                                    bSelected = True
                                    Exit For
                                End If

                        End Select
                    Next

                    If bSelected Then
                        ' bPreviousSelected is only ever set to True, so this block runs for the
                        ' first selected row only.
                        If bPreviousSelected = False Then
                            'The Earliest Date of the Formula in this Group that has been selected or passed over is found here - but not yet the latest date

                            lFormulaID = _gltypBatchPlans(iIndex).FormulaID
                            bSelectedLastTime = False
                            ' Walks back from the first selected row to the nearest row of another
                            ' formula and takes its BatchDateTime as the lower bound. If every
                            ' earlier row shares the formula, the bound is cleared and
                            ' bMixedFormulas keeps unselected rows from setting it.
                            For iInnerIndex As Integer = iIndex To 0 Step -1
                                If _gltypBatchPlans(iInnerIndex).FormulaID <> lFormulaID Then
                                    dteMinSelectedDate = _gltypBatchPlans(iInnerIndex).typBCPlan.BatchDateTime
                                    bSelectedLastTime = True
                                    Exit For
                                End If
                            Next
                            If bSelectedLastTime = False Then
                                dteMinSelectedDate = Nothing
                                bMixedFormulas = True
                            End If

                        End If
                        lFormulaID = _gltypBatchPlans(iIndex).FormulaID
                        ' Once set, this stays True for every later row, which the unselected
                        ' branch relies on.
                        bPreviousSelected = True
                    Else
                        'The last date of the formula in this group that has not been selected is found here
                        If dteMinSelectedDate.HasValue = False Or bPreviousSelected = False Then
                            ' When bMixedFormulas is set the lower bound stays cleared; otherwise
                            ' an unselected row before any selection keeps replacing it, so the
                            ' last such row's time wins.
                            If bMixedFormulas Then
                                'Leave Min Date alone
                            Else
                                dteMinSelectedDate = _gltypBatchPlans(iIndex).typBCPlan.BatchDateTime
                            End If
                        End If
                        ' Only the first qualifying unselected row after a selected one is taken:
                        ' one shallower than iDepth, or of a different formula than the last
                        ' selected row.
                        If dteOtherDate.HasValue = False Then
                            If bPreviousSelected Then
                                If _gltypBatchPlans(iIndex).typBCPlan.DependencyDepth < iDepth Or Not lFormulaID = _gltypBatchPlans(iIndex).FormulaID Then
                                    dteOtherDate = _gltypBatchPlans(iIndex).typBCPlan.BatchDateTime
                                End If
                            End If
                        End If

                    End If

                    ' Every row with a delivery date is passed through LesserDate, so dteMaxDate
                    ' ends as the earliest delivery date among all loaded plans.
                    If _gltypBatchPlans(iIndex).SalesOrderDeliveryDate.HasValue Then
                        'This is the Moving the Sales Order Due date by the same amount as any selected items.
                        'the selected items will need to be forced to their destinations.  If the other items that are impacted overall will be solved first
                        'before they get overtaken by the ones that have the higher constraint dates applied to them.
                        dteMaxDate = LesserDate(dteMaxDate, _gltypBatchPlans(iIndex).SalesOrderDeliveryDate, typConnection)
                    End If

                Next

                If dteMinSelectedDate.HasValue Then
                    _dteDependMinDate = dteMinSelectedDate
                End If

                ' The delivery cap is dropped when it is not later than the lower bound, or when
                ' an upper date from the plans already exists. Example: lower bound at 08:00 on
                ' day D, delivery on day D+2 and no other date, so the cap is kept.
                If dteMinSelectedDate = GreaterDate(dteMinSelectedDate, dteMaxDate, typConnection) Or dteOtherDate.HasValue Then
                    dteMaxDate = Nothing
                End If

                ' With the other date empty, this makes the delivery cap the upper bound;
                ' continuing the example it becomes day D+2.
                dteOtherDate = LesserDate(dteOtherDate, dteMaxDate, typConnection)

                ' An upper bound not later than the lower bound is discarded, so the window is
                ' only kept when max is after min; in the example D+2 is after D 08:00 and
                ' survives.
                If dteMinSelectedDate = GreaterDate(dteOtherDate, dteMinSelectedDate, typConnection) Then
                    dteOtherDate = Nothing
                End If

                If dteOtherDate.HasValue Then
                    _dteDependMaxDate = dteOtherDate
                End If


            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Date form of LesserDate: a year of 1900 or earlier counts as no value, so an unset Date
        ''' (year 1) is ignored. When both are unset the result is the default Date.
        ''' </summary>
        Public Function LesserDate(ByVal dtOne As Date, ByVal dtTwo As Date, ByVal typConnection As clsConnectionVars) As Date
            Dim dteReturn As Date
            Dim dteOne As Nullable(Of Date)
            Dim dteTwo As Nullable(Of Date)
            Try
                If dtOne.Year > 1900 Then
                    dteOne = dtOne
                End If
                If dtTwo.Year > 1900 Then
                    dteTwo = dtTwo
                End If

                Dim dteLesser As Nullable(Of Date) = LesserDate(dteOne, dteTwo, typConnection)
                If dteLesser.HasValue Then
                    dteReturn = dteLesser.Value
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return dteReturn
        End Function

        ''' <summary>
        ''' Returns the earlier of two optional dates, ignoring a missing one; Nothing when both are
        ''' missing. On a tie dtOne is returned.
        ''' </summary>
        Public Function LesserDate(ByVal dtOne As Nullable(Of Date), ByVal dtTwo As Nullable(Of Date), ByVal typConnection As clsConnectionVars) As Nullable(Of Date)
            Dim dteReturn As Nullable(Of Date)
            Try
                If dtOne.HasValue = False And dtTwo.HasValue = False Then

                Else
                    If dtOne.HasValue = False Then
                        dteReturn = dtTwo
                    ElseIf dtTwo.HasValue = False Then
                        dteReturn = dtOne
                    ElseIf dtOne.Value > dtTwo.Value Then
                        dteReturn = dtTwo
                    Else
                        dteReturn = dtOne
                    End If

                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return dteReturn
        End Function

        ''' <summary>
        ''' Returns the later of two optional dates, ignoring a missing one; Nothing when both are
        ''' missing. On a tie dtTwo is returned.
        ''' </summary>
        Public Function GreaterDate(ByVal dtOne As Nullable(Of Date), ByVal dtTwo As Nullable(Of Date), ByVal typConnection As clsConnectionVars) As Nullable(Of Date)
            Dim dteReturn As Nullable(Of Date)
            Try
                If dtOne.HasValue = False And dtTwo.HasValue = False Then

                Else
                    If dtOne.HasValue = False Then
                        dteReturn = dtTwo
                    ElseIf dtTwo.HasValue = False Then
                        dteReturn = dtOne
                    ElseIf dtOne.Value <= dtTwo.Value Then
                        dteReturn = dtTwo
                    Else
                        dteReturn = dtOne
                    End If

                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return dteReturn
        End Function


        ''' <summary>
        ''' Reloads every plan under the move items' top-most master batches, then recomputes the
        ''' dependency window, both selection flags, the total time and the distinct source lists.
        ''' It returns False on a database error or exception, with the plan list left as it was.
        ''' The wait cursor is reset on every path.
        ''' </summary>
        Private Function LoadAllMasterPlans(ByVal typConnection As clsConnectionVars) As Boolean
            Dim sFilter As String
            Dim dtsBCPHD As DataSet
            Dim dtvPlans As DataView
            Dim sSQL As String
            Dim sSelect As String

            Try
                LoadAllMasterPlans = False

                dtsBCPHD = Nothing

                ' The list is built from sorted IDs, so the same set of master batches in any
                ' order produces the same text.
                sFilter = Me.GetClause_MasterINList(typConnection)
                ' The early exit needs a non-empty list, so an empty selection always goes through
                ' and clears the loaded plans.
                If _sLastMasterIDsLoaded = sFilter And sFilter <> "" Then
                    LoadAllMasterPlans = True
                    Exit Try
                End If

                typConnection.chlHandler.ApplicationObject.Cursor = Cursors.WaitCursor

                If sFilter <> "" Then
                    ' sFilter is reused, and from here on it holds the whole WHERE clause rather
                    ' than the bare list.
                    sFilter = " WHERE BCP.[TopMostMasterBatchID] IN (" & sFilter & ") ORDER BY [BatchDateTime] "

                    sSelect = " SELECT "
                    sSelect = sSelect & "  BCP.[ID] "
                    sSelect = sSelect & ", BCP.[BatchPlanHeaderID] "
                    sSelect = sSelect & ", BCP.[WarehouseID] "
                    sSelect = sSelect & ", BCP.[TopMostMasterBatchID] "
                    sSelect = sSelect & ", BCP.[DependencyDepth] "
                    sSelect = sSelect & ", BCP.[BatchCardID] "
                    sSelect = sSelect & ", BCP.[WorkCentreID] "
                    sSelect = sSelect & ", BCP.[ShiftID] "
                    sSelect = sSelect & ", BCP.[BatchDateTime] "
                    ' ShiftStartDate in the result comes from dbo.GetCompletionShiftDetails
                    ' applied to the plan's own ShiftStartDate and ShiftID. Being a CROSS APPLY, a
                    ' plan for which the function returns no row is left out.
                    sSelect = sSelect & ", NEWSHIFTDATE.ShiftStartDateTime AS ShiftStartDate "
                    sSelect = sSelect & ", BCP.[DurationHours] "
                    sSelect = sSelect & ", BCP.[Quantity] "
                    sSelect = sSelect & ", BCP.[UOMID] "
                    sSelect = sSelect & ", BC.FormulaID "
                    sSelect = sSelect & ", BC.FMWorkCentreID "
                    sSelect = sSelect & ", BC.StatusID "
                    sSelect = sSelect & ", BC.QtyCompleted "
                    sSelect = sSelect & ", FORM.ProductID "
                    sSelect = sSelect & ", SO.DeliveryDate "
                    sSelect = sSelect & " FROM [FML_BatchCardPlan] BCP "
                    sSelect = sSelect & " LEFT JOIN [FML_BatchCard] BC ON BC.ID = BCP.BatchCardID "
                    sSelect = sSelect & " LEFT JOIN [FML_Formula] FORM ON FORM.ID = BC.FormulaID "
                    ' The sales order chain is all LEFT JOINs, so plans with no sales order still
                    ' load with a null DeliveryDate.
                    sSelect = sSelect & " LEFT JOIN FML_MasterBatch MB ON MB.ID = BC.MasterBatchID "
                    sSelect = sSelect & " LEFT JOIN SalesOrderLine SOL ON SOL.ID = MB.SalesOrderLineID "
                    sSelect = sSelect & " LEFT JOIN SalesOrder SO ON SO.ID = SOL.SalesOrderID "
                    sSelect = sSelect & " CROSS APPLY dbo.GetCompletionShiftDetails(BCP.[ShiftStartDate],BCP.[ShiftID]) NEWSHIFTDATE "

                    sSQL = sSelect & sFilter

                    dtsBCPHD = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBCPHD)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            ' Exit Try skips the clear and reload below, so on a database error
                            ' the previous plans and derived values stay in place.
                            Exit Try
                        Case DBConnector.TrueFalseErrorType.True

                        Case DBConnector.TrueFalseErrorType.False

                    End Select

                End If

                ' With an empty selection dtsBCPHD stays Nothing, so the list ends empty and the
                ' later analysis sees no plans.
                _gltypBatchPlans.Clear()
                If dtsBCPHD IsNot Nothing Then
                    For iRowIndex As Integer = 0 To dtsBCPHD.Tables(0).Rows.Count - 1
                        Dim typFullItem As New clsFullPlanDetail
                        typFullItem.typBCPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(dtsBCPHD, typConnection, iRowIndex)
                        typFullItem.FormulaID = dtsBCPHD.Tables(0).Rows(iRowIndex)("FormulaID")
                        typFullItem.ProductID = dtsBCPHD.Tables(0).Rows(iRowIndex)("ProductID")
                        ' Only a non-null delivery date is copied, so SalesOrderDeliveryDate stays
                        ' without a value when there is no sales order link.
                        If IsDBNull(dtsBCPHD.Tables(0).Rows(iRowIndex)("DeliveryDate")) = False Then
                            typFullItem.SalesOrderDeliveryDate = dtsBCPHD.Tables(0).Rows(iRowIndex)("DeliveryDate")
                        End If

                        _gltypBatchPlans.Add(typFullItem)
                    Next
                End If

                ' Records sFilter as it stands at this point; for a non-empty selection that is
                ' the full WHERE clause built above.
                _sLastMasterIDsLoaded = sFilter

                ' These steps need the fresh plan list and the current move items, so they follow
                ' the load; AnalyseDependencies also refills the work centres that the lock checks
                ' read.
                Me.AnalyseDependencies(typConnection)

                Me.CheckIfUnSelectedBatchParts(typConnection)

                Me.CheckIfUnSelectedRelatedBatches(typConnection)

                Me.CalculateTimeRequired(typConnection)

                ' Built from the move items, not the loaded plans, so unselected plans under the
                ' same master batch do not affect the GetDiscrete properties.
                _glFROMFormulaIDs.Clear()
                _glFROMFMWorkCentreIDs.Clear()
                _glFROMProductIDs.Clear()
                For iMoveIndex = 0 To _gltypBatchesToMove.Count - 1
                    If Not _glFROMFormulaIDs.Contains(_gltypBatchesToMove(iMoveIndex).FormulaID) Then
                        _glFROMFormulaIDs.Add(_gltypBatchesToMove(iMoveIndex).FormulaID)
                    End If
                    If Not _glFROMFMWorkCentreIDs.Contains(_gltypBatchesToMove(iMoveIndex).FMWorkCentreID) Then
                        _glFROMFMWorkCentreIDs.Add(_gltypBatchesToMove(iMoveIndex).FMWorkCentreID)
                    End If
                    If Not _glFROMProductIDs.Contains(_gltypBatchesToMove(iMoveIndex).ProductID) Then
                        _glFROMProductIDs.Add(_gltypBatchesToMove(iMoveIndex).ProductID)
                    End If
                Next

                LoadAllMasterPlans = True

            Catch ex As Exception
                ' Resets the cursor before the error dialog so the dialog does not show a wait
                ' cursor; the reset below covers the other paths.
                typConnection.chlHandler.ApplicationObject.Cursor = Cursors.Default
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            typConnection.chlHandler.ApplicationObject.Cursor = Cursors.Default
        End Function

        ''' <summary>
        ''' Compares how many plan rows the selected plan IDs reach with how many plans exist for
        ''' the selected batch cards; a difference means some plans of those cards were not
        ''' selected. Example: card 10 has plans 101, 102 and 103, and 101 and 102 are selected,
        ''' giving 2 against 3, so the flag is True.
        ''' </summary>
        Private Sub CheckIfUnSelectedBatchParts(ByVal typConnection As clsConnectionVars)
            Dim sSelect As String
            Dim sClause As String
            Dim dvAll As DataView
            Dim dvSelected As DataView
            Dim sInList As String

            Try
                sClause = ""
                sSelect = ""

                ' Reset first so an empty selection or an exception leaves the flag False.
                _bSelectionHasUnselectedBatches = False

                sSelect = " SELECT COUNT(*) FROM [FML_BatchCardPlan] "
                sInList = GetClause_BCPlanINList(typConnection)
                If sInList = "" Then
                    Exit Sub
                End If
                sClause = " WHERE [ID] IN (" & sInList & ") "
                dvAll = typConnection.dbcConnector.GetDataView(sSelect & sClause)

                sInList = GetClause_BatchINList(typConnection)
                If sInList = "" Then
                    Exit Sub
                End If
                sClause = " WHERE [BatchCardID] IN (" & sInList & ") "
                dvSelected = typConnection.dbcConnector.GetDataView(sSelect & sClause)

                ' Both queries return one COUNT(*) row, and the two counts are compared as
                ' objects.
                _bSelectionHasUnselectedBatches = dvAll.Table.Rows(0)(0) <> dvSelected.Table.Rows(0)(0)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Compares the number of selected batch cards with the number of cards that are selected
        ''' or share a positive ParentBatchCardID with a selected card. Example: card 10 has parent
        ''' 5, whose children are 10 and 11, giving 1 against 2, so the flag is True.
        ''' </summary>
        Private Sub CheckIfUnSelectedRelatedBatches(ByVal typConnection As clsConnectionVars)
            Dim sSelect As String
            Dim sClause As String
            Dim dvAll As DataView
            Dim dvSelected As DataView
            Dim sInList As String

            Try
                sClause = ""
                sSelect = ""

                _bSelectionHasRelatedBatchCards = False

                sSelect = " SELECT COUNT(*) FROM [FML_BatchCard] "
                sInList = GetClause_BatchINList(typConnection)
                If sInList = "" Then
                    Exit Sub
                End If
                sClause = " WHERE [ID] IN (" & sInList & ") "
                dvAll = typConnection.dbcConnector.GetDataView(sSelect & sClause)

                sClause = " WHERE [ID] IN (" & sInList & ")"
                ' The ParentBatchCardID > 0 filter stops cards without a parent from pulling in
                ' every other parentless card.
                sClause = sClause & " OR [ParentBatchCardID] IN (SELECT ParentBatchCardID FROM [FML_BatchCard] WHERE ID IN (" & sInList & ") AND ParentBatchCardID > 0 ) "
                dvSelected = typConnection.dbcConnector.GetDataView(sSelect & sClause)

                _bSelectionHasRelatedBatchCards = dvAll.Table.Rows(0)(0) <> dvSelected.Table.Rows(0)(0)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Sums the hours needed by the move items. For batch card contents it takes each card's
        ''' full duration from clsBatchCard; otherwise it adds the DurationHours of the loaded plan
        ''' whose ID matches each item. Example: plans of 2.5 and 1.5 hours give 4.0.
        ''' </summary>
        Private Sub CalculateTimeRequired(ByVal typConnection As clsConnectionVars)
            Try
                _decTotalTimeOfMoveItems = 0

                Select Case Me.ScheduleContents
                    ' These contents may have no plans yet, so the time comes from the batch card
                    ' itself, with 0 passed as the quantity argument.
                    Case eBatchSchedulingContents.MoveUplannedBatchCards,
                        eBatchSchedulingContents.MoveWholeBatchCards,
                        eBatchSchedulingContents.MoveAllRelatedBatchCards
                        Dim typBatchCard As cls_FML_BatchCard

                        For iMoveIndex = 0 To _gltypBatchesToMove.Count - 1
                            typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(_gltypBatchesToMove(iMoveIndex).BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                            _decTotalTimeOfMoveItems = _decTotalTimeOfMoveItems + clsBatchCard.GetBatchCardTimeDuration(typBatchCard, typConnection, 0)
                        Next
                    Case Else
                        ' In this branch only MoveExistingPlans adds time, since
                        ' MoveWholeBatchCards is taken by the first case; any other contents
                        ' leaves the total at 0.
                        For iMoveIndex = 0 To _gltypBatchesToMove.Count - 1

                            For iPlanIndex As Integer = 0 To _gltypBatchPlans.Count - 1
                                Select Case Me.ScheduleContents
                                    Case eBatchSchedulingContents.MoveExistingPlans
                                        If _gltypBatchesToMove(iMoveIndex).BatchCardPlanID = _gltypBatchPlans(iPlanIndex).typBCPlan.ID Then
                                            _decTotalTimeOfMoveItems = _decTotalTimeOfMoveItems + _gltypBatchPlans(iPlanIndex).typBCPlan.DurationHours
                                        End If
                                    Case eBatchSchedulingContents.MoveWholeBatchCards
                                        If _gltypBatchesToMove(iMoveIndex).BatchCardID = _gltypBatchPlans(iPlanIndex).typBCPlan.BatchCardID Then
                                            _decTotalTimeOfMoveItems = _decTotalTimeOfMoveItems + _gltypBatchPlans(iPlanIndex).typBCPlan.DurationHours
                                        End If

                                End Select

                            Next
                        Next
                End Select

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Builds either a bare comma list or a WHERE clause selecting the plans of this move. With
        ''' bUsingNewDestinationIDs it uses the plan IDs created by the move; otherwise the IDs
        ''' follow ScheduleContents. Contents not listed give an empty string.
        ''' </summary>
        Public Function GetBatchCardPlanQuery(ByVal bInClauseValuesOnly As Boolean, ByVal bUsingNewDestinationIDs As Boolean, ByVal typConnection As clsConnectionVars) As String
            Dim sReturn As String = ""
            Dim sValueList As String

            Try
                ' With no new plan IDs the list is empty and the clause becomes " WHERE
                ' BatchCardPlanID IN ()".
                If bUsingNewDestinationIDs Then
                    sValueList = ""
                    For iIndex = 0 To PlannedNewBatchPlanIDs.Count - 1
                        If sValueList <> "" Then
                            sValueList = sValueList & ","
                        End If
                        sValueList = sValueList & PlannedNewBatchPlanIDs(iIndex).ToString
                    Next
                    If bInClauseValuesOnly Then
                        sReturn = sValueList
                    Else
                        sReturn = " WHERE BatchCardPlanID IN (" & sValueList & ")"
                    End If

                    Return sReturn
                End If

                Select Case Me.ScheduleContents
                    Case eBatchSchedulingContents.MoveExistingPlans
                        If bInClauseValuesOnly Then
                            sReturn = GetClause_BCPlanINList(typConnection)
                        Else
                            sReturn = " WHERE [BatchCardPlanID] IN (" & GetClause_BCPlanINList(typConnection) & ")"
                        End If
                    Case eBatchSchedulingContents.MoveUplannedBatchCards,
                        eBatchSchedulingContents.MoveWholeBatchCards

                        If bInClauseValuesOnly Then
                            sReturn = GetClause_BatchINList(typConnection)
                        Else
                            sReturn = " WHERE [BatchCardID] IN (" & GetClause_BatchINList(typConnection) & ")"
                        End If

                    Case eBatchSchedulingContents.MoveAllRelatedBatchCards
                        If bInClauseValuesOnly Then
                            sReturn = GetClause_BatchINList(typConnection)
                        Else
                            sReturn = " WHERE [BatchCardID] IN (" & GetClause_BatchINList(typConnection) & ")"
                            ' For related batch cards the clause also takes sibling cards under
                            ' the same positive ParentBatchCardID, matching the count in
                            ' CheckIfUnSelectedRelatedBatches.
                            sReturn = sReturn & " OR [ParentBatchCardID] IN (SELECT ParentBatchCardID FROM [FML_BatchCard] WHERE ID IN (" & GetClause_BatchINList(typConnection) & ") AND ParentBatchCardID > 0 ) "
                        End If
                End Select

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sReturn
        End Function

        ''' <summary>
        ''' Returns the move items' top-most master batch IDs as a sorted comma list, leaving out
        ''' IDs of 0 or below; duplicates stay. Example: 7, 0, 3, 7 sort to 0, 3, 7, 7 and give
        ''' "3,7,7". An empty move list gives "".
        ''' </summary>
        Private Function GetClause_MasterINList(ByVal typConnection As clsConnectionVars) As String
            Dim sInList As New System.Text.StringBuilder("")

            Dim lMasterBatchIDs() As Long

            Try

                If _gltypBatchesToMove.Count = 0 Then
                    Return ""
                End If

                ReDim lMasterBatchIDs(0 To _gltypBatchesToMove.Count - 1)
                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    lMasterBatchIDs(iIndex) = _gltypBatchesToMove(iIndex).TopMostMasterBatchID
                Next
                ' Sorting puts any 0 or negative IDs first, before anything is appended, so
                ' skipping them never leaves a stray comma.
                Array.Sort(lMasterBatchIDs)

                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    If sInList.Length > 0 Then sInList.Append(",")

                    If lMasterBatchIDs(iIndex) > 0 Then sInList.Append(lMasterBatchIDs(iIndex).ToString)

                Next

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sInList.ToString

        End Function

        ''' <summary>
        ''' Same construction for batch card IDs, except every ID is kept, zeros included; sorting
        ''' makes the text independent of selection order.
        ''' </summary>
        Private Function GetClause_BatchINList(ByVal typConnection As clsConnectionVars) As String
            Dim sInList As New System.Text.StringBuilder("")

            Dim lBatchCardIDs() As Long

            Try

                If _gltypBatchesToMove.Count = 0 Then
                    Return ""
                End If

                ReDim lBatchCardIDs(0 To _gltypBatchesToMove.Count - 1)
                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    lBatchCardIDs(iIndex) = _gltypBatchesToMove(iIndex).BatchCardID
                Next
                Array.Sort(lBatchCardIDs)

                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    If sInList.Length > 0 Then sInList.Append(",")

                    sInList.Append(lBatchCardIDs(iIndex).ToString)

                Next

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sInList.ToString

        End Function

        ''' <summary>
        ''' Same construction for plan IDs; items selected by card only carry plan ID 0, which
        ''' appears in the list as 0.
        ''' </summary>
        Private Function GetClause_BCPlanINList(ByVal typConnection As clsConnectionVars) As String
            Dim sInList As New System.Text.StringBuilder("")

            Dim lBCPlanIDs() As Long

            Try

                If _gltypBatchesToMove.Count = 0 Then
                    Return ""
                End If

                ReDim lBCPlanIDs(0 To _gltypBatchesToMove.Count - 1)
                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    lBCPlanIDs(iIndex) = _gltypBatchesToMove(iIndex).BatchCardPlanID
                Next
                Array.Sort(lBCPlanIDs)

                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    If sInList.Length > 0 Then sInList.Append(",")

                    sInList.Append(lBCPlanIDs(iIndex).ToString)

                Next

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sInList.ToString

        End Function

#Region "Analyse of Object Parameter Locks before start of game"
        ''' <summary>
        ''' Rejects the whole move when any item has StatusID 0. Items whose status blocks
        ''' scheduling are removed from the move list, with one message line per batch card, and
        ''' bListHasChanged is set. Returns False when nothing is left to move.
        ''' </summary>
        Private Function CheckStatusOnMoveItems(ByRef bListHasChanged As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
            Dim typBatchCard As cls_FML_BatchCard
            Dim typStatusParam As AdvancedTextBox.AdvancedTextBox
            Dim sBadStatusMessage As String
            Dim glMovePlansToRemove As New List(Of Long)
            Dim glBatchCardIDsSoNotRepeated As New List(Of Long)

            Try
                CheckStatusOnMoveItems = True
                bListHasChanged = False

                sBadStatusMessage = String.Empty
                For iIndex As Long = 0 To _gltypBatchesToMove.Count - 1
                    ' A zero status stops the check at once with the card's batch number, before
                    ' any item has been removed.
                    If _gltypBatchesToMove(iIndex).StatusID = 0 Then
                        typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(_gltypBatchesToMove(iIndex).BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                        typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_16", MsgBoxStyle.Exclamation, typBatchCard.BatchNumber)
                        Return False
                    Else
                        If clsPlanningCommon.CanStatusAllowScheduling(_gltypBatchesToMove(iIndex), typConnection, False) = False Then
                            typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(_gltypBatchesToMove(iIndex).BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                            ' The status description for the message comes from an AdvancedTextBox
                            ' bound to the BATCH_CARD_STATUS parameter and filled by
                            ' PopulateDetails.
                            typStatusParam = New AdvancedTextBox.AdvancedTextBox
                            typStatusParam.ParamName = "BATCH_CARD_STATUS"
                            typStatusParam.ID = typBatchCard.StatusID
                            typStatusParam.PopulateDetails(0)
                            ' Indexes are collected rather than removed here, because removing
                            ' inside this loop would shift the items still to be checked.
                            glMovePlansToRemove.Add(iIndex)
                            ' Several plans of one card give a single message line for that card.
                            If glBatchCardIDsSoNotRepeated.Contains(typBatchCard.ID) = False Then
                                sBadStatusMessage = sBadStatusMessage & typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_17", typBatchCard.BatchNumber, typStatusParam.Description & vbCrLf)
                                glBatchCardIDsSoNotRepeated.Add(typBatchCard.ID)
                            End If
                        End If
                    End If
                Next

                If glMovePlansToRemove.Count > 0 Then
                    ' Removal runs from the end so earlier indexes stay valid: with items 1 and 3
                    ' flagged in a list of five, item 3 goes first, then item 1.
                    For iIndex = _gltypBatchesToMove.Count - 1 To 0 Step -1
                        If glMovePlansToRemove.Contains(iIndex) Then
                            _gltypBatchesToMove.RemoveAt(iIndex)
                        End If
                    Next
                    typConnection.chlHandler.MLMsg_Handler(sBadStatusMessage, MsgBoxStyle.Exclamation)
                    bListHasChanged = True
                End If

                If _gltypBatchesToMove.Count = 0 Then
                    CheckStatusOnMoveItems = False
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Checks record locks on each distinct top-most master batch and batch card, skipping IDs
        ''' in the leave-locked lists, and gathers one message line per lock found. Work centre
        ''' locks are checked only when no item is locked. Returns True when nothing blocks the
        ''' move.
        ''' </summary>
        Private Function CheckLocksOnMoveItems(ByVal typConnection As clsConnectionVars) As Boolean
            Dim sModifiedBy As String
            Dim sModifiedAt As String
            Dim sBadLockMessage As String
            Dim lLockedMBIDs As New List(Of Long)
            Dim lLockedBCIDs As New List(Of Long)
            Dim bAnyParentLocked As Boolean = False

            Try
                CheckLocksOnMoveItems = True
                sModifiedBy = ""
                sModifiedAt = ""
                sBadLockMessage = ""
                For iIndex = 0 To _gltypBatchesToMove.Count - 1

                    If Me._glLeaveLockedMasterBatchIDs.Contains(_gltypBatchesToMove(iIndex).TopMostMasterBatchID) = False Then
                        ' Each master batch and each card is checked once, however many move items
                        ' share it.
                        If lLockedMBIDs.Contains(_gltypBatchesToMove(iIndex).TopMostMasterBatchID) = False Then
                            lLockedMBIDs.Add(_gltypBatchesToMove(iIndex).TopMostMasterBatchID)
                            ' A True result from CheckLock is taken as a lock held elsewhere;
                            ' sModifiedBy and sModifiedAt come back filled for the message and are
                            ' reused by the next call.
                            If clsRecordLock.CheckLock(_lMasterBatch_RecLockType, _gltypBatchesToMove(iIndex).TopMostMasterBatchID, False, typConnection, sModifiedAt, sModifiedBy, 0) Then
                                sBadLockMessage = sBadLockMessage & typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_1", sModifiedBy, sModifiedAt) & vbNewLine
                                CheckLocksOnMoveItems = False
                            End If
                        End If
                    End If


                    If Me._glLeaveLockedBatchCardIDs.Contains(_gltypBatchesToMove(iIndex).BatchCardID) = False Then
                        If lLockedBCIDs.Contains(_gltypBatchesToMove(iIndex).BatchCardID) = False Then
                            lLockedBCIDs.Add(_gltypBatchesToMove(iIndex).BatchCardID)
                            If clsRecordLock.CheckLock(_lBatchCard_RecLockType, _gltypBatchesToMove(iIndex).BatchCardID, False, typConnection, sModifiedAt, sModifiedBy, 0) Then
                                sBadLockMessage = sBadLockMessage & typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_2", sModifiedBy, sModifiedAt) & vbNewLine
                                CheckLocksOnMoveItems = False
                            End If
                        End If
                    End If

                Next

                ' All item lock messages are shown together, and the work centre check is skipped
                ' so the user sees one dialog.
                If CheckLocksOnMoveItems = False Then
                    typConnection.chlHandler.Msg_Handler(sBadLockMessage, MsgBoxStyle.Exclamation)
                Else
                    CheckLocksOnMoveItems = CheckWorkCentreRecordLocks(True, typConnection)
                End If


            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Checks the busy-scheduling lock and then the edit lock on each distinct source work
        ''' centre, collecting messages. It returns True when neither lock is held on any of them,
        ''' showing the messages first if asked.
        ''' </summary>
        Private Function CheckWorkCentreRecordLocks(ByVal bShowMessageIfLocked As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
            Dim sModifiedBy As String
            Dim sModifiedAt As String
            Dim sMessage As New System.Text.StringBuilder("")

            Dim lWorkCentreIDs As List(Of Long)
            Dim bReturn As Boolean = False

            Try
                sModifiedBy = ""
                sModifiedAt = ""

                lWorkCentreIDs = New List(Of Long)
                ' _glFROMWorkCentres is filled only by AnalyseDependencies, so with no prior plan
                ' load no work centre is checked.
                For Each typWorkCentre As cls_MFG_WorkCentre In _glFROMWorkCentres
                    If lWorkCentreIDs.Contains(typWorkCentre.ID) = False Then
                        lWorkCentreIDs.Add(typWorkCentre.ID)
                        If clsRecordLock.CheckLock(_lWorkCentreBusyScheduling_RecLockType, typWorkCentre.ID, False, typConnection, sModifiedAt, sModifiedBy, 0) Then
                            sMessage.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_13", sModifiedBy, sModifiedAt) & vbNewLine)
                            bReturn = True
                        End If
                    End If
                Next

                lWorkCentreIDs.Clear()
                For Each typWorkCentre As cls_MFG_WorkCentre In _glFROMWorkCentres
                    If lWorkCentreIDs.Contains(typWorkCentre.ID) = False Then
                        lWorkCentreIDs.Add(typWorkCentre.ID)
                        If clsRecordLock.CheckLock(_lWorkCentreEdit_RecLockType, typWorkCentre.ID, False, typConnection, sModifiedAt, sModifiedBy, 0) Then
                            sMessage.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_14", sModifiedBy, sModifiedAt) & vbNewLine)
                            bReturn = True
                        End If
                    End If
                Next

                If bReturn And bShowMessageIfLocked Then
                    typConnection.chlHandler.Msg_Handler(sMessage.ToString, MsgBoxStyle.Exclamation)

                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            ' bReturn means some lock was found, so it is inverted to give True when the move may
            ' proceed.
            Return Not bReturn
        End Function
#End Region

#Region "Work Centre Locking"

        ''' <summary>
        ''' Takes the busy-scheduling lock on each distinct source work centre and then on the
        ''' destination unless it is already among them. The result is that of the last LockRecord
        ''' call. If the destination lock fails, the source locks taken here are released. Example:
        ''' sources 3 and 5 with destination 5 take two locks; with destination 7, failing on 7
        ''' releases 3 and 5.
        ''' </summary>
        Private Function LockDownWorkCentres(ByVal typTOWorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bReturn As Boolean
            Try
                bReturn = False

                Dim lWorkCentreIDs As List(Of Long) = New List(Of Long)
                For Each typWorkCentre As cls_MFG_WorkCentre In _glFROMWorkCentres
                    If lWorkCentreIDs.Contains(typWorkCentre.ID) = False Then
                        bReturn = clsRecordLock.LockRecord(Me._lWorkCentreBusyScheduling_RecLockType, typWorkCentre.ID, typConnection, typWorkCentre.Code)
                        lWorkCentreIDs.Add(typWorkCentre.ID)
                    End If
                Next
                If lWorkCentreIDs.Contains(typTOWorkCentre.ID) = False Then
                    bReturn = clsRecordLock.LockRecord(Me._lWorkCentreBusyScheduling_RecLockType, typTOWorkCentre.ID, typConnection, typTOWorkCentre.Code)
                    If bReturn = False Then
                        For Each lHeldID As Long In lWorkCentreIDs
                            clsRecordLock.UnLockRecord(Me._lWorkCentreBusyScheduling_RecLockType, lHeldID, typConnection)
                        Next
                    End If
                    lWorkCentreIDs.Add(typTOWorkCentre.ID)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Releases the same set of locks LockDownWorkCentres takes, so the destination is freed
        ''' only when it is not also a source; the result is that of the last UnLockRecord call.
        ''' </summary>
        Private Function UnLockWorkCentres(ByVal typTOWorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bReturn As Boolean
            Try
                bReturn = False

                Dim lWorkCentreIDs As List(Of Long) = New List(Of Long)
                For Each typWorkCentre As cls_MFG_WorkCentre In _glFROMWorkCentres
                    If lWorkCentreIDs.Contains(typWorkCentre.ID) = False Then
                        bReturn = clsRecordLock.UnLockRecord(Me._lWorkCentreBusyScheduling_RecLockType, typWorkCentre.ID, typConnection)
                        lWorkCentreIDs.Add(typWorkCentre.ID)
                    End If
                Next
                If lWorkCentreIDs.Contains(typTOWorkCentre.ID) = False Then
                    bReturn = clsRecordLock.UnLockRecord(Me._lWorkCentreBusyScheduling_RecLockType, typTOWorkCentre.ID, typConnection)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Checks capacity at the destination against each formula-to-work-centre link
        ''' (FMWorkCentre). Plan rows are converted into the link's capacity unit and totalled per
        ''' link; batch card rows only have their destination link checked. The destination shift's
        ''' existing plans are then totalled the same way, and the totals are tested against fixed
        ''' batch sizes and minimums. Returns False after the first message.
        ''' </summary>
        Private Function CheckWorkCentreCapacity(ByVal dtsBatchesToMove As DataSet, ByVal dtToShiftStartDate As Date, ByVal lToWorkCentreID As Long, ByVal lToShiftID As Long, ByVal typConnection As clsConnectionVars) As Boolean
            Dim typBatchPlan As New cls_FML_BatchCardPlan
            Dim typBatchCard As New cls_FML_BatchCard
            Dim typFMWorkCentre As New cls_FML_FMWorkCentre
            Dim typOtherFMWorkCentre As New cls_FML_FMWorkCentre
            Dim glFMWorkCentres As New SortedDictionary(Of Long, cls_FML_FMWorkCentre)
            Dim glAmountCurrentlyScheduled As New SortedDictionary(Of Long, Decimal)
            Dim glTOGroupFMWorkCentres As New SortedDictionary(Of Long, cls_FML_FMWorkCentre)
            Dim glTOGroupAmountCurrentlyScheduled As New SortedDictionary(Of Long, Decimal)
            Dim dblAmountCurrentlyScheduled As Decimal
            Dim dblRequirementQty As Decimal
            Dim dblShortfallOrExcess As Decimal
            Dim dtsCurrentSchedule As DataSet

            Try
                CheckWorkCentreCapacity = False

                For iIndex = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1

                    Select Case Me.ScheduleContents
                        ' These rows are plans, so their quantity is totalled against the link of
                        ' their current work centre.
                        Case eBatchSchedulingContents.MasterBatchLevel,
                            eBatchSchedulingContents.MoveExistingPlans,
                            eBatchSchedulingContents.ConfirmRealSchedule
                            'All of these are based upon the BatchCardPlan ID. 
                            'Question whether the work centre in the MasterBatchID grouping needs to be the same
                            typBatchPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(dtsBatchesToMove, typConnection, iIndex)
                            typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(typBatchPlan.BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                            ' GetFML_FMWorkCentre finds the link for the card's formula on the
                            ' plan's work centre; its CapacityUOMID is the unit the quantities are
                            ' converted into.
                            typFMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(" WHERE [FormulaID]= " & typBatchCard.FormulaID.ToString & " AND [WorkCentreID] = " & typBatchPlan.WorkCentreID.ToString, typConnection, True)
                            ' Converts the plan quantity from its own unit into the link's
                            ' capacity unit for the card's product, so totals from different units
                            ' can be added.
                            dblRequirementQty = clsUnitOfMeasure.GetUnitOfMeasureQty(dtsBatchesToMove.Tables(0).Rows(iIndex)("UOMID"), typFMWorkCentre.CapacityUOMID, typBatchCard.ProductID, Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("Quantity").ToString), typConnection)

                            ' The link dictionary and the amount dictionary always receive the
                            ' same key together, so ElementAt(i) on each later refers to the same
                            ' link.
                            If glFMWorkCentres.ContainsKey(typFMWorkCentre.ID) = False Then
                                glFMWorkCentres.Add(typFMWorkCentre.ID, typFMWorkCentre)
                                glAmountCurrentlyScheduled.Add(typFMWorkCentre.ID, dblRequirementQty)
                            Else
                                dblAmountCurrentlyScheduled = glAmountCurrentlyScheduled(typFMWorkCentre.ID)
                                dblAmountCurrentlyScheduled = dblAmountCurrentlyScheduled + dblRequirementQty
                                glAmountCurrentlyScheduled(typFMWorkCentre.ID) = dblAmountCurrentlyScheduled
                            End If
                        ' For batch cards only the existence of a link to the destination work
                        ' centre is checked; nothing is added to the totals, so the per-link
                        ' checks below do not run for them.
                        Case eBatchSchedulingContents.MoveUplannedBatchCards,
                            eBatchSchedulingContents.MoveWholeBatchCards,
                            eBatchSchedulingContents.MoveAllRelatedBatchCards
                            typBatchCard = clsBatchCard.Populate_FML_BatchCard(dtsBatchesToMove, typConnection, iIndex)
                            typFMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(" WHERE [FormulaID]= " & typBatchCard.FormulaID.ToString & " AND [WorkCentreID] = " & lToWorkCentreID.ToString, typConnection, True)
                            If typFMWorkCentre.ID = 0 Then
                                'This might be a bit severe - maybe Work centre capacity should be the total of the whole group...
                                'How are we going to handle an UNPLANNED item in a related group - is that a corruption of data to be checked in the DB check
                                Dim sWorkCentreDesc As String = ""
                                sWorkCentreDesc = clsWorkCentre.GetMFG_WorkCentre(lToWorkCentreID, typConnection).Description
                                typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_6", MsgBoxStyle.Exclamation, sWorkCentreDesc, typBatchCard.BatchNumber)
                                Return False
                            End If
                            'It will be necessary to calculate the Duration of the group here

                        Case Else
                            ' Any other contents throws, and the exception is reported below with
                            ' the result False.
                            Throw New Exception("ScheduleContents not handled")
                    End Select

                Next

                ' The plans already in the destination slot; the date passed in has already been
                ' shifted back by the shift's ReportingDateAdjust days.
                dtsCurrentSchedule = clsBatchCardPlan.GetFML_BatchCardPlan(dtToShiftStartDate, lToWorkCentreID, lToShiftID, typConnection)

                For iIndex = 0 To dtsCurrentSchedule.Tables(0).Rows.Count - 1
                    typBatchPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(dtsCurrentSchedule, typConnection, iIndex)
                    typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(typBatchPlan.BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                    typFMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(" WHERE [FormulaID]= " & typBatchCard.FormulaID.ToString & " AND [WorkCentreID] = " & typBatchPlan.WorkCentreID.ToString, typConnection, True)
                    ' A plan in the destination slot without a link for its formula stops the
                    ' check with message 6.
                    If typFMWorkCentre.ID = 0 Then
                        Dim sWorkCentreDesc As String = ""
                        sWorkCentreDesc = clsWorkCentre.GetMFG_WorkCentre(lToWorkCentreID, typConnection).Description
                        typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_6", MsgBoxStyle.Exclamation, sWorkCentreDesc, typBatchCard.BatchNumber)
                        Return False
                    End If
                    dblRequirementQty = clsUnitOfMeasure.GetUnitOfMeasureQty(dtsCurrentSchedule.Tables(0).Rows(iIndex)("UOMID"), typFMWorkCentre.CapacityUOMID, typBatchCard.ProductID, Val(dtsCurrentSchedule.Tables(0).Rows(iIndex)("Quantity").ToString), typConnection)

                    If glTOGroupFMWorkCentres.ContainsKey(typFMWorkCentre.ID) = False Then
                        glTOGroupFMWorkCentres.Add(typFMWorkCentre.ID, typFMWorkCentre)
                        glTOGroupAmountCurrentlyScheduled.Add(typFMWorkCentre.ID, dblRequirementQty)
                    Else
                        dblAmountCurrentlyScheduled = glTOGroupAmountCurrentlyScheduled(typFMWorkCentre.ID)
                        dblAmountCurrentlyScheduled = dblAmountCurrentlyScheduled + dblRequirementQty
                        glTOGroupAmountCurrentlyScheduled(typFMWorkCentre.ID) = dblAmountCurrentlyScheduled
                    End If

                Next
                'We only need to check the breaches in the CurrentPlans that are being changed - but we can't say from one sub batch this masterbatch is not included in the group????
                For iIndex = 0 To glFMWorkCentres.Count - 1
                    ' Walks the links of the plans being moved, pairing each with its total by
                    ' position.
                    typFMWorkCentre = glFMWorkCentres.ElementAt(iIndex).Value
                    dblAmountCurrentlyScheduled = glAmountCurrentlyScheduled.ElementAt(iIndex).Value
                    ' Equal Min and Max above 0 mark a fixed batch size, so the total is tested
                    ' with GetMultipleOfDifference, allowing a difference of 0.1.
                    If typFMWorkCentre.MaxQuantity = typFMWorkCentre.MinQuantity And typFMWorkCentre.MinQuantity > 0 Then
                        dblShortfallOrExcess = clsBatchPlanning.GetMultipleOfDifference(dblAmountCurrentlyScheduled, typFMWorkCentre.MinQuantity, typConnection)
                        If Math.Abs(dblShortfallOrExcess) > 0.1 Then
                            Dim sUOM As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, typFMWorkCentre.CapacityUOMID, ManageParameters.SearchParam_SortByTypes.Description)
                            typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_7", MsgBoxStyle.Exclamation, typFMWorkCentre._WorkCentre.Description, typConnection.mlpProcessor.FormatNumber(typFMWorkCentre.MinQuantity, "Round_3"), sUOM, typConnection.mlpProcessor.FormatNumber(dblAmountCurrentlyScheduled, "Round_3"), sUOM)
                            Return False
                        End If
                    ElseIf Not typFMWorkCentre.MaxQuantity > 0 And typFMWorkCentre.MinQuantity > 0 Then
                        ' With Max 0 or below and Min above 0, only a minimum applies. Example:
                        ' Min 200, total 150 gives a shortfall of 50, above 0.1, so message 8 is
                        ' shown.
                        dblShortfallOrExcess = typFMWorkCentre.MinQuantity - dblAmountCurrentlyScheduled
                        If dblShortfallOrExcess > 0.1 Then
                            Dim sUOM As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, typFMWorkCentre.CapacityUOMID, ManageParameters.SearchParam_SortByTypes.Description)
                            typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_8", MsgBoxStyle.Exclamation, typFMWorkCentre._WorkCentre.Description, typConnection.mlpProcessor.FormatNumber(typFMWorkCentre.MinQuantity, "Round_3"), sUOM, typConnection.mlpProcessor.FormatNumber(dblShortfallOrExcess, "Round_3"), sUOM)
                            Return False
                        End If
                    End If

                    'The previous loop calculated FMWorkCentre Capacity of the batches being moved.
                    'This loop will take the space that CURRENTLY already exists in the Work centre and add that to the capacity of Batches being moved.
                    'An error is only generated if after this addition the overall capacity is exceeded.
                    If glTOGroupFMWorkCentres.ContainsKey(typFMWorkCentre.ID) Then
                        ' The link is already present in the destination slot, so the fixed-size
                        ' test is run on the existing amount plus the moved amount.
                        If typFMWorkCentre.MaxQuantity = typFMWorkCentre.MinQuantity And typFMWorkCentre.MinQuantity > 0 Then
                            dblShortfallOrExcess = clsBatchPlanning.GetMultipleOfDifference(glTOGroupAmountCurrentlyScheduled(typFMWorkCentre.ID) + dblAmountCurrentlyScheduled, typFMWorkCentre.MinQuantity, typConnection)
                            If Math.Abs(dblShortfallOrExcess) > 0.1 Then
                                Dim sUOM As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, typFMWorkCentre.CapacityUOMID, ManageParameters.SearchParam_SortByTypes.Description)
                                typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_9", MsgBoxStyle.Exclamation, typFMWorkCentre._WorkCentre.Description, typConnection.mlpProcessor.FormatNumber(typFMWorkCentre.MinQuantity, "Round_3"), sUOM, typConnection.mlpProcessor.FormatNumber(glTOGroupAmountCurrentlyScheduled(typFMWorkCentre.ID) + dblAmountCurrentlyScheduled, "Round_3"), sUOM)
                                Return False
                            End If
                        ElseIf Not typFMWorkCentre.MaxQuantity > 0 And typFMWorkCentre.MinQuantity > 0 Then
                        End If
                    Else
                        ' Otherwise the formula's link on the destination work centre is looked up
                        ' and the fixed-size test is run on the moved amount alone; a formula with
                        ' no such link stops with message 6.
                        typOtherFMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(" WHERE [FormulaID]= " & typFMWorkCentre.FormulaID & " AND [WorkCentreID] = " & lToWorkCentreID.ToString, typConnection, True)
                        If typOtherFMWorkCentre.ID > 0 Then
                            If typOtherFMWorkCentre.MaxQuantity = typOtherFMWorkCentre.MinQuantity And typOtherFMWorkCentre.MinQuantity > 0 Then
                                dblShortfallOrExcess = clsBatchPlanning.GetMultipleOfDifference(dblAmountCurrentlyScheduled, typOtherFMWorkCentre.MinQuantity, typConnection)
                                If Math.Abs(dblShortfallOrExcess) > 0.1 Then
                                    Dim sUOM As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, typOtherFMWorkCentre.CapacityUOMID, ManageParameters.SearchParam_SortByTypes.Description)
                                    typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_11", MsgBoxStyle.Exclamation, typOtherFMWorkCentre._WorkCentre.Description, typConnection.mlpProcessor.FormatNumber(typOtherFMWorkCentre.MinQuantity, "Round_3"), sUOM, typConnection.mlpProcessor.FormatNumber(dblAmountCurrentlyScheduled, "Round_3"), sUOM)
                                    Return False
                                End If
                            ElseIf Not typOtherFMWorkCentre.MaxQuantity > 0 And typOtherFMWorkCentre.MinQuantity > 0 Then
                                'typFMWorkCentre.MaxQuantity is NOT greater than ZERO AND
                                'Min Quantity within tolerance of Requirement quantity   - should possibly here check whether max quantity is less than any of the current requirements - and if so ask whether the FMWorkCentre can be updated OR ABANDONED
                            End If
                        Else
                            Dim sWorkCentreDesc As String = ""
                            sWorkCentreDesc = clsWorkCentre.GetMFG_WorkCentre(lToWorkCentreID, typConnection).Description
                            typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_6", MsgBoxStyle.Exclamation, sWorkCentreDesc, typBatchCard.BatchNumber)
                            Return False
                        End If
                    End If
                Next
                'This module replaces clsBatchPlanning.CheckOverSchedulingWorkCentre_ScheduleContents() - Initial Check when the window containing the listing is activated
                'Move /Copy will still break banks

                Return True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#End Region

#Region "Schedule WorkCentres - Move All (One) into one Shift Start Date"
        ''' <summary>
        ''' Forces the buffered items into the given shift and date through one
        ''' clsBatchPlanning.ForceBatchSchedule call. It opens and commits its own transaction
        ''' unless bAlreadyInTransaction is set. On success the ByRef date and shift are replaced by
        ''' the first planned start and shift. On failure the original plan is written back and the
        ''' scheduler's errors are shown.
        ''' </summary>
        Private Function ForceMoveSchedule(ByRef dtStartShiftDate As Date, ByVal lWorkCentreID As Long, ByVal dtItemsToMove As DataSet, ByRef typShift As cls_Shift, ByVal typConnection As clsConnectionVars, Optional ByVal bAlreadyInTransaction As Boolean = False) As Boolean
            Dim iIndex As Integer
            Dim dteActualStartDate As Date
            Dim dteCurrentShiftStartTime As Date
            Dim dteAutoMoveTo As Date
            Dim typUseShift As cls_Shift
            Dim bShiftStartDelayedPastMidnight As Boolean

            Try
                dteActualStartDate = dtStartShiftDate
                ' Without a shift the move starts at midnight of the given day; a shift with an ID
                ' replaces this with the actual start time below.
                dteAutoMoveTo = dtStartShiftDate.Date
                typUseShift = Nothing

                'Insert new shift - copy in plans 
                ' Unlike the full Auto Schedule routine, assume the worst and only put the end of the mid day plan as the state of play before adding in the first job.

                'Do the CheckRunsOnDay for each block of shift
                If Not typShift Is Nothing Then
                    If typShift.ID > 0 Then
                        ' bShiftStartDelayedPastMidnight is filled by this call.
                        dteAutoMoveTo = clsShift.GetShiftActualStartDateTime(typShift, dteActualStartDate, typConnection, bShiftStartDelayedPastMidnight, False)
                    End If
                End If

                ' With bAlreadyInTransaction set, the caller owns the transaction, and the tidy,
                ' header and link steps below are also left to it.
                If bAlreadyInTransaction = False Then
                    If typConnection.dbcConnector.BeginTransaction() = False Then
                        ForceMoveSchedule = False
                        Exit Function
                    End If
                End If

                ' The bar's maximum is the row count, but this routine does not step it; the
                ' Finally block hides it again.
                If _prgProgressBar IsNot Nothing Then
                    _prgProgressBar.Visible = True
                    _prgProgressBar.Minimum = 0
                    _prgProgressBar.Value = 0
                    _prgProgressBar.Maximum = dtItemsToMove.Tables(0).Rows.Count
                    _prgProgressBar.Invalidate()
                    _prgProgressBar.Update()
                    If _lblProgress IsNot Nothing Then
                        _lblProgress.Visible = True
                        _lblProgress.Text = "Scheduling..."
                        _lblProgress.Invalidate()
                        _lblProgress.Update()
                    End If
                End If

                ' The planner takes this object's contents and type, and shares its lock
                ' exemptions and buffers, so it reads the cards and plans MoveAllBatches loaded.
                Dim typBatchPlanning As New clsBatchPlanning(Me.ScheduleContents, Me.ScheduleType, typConnection)
                typBatchPlanning.LeaveLocksForMasterBatch.AddRange(Me.LeaveLocksForMasterBatch)
                typBatchPlanning.LeaveLocksForBatchCards.AddRange(Me.LeaveLocksForBatchCards)

                typBatchPlanning.GenerateINFOMessages = False
                typBatchPlanning.GenerateWARNMessages = True
                typBatchPlanning._Buffer_BatchCards = Me._sdBuffer_BatchCard
                typBatchPlanning._Buffer_BatchCardPlan = Me._sdBuffer_BatchCardPlan
                typBatchPlanning.CurrentSchedules = Me._dtvBufferSchedules
                ' With _UseWriteFileBuffer set, the planner's results are written by
                ' WriteOutBufferCurrentSchedules below.
                typBatchPlanning._UseWriteFileBuffer = True
                ' The planner is seeded from the first buffer entry, the lowest ID, so the
                ' matching buffer has to hold at least one entry; First on an empty one throws.
                Select Case typBatchPlanning.ScheduleContents
                    Case eBatchSchedulingContents.MoveUplannedBatchCards,
                        eBatchSchedulingContents.MoveWholeBatchCards,
                        eBatchSchedulingContents.MoveAllRelatedBatchCards
                        typBatchPlanning.BatchCardID = _sdBuffer_BatchCard.First.Value.ID
                        typBatchPlanning.TopMostMasterBatchID = _sdBuffer_BatchCard.First.Value._TopMostMasterBatchID
                    Case Else
                        ' For plan contents the seed is the lowest plan ID along with its master
                        ' batch and card.
                        typBatchPlanning.TopMostMasterBatchID = _sdBuffer_BatchCardPlan.First.Value.TopMostMasterBatchID
                        typBatchPlanning.BatchCardPlanID = _sdBuffer_BatchCardPlan.First.Value.ID
                        typBatchPlanning.BatchCardID = _sdBuffer_BatchCardPlan.First.Value.BatchCardID 'We still need this as the moveContents could be this
                End Select

                typBatchPlanning.ToWorkCentreID = lWorkCentreID
                typBatchPlanning.ToShiftID = typShift.ID

                typBatchPlanning.DatePossibleStart = dteActualStartDate
                ' No ready-by date is given, so only the start-side dates limit where
                ' ForceBatchSchedule places the work.
                typBatchPlanning.DateMustBeReady = Nothing
                typBatchPlanning.DateShiftCanStart = dteAutoMoveTo
                typBatchPlanning.ScheduleFlags = Me.ScheduleFlags

                If typBatchPlanning.ForceBatchSchedule(typConnection, 0) Then
                    ForceMoveSchedule = True
                    Me._dtvBufferSchedules = typBatchPlanning.CurrentSchedules
                    ' The write-out result replaces the success flag, so a failed write counts as
                    ' a failed move.
                    ForceMoveSchedule = clsPlanningCommon.WriteOutBufferCurrentSchedules(Me._dtvBufferSchedules, typConnection, Me.PlannedNewBatchPlanIDs, 0, True)

                    ' typUseShift is still Nothing here, so this block always runs; it captures
                    ' the first planned shift and the last planned start date as the values
                    ' returned through the ByRef arguments.
                    If typUseShift Is Nothing Then
                        typUseShift = New cls_Shift
                        If typBatchPlanning.PlannedShifts.Count > 0 Then
                            typUseShift = typBatchPlanning.PlannedShifts.First
                        End If
                        If typBatchPlanning.PlannedStartDates.Count > 0 Then
                            dteCurrentShiftStartTime = typBatchPlanning.PlannedStartDates.Last
                        End If

                    End If

                    If typBatchPlanning.PlannedStartDates.Count > 0 Then
                        dteActualStartDate = typBatchPlanning.PlannedStartDates.Last
                    End If
                    If typBatchPlanning.PlannedShiftStart.Count > 0 Then
                        dteAutoMoveTo = typBatchPlanning.PlannedShiftStart.Last
                    End If

                    ' New plan IDs accumulate across calls, so GetBatchCardPlanQuery can select
                    ' everything this object created.
                    PlannedNewBatchPlanIDs.AddRange(typBatchPlanning.PlannedNewBatchPlanIDs)

                    If Me._glHeaderIDsToUpdate.Contains(typBatchPlanning.BatchPlanHeaderID) = False And typBatchPlanning.BatchPlanHeaderID > 0 Then
                        _glHeaderIDsToUpdate.Add(typBatchPlanning.BatchPlanHeaderID)
                    End If
                    ' The planner's shifts to tidy are added without removing duplicates.
                    _glShiftsToTidy.AddRange(typBatchPlanning.ShiftsToTidy)
                Else
                    ForceMoveSchedule = False
                    'BatchPlanHeader
                    Select Case Me.ScheduleContents
                        ' Unplanned batch cards had no plan to restore, so nothing is written back
                        ' for them.
                        Case eBatchSchedulingContents.MoveUplannedBatchCards

                        Case Else
                            'COMMIT/ROLLBACK Reinsert DBBatchCardPlan 
                            Me.SomeValuesChanged = True
                            ' Writes back the plan as loaded by LoadAllMasterPlans for the
                            ' planner's plan ID, so the original schedule row exists again.
                            For iCleanIndex As Integer = 0 To _gltypBatchPlans.Count - 1
                                If _gltypBatchPlans(iCleanIndex).typBCPlan.ID = typBatchPlanning.BatchCardPlanID Then
                                    clsBatchCardPlan.InsertFML_BatchCardPlan(Me._gltypBatchPlans(iCleanIndex).typBCPlan, typConnection)
                                End If
                            Next
                    End Select


                    ' All scheduler errors are shown in one dialog, one per line.
                    Dim sErrorMessage As String = ""
                    For iCleanIndex As Integer = 0 To typBatchPlanning.ErrorsEncountered.Count - 1
                        If sErrorMessage <> "" Then
                            sErrorMessage = sErrorMessage & vbNewLine
                        End If
                        sErrorMessage = sErrorMessage & typBatchPlanning.ErrorsEncountered(iCleanIndex)
                    Next
                    If sErrorMessage <> "" Then
                        typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
                    End If

                    'End of aligning the dependent group
                End If

                If ForceMoveSchedule Then

                    If bAlreadyInTransaction = False Then
                        ' OrElse stops at the first failing step, and any failure rolls back the
                        ' whole move and returns False.
                        If Me.TidyAffectedShiftList(typConnection) = False OrElse Me.BatchPlanHeaderUpdates(typConnection) = False OrElse Me.FixLinksToBatchAndMasterBatches(typConnection) = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            ForceMoveSchedule = False
                            Exit Function
                        End If

                        Me.UpdateWorkCentreLinksToBatchCards(typConnection)
                    End If

                    ' The ByRef arguments are replaced only on success, so a failed attempt leaves
                    ' the caller's date and shift as they were.
                    typShift = typUseShift
                    dtStartShiftDate = dteCurrentShiftStartTime

                End If

                ' The commit runs on the failure path as well, so plans written back after a
                ' failed attempt are kept; a failed commit is rolled back and the result is False.
                If bAlreadyInTransaction = False Then
                    If typConnection.dbcConnector.CommitTransaction() = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        ForceMoveSchedule = False
                    End If
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Finally
                If _prgProgressBar IsNot Nothing Then
                    _prgProgressBar.Visible = False
                End If
                If _lblProgress IsNot Nothing Then
                    _lblProgress.Visible = False
                End If
            End Try
        End Function

        ''' <summary>
        ''' Places the rows one at a time through FindBatchSchedule with
        ''' PlanOverManyDaysLeaveCurrent, each starting where the previous one ended, in a
        ''' transaction of its own. Rows already covered by _hstUniqueBatchCards are skipped. The
        ''' first failure stops the loop, writes back that plan and shows the errors. On success the
        ''' ByRef date and shift become the first planned start and shift.
        ''' </summary>
        Private Function SpanMoveScheduleLeaveCurrent(ByRef dtStartShiftDate As Date, ByVal lWorkCentreID As Long, ByVal dtItemsToMove As DataSet, ByRef typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Boolean
            Dim iIndex As Integer
            Dim dteActualStartDate As Date
            Dim dteCurrentShiftStartTime As Date
            Dim dteAutoMoveTo As Date
            Dim typUseShift As cls_Shift
            Dim bShiftStartDelayedPastMidnight As Boolean

            Try
                SpanMoveScheduleLeaveCurrent = True

                dteActualStartDate = dtStartShiftDate
                dteAutoMoveTo = dtStartShiftDate.Date
                typUseShift = Nothing

                'Insert new shift - copy in plans 
                ' Unlike the full Auto Schedule routine, assume the worst and only put the end of the mid day plan as the state of play before adding in the first job.

                'Do the CheckRunsOnDay for each block of shift
                If typShift IsNot Nothing Then
                    If typShift.ID > 0 Then
                        dteAutoMoveTo = clsShift.GetShiftActualStartDateTime(typShift, dteActualStartDate, typConnection, bShiftStartDelayedPastMidnight, False)
                    End If
                End If
                If typConnection.dbcConnector.BeginTransaction() = False Then
                    SpanMoveScheduleLeaveCurrent = False
                    Exit Function
                End If

                If _prgProgressBar IsNot Nothing Then
                    _prgProgressBar.Visible = True
                    _prgProgressBar.Minimum = 0
                    _prgProgressBar.Value = 0
                    _prgProgressBar.Maximum = dtItemsToMove.Tables(0).Rows.Count
                    _prgProgressBar.Invalidate()
                    _prgProgressBar.Update()
                    If _lblProgress IsNot Nothing Then
                        _lblProgress.Visible = True
                        _lblProgress.Text = "Scheduling..."
                        _lblProgress.Invalidate()
                        _lblProgress.Update()
                    End If
                End If

                ' Rows that are skipped do not advance the start dates, so the next row takes the
                ' same slot.
                For iIndex = 0 To dtItemsToMove.Tables(0).Rows.Count - 1
                    Dim lIDToMove As Long
                    ' Plan rows carry a BatchCardID column, while batch card rows hold the card ID
                    ' in ID.
                    If dtItemsToMove.Tables(0).Columns.Contains("BatchCardID") Then
                        lIDToMove = Val(dtItemsToMove.Tables(0).Rows(iIndex)("BatchCardID").ToString)
                    Else
                        lIDToMove = Val(dtItemsToMove.Tables(0).Rows(iIndex)("ID").ToString)
                    End If
                    Dim dblQuantity As Decimal = Val(dtItemsToMove.Tables(0).Rows(iIndex)("Quantity").ToString)
                    ' A row fits when the card still has a positive amount and its Quantity is not
                    ' above it. Example: amount 300 with rows of 200 and 200: the first is
                    ' skipped, leaving 100; the second, 200 above 100, is placed in full and the
                    ' 100 stays.
                    If _hstUniqueBatchCards(lIDToMove) > 0 AndAlso dblQuantity <= _hstUniqueBatchCards(lIDToMove) Then
                        'If the number of batches are in combination held over - there is nothing to do.  This logic needs to be improved over time
                        If typUseShift Is Nothing Then
                            'This batch was skipped - we need to set the typ Generic shift so that the capacity of that Group of Batch cards is not used up
                            'the next time around
                            typUseShift = _sdAllShifts(dtItemsToMove.Tables(0).Rows(iIndex)("ShiftID"))
                        End If
                        _hstUniqueBatchCards(lIDToMove) = _hstUniqueBatchCards(lIDToMove) - dblQuantity

                    Else

                        If _prgProgressBar IsNot Nothing Then
                            _prgProgressBar.Value = iIndex
                            _prgProgressBar.Invalidate()
                            _prgProgressBar.Update()
                        End If
                        ' First the main batch being moved - so that the Master Batch level is aligned.
                        'This will be asked the question as to whether it can be placed in the required date.
                        Dim typBatchPlanning As New clsBatchPlanning(Me.ScheduleContents, eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, typConnection)
                        typBatchPlanning.LeaveLocksForMasterBatch.AddRange(Me.LeaveLocksForMasterBatch)
                        typBatchPlanning.LeaveLocksForBatchCards.AddRange(Me.LeaveLocksForBatchCards)
                        typBatchPlanning.GenerateINFOMessages = False
                        typBatchPlanning.GenerateWARNMessages = True
                        typBatchPlanning.TopMostMasterBatchID = Val(dtItemsToMove.Tables(0).Rows(iIndex)("TopMostMasterBatchID").ToString)
                        typBatchPlanning._Buffer_BatchCards = Me._sdBuffer_BatchCard
                        typBatchPlanning._Buffer_BatchCardPlan = Me._sdBuffer_BatchCardPlan
                        typBatchPlanning.CurrentSchedules = Me._dtvBufferSchedules
                        typBatchPlanning._UseWriteFileBuffer = True
                        Select Case typBatchPlanning.ScheduleContents
                            Case eBatchSchedulingContents.MoveUplannedBatchCards,
                                eBatchSchedulingContents.MoveWholeBatchCards,
                                eBatchSchedulingContents.MoveAllRelatedBatchCards
                                ' Batch card contents have no existing plan, so the plan, header
                                ' and depth are zeroed and the card ID comes from ID.
                                typBatchPlanning.DependencyDepth = 0
                                typBatchPlanning.BatchCardID = Val(dtItemsToMove.Tables(0).Rows(iIndex)("ID").ToString)
                                typBatchPlanning.BatchPlanHeaderID = 0
                                typBatchPlanning.BatchCardPlanID = 0
                            ' For plan rows the depth, card, header and plan ID come from the row,
                            ' which MoveAllBatches loaded with these columns.
                            Case Else
                                typBatchPlanning.DependencyDepth = Val(dtItemsToMove.Tables(0).Rows(iIndex)("DependencyDepth").ToString)
                                typBatchPlanning.BatchCardID = Val(dtItemsToMove.Tables(0).Rows(iIndex)("BatchCardID").ToString)
                                typBatchPlanning.BatchPlanHeaderID = Val(dtItemsToMove.Tables(0).Rows(iIndex)("BatchPlanHeaderID").ToString)
                                typBatchPlanning.BatchCardPlanID = Val(dtItemsToMove.Tables(0).Rows(iIndex)("ID").ToString)
                        End Select

                        typBatchPlanning.ToWorkCentreID = lWorkCentreID

                        ' These two dates advance to the last planned start after each placed row,
                        ' chaining the rows back to back.
                        typBatchPlanning.DatePossibleStart = dteActualStartDate
                        typBatchPlanning.DateMustBeReady = Nothing
                        typBatchPlanning.DateShiftCanStart = dteAutoMoveTo

                        Select Case Me.ScheduleContents
                            Case eBatchSchedulingContents.MoveUplannedBatchCards,
                                eBatchSchedulingContents.MoveWholeBatchCards,
                                eBatchSchedulingContents.MoveAllRelatedBatchCards
                            Case Else
                                ' For plan rows the slot the plan leaves is queued for tidying
                                ' before it is moved.
                                Me.AddToShiftTidyList(dtItemsToMove.Tables(0).Rows(iIndex)("ShiftStartDate"), dtItemsToMove.Tables(0).Rows(iIndex)("WorkCentreID"), dtItemsToMove.Tables(0).Rows(iIndex)("ShiftID"), typConnection)
                        End Select

                        ' FindBatchSchedule searches for room starting from the dates above rather
                        ' than forcing the row into one shift.
                        If typBatchPlanning.FindBatchSchedule(typConnection, 0) Then
                            SpanMoveScheduleLeaveCurrent = True
                            Me._dtvBufferSchedules = typBatchPlanning.CurrentSchedules
                            ' The write-out result replaces the success flag, so a failed write
                            ' stops the rows that follow.
                            SpanMoveScheduleLeaveCurrent = clsPlanningCommon.WriteOutBufferCurrentSchedules(Me._dtvBufferSchedules, typConnection, Me.PlannedNewBatchPlanIDs, 0, True)
                            ' Only the first placed row sets the shift and start date returned to
                            ' the caller.
                            If typUseShift Is Nothing Then
                                typUseShift = New cls_Shift
                                typUseShift = typBatchPlanning.PlannedShifts.First

                                dteCurrentShiftStartTime = typBatchPlanning.PlannedStartDates.Last

                            End If
                            dteActualStartDate = typBatchPlanning.PlannedStartDates.Last
                            dteAutoMoveTo = typBatchPlanning.PlannedShiftStart.Last

                            PlannedNewBatchPlanIDs.AddRange(typBatchPlanning.PlannedNewBatchPlanIDs)

                            If Me._glHeaderIDsToUpdate.Contains(typBatchPlanning.BatchPlanHeaderID) = False And typBatchPlanning.BatchPlanHeaderID > 0 Then
                                _glHeaderIDsToUpdate.Add(typBatchPlanning.BatchPlanHeaderID)
                            End If
                        Else
                            SpanMoveScheduleLeaveCurrent = False
                            'COMMIT/ROLLBACK Reinsert DBBatchCardPlan 
                            Select Case Me.ScheduleContents
                                Case eBatchSchedulingContents.MoveUplannedBatchCards

                                Case Else
                                    ' Marks that data changed, then writes back the loaded plan
                                    ' matching the planner's plan ID so it is not lost.
                                    Me.SomeValuesChanged = True
                                    For iCleanIndex As Integer = 0 To _gltypBatchPlans.Count - 1
                                        If _gltypBatchPlans(iCleanIndex).typBCPlan.ID = typBatchPlanning.BatchCardPlanID Then
                                            clsBatchCardPlan.InsertFML_BatchCardPlan(Me._gltypBatchPlans(iCleanIndex).typBCPlan, typConnection)
                                        End If
                                    Next
                            End Select


                            Dim sErrorMessage As String = ""
                            For iCleanIndex As Integer = 0 To typBatchPlanning.ErrorsEncountered.Count - 1
                                If sErrorMessage <> "" Then
                                    sErrorMessage = sErrorMessage & vbNewLine
                                End If
                                sErrorMessage = sErrorMessage & typBatchPlanning.ErrorsEncountered(iCleanIndex)
                            Next
                            If sErrorMessage <> "" Then
                                typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
                            End If
                            ' The loop stops at the first row that cannot be placed; later rows
                            ' are not attempted.
                            Exit For
                        End If
                    End If
                Next

                ' The tidy, header and link steps run only when every row was placed; a failure in
                ' any of them rolls back everything.
                If SpanMoveScheduleLeaveCurrent Then
                    If Me.TidyAffectedShiftList(typConnection) = False OrElse Me.BatchPlanHeaderUpdates(typConnection) = False OrElse Me.FixLinksToBatchAndMasterBatches(typConnection) = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        SpanMoveScheduleLeaveCurrent = False
                        Exit Function
                    End If

                    Me.UpdateWorkCentreLinksToBatchCards(typConnection)

                    typShift = typUseShift
                    dtStartShiftDate = dteCurrentShiftStartTime

                End If

                ' The commit also runs after a failure, keeping plans written back in the failure
                ' branch.
                If typConnection.dbcConnector.CommitTransaction() = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    SpanMoveScheduleLeaveCurrent = False
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Finally
                If _prgProgressBar IsNot Nothing Then
                    _prgProgressBar.Visible = False
                End If
                If _lblProgress IsNot Nothing Then
                    _lblProgress.Visible = False
                End If
            End Try
        End Function

        ''' <summary>
        ''' Stamps each touched batch plan header with the current user ID and the local time. The
        ''' first failed update rolls back the open transaction and returns False.
        ''' </summary>
        Private Function BatchPlanHeaderUpdates(ByVal typConnection As clsConnectionVars) As Boolean
            Try
                BatchPlanHeaderUpdates = False

                For iIndex = 0 To _glHeaderIDsToUpdate.Count - 1
                    Dim typBatchPlanHeader As New cls_FML_BatchPlanHeader
                    typBatchPlanHeader = clsBatchPlanHeader.GetFML_BatchPlanHeader(_glHeaderIDsToUpdate(iIndex), typConnection)
                    typBatchPlanHeader.UpdatedByUserID = typConnection.chlHandler.UserID
                    typBatchPlanHeader.DateScheduleUpdated = Now()
                    If clsBatchPlanHeader.UpdateFML_BatchPlanHeader(typBatchPlanHeader, typConnection) = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        BatchPlanHeaderUpdates = False
                        Exit Function
                    End If
                Next

                BatchPlanHeaderUpdates = True

                Exit Function
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Main entry point. It validates the targets, checks shift load, locks and capacity, loads
        ''' the rows to move into the buffers and locks the work centres. It sets each card's
        ''' quantity in _hstUniqueBatchCards, works out the shift start time, then runs the routine
        ''' named by ScheduleType. Any exception rolls back, and the Finally block releases the work
        ''' centre locks.
        ''' </summary>
        Public Function MoveAllBatches(ByVal typConnection As clsConnectionVars, Optional ByVal bAlreadyInTransaction As Boolean = False) As Boolean
            Dim sSQL As String
            Dim dtsBatchesToMove As DataSet
            Dim dtCurrentShift As cls_Shift
            Dim typToWorkCentre As cls_MFG_WorkCentre
            Dim bGotWorkCentreLock As Boolean
            Dim sShiftStartTime As String
            Dim dtMoveTo As Date
            Dim dtTo As Date
            Dim lTotalBatches As Integer
            Dim lBatchesToBeMoved As Integer
            Dim lBatchIndex As Integer
            Dim dteCurrentShiftStartTime As Date
            Dim dteAutoMoveTo As Date
            Dim bShiftStartDelayedPastMidnight As Boolean
            Dim bPlansDeletedInTransaction As Boolean = False

            Try
                MoveAllBatches = False
                typToWorkCentre = New cls_MFG_WorkCentre
                bGotWorkCentreLock = False

                ' These guards throw, so a missing type or contents is reported through the
                ' handler and the result is False.
                If ScheduleType = eBatchSchedulingType.Undefined Then
                    Throw New Exception("eSchedudeType not set")
                End If

                If ScheduleContents = eBatchSchedulingContents.Undefined Then
                    Throw New Exception("eSchedudeContents not set")
                End If

                ' A missing work centre, or a missing shift for types other than
                ' PlanOverManyDaysLeaveCurrent, returns False with no message.
                If Me._lToWorkCentreID = 0 Then
                    Exit Function
                End If

                If Me._lToShiftID = 0 And Me.ScheduleType <> eBatchSchedulingType.PlanOverManyDaysLeaveCurrent Then
                    Exit Function
                End If

                ' A Date that was never set has year 1, so this exits when no target date was
                ' given.
                If Me._dtToDate.Year < 1900 Then
                    Exit Function
                End If


                dtsBatchesToMove = New DataSet

                dtCurrentShift = New cls_Shift
                ' Cleared so only this run's shift slots are tidied.
                If Not Me._glShiftsToTidy Is Nothing Then
                    Me._glShiftsToTidy.Clear()
                End If
                typConnection.chlHandler.ApplicationObject.Cursor = Cursors.WaitCursor

                If Me._lToShiftID > 0 Then
                    ' ToShiftID has to be in _sdAllShifts: the SortedDictionary indexer throws
                    ' KeyNotFoundException otherwise, which ends in the handler.
                    dtCurrentShift = Me._sdAllShifts(Me._lToShiftID).Clone(typConnection)
                End If

                ' For the single-shift type this may ask the user whether to overload the shift; a
                ' No ends the move.
                If Me.OverLoadShiftCheck(dtCurrentShift, typConnection) = False Then
                    Exit Function
                End If

                ' Locks are checked before any rows are read, so a locked item stops the move
                ' early.
                If Me.CheckLocksOnMoveItems(typConnection) = False Then
                    Exit Function
                End If


                Dim dteStartDate As Date
                ' Only MoveExistingPlans loads plan rows; every other contents loads batch card
                ' rows and fills the card buffer instead.
                If Me.ScheduleContents = eBatchSchedulingContents.MoveExistingPlans Then

                    If Me._bUseBCPlanID Then
                        sSQL = " WHERE [ID] IN (" & GetClause_BCPlanINList(typConnection) & ") ORDER BY [ID] "
                    Else
                        sSQL = " WHERE [BatchCardID] IN (" & GetClause_BatchINList(typConnection) & ") ORDER BY [BatchCardID] "

                    End If
                    sSQL = clsBatchCardPlan.GetSQL_FML_BatchCardPlan(typConnection, sSQL, 0)

                    dtsBatchesToMove = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatchesToMove)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Exit Function
                        Case DBConnector.TrueFalseErrorType.True
                            ' No rows to move ends the call with False and no message.
                            Exit Function

                        Case DBConnector.TrueFalseErrorType.False

                    End Select

                    lTotalBatches = dtsBatchesToMove.Tables(0).Rows.Count
                    lBatchesToBeMoved = _gltypBatchesToMove.Count


                    ' Only these three types fill the plan buffer; any other type throws and the
                    ' move is abandoned.
                    Select Case Me.ScheduleType
                        Case eBatchSchedulingType.MoveAnyExistingForward,
                            eBatchSchedulingType.PlanOverManyDaysLeaveCurrent,
                            eBatchSchedulingType.ForceIntoSingleShift

                            _sdBuffer_BatchCardPlan.Clear()

                            For iRowIndex As Integer = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                                Dim typBatchCardPlan As cls_FML_BatchCardPlan

                                typBatchCardPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(dtsBatchesToMove, typConnection, iRowIndex)
                                ' Keyed by plan ID, so a repeated ID would make Add throw.
                                _sdBuffer_BatchCardPlan.Add(typBatchCardPlan.ID, typBatchCardPlan)
                            Next

                        Case Else
                            Throw New Exception("Schedule Type batches not loaded")
                    End Select
                Else
                    ' Batch cards are loaded by the move items' card IDs, in ID order.
                    sSQL = " WHERE BC.[ID] IN (" & GetClause_BatchINList(typConnection) & ") ORDER BY BC.[ID] "
                    sSQL = clsBatchCard.GetSQL_FML_BatchCard(typConnection, sSQL)

                    dtsBatchesToMove = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatchesToMove)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Exit Function
                        Case DBConnector.TrueFalseErrorType.True
                            Exit Function

                        Case DBConnector.TrueFalseErrorType.False
                            _sdBuffer_BatchCard.Clear()

                            For iRowIndex As Integer = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                                Dim typBatchCard As cls_FML_BatchCard
                                typBatchCard = clsBatchCard.Populate_FML_BatchCard(dtsBatchesToMove, typConnection, iRowIndex)
                                _sdBuffer_BatchCard.Add(typBatchCard.ID, typBatchCard)
                            Next
                    End Select
                End If

                ' The target date is shifted back by the shift's ReportingDateAdjust days before
                ' the capacity check, matching how the destination slot's plans are stored.
                If Me.CheckWorkCentreCapacity(dtsBatchesToMove, _dtToDate.AddDays(-dtCurrentShift.ReportingDateAdjust), Me._lToWorkCentreID, _lToShiftID, typConnection) = False Then
                    Exit Function
                End If

                typToWorkCentre = clsWorkCentre.GetMFG_WorkCentre(Me._lToWorkCentreID, typConnection)

                ' Work centres are locked only when this call owns the transaction and the
                ' contents are not ConfirmRealSchedule; bGotWorkCentreLock drives the unlock in
                ' Finally.
                If Not bAlreadyInTransaction Then
                    If Me.ScheduleContents <> eBatchSchedulingContents.ConfirmRealSchedule Then
                        bGotWorkCentreLock = LockDownWorkCentres(typToWorkCentre, typConnection)
                        If bGotWorkCentreLock = False Then
                            Exit Function
                        End If
                    End If
                End If

                ' Moving whole batch cards into one shift first deletes all their existing plans,
                ' inside a transaction, so the rows below are inserted fresh.
                If Me.ScheduleType = eBatchSchedulingType.ForceIntoSingleShift And Me.ScheduleContents = eBatchSchedulingContents.MoveWholeBatchCards Then
                    Dim glBatchCardIDs As New List(Of Long)
                    For iMoveIndex = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                        glBatchCardIDs.Add(Val(dtsBatchesToMove.Tables(0).Rows(iMoveIndex)("ID").ToString))
                    Next
                    Dim sBatchCardIDsammedUp As String = String.Join(",", glBatchCardIDs.Select(Function(x) x.ToString).ToArray())
                    Dim SQL_Delete_FML_BatchCardPlan As String = clsBatchCardPlan.GetSQL_Delete_FML_BatchCardPlan(" BatchCardID IN (" & sBatchCardIDsammedUp & ")", typConnection)

                    If typConnection.dbcConnector.BeginTransaction() = False Then
                        MoveAllBatches = False
                        Exit Function
                    End If
                    ' Set before the delete, so the Finally block rolls back if anything exits
                    ' before the transaction is handed over further down.
                    bPlansDeletedInTransaction = True

                    If typConnection.dbcConnector.ExecSQL(SQL_Delete_FML_BatchCardPlan) = False Then
                        MoveAllBatches = False
                        Exit Function
                    End If
                End If


                ' Collects each distinct positive batch card ID once, with the amount starting at
                ' 0.
                _hstUniqueBatchCards.Clear()

                'Let's create a unique list of BatchCard
                For iMoveIndex = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                    Dim lIDToMove As Long
                    If dtsBatchesToMove.Tables(0).Columns.Contains("BatchCardID") Then
                        lIDToMove = Val(dtsBatchesToMove.Tables(0).Rows(iMoveIndex)("BatchCardID").ToString)
                    Else
                        lIDToMove = Val(dtsBatchesToMove.Tables(0).Rows(iMoveIndex)("ID").ToString)
                    End If
                    If lIDToMove > 0 AndAlso Not _hstUniqueBatchCards.Contains(lIDToMove) Then
                        _hstUniqueBatchCards(lIDToMove) = 0
                    End If
                Next

                'Now gather the amount scheduled

                For iIndex = 0 To _hstUniqueBatchCards.Count - 1
                    ' For each card, a planner in ConfirmRealSchedule mode calls FindBatchSchedule
                    ' with decStillRequired starting at 0. If that fails it retries
                    ' AlignRealSchedule as whole batch cards. Whatever amount decStillRequired
                    ' then holds becomes the card's entry, which the scheduling routines consume
                    ' later.
                    Dim typBatchPlanning As New clsBatchPlanning(eBatchSchedulingContents.ConfirmRealSchedule, Me.ScheduleType, typConnection)
                    Dim decStillRequired As Decimal = 0

                    ' The Hashtable keys are read by position; setting a value for an existing key
                    ' does not change Count, so the loop covers each card once.
                    typBatchPlanning.BatchCardID = CLng(_hstUniqueBatchCards.Keys.Cast(Of Object)().ElementAt(iIndex))
                    typBatchPlanning.LeaveLocksForMasterBatch.AddRange(Me.LeaveLocksForMasterBatch)
                    typBatchPlanning.LeaveLocksForBatchCards.AddRange(Me.LeaveLocksForBatchCards)
                    typBatchPlanning._Buffer_BatchCards = _sdBuffer_BatchCard
                    If Not typBatchPlanning.FindBatchSchedule(typConnection, decStillRequired) Then
                        typBatchPlanning.ScheduleContents = eBatchSchedulingContents.MoveWholeBatchCards
                        ' If realigning fails, the move stops here; when plans were deleted above,
                        ' the Finally block rolls that back.
                        If Not typBatchPlanning.AlignRealSchedule(decStillRequired, False, typConnection) Then
                            Exit Function
                        End If
                        Me.PlannedNewBatchPlanIDs.AddRange(typBatchPlanning.PlannedNewBatchPlanIDs)
                    End If
                    If decStillRequired > 0 Then
                        _hstUniqueBatchCards(typBatchPlanning.BatchCardID) = decStillRequired
                    Else
                        _hstUniqueBatchCards(typBatchPlanning.BatchCardID) = decStillRequired
                    End If
                Next

                dteStartDate = _dtToDate.Date
                ' The start time is the target day, moved back by ReportingDateAdjust days, plus
                ' the shift's start time of day. Example: day D with adjust 1 and start 22:00
                ' gives day D-1 at 22:00.
                dteStartDate = dteStartDate.AddDays(-dtCurrentShift.ReportingDateAdjust).Date.AddMinutes(dtCurrentShift.StartTime.TimeOfDay.TotalMinutes)
                dteAutoMoveTo = dteStartDate

                Select Case Me.ScheduleType
                    Case eBatchSchedulingType.PlanOverManyDaysLeaveCurrent
                        'This case has in it's name variants 1-2-3(NEW)
                        MoveAllBatches = SpanMoveScheduleLeaveCurrent(dteStartDate, Me._lToWorkCentreID, dtsBatchesToMove, dtCurrentShift, typConnection)
                        ' The reported destination uses the date and shift as returned through the
                        ' ByRef arguments, which are replaced only when the move succeeded.
                        _dtMovedToDate = dteStartDate
                        _typMovedToWorkCentre = typToWorkCentre
                        _typMovedToShift = dtCurrentShift
                        Exit Function
                    Case eBatchSchedulingType.MoveAnyExistingForward
                        ' bAlreadyInTransaction is passed on so ForceMoveSchedule uses the
                        ' caller's transaction instead of its own.
                        MoveAllBatches = ForceMoveSchedule(dteStartDate, Me._lToWorkCentreID, dtsBatchesToMove, dtCurrentShift, typConnection, bAlreadyInTransaction)
                        _dtMovedToDate = dteStartDate
                        _typMovedToWorkCentre = typToWorkCentre
                        _typMovedToShift = dtCurrentShift
                        Exit Function
                    Case eBatchSchedulingType.ForceIntoSingleShift

                        'Verify whether Work Centre and Shift are available to move onto
                        Dim sUnAvailableDetail As String = ""
                        Dim lUnAvailableInt As Long = 0
                        ' Stops with message 5 when the destination shift is marked unavailable on
                        ' that date for this work centre.
                        If clsUnavailableDates.IsShiftAvailable(dteStartDate, 0, Me._lToWorkCentreID, Me._lToShiftID, typConnection, e_UnavailableDateType.FML, sUnAvailableDetail, "") = False Then
                            typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_5", MsgBoxStyle.Exclamation, dtCurrentShift.Name, sUnAvailableDetail)
                            Exit Function
                        End If
                        ' A shift that does not run on that weekday stops the move with message 3.
                        If clsShift.DoesShiftRunOnDayOfWeek(dtCurrentShift, dteStartDate, typConnection, True) = False Then
                            typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_3", MsgBoxStyle.Exclamation, dtCurrentShift.Name, String.Format("{0:D}", dteStartDate))
                            Exit Function
                        End If

                        Dim bExists As Boolean
                        ' When the shift is not set up on the work centre, the user decides; Yes
                        ' carries on regardless.
                        If clsWorkCentre.IsExist_ShiftInWorkCentre(typToWorkCentre, Me._lToShiftID, typConnection, bExists) = False Then
                            If typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_4", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, dtCurrentShift.Name, typToWorkCentre.Description) = MsgBoxResult.No Then
                                Exit Function
                            End If
                        End If

                        ' Unless it was opened for the plan delete above, the transaction begins
                        ' only after every check that can ask the user a question.
                        If bPlansDeletedInTransaction = False Then
                            If typConnection.dbcConnector.BeginTransaction() = False Then
                                MoveAllBatches = False
                                Exit Function
                            End If
                        End If
                        ' From here failures roll back explicitly, so the flag is cleared to stop
                        ' the Finally block rolling back a transaction that has already been
                        ' rolled back or committed.
                        bPlansDeletedInTransaction = False

                        'let's start with all of the items
                        For iIndex = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                            Dim typBatchPlan As New cls_FML_BatchCardPlan
                            Select Case Me.ScheduleContents
                                Case eBatchSchedulingContents.MoveUplannedBatchCards,
                                    eBatchSchedulingContents.MoveWholeBatchCards,
                                    eBatchSchedulingContents.MoveAllRelatedBatchCards
                                    Dim lIDToMove As Long
                                    If dtsBatchesToMove.Tables(0).Columns.Contains("BatchCardID") Then
                                        lIDToMove = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("BatchCardID").ToString)
                                    Else
                                        lIDToMove = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("ID").ToString)
                                    End If
                                    Dim typBatchCard As cls_FML_BatchCard = clsPlanningCommon.GetBatchCardFromBuffer(lIDToMove, _sdBuffer_BatchCard, typConnection, True)
                                    Dim decAmountRequired As Decimal = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("Quantity").ToString)
                                    ' A card's amount is used up row by row. Example: amount 300
                                    ' with rows of 200 and 200: the first is skipped, leaving 100;
                                    ' the second is planned for 100 and the amount drops to 0.
                                    If _hstUniqueBatchCards(lIDToMove) > 0 Then
                                        If decAmountRequired <= _hstUniqueBatchCards(lIDToMove) Then
                                            _hstUniqueBatchCards(lIDToMove) = _hstUniqueBatchCards(lIDToMove) - decAmountRequired
                                            lBatchesToBeMoved = lBatchesToBeMoved + 1
                                            Continue For
                                        End If
                                        decAmountRequired = decAmountRequired - _hstUniqueBatchCards(lIDToMove)
                                        _hstUniqueBatchCards(lIDToMove) = 0
                                    End If
                                    ' The duration is worked out for the reduced quantity, so a
                                    ' partly covered row gets a shorter slot.
                                    typBatchPlan.DurationHours = clsBatchCard.GetBatchCardTimeDuration(typBatchCard, typConnection, decAmountRequired)
                                    typBatchPlan.Quantity = decAmountRequired
                                    typBatchPlan.DurationHours = typBatchPlan.DurationHours
                                    typBatchPlan.UOMID = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("UOMID").ToString)
                                    typBatchPlan.BatchCardID = lIDToMove
                                    typBatchPlan.TopMostMasterBatchID = typBatchCard._TopMostMasterBatchID
                                Case Else
                                    ' Existing plan rows are reused, and a row that fits within
                                    ' the card's amount is skipped in the same way.
                                    typBatchPlan = clsBatchCardPlan.Populate_FML_BatchCardPlan(dtsBatchesToMove, typConnection, iIndex)
                                    Dim lIDToMove As Long
                                    If dtsBatchesToMove.Tables(0).Columns.Contains("BatchCardID") Then
                                        lIDToMove = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("BatchCardID").ToString)
                                    Else
                                        lIDToMove = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("ID").ToString)
                                    End If
                                    Dim decAmountRequired As Decimal = Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("Quantity").ToString)
                                    If _hstUniqueBatchCards(lIDToMove) > 0 AndAlso decAmountRequired <= _hstUniqueBatchCards(lIDToMove) Then
                                        _hstUniqueBatchCards(lIDToMove) = _hstUniqueBatchCards(lIDToMove) - decAmountRequired
                                        lBatchesToBeMoved = lBatchesToBeMoved + 1
                                        Continue For
                                    End If
                                    ' The old slot is read before the lines below overwrite
                                    ' ShiftStartDate, WorkCentreID and ShiftID, so the slot being
                                    ' vacated is tidied.
                                    Me.AddToShiftTidyList(typBatchPlan.ShiftStartDate, typBatchPlan.WorkCentreID, typBatchPlan.ShiftID, typConnection)
                            End Select

                            typBatchPlan.ShiftStartDate = dteStartDate
                            typBatchPlan.BatchDateTime = dteAutoMoveTo
                            typBatchPlan.WorkCentreID = Me._lToWorkCentreID
                            typBatchPlan.ShiftID = Me._lToShiftID

                            ' Rows are placed back to back: from 06:00 with durations 1.5 and 2
                            ' hours they start at 06:00 and 07:30, and the next starts at 09:30.
                            dteAutoMoveTo = dteAutoMoveTo.AddHours(typBatchPlan.DurationHours)

                            ' The first failed insert rolls back everything, reports the database
                            ' error and returns False.
                            If clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(typBatchPlan, typConnection, Me.PlannedNewBatchPlanIDs, 0) = False Then
                                typConnection.dbcConnector.RollbackTransaction()
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            If Me._glHeaderIDsToUpdate.Contains(typBatchPlan.BatchPlanHeaderID) = False And typBatchPlan.BatchPlanHeaderID > 0 Then
                                _glHeaderIDsToUpdate.Add(typBatchPlan.BatchPlanHeaderID)

                            End If
                            ' The destination slot is added for every row; AddToShiftTidyList
                            ' keeps only one entry.
                            AddToShiftTidyList(dteStartDate, Me._lToWorkCentreID, Me._lToShiftID, typConnection)

                        Next

                        ' Steps run in order and stop at the first failure, which rolls back and
                        ' returns False.
                        If Me.TidyAffectedShiftList(typConnection) = False OrElse Me.BatchPlanHeaderUpdates(typConnection) = False OrElse Me.FixLinksToBatchAndMasterBatches(typConnection) = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            MoveAllBatches = False
                            Exit Function
                        End If

                        Me.UpdateWorkCentreLinksToBatchCards(typConnection)

                        ' A failed commit is rolled back and returns False; only a successful
                        ' commit sets True and records the destination.
                        If typConnection.dbcConnector.CommitTransaction() = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            MoveAllBatches = False
                            Exit Function
                        End If
                        MoveAllBatches = True
                        _dtMovedToDate = dteStartDate
                        _typMovedToWorkCentre = typToWorkCentre
                        _typMovedToShift = dtCurrentShift
                    Case Else
                        Throw New Exception("ScheduleType not implemented in MoveAllBatches")
                End Select
                Exit Function

            Catch ex As Exception
                ' Any exception rolls back the open transaction before the error is reported; the
                ' Finally block still runs.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.ApplicationObject.Cursor = Cursors.Default
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Finally
                ' Still set only if the run ended between the plan delete and the point where the
                ' flag is cleared, so those deletes are undone.
                If bPlansDeletedInTransaction Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If
                If bGotWorkCentreLock Then
                    UnLockWorkCentres(typToWorkCentre, typConnection)
                End If
                typConnection.chlHandler.ApplicationObject.Cursor = Cursors.Default
            End Try
        End Function

        ''' <summary>
        ''' Sets the date, work centre, shift and type, then runs the main move with its own
        ''' transaction; ScheduleContents has to be set already.
        ''' </summary>
        Public Function MoveAllBatches(ByVal dtShiftStartDate As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal UseSchedulingType As eBatchSchedulingType, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                Me.ToDate = dtShiftStartDate
                Me.ToWorkCentreID = lWorkCentreID
                Me.ToShiftID = lShiftID
                Me.ScheduleType = UseSchedulingType
                MoveAllBatches = Me.MoveAllBatches(typConnection, False)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Runs the five clsBatchCardPlan updates in this order; the first to fail rolls back the
        ''' open transaction, reports the database error and returns False. An exception is reported
        ''' and also gives False.
        ''' </summary>
        Private Function FixLinksToBatchAndMasterBatches(ByVal typConnection As clsConnectionVars) As Boolean
            Try
                FixLinksToBatchAndMasterBatches = True

                If clsBatchCardPlan.UpdateBatchCardsWithSchedule(typConnection, 0, True) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                If clsBatchCardPlan.UpdateBatchCardWorkCentres(typConnection, 0, True) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                If clsBatchCardPlan.UpdateMasterBatchWithSchedule(typConnection, 0, True) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                If clsBatchCardPlan.UpdateTopLevelMasterBatchWithSchedule(typConnection, 0, True) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If

                If clsBatchCardPlan.UpdateBatchCardWithEstimatedDueDate(typConnection, 0, True) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If


            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Runs TidyShiftPlan on every queued slot; the first failure rolls back the open
        ''' transaction and returns False.
        ''' </summary>
        Private Function TidyAffectedShiftList(ByVal typConnection As clsConnectionVars) As Boolean
            Dim typShiftPlanning As clsShiftPlanning

            Try

                TidyAffectedShiftList = False

                For iIndex = 0 To _glShiftsToTidy.Count - 1
                    typShiftPlanning = New clsShiftPlanning
                    typShiftPlanning.ShiftStartDate = _glShiftsToTidy(iIndex).dtShiftStart
                    typShiftPlanning.WorkCentreID = _glShiftsToTidy(iIndex).lWorkCentreID
                    typShiftPlanning.ShiftID = _glShiftsToTidy(iIndex).lShiftID
                    If typShiftPlanning.TidyShiftPlan(typConnection) = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        Return False
                    End If
                Next

                Return True

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Adds a work centre, shift and start slot to the tidy list unless the same three values
        ''' are already there; the start time has to match exactly, time of day included.
        ''' </summary>
        Private Sub AddToShiftTidyList(ByVal dShiftStartDate As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars)
            Dim typShiftTidy As clsShiftPlanning.clsShiftToTidy
            Dim bAlreadyPresent As Boolean

            Try

                typShiftTidy = New clsShiftPlanning.clsShiftToTidy
                bAlreadyPresent = False

                For iIndex = 0 To _glShiftsToTidy.Count - 1
                    ' The scan does not stop at a match, so each call walks the whole list.
                    If _glShiftsToTidy(iIndex).dtShiftStart = dShiftStartDate AndAlso _glShiftsToTidy(iIndex).lWorkCentreID = lWorkCentreID AndAlso _glShiftsToTidy(iIndex).lShiftID = lShiftID Then
                        bAlreadyPresent = True
                    End If
                Next

                If bAlreadyPresent = False Then
                    typShiftTidy.dtShiftStart = dShiftStartDate
                    typShiftTidy.lWorkCentreID = lWorkCentreID
                    typShiftTidy.lShiftID = lShiftID

                    _glShiftsToTidy.Add(typShiftTidy)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Checks whether the selection fits into the destination shift on the single-shift path
        ''' and asks the user when it does not. Booked time is summed from the other plans in that
        ''' slot and selection time from the selected plans. Returns False on a database error or a
        ''' No answer.
        ''' </summary>
        Private Function OverLoadShiftCheck(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Boolean
            Dim sFilter As String
            Dim decAvailableShiftTime As Decimal
            Dim decSelectionTime As Decimal
            Dim decDuration As Decimal
            Dim dtsBatchesToMove As DataSet
            Dim sSelect As String

            Try
                OverLoadShiftCheck = False
                decAvailableShiftTime = Nothing
                decSelectionTime = Nothing
                sFilter = ""
                sSelect = ""
                ' These two types skip the queries, so both totals stay 0 and the comparison below
                ' passes unless the shift's work hours are below 0.
                If Me.ScheduleType = eBatchSchedulingType.PlanOverManyDaysLeaveCurrent Or Me.ScheduleType = eBatchSchedulingType.MoveAnyExistingForward Then
                    OverLoadShiftCheck = True
                Else
                    sSelect = " SELECT "
                    sSelect = sSelect & "  BCP.[ID] "
                    sSelect = sSelect & ", BCP.[BatchPlanHeaderID] "
                    sSelect = sSelect & ", BCP.[WarehouseID] "
                    sSelect = sSelect & ", BCP.[TopMostMasterBatchID] "
                    sSelect = sSelect & ", BCP.[DependencyDepth] "
                    sSelect = sSelect & ", BCP.[BatchCardID] "
                    sSelect = sSelect & ", BCP.[WorkCentreID] "
                    sSelect = sSelect & ", BCP.[ShiftID] "
                    sSelect = sSelect & ", BCP.[BatchDateTime] "
                    sSelect = sSelect & ", NEWSHIFTDATE.ShiftStartDateTime AS ShiftStartDate "
                    sSelect = sSelect & ", BCP.[DurationHours] "
                    sSelect = sSelect & ", BCP.[Quantity] "
                    sSelect = sSelect & ", BCP.[UOMID] "
                    sSelect = sSelect & ", BC.FormulaID "
                    sSelect = sSelect & ", FORM.ProductID "
                    sSelect = sSelect & ", SO.DeliveryDate "
                    sSelect = sSelect & " FROM [FML_BatchCardPlan] BCP "
                    sSelect = sSelect & " LEFT JOIN [FML_BatchCard] BC ON BC.ID = BCP.BatchCardID "
                    sSelect = sSelect & " LEFT JOIN [FML_Formula] FORM ON FORM.ID = BC.FormulaID "
                    sSelect = sSelect & " LEFT JOIN FML_MasterBatch MB ON MB.ID = BC.MasterBatchID "
                    sSelect = sSelect & " LEFT JOIN SalesOrderLine SOL ON SOL.ID = MB.SalesOrderLineID "
                    sSelect = sSelect & " LEFT JOIN SalesOrder SO ON SO.ID = SOL.SalesOrderID "
                    sSelect = sSelect & " CROSS APPLY dbo.GetCompletionShiftDetails([ShiftStartDate],[ShiftID]) NEWSHIFTDATE "

                    ' Plans are matched on the day of ShiftStartDate, the target work centre and
                    ' shift, and the selection is left out so it is not counted as booked time.
                    sFilter = sFilter & " WHERE DATEADD(dd,DATEDIFF(dd,0,ShiftStartDate),0) = " & typConnection.dbcConnector.Date2SQL(Me.ToDate.Date)
                    sFilter = sFilter & " AND [WorkCentreID] = " & Me._lToWorkCentreID
                    sFilter = sFilter & " AND [ShiftID] = " & Me._lToShiftID

                    If Me._bUseBCPlanID Then
                        sFilter = sFilter & " AND BCP.[ID] NOT IN (" & Me.GetClause_BCPlanINList(typConnection) & ") ORDER BY [ID] "
                    Else
                        sFilter = sFilter & " AND [BatchCardID] NOT IN (" & Me.GetClause_BatchINList(typConnection) & ") ORDER BY [BatchCardID] "
                    End If

                    dtsBatchesToMove = typConnection.dbcConnector.GetDataSet(sSelect & sFilter)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatchesToMove)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Exit Function
                        Case DBConnector.TrueFalseErrorType.True
                            OverLoadShiftCheck = True
                        Case DBConnector.TrueFalseErrorType.False

                    End Select

                    ' decAvailableShiftTime ends as the hours already booked by other plans in the
                    ' slot.
                    For iIndex = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                        decAvailableShiftTime = decAvailableShiftTime + Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("DurationHours").ToString)
                    Next

                    If Me._bUseBCPlanID Then
                        For iMoveIndex = 0 To _gltypBatchesToMove.Count - 1
                            Dim typPlan As New cls_FML_BatchCardPlan
                            ' One plan is fetched per move item and its DurationHours is added.
                            typPlan = clsBatchCardPlan.GetFML_BatchCardPlan(_gltypBatchesToMove(iMoveIndex).BatchCardPlanID, typConnection)
                            decSelectionTime = decSelectionTime + typPlan.DurationHours
                        Next
                    Else
                        sFilter = " WHERE [BatchCardID] IN (" & Me.GetClause_BatchINList(typConnection) & ") ORDER BY [BatchCardID] "

                        dtsBatchesToMove = typConnection.dbcConnector.GetDataSet(sSelect & sFilter)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatchesToMove)
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                Exit Function
                            Case DBConnector.TrueFalseErrorType.True
                                OverLoadShiftCheck = True
                            Case DBConnector.TrueFalseErrorType.False

                        End Select

                        For iIndex = 0 To dtsBatchesToMove.Tables(0).Rows.Count - 1
                            decSelectionTime = decSelectionTime + Val(dtsBatchesToMove.Tables(0).Rows(iIndex)("DurationHours").ToString)
                        Next
                    End If
                End If

                decDuration = clsShift.GetShiftWorkHours(typShift, typConnection)
                ' Asks when the selection exceeds what is left. Example: an 8-hour shift with 5
                ' hours booked leaves 3, so a 4-hour selection asks, showing 4 and 3.
                If decSelectionTime > decDuration - decAvailableShiftTime Then
                    If typConnection.chlHandler.MLMsg_Handler("clsPlanMoveScheduledItems_15", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, typConnection.mlpProcessor.FormatNumber(decSelectionTime, "Round_2"), typConnection.mlpProcessor.FormatNumber(decDuration - decAvailableShiftTime, "Round_3")) = MsgBoxResult.Yes Then
                        OverLoadShiftCheck = True
                    Else
                        OverLoadShiftCheck = False
                    End If
                Else
                    OverLoadShiftCheck = True
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Tests one flag against ScheduleFlags through clsPlanningCommon.IsFlagSet; an exception
        ''' gives False.
        ''' </summary>
        Private Function IsFlagSet(ByVal eFlagToCheck As eBatchSchedulingFlags, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                IsFlagSet = clsPlanningCommon.IsFlagSet(Me.ScheduleFlags, eFlagToCheck, typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Points each moved batch card at its formula's link on the destination work centre. Cards
        ''' already on that work centre, or whose formula has no link there, are left unchanged.
        ''' Example: card 10 of formula 4 on link 30 moves to work centre 7, where formula 4 has
        ''' link 41, so its FMWorkCentreID becomes 41.
        ''' </summary>
        Private Function UpdateWorkCentreLinksToBatchCards(ByVal typConnection As clsConnectionVars) As Boolean
            Dim sClause As String
            Dim sSQL As String

            Try
                UpdateWorkCentreLinksToBatchCards = False

                ' Distinct card IDs from the move items; an empty list or a 0 destination returns
                ' False without running SQL.
                sClause = String.Join(",", BatchDetails.Select(Function(x) x.BatchCardID.ToString).Distinct.ToList.ToArray())
                sSQL = ""
                If sClause = "" Or Me._lToWorkCentreID = 0 Then
                    Exit Function
                End If
                sSQL = ""
                sSQL = sSQL & " UPDATE FML_BatchCard " & vbNewLine
                sSQL = sSQL & "     SET FMWorkCentreID = BCP_FMWC.ID " & vbNewLine
                sSQL = sSQL & " FROM FML_BatchCard BC " & vbNewLine
                sSQL = sSQL & " LEFT JOIN FML_FMWorkCentre BC_FMWC ON BC_FMWC.ID = BC.FMWorkCentreID" & vbNewLine
                sSQL = sSQL & " LEFT JOIN FML_FMWorkCentre BCP_FMWC ON BC.FormulaID = BCP_FMWC.FormulaID AND BCP_FMWC.WorkCentreID = " & Me._lToWorkCentreID.ToString & vbNewLine
                sSQL = sSQL & " WHERE " & vbNewLine
                ' ISNULL makes a card with no current link count as being on another work centre,
                ' so it is updated too.
                sSQL = sSQL & "    ISNULL(BC_FMWC.WorkCentreID,0) <> " & Me._lToWorkCentreID.ToString & vbNewLine
                sSQL = sSQL & "    AND " & vbNewLine
                sSQL = sSQL & "    BCP_FMWC.ID IS NOT NULL " & vbNewLine
                sSQL = sSQL & "    AND BC.ID IN (" & sClause & ")" & vbNewLine
                sSQL = sSQL & vbNewLine

                ' The result of ExecTransaction is returned.
                UpdateWorkCentreLinksToBatchCards = typConnection.dbcConnector.ExecTransaction(sSQL)

                Exit Function
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Rejects the move list at the first item missing ProductID, StatusID or both a plan and a
        ''' card ID. The exception is reported, and the False set just before it is returned; an
        ''' empty list gives True.
        ''' </summary>
        Private Function ValidateBatchDetails(ByVal typConnection As clsConnectionVars) As Boolean
            Try
                ValidateBatchDetails = True
                For Each typBatchDetail As clsMoveItem In Me.BatchDetails

                    If typBatchDetail.ProductID = 0 Then
                        ValidateBatchDetails = False
                        Throw New Exception("ProductID must be provided as part of the Batch details")
                    End If
                    If typBatchDetail.BatchCardPlanID = 0 And typBatchDetail.BatchCardID = 0 Then
                        ValidateBatchDetails = False
                        Throw New Exception("BatchCardPlanID or BatchCardID must be provided as part of the Batch details")
                    End If

                    If typBatchDetail.StatusID = 0 Then
                        ValidateBatchDetails = False
                        Throw New Exception("StatusID must be provided as part of the Batch details")
                    End If

                Next

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

    End Class
#End Region
End Class
