' Reads, writes and generates rows of the MFG_ProductionSchedule table, which places each
' production unit on a production line's calendar with on-line and off-line dates, a VIN, a run
' number and an assembly order. Shared helpers build SQL text by string concatenation, map result
' sets to cls_MFG_ProductionSchedule objects and run single-row inserts or updates, each in its
' own transaction. Generate_ProductionSchedule walks each active line's calendar days and its
' ordered cycle variants, filling free day capacity one unit at a time inside one transaction.
' Update_ProductionSchedule re-sequences rows edited in a grid and sends them to the database as
' one batch. Both first load the day list with GetCalendarDays, then place each unit with the day
' loop or GetSchedule_OnLineDate, GetSchedule_OffLineDate, GetSchedule_VIN and
' GetSchedule_RunNumber in that order, and report progress through the two events.
Imports ManageParameters
Imports DBConnector
Imports CentralHandlerLibrary
Imports Pricing
Imports ICS_Security.clsRoleRights


''' <summary>
''' The instance fields hold the current production line's ID, start date and default daily stages,
''' and they are overwritten for each line processed. The shared members keep no state between
''' calls.
''' </summary>
Public Class clsMFG_ProductionSchedule

#Region "Variables & Properties"
    ''' <summary>
    ''' Raised once before processing starts, carrying the total number of progress units: twice the
    ''' line count when generating, and the row count times 1.2 when updating.
    ''' </summary>
    Public Event NumRecordsAffected(ByVal sender As Object, ByVal e As ProductionScheduleProgress)
    ''' <summary>
    ''' Raised after each production line is finished in Generate_ProductionSchedule, and once more
    ''' at the end of either class method, so a listener can advance a progress bar by one for each
    ''' event.
    ''' </summary>
    Public Event RecordProcessed(ByVal sender As Object, ByVal e As System.EventArgs)

    ' records Progress Bar 
    Private _iProgressTotal As Integer = 0

    ''' <summary>
    ''' Day from which the current line's calendar is loaded: the caller's scheduling date, the
    ''' latest on-line date already scheduled, today, or the first edited row's on-line date.
    ''' </summary>
    Private _dteProductionLineStartDate As Date
    ''' <summary>
    ''' Line-level default used whenever a calendar day has no positive DefaultDailyStages of its
    ''' own; a value of zero or less makes generation skip or stop for that line.
    ''' </summary>
    Private _dProductionLineDefaultDailyStages As Decimal
    ''' <summary>
    ''' ID of the production line being processed, taken from the Param row during generation and
    ''' from the first sorted grid row during updates.
    ''' </summary>
    Private _lProductionLineID As Long = 0

#End Region

#Region "Public Methods"

#Region " Populate Public Table Variable Lists With Data "
    ''' <summary>
    ''' Maps each row of the dataset's first table to a cls_MFG_ProductionSchedule, in row order.
    ''' DatasetIsEmpty picks the path: Error reports the connector's stored exception, True (empty)
    ''' returns an empty list, and False fills the list.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionScheduleList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of DBStructure.cls_MFG_ProductionSchedule)
        Dim lstTyplist As New List(Of DBStructure.cls_MFG_ProductionSchedule)

        Dim iReturn As TrueFalseErrorType
        Try

            'Test dataset is populated
            iReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case iReturn
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    'Add a new Class to the List for each row 
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typMFG_ProductionSchedule As New cls_MFG_ProductionSchedule

                        With typMFG_ProductionSchedule
                            .ID = drRow("ID")
                            ' Only the date columns are checked for DBNull, and a null date leaves
                            ' the property at its initial value. A null in any other column read
                            ' here throws, which ends the loop in the catch and returns the rows
                            ' already added.
                            If Not IsDBNull(drRow("ScheduleDate")) Then .ScheduleDate = drRow("ScheduleDate")
                            ' ToString turns a DBNull VIN or RunNumber into an empty string
                            ' instead of throwing.
                            .VIN = drRow("VIN").ToString
                            .ProductID = drRow("ProductID")
                            .BOMID = drRow("BOMID")
                            .RunNumber = drRow("RunNumber").ToString
                            If Not IsDBNull(drRow("OnLineDate")) Then .OnLineDate = drRow("OnLineDate")
                            If Not IsDBNull(drRow("OffLineDate")) Then .OffLineDate = drRow("OffLineDate")
                            .OnLineSequence = drRow("OnLineSequence")
                            .AssemblyOrder = drRow("AssemblyOrder")
                            .ProductionLineID = drRow("ProductionLineID")
                            .StatusID = drRow("StatusID")
                            .SalesOrderID = drRow("SalesOrderID")
                            .IsRecalculateDates = drRow("IsRecalculateDates")
                            .IsCancelled = drRow("IsCancelled")
                            .ProductionLineCycleVariantID = drRow("ProductionLineCycleVariantID")

                            lstTyplist.Add(typMFG_ProductionSchedule)
                        End With
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTyplist
    End Function
#End Region

#Region " Update Public Table(s) "
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_MFG_ProductionSchedule in its own transaction. It
    ''' returns True only when both the execute and the commit succeed; any failure rolls back and
    ''' reports the connector's error or the exception.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionSchedule(ByVal typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_MFG_ProductionSchedule(typMFG_ProductionSchedule, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region " Insert Into Public Table(s) "
    ''' <summary>
    ''' Follows the same transaction pattern as the update: begin, execute the generated INSERT,
    ''' commit on success, otherwise roll back and report. The new row's ID is not written back to
    ''' the object, so a caller that needs it must read the row again.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionSchedule(ByVal typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MFG_ProductionSchedule(typMFG_ProductionSchedule, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported here.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region " CRUD Functions for Public Table(s) "
    ''' <summary>
    ''' Builds an INSERT listing every column except ID, in the same order as the VALUES list, so
    ''' adding a column means changing both lists together. Strings and dates go through the
    ''' connector's Str2SQL and Date2SQL, while numeric and Boolean fields are inserted as CStr
    ''' text. On an exception the returned text is an EXEC of LogCriticalError naming this method,
    ''' in place of the INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionSchedule(ByVal typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typMFG_ProductionSchedule

                sReturn = " INSERT INTO [MFG_ProductionSchedule] "
                sReturn &= " ( "
                sReturn &= "  [ScheduleDate] "
                sReturn &= ", [VIN] "
                sReturn &= ", [ProductID] "
                sReturn &= ", [BOMID] "
                sReturn &= ", [RunNumber] "
                sReturn &= ", [OnLineDate] "
                sReturn &= ", [OffLineDate] "
                sReturn &= ", [OnLineSequence] "
                sReturn &= ", [AssemblyOrder] "
                sReturn &= ", [ProductionLineID] "
                sReturn &= ", [StatusID] "
                sReturn &= ", [SalesOrderID] "
                sReturn &= ", [IsRecalculateDates] "
                sReturn &= ", [IsCancelled] "
                sReturn &= ", [ProductionLineCycleVariantID] "
                sReturn &= " ) "

                sReturn &= " VALUES "

                sReturn &= " ( " _
                & "  " & typConnection.dbcConnector.Date2SQL(.ScheduleDate) _
                & ", " & typConnection.dbcConnector.Str2SQL(.VIN) _
                & ", " & CStr(.ProductID) _
                & ", " & CStr(.BOMID) _
                & ", " & typConnection.dbcConnector.Str2SQL(.RunNumber) _
                & ", " & typConnection.dbcConnector.Date2SQL(.OnLineDate) _
                & ", " & typConnection.dbcConnector.Date2SQL(.OffLineDate) _
                & ", " & CStr(.OnLineSequence) _
                & ", " & CStr(.AssemblyOrder) _
                & ", " & CStr(.ProductionLineID) _
                & ", " & CStr(.StatusID) _
                & ", " & CStr(.SalesOrderID) _
                & ", " & CStr(.IsRecalculateDates) _
                & ", " & CStr(.IsCancelled) _
                & ", " & CStr(.ProductionLineCycleVariantID) _
                & " ) "

            End With

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Writes every column except ID and filters on ID, so all fields of the row are overwritten
    ''' with whatever the object holds, including fields the caller did not change. On an exception
    ''' it returns the same LogCriticalError EXEC as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionSchedule(ByVal typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typMFG_ProductionSchedule

                sReturn = " UPDATE [MFG_ProductionSchedule] "
                sReturn &= " SET "
                sReturn &= "  [ScheduleDate] = " & typConnection.dbcConnector.Date2SQL(.ScheduleDate)
                sReturn &= ", [VIN] = " & typConnection.dbcConnector.Str2SQL(.VIN)
                sReturn &= ", [ProductID] = " & CStr(.ProductID)
                sReturn &= ", [BOMID] = " & CStr(.BOMID)
                sReturn &= ", [RunNumber] = " & typConnection.dbcConnector.Str2SQL(.RunNumber)
                sReturn &= ", [OnLineDate] = " & typConnection.dbcConnector.Date2SQL(.OnLineDate)
                sReturn &= ", [OffLineDate] = " & typConnection.dbcConnector.Date2SQL(.OffLineDate)
                sReturn &= ", [OnLineSequence] = " & CStr(.OnLineSequence)
                sReturn &= ", [AssemblyOrder] = " & CStr(.AssemblyOrder)
                sReturn &= ", [ProductionLineID] = " & CStr(.ProductionLineID)
                sReturn &= ", [StatusID] = " & CStr(.StatusID)
                sReturn &= ", [SalesOrderID] = " & CStr(.SalesOrderID)
                sReturn &= ", [IsRecalculateDates] = " & CStr(.IsRecalculateDates)
                sReturn &= ", [IsCancelled] = " & CStr(.IsCancelled)
                sReturn &= ", [ProductionLineCycleVariantID] = " & CStr(.ProductionLineCycleVariantID)
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= CStr(.ID)

            End With

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Builds a hard DELETE by ID. The class methods instead cancel rows by setting IsCancelled =
    ''' 1, and several queries here filter on IsCancelled = 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionSchedule(ByVal typMFG_ProductionSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            sReturn = " DELETE [MFG_ProductionSchedule] "
            sReturn &= " WHERE "
            With typMFG_ProductionSchedule
                sReturn &= " [ID] = " & CStr(.ID)
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the full SELECT for the table with sCondition appended verbatim, so the condition
    ''' must supply its own leading space and WHERE or ORDER BY keyword. The column list matches the
    ''' columns Populate_MFG_ProductionScheduleList reads.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionSchedule(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""

        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [ScheduleDate] "
            sReturn &= ", [VIN] "
            sReturn &= ", [ProductID] "
            sReturn &= ", [BOMID] "
            sReturn &= ", [RunNumber] "
            sReturn &= ", [OnLineDate] "
            sReturn &= ", [OffLineDate] "
            sReturn &= ", [OnLineSequence] "
            sReturn &= ", [AssemblyOrder] "
            sReturn &= ", [ProductionLineID] "
            sReturn &= ", [StatusID] "
            sReturn &= ", [SalesOrderID] "
            sReturn &= ", [IsRecalculateDates] "
            sReturn &= ", [IsCancelled] "
            sReturn &= ", [ProductionLineCycleVariantID] "
            sReturn &= " FROM [MFG_ProductionSchedule] "
            sReturn &= sCondition

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    Public Shared Function GetMFG_ProductionSchedule(ByVal lMFG_ProductionScheduleID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionSchedule
        'Purpose:   This function populates and returns MFG_ProductionSchedule class for the given lMFG_ProductionScheduleID.
        Dim typMFG_ProductionSchedule As New cls_MFG_ProductionSchedule

        Try
            ' The ID is inserted as a number, giving a clause such as WHERE [ID] = 42. When no row
            ' has that ID the result is an empty new instance.
            typMFG_ProductionSchedule = GetMFG_ProductionSchedule(" WHERE [ID] = " & CStr(lMFG_ProductionScheduleID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_ProductionSchedule
    End Function

    ''' <summary>
    ''' Returns the first row the clause selects. When more than one row can match, add an ORDER BY
    ''' to sSearchClause, because otherwise the database decides which row comes first.
    ''' </summary>
    Public Shared Function GetMFG_ProductionSchedule(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionSchedule
        Dim lstTyplist As New List(Of cls_MFG_ProductionSchedule)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionSchedule(typConnection, sSearchClause)
            lstTyplist = Populate_MFG_ProductionScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstTyplist.Count > 0 Then
                Return lstTyplist(0)
            End If

            Return New cls_MFG_ProductionSchedule
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns every matching row, or an empty list when none match or loading fails.
    ''' </summary>
    Public Shared Function GetMFG_ProductionScheduleList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionSchedule)
        Dim lstTyplist As New List(Of cls_MFG_ProductionSchedule)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionSchedule(typConnection, sSearchClause)
            lstTyplist = Populate_MFG_ProductionScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTyplist
    End Function

    ''' <summary>
    ''' Reports whether a non-cancelled schedule row already carries the VIN given in sCode. The row
    ''' whose ID equals lExceptID is ignored, so an edited row does not match itself. A data error
    ''' is reported and answered False, as is an empty result.
    ''' </summary>
    Public Shared Function IsExist_MFG_ProductionSchedule(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = GetSQL_MFG_ProductionSchedule(typConnection, " WHERE [VIN] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & CStr(lExceptID) & " AND IsCancelled = 0 ")
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case Else
                    Exit Try
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#End Region

#Region "Class Methods"
    ''' <summary>
    ''' Creates new schedule rows for one production line, or for every active line when
    ''' lProductionLineID is 0, and writes them all in one transaction that is committed only if
    ''' every line succeeds. When a single line is requested, a missing calendar, missing cycle
    ''' variants or missing daily stages show a message and abort the run; when all lines are
    ''' requested, such a line is passed over. Leaving dteSchedulingStartDate as Nothing makes each
    ''' line continue from its latest scheduled on-line date.
    ''' </summary>
    Public Function Generate_ProductionSchedule(ByVal typConnection As clsConnectionVars, ByVal lProductionLineID As Long, Optional ByVal dteSchedulingStartDate As Date = Nothing) As Boolean
        Dim bReturn As Boolean = False
        ' Records whether BeginTransaction succeeded, so the catch block rolls back only a
        ' transaction that is actually open.
        Dim bInTxn As Boolean = False

        Try

            Dim sSQL As String
            Dim dtsDayset As DataSet
            Dim dtaVariants As DataTable = Nothing
            Dim dtvDataView As New DataView
            Dim dtsLines As DataSet

            Dim typCalendar As New cls_MFG_ProductionLineCalendar
            Dim typSchedule As cls_MFG_ProductionSchedule

            Dim iDoneRows As Integer = 0
            Dim iDayRow As Integer = -1
            Dim iOutstandingLineQty As Integer
            Dim sRunNumber As String = ""
            Dim iAssemblyOrder As Integer = 0
            Dim lProductLineCycleLineId As Long = 0
            Dim lCurrentPdLnCycLnId As Long
            ' Captured once at the start. Every generated row gets this value as its ScheduleDate,
            ' and each processed line records it in its Param row, so all output of one run shares
            ' one timestamp.
            Dim dteLastOnLineDate As DateTime = DateTime.Now
            Dim sSqlExec As String = ""
            Dim lNewScheduleStatus As Long = 0

            ' Status given to every new row: the ID of the MFG_PRODUCTION_STAGE parameter flagged
            ' with FlagField1 = 1.
            lNewScheduleStatus = ManageParameters.clsParam.GetParam(" WHERE Param.Param = 'MFG_PRODUCTION_STAGE' And FlagField1 = 1", typConnection.chlHandler).ID


            ' for Each Line do one by one to create based on the Cycle Lines & Variants 

            sSQL = "select * from Param where Param.Param = 'MFG_PRODUCTION_LINE' and Active = 1 "

            If lProductionLineID > 0 Then
                sSQL &= " AND ID = " & CStr(lProductionLineID)
            End If
            ' Lines are processed in Code order, which fixes the order of the progress events and
            ' the order in which run numbers and VIN counters are used across lines.
            sSQL &= " Order By CODE "

            dtsLines = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Set Total number of rows for the Progress Bar 
            _iProgressTotal = dtsLines.Tables(0).Rows.Count * 2 'the increment by 2 is because Number of rows received From user is for Variaints generated only
            RaiseEvent NumRecordsAffected(Nothing, New ProductionScheduleProgress(_iProgressTotal))

            ' All inserts, VIN counter updates and line marks below go through ExecTransaction, so
            ' none of them is kept unless the final commit succeeds.
            If Not typConnection.dbcConnector.BeginTransaction() Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            bInTxn = True
            bReturn = True


            ' Each line gets its own start date, calendar and variant list. Any Exit For out of
            ' this loop stops all remaining lines and leads to a rollback.
            For Each drwProductionLine As DataRow In dtsLines.Tables(0).Rows

                ' 1) Get Production Line Start Date ( As OnLine Date) default is today 
                _lProductionLineID = drwProductionLine("ID")
                ' Nothing for a Date is 1 January of year 1, so a year above 1 means the caller
                ' supplied a start date. The time part of that date is dropped.
                If dteSchedulingStartDate.Year > 1 Then
                    _dteProductionLineStartDate = dteSchedulingStartDate.Date
                Else
                    ' Without a caller date, the line resumes from its latest non-cancelled
                    ' on-line date, or from today when it has none. Days already full on that date
                    ' are skipped later, because the calendar is loaded with their scheduled
                    ' quantities.
                    sSQL = " select isnull(MAX(OnLineDate), GETDATE()) as StartDate " &
                           "from MFG_ProductionSchedule " &
                           "where ProductionLineID = " & CStr(_lProductionLineID) & " AND IsCancelled = 0 "
                    dtsDayset = typConnection.dbcConnector.GetDataSet(sSQL)
                    _dteProductionLineStartDate = dtsDayset.Tables(0).Rows(0)("StartDate")
                    _dteProductionLineStartDate = _dteProductionLineStartDate.Date
                End If

                ' 2) Get Production Line OEE and Calculate Daily Stages
                _dProductionLineDefaultDailyStages = clsMFGProductionLineCalendar.Get_DefaultDailyStages(_lProductionLineID, typConnection)

                ' 3) Generate Days (using OEE) (skipping based on calendar year and including ScheduledQty) 
                typCalendar = New cls_MFG_ProductionLineCalendar
                typCalendar.PeriodStartDate = _dteProductionLineStartDate
                ' True asks for each day's existing scheduled quantity, so new rows only fill the
                ' capacity still left on each day.
                bReturn = GetCalendarDays(typCalendar, _lProductionLineID, True, typConnection)
                If Not bReturn Then
                    ' When all lines are requested, a line without a usable calendar is passed
                    ' over. For a single line, the user is shown the line code and start date and
                    ' the run stops.
                    If lProductionLineID = 0 Then
                        Continue For
                    End If
                    typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_1", MsgBoxStyle.Exclamation, drwProductionLine("Code"), Format(_dteProductionLineStartDate, "dd/MM/yy"))
                    bReturn = False
                    Exit For
                End If

                ' 4) Get Variants Qty ordered by LineSeq & VariantSeq
                sSQL = GetSQL_CycleVariantsForProductionSchedule(typConnection, _lProductionLineID)
                ' Rows come ordered by product line code, cycle line position and variant
                ' position, which is the order in which units are placed on the line. Each row
                ' carries a _ScheduledQty counter that starts at 0.
                dtaVariants = typConnection.dbcConnector.GetDataTable(sSQL)

                If dtaVariants.Rows.Count <= 0 Then      ' just skip the current Production SCHD
                    If lProductionLineID = 0 Then
                        Continue For
                    End If
                    Call typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_2", MsgBoxStyle.Exclamation, drwProductionLine("Code"))
                    bReturn = False
                    Exit For
                End If

                If _dProductionLineDefaultDailyStages <= 0 Then      ' just skip the current Production SCHD
                    If lProductionLineID = 0 Then
                        Continue For
                    End If
                    typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_3", MsgBoxStyle.Exclamation, drwProductionLine("Code"))
                    bReturn = False
                    Exit For
                End If

                ' 5) Loop on Days 
                '       Loop on Variants 
                '           if Variant QTy done, go to next variant 
                ' Initialize 

                iDayRow = -1
                ' Counters restart for every line. iDoneRows points at the current variant row,
                ' and iDayRow follows typDay's index in the day array for use by
                ' GetSchedule_OffLineDate. The run number and assembly order also start fresh.
                iDoneRows = 0
                sRunNumber = ""
                lCurrentPdLnCycLnId = 0
                iOutstandingLineQty = -1
                iAssemblyOrder = 0
                lProductLineCycleLineId = 0

                For Each typDay As cls_MFG_ProductionLineDay In typCalendar._Day
                    iDayRow = iDayRow + 1
                    ' Days already at capacity or marked unavailable produce no rows. iDayRow has
                    ' already advanced at this point, so it stays aligned with typDay.
                    If typDay.DefaultDailyQty <= typDay._ScheduledQty OrElse typDay.UnAvailableStatusID > 0 Then
                        Continue For
                    End If


                    If iDoneRows >= dtaVariants.Rows.Count Then
                        Exit For        ' we have exhausted variants  Quantities
                    End If
                    ' A day with no stages of its own takes the line default, converted with CInt.
                    ' The value is stored on the day object, so GetSchedule_OffLineDate sees it.
                    If typDay.DefaultDailyStages <= 0 Then
                        typDay.DefaultDailyStages = CInt(_dProductionLineDefaultDailyStages)
                    End If
                    ' Start a loop on variants until it exhaust it's quantities or Today Quantity 
                    Do While typDay._ScheduledQty < typDay.DefaultDailyQty
                        ' Each pass either moves past a fully scheduled variant or places exactly
                        ' one unit on this day. The loop ends when the day is full or the variants
                        ' run out.
                        Dim drwVariant As DataRow
                        drwVariant = dtaVariants.Rows(iDoneRows)
                        ' Example: a variant with VariantQty 3 is used for three passes. On the
                        ' fourth pass its _ScheduledQty of 3 moves iDoneRows to the next variant
                        ' without using any day capacity.
                        If drwVariant("_ScheduledQty") >= drwVariant("VariantQty") Then
                            iDoneRows = iDoneRows + 1
                            If iDoneRows >= dtaVariants.Rows.Count Then
                                Exit Do
                            End If
                            Continue Do
                        End If

                        drwVariant = Nothing
                        typSchedule = New cls_MFG_ProductionSchedule
                        With typSchedule
                            .ID = 0
                            .OnLineDate = typDay.DayDate
                            .ProductionLineID = _lProductionLineID
                            .ProductID = dtaVariants.Rows(iDoneRows)("ProductID")
                            .BOMID = dtaVariants.Rows(iDoneRows)("BOMID")
                            .ScheduleDate = dteLastOnLineDate
                            .StatusID = lNewScheduleStatus
                            .ProductionLineCycleVariantID = dtaVariants.Rows(iDoneRows)("ProductionLineCycleVariantID")
                        End With

                        ' Calculate On Line Sequence in OnLineDate
                        iOutstandingLineQty = typDay._ScheduledQty + 1
                        ' OnLineSequence is the unit's 1-based position on its day: with 4 units
                        ' already scheduled on the day, this one is 5th. The same number feeds the
                        ' off-line date calculation.
                        typSchedule.OnLineSequence = iOutstandingLineQty

                        ' A failure here or in VIN generation exits the day loop with bReturn
                        ' False, which then stops the line loop and rolls everything back.
                        bReturn = GetSchedule_OffLineDate(typSchedule, typCalendar._Day, iDayRow, iOutstandingLineQty, typConnection)
                        If Not bReturn Then
                            Exit For
                        End If

                        ' True sends the VIN counter update through the open transaction.
                        bReturn = GetSchedule_VIN(typSchedule, typConnection, True)
                        If Not bReturn Then
                            Exit For
                        End If


                        ' Check Run Number & Assembly Seq ( order )
                        typSchedule.RunNumber = sRunNumber
                        lCurrentPdLnCycLnId = CDbl(Val(dtaVariants.Rows(iDoneRows)("ProductLineCycleLineID")))
                        If lProductLineCycleLineId <> lCurrentPdLnCycLnId Or sRunNumber.Trim = "" Then
                            Call GetSchedule_RunNumber(typSchedule, typConnection)
                            sRunNumber = typSchedule.RunNumber
                            iAssemblyOrder = 0
                            lProductLineCycleLineId = lCurrentPdLnCycLnId
                        End If
                        iAssemblyOrder = iAssemblyOrder + 1
                        typSchedule.AssemblyOrder = iAssemblyOrder


                        'Save Row to DB
                        sSqlExec = GetSQL_Insert_MFG_ProductionSchedule(typSchedule, typConnection) & vbNewLine

                        ' The insert joins the transaction. The day and variant counters are
                        ' advanced only after it succeeds.
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSqlExec)
                        If Not bReturn Then Exit For

                        typDay._ScheduledQty += 1

                        ' Keeping the count on the DataTable row lets the next day pick up the
                        ' same variant where this day stopped.
                        dtaVariants.Rows(iDoneRows)("_ScheduledQty") += 1
                        Continue Do
                    Loop

                    If Not bReturn Then Exit For

                Next typDay

                If Not bReturn Then Exit For

                ' Check if all variant done 
                If bReturn = True And ((iDoneRows < dtaVariants.Rows.Count - 1) _
                            Or (iDoneRows = dtaVariants.Rows.Count - 1 _
                                 AndAlso CDbl(dtaVariants.Rows(iDoneRows)("_ScheduledQty")) < CDbl(dtaVariants.Rows(iDoneRows)("VariantQty")))) Then
                    ' This branch runs when the calendar days ran out before the variants did:
                    ' either a variant before the last was never reached, or the last one is only
                    ' partly scheduled. Example with 3 variants: stopping at index 1 fails,
                    ' stopping at index 2 with 4 of 5 units placed fails, and index 3 means every
                    ' variant was placed.
                    typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_4", MsgBoxStyle.Exclamation)
                    bReturn = False
                    Exit For
                End If

                ' flag Production Line as processed for the Today Schduling day 
                sSqlExec = GetSQL_ProductionLineProcessed(_lProductionLineID, dteLastOnLineDate, typConnection) & vbNewLine
                ' Stamps the line's Param row with this run's timestamp and the current user,
                ' inside the same transaction as the schedule rows.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSqlExec)
                If Not bReturn Then Exit For

                RaiseEvent RecordProcessed(Nothing, New System.EventArgs)

            Next drwProductionLine

            ' The commit happens only when no line failed. Any failure rolls back every line,
            ' including lines that finished earlier in this call.
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                ' Reports an error only when the connector holds an exception.
                If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If

            End If

            bInTxn = False
            ' The final event is raised whether or not the run succeeded, except when an exception
            ' reaches the catch block.
            RaiseEvent RecordProcessed(Nothing, New System.EventArgs)

        Catch ex As Exception
            If bInTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            bReturn = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Re-sequences the rows of an edited grid view onto the calendar of the production line found
    ''' in the first row, cancels the rows listed in lDeletedIDs, and sends all the resulting SQL in
    ''' one ExecSQL batch. Rows are placed in RowNumber order, each on the next day with free
    ''' capacity, so the grid order decides on-line dates, sequences, run numbers and assembly
    ''' orders. Returns False when no SQL was built or a row could not be placed.
    ''' </summary>
    Public Function Update_ProductionSchedule(ByVal typConnection As clsConnectionVars, ByRef dtvDataView As DataView, Optional ByVal lDeletedIDs() As Long = Nothing) As Boolean
        Dim bReturn As Boolean
        Dim iRowCount As Integer = -1
        Dim iScheduledDayQty As Integer = 0
        Dim iAssemblyOrder As Integer = 0
        Dim sCurrentRunNumber As String = ""
        ' One instance is refilled for every row. IsRecalculateDates and IsCancelled are never
        ' assigned here, so their initial values go into every generated statement.
        Dim typProductionSchedule As New cls_MFG_ProductionSchedule
        Dim typProductionLineCalendar = New cls_MFG_ProductionLineCalendar

        Dim iCurrentDayRow As Integer = -1
        Dim sRunNumber As String = ""
        Dim lProductID As Long = 0
        Dim dteLastOnLineDate As Date = Date.Now
        Dim dteCurrentOnLineDate As Date
        Dim iNewScheduleDayQty As Integer

        Dim sSQL As String = ""
        Dim sSelectedIDs As String = ""
        Dim lSelectedID As Long

        Dim lProductGroup As Long

        Try

            ' Recreate list of Selected IDs
            If Not IsNothing(lDeletedIDs) AndAlso lDeletedIDs.Length > 0 Then
                ' Only positive IDs are listed, and when none remain no cancel statement is added.
                ' Example: {12, 0, 15} gives IN (12, 15).
                sSelectedIDs = ""
                For Each lSelectedID In lDeletedIDs
                    If lSelectedID > 0 Then
                        If sSelectedIDs <> "" Then
                            sSelectedIDs &= ", "
                        End If
                        sSelectedIDs &= CStr(lSelectedID)
                    End If
                Next
                If sSelectedIDs.Trim <> "" Then
                    sSQL &= "UPDATE MFG_ProductionSchedule SET IsCancelled = 1 WHERE ID IN (" & sSelectedIDs & ") " & vbNewLine
                End If
            End If

            ' Assigning to an Integer rounds the result, so 10 rows give 12 progress units and 3
            ' rows give 4 (3.6 rounded).
            _iProgressTotal = dtvDataView.Count * 1.2
            RaiseEvent NumRecordsAffected(Nothing, New ProductionScheduleProgress(_iProgressTotal))

            bReturn = True
            ' The view is sorted in place, so the caller's grid is also reordered by RowNumber.
            dtvDataView.Sort = "RowNumber ASC"
            For Each drvScheduleRow As DataRowView In dtvDataView

                iRowCount = iRowCount + 1
                ' Only the first row sets up the line, the start date and the calendar; every
                ' later row is placed on that same calendar.
                If iRowCount = 0 Then
                    _lProductionLineID = drvScheduleRow("ProductionLineID")
                    _dProductionLineDefaultDailyStages = clsMFGProductionLineCalendar.Get_DefaultDailyStages(_lProductionLineID, typConnection)
                    _dteProductionLineStartDate = drvScheduleRow("OnLineDate")

                    typProductionLineCalendar.PeriodStartDate = _dteProductionLineStartDate
                    ' False loads days without their existing scheduled quantities, so every day
                    ' starts empty and only the edited rows are counted. The schedule is rebuilt
                    ' from the first row's on-line date onward.
                    bReturn = GetCalendarDays(typProductionLineCalendar, _lProductionLineID, False, typConnection)
                    If Not bReturn Then
                        Continue For
                    End If

                    'initialize to the beginning of the days list
                    iCurrentDayRow = 0
                    sRunNumber = ""

                    'Save processed ProductionLine 
                    sSQL &= GetSQL_ProductionLineProcessed(_lProductionLineID, dteLastOnLineDate, typConnection) & vbNewLine

                End If

                With typProductionSchedule
                    .ID = CLng(drvScheduleRow("ID"))
                    .AssemblyOrder = CInt(drvScheduleRow("AssemblyOrder"))
                    .BOMID = CLng(drvScheduleRow("BOMID"))
                    .ProductID = CLng(drvScheduleRow("ProductID"))
                    .ProductionLineID = CLng(drvScheduleRow("ProductionLineID"))
                    .RunNumber = CStr(drvScheduleRow("RunNumber"))
                    .SalesOrderID = CLng(drvScheduleRow("SalesOrderID"))
                    .StatusID = CLng(drvScheduleRow("StatusID"))
                    .VIN = CStr(drvScheduleRow("VIN"))
                    .ProductionLineCycleVariantID = CLng(drvScheduleRow("ProductionLineCycleVariantID"))
                    ' Provisional value, replaced below by the day's count once the on-line day is
                    ' known.
                    .OnLineSequence = iRowCount
                    ' New grid rows (ID 0) get no sales order or VIN yet and take the run
                    ' timestamp as their ScheduleDate. Stored rows keep their original
                    ' ScheduleDate.
                    If .ID = 0 Then
                        .ID = 0
                        .SalesOrderID = 0
                        .VIN = ""
                        .ScheduleDate = dteLastOnLineDate
                    Else
                        .ScheduleDate = CDate(drvScheduleRow("ScheduleDate"))
                    End If


                    ' Moves iCurrentDayRow forward to the first available day with room, sets
                    ' OnLineDate and counts the unit on that day. False means the calendar has no
                    ' room left.
                    bReturn = GetSchedule_OnLineDate(typProductionSchedule, typProductionLineCalendar._Day, iCurrentDayRow, typConnection)
                    If Not bReturn Then
                        Exit For
                    End If

                    ' iNewScheduleDayQty restarts at 1 on each new on-line date, giving the unit's
                    ' position within its day for the off-line calculation. dteCurrentOnLineDate
                    ' starts at the Date default, so the first row always gets 1.
                    If dteCurrentOnLineDate <> .OnLineDate Then
                        dteCurrentOnLineDate = .OnLineDate
                        iNewScheduleDayQty = 1
                    Else
                        iNewScheduleDayQty = iNewScheduleDayQty + 1
                    End If

                    If typProductionLineCalendar._Day(iCurrentDayRow).DefaultDailyStages <= 0 Then
                        typProductionLineCalendar._Day(iCurrentDayRow).DefaultDailyStages = CInt(_dProductionLineDefaultDailyStages)
                    End If
                    bReturn = GetSchedule_OffLineDate(typProductionSchedule, typProductionLineCalendar._Day, iCurrentDayRow, iNewScheduleDayQty, typConnection)
                    If Not bReturn Then
                        Exit For
                    End If

                    ' Existing VINs are kept. An empty one gets a new number, and its counter
                    ' update is run with ExecSQL because this method has no transaction open.
                    If .VIN.Trim = "" AndAlso Not GetSchedule_VIN(typProductionSchedule, typConnection, False) Then
                        bReturn = False
                        Exit For
                    End If
                    ' SO & RUN in case of Repair 
                    lProductGroup = CLng(drvScheduleRow("ProductGroupID"))
                    ' A zero ProductGroupID in the grid is filled in from the product record.
                    If lProductGroup = 0 Then
                        lProductGroup = clsProduct.GetProduct(typConnection, typProductionSchedule.ProductID, False, True).ProductGroupID
                    End If
                    ' A row without a run number joins the last run number generated in this call
                    ' when the previous row's product group, held in lProductID, equals this
                    ' row's. Otherwise a new run number is generated below. Example: two new rows
                    ' of group 5 in a row share one run, and a following group 8 row gets a new
                    ' run.
                    If typProductionSchedule.RunNumber = "" And sRunNumber > "" And lProductID = lProductGroup Then
                        typProductionSchedule.RunNumber = sRunNumber
                    End If


                    ' Check Run Number & Assembly Seq ( order )
                    If .RunNumber = "" Then
                        GetSchedule_RunNumber(typProductionSchedule, typConnection)
                        sRunNumber = typProductionSchedule.RunNumber
                    End If
                    ' AssemblyOrder restarts at 1 whenever the run number differs from the
                    ' previous row's, so rows of one run are numbered consecutively only when they
                    ' are adjacent in RowNumber order.
                    If sCurrentRunNumber <> .RunNumber Then
                        iAssemblyOrder = 0
                        sCurrentRunNumber = .RunNumber
                    End If
                    lProductID = lProductGroup
                    iAssemblyOrder = iAssemblyOrder + 1
                    .AssemblyOrder = iAssemblyOrder

                    ' After GetSchedule_OnLineDate the day's count includes this row, so the value
                    ' is the row's 1-based position on that day.
                    iScheduledDayQty = typProductionLineCalendar._Day(iCurrentDayRow)._ScheduledQty
                    .OnLineSequence = iScheduledDayQty

                    ' ID 0 marks a row added in the grid and becomes an INSERT; any other ID
                    ' becomes a full-column UPDATE. Statements are only collected here and run
                    ' together at the end.
                    If .ID = 0 Then
                        sSQL &= GetSQL_Insert_MFG_ProductionSchedule(typProductionSchedule, typConnection) & vbNewLine
                    Else
                        sSQL &= GetSQL_Update_MFG_ProductionSchedule(typProductionSchedule, typConnection) & vbNewLine
                    End If

                    ' To avoid the grid data view record over written
                    drvScheduleRow("VIN") = .VIN
                    drvScheduleRow("RunNumber") = .RunNumber
                    drvScheduleRow("AssemblyOrder") = .AssemblyOrder
                    drvScheduleRow("OnLineDate") = .OnLineDate
                    drvScheduleRow("OffLineDate") = .OffLineDate
                    drvScheduleRow("OnLineSequence") = .OnLineSequence

                End With

            Next

            ' AcceptChanges marks the written-back values as unchanged before the database is
            ' touched, and the view keeps them even if ExecSQL then fails.
            dtvDataView.Table.AcceptChanges()

            If bReturn Then
                ' An empty batch counts as a failure.
                If sSQL = "" Then
                    bReturn = False
                Else
                    ' The cancels, the line-processed stamp, the inserts and the updates all go in
                    ' one ExecSQL call; this method opens no transaction of its own.
                    bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
                    If Not bReturn AndAlso Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If
                End If

            End If

            ' Raised even when the batch failed or was empty.
            RaiseEvent RecordProcessed(Nothing, New System.EventArgs)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function
#End Region

#Region "OnLine Utilities"
    ''' <summary>
    ''' Scans the day list from iDayRow for the first day that is available and below its
    ''' DefaultDailyQty, and leaves iDayRow (ByRef) there so the next call resumes from it. It then
    ''' sets OnLineDate and adds one to that day's _ScheduledQty. Example: days at 10/10 and 3/10,
    ''' starting at row 0, place the unit on row 1 and make it 4/10. Returns False with the schedule
    ''' unchanged when no such day remains.
    ''' </summary>
    Private Function GetSchedule_OnLineDate(ByRef typSchedule As cls_MFG_ProductionSchedule, ByRef typDayList() As cls_MFG_ProductionLineDay _
                                                        , ByRef iDayRow As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            'find the next not fully scheduled day
            Do While iDayRow < typDayList.Length
                If typDayList(iDayRow).UnAvailableStatusID = 0 And typDayList(iDayRow)._ScheduledQty < typDayList(iDayRow).DefaultDailyQty Then
                    bReturn = True
                    Exit Do
                End If
                iDayRow = iDayRow + 1
            Loop

            If Not bReturn Then
                Return False
            End If

            ' set the On Line Date
            typSchedule.OnLineDate = typDayList(iDayRow).DayDate

            typDayList(iDayRow)._ScheduledQty += 1

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Builds the UPDATE that stamps a production line's Param row with a schedule date in
    ''' DateField1 and the current user's ID in Numfield3. Callers run it together with the schedule
    ''' rows.
    ''' </summary>
    Public Shared Function GetSQL_ProductionLineProcessed(ByVal lProductionLineID As Long, ByVal dtScheduleDate As DateTime, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try

            sReturn = "UPDATE Param Set DateField1 = " & typConnection.dbcConnector.Date2SQL(dtScheduleDate)
            sReturn &= ", Numfield3 = " & CStr(typConnection.chlHandler.UserID)
            sReturn &= " WHERE ID = " & CStr(lProductionLineID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Counts forward from the unit's on-line day. Remaining stages start as the day's
    ''' DefaultDailyStages minus the units still to come after this one that day; each later
    ''' available day then subtracts its DefaultDailyQty. The day on which nothing remains becomes
    ''' the off-line date. Example with 3 stages and 10 units per day: unit 4 gives 3 - 6 = -3 and
    ''' goes off line the same day, while unit 9 gives 2 and goes off line on the next available
    ''' day. iDayRow is ByVal, so the caller's index does not move.
    ''' </summary>
    Public Shared Function GetSchedule_OffLineDate(ByRef typSchedule As cls_MFG_ProductionSchedule _
                                                        , ByVal typDay_List() As cls_MFG_ProductionLineDay, ByVal iDayRow As Integer _
                                                        , ByVal iOnLineSequence As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim typDay As cls_MFG_ProductionLineDay = typDay_List(iDayRow)
            Dim iRemainingStages As Integer
            With typDay_List(iDayRow)
                iRemainingStages = .DefaultDailyStages - (.DefaultDailyQty - iOnLineSequence) 'remaining productionStages
            End With

            ' Default result when no later day is needed.
            typSchedule.OffLineDate = typSchedule.OnLineDate

            Do While iRemainingStages > 0

                iDayRow = iDayRow + 1
                If iDayRow >= typDay_List.Length Then
                    ' Running past the loaded calendar shows the date of the last day reached and
                    ' returns False, leaving OffLineDate equal to OnLineDate.
                    typConnection.chlHandler.MLMsg_Handler("clsMFG_PRoductionSchedule_1", MsgBoxStyle.Exclamation, typDay.DayDate.ToString("dd/MM/yyyy"))
                    Return False
                End If
                typDay = typDay_List(iDayRow)

                'If iOnLineDay row is a week-end or Holiday as in Status field, then we skip
                If typDay.UnAvailableStatusID = 0 Then
                    ' Unavailable days are passed without reducing the remaining stages.
                    iRemainingStages -= typDay.DefaultDailyQty
                End If

            Loop

            typSchedule.OffLineDate = typDay.DayDate
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Takes the VIN_PREFIX parameter in force on the unit's on-line date (DateField1 on or before
    ''' it, newest first), advances its counter in NumField2, saves the counter, and then builds the
    ''' VIN from the prefix and the new counter value. bWithinTxn chooses whether the counter update
    ''' uses ExecTransaction or ExecSQL.
    ''' </summary>
    Public Shared Function GetSchedule_VIN(ByRef typSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sVIN_Prefix As String
            Dim typCurrentVIN_params As ManageParameters.cls_Param

            typCurrentVIN_params = clsParam.GetParam(" WHERE Param.Param = 'VIN_PREFIX'" _
                 & " AND Param.DateField1 <= " & typConnection.dbcConnector.Date2SQL(typSchedule.OnLineDate) _
                 & " Order by Param.DateField1 DESC ", typConnection.chlHandler)

            ' When no prefix is in force for that date, a message shows the date and the method
            ' fails, leaving the VIN unchanged.
            If typCurrentVIN_params.ID <= 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmProductionScheduleCreation_5", MsgBoxStyle.Exclamation, typConnection.mlpProcessor.FormatDate(typSchedule.OnLineDate, "DATE_Short"))
                Return False
            End If

            sVIN_Prefix = typCurrentVIN_params.Code.Trim

            typCurrentVIN_params.NumField2 += 1
            ' NumField1 acts as a floor for the counter. With NumField1 at 1000 and NumField2 at
            ' 0, the next VIN uses 1000; with NumField2 at 1005, it uses 1006.
            If typCurrentVIN_params.NumField2 < typCurrentVIN_params.NumField1 Then
                typCurrentVIN_params.NumField2 = typCurrentVIN_params.NumField1
            End If

            Dim sSQL As String = "UPDATE Param SET NumField2 = " & CStr(typCurrentVIN_params.NumField2)
            sSQL &= ", LastUpdated = GetDate() "
            sSQL &= ", UserID = " & CStr(typConnection.chlHandler.UserID)
            sSQL &= " WHERE ID = " & CStr(typCurrentVIN_params.ID)

            Dim bReturn As Boolean
            If bWithinTxn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If
            ' If the counter cannot be saved, no VIN is built, so this method never builds a VIN
            ' without first saving its counter.
            If Not bReturn Then
                Return False
            End If

            typSchedule.VIN = clsCommonFunctions.GenerateNumber_InAdvance("VIN_NUMBER", typConnection,
                                                                   sVIN_Prefix, "", False, "", typCurrentVIN_params.NumField2)

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills RunNumber from the MFG_RUN_NUMBER number sequence through GenerateNumber_InAdvance,
    ''' and returns False only when that call throws.
    ''' </summary>
    Public Shared Function GetSchedule_RunNumber(ByRef typSchedule As cls_MFG_ProductionSchedule, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            typSchedule.RunNumber = clsCommonFunctions.GenerateNumber_InAdvance("MFG_RUN_NUMBER", typConnection, "", "", False, "", 0)
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the day list for a production line, starting from typCalendar.PeriodStartDate. It
    ''' reads up to two active calendar years that end on or after the start date, oldest first.
    ''' Returns False on a data error, when no year matches, or when the day list is Nothing or
    ''' empty.
    ''' </summary>
    Public Shared Function GetCalendarDays(ByRef typCalendar As cls_MFG_ProductionLineCalendar, ByVal lProductionLineID As Long, ByVal bWithScheduledQty As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String
            Dim dtsYearSet As DataSet

            Dim typYear As New cls_MFG_ProductionLineYear
            Dim dtmPeriodStartDate As Date
            Dim dtmPeriodEndDate As Date
            Dim lCurrentCalendarYearId As Long
            Dim lNextCalendarYearId As Long

            ' Get Production Line OEE Information for the Start & End Date ie one should Cover Today & another End of the Schd Period
            dtmPeriodStartDate = typCalendar.PeriodStartDate

            sSQL = " SELECT Top 2 * From MFG_ProductionLineYear "
            sSQL &= " WHERE Active = 1 and ProductionLineID = " & CStr(lProductionLineID)
            sSQL &= " And (EndDate >= " & typConnection.dbcConnector.Date2SQL(dtmPeriodStartDate) & ")"
            sSQL &= " Order By StartDate "

            dtsYearSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsYearSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case Else
                    ' Do nothing
            End Select

            ' The period ends with the second year's end when there is a second year, otherwise
            ' with the first year's end. Example: with years A and B both ending after the start
            ' date, the period runs to B's end and both IDs are passed on.
            dtmPeriodEndDate = CDate(dtsYearSet.Tables(0).Rows(0)("EndDate"))
            lCurrentCalendarYearId = CLng(dtsYearSet.Tables(0).Rows(0)("ID"))
            lNextCalendarYearId = 0
            If dtsYearSet.Tables(0).Rows.Count > 1 Then
                dtmPeriodEndDate = CDate(dtsYearSet.Tables(0).Rows(1)("EndDate"))
                lNextCalendarYearId = CLng(dtsYearSet.Tables(0).Rows(1)("ID"))
            End If
            typYear.ProductionLineID = lProductionLineID

            typCalendar.PeriodStartDate = dtmPeriodStartDate
            typCalendar.PeriodEndDate = dtmPeriodEndDate

            ' With only one year, the same ID is passed as both the current and the next year.
            If lNextCalendarYearId = 0 Then
                lNextCalendarYearId = lCurrentCalendarYearId
            End If

            ' bWithScheduledQty is passed through unchanged; generation passes True and updates
            ' pass False.
            typCalendar._Day = clsMFGProductionLineDay.GetMFG_ProductionLineDayList(typCalendar, typYear, typConnection,
                                lCurrentCalendarYearId, lNextCalendarYearId, bWithScheduledQty)

            If typCalendar._Day Is Nothing Then
                Return False
            End If

            If typCalendar._Day.Length > 0 Then
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

#Region "SQL Builder"

    ''' <summary>
    ''' Builds the query for every variant of the active cycles on the line, returning ProductID,
    ''' BOMID, both quantities, both positions and the product group. Sorting by product line code,
    ''' cycle line position, variant position and ID sets the order in which units are generated.
    ''' _ScheduledQty is a constant 0 column, so the returned DataTable carries a counter that
    ''' Generate_ProductionSchedule increments for each placed unit.
    ''' </summary>
    Public Shared Function GetSQL_CycleVariantsForProductionSchedule(ByVal typConnection As clsConnectionVars, ByVal lProductionLineID As Long) As String
        Dim sSQL As String = ""

        Try

            sSQL = "SELECT "
            sSQL &= " CYV.ProductID "
            sSQL &= ", CYV.BOMID "
            sSQL &= ", CYL.ProductionLineID "
            sSQL &= ", PRDL.Code "
            sSQL &= ", CYL.Position as LineSeq"
            sSQL &= ", CYV.Position as VariantSeq "
            sSQL &= ", CYL.Qty   as LineQty"
            sSQL &= ", CYV.Qty   as VariantQty" & vbNewLine
            sSQL &= ", CYL.ProductGroupID"
            sSQL &= ", 0 as _ScheduledQty " & vbNewLine
            sSQL &= ", CYV.ProductLineCycleLineID " & vbNewLine
            sSQL &= ", CYV.ID AS ProductionLineCycleVariantID"
            sSQL &= " from MFG_ProductionLineCycleVariant  CYV" & vbNewLine
            sSQL &= " Join MFG_ProductionLineCycleLines CYL on CYL.ID = CYV.ProductLineCycleLineID "
            sSQL &= " Join MFG_ProductionLineCycle CYC on CYC.ID = CYL.ProductLineCycleID "
            sSQL &= " Join Param as PRDL on PRDL.ID = CYC.ProductLineID "
            sSQL &= " WHERE CYC.Active = 1"
            sSQL &= " AND CYL.ProductionLineID = " & CStr(lProductionLineID)
            sSQL &= " Order by PRDL.Code, CYL.Position, CYV.Position, CYV.ID "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns True when any non-cancelled schedule row, on any line, spans the date from on-line
    ''' to off-line inclusive. A data error or exception is reported and also answered True, so an
    ''' unknown state reads as scheduled.
    ''' </summary>
    Public Shared Function IsDayScheduled(ByVal dteDate As Date, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String
            Dim dtsSchedule As DataSet

            sSQL = "SELECT TOP 1 ID FROM MFG_ProductionSchedule WHERE OnlineDate <= " & typConnection.dbcConnector.Date2SQL(dteDate)
            sSQL &= " AND OffLineDate >= " & typConnection.dbcConnector.Date2SQL(dteDate)
            sSQL &= " AND IsCancelled = 0 "

            dtsSchedule = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSchedule)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try

    End Function
#End Region

#Region "Progress Monitor Event Class"

    ''' <summary>
    ''' Event arguments for NumRecordsAffected, carrying the total number of progress units for the
    ''' run.
    ''' </summary>
    Public Class ProductionScheduleProgress
        Inherits EventArgs

        Private _iNumRecords As Integer

        Public ReadOnly Property NumRecords() As Integer
            Get
                Return _iNumRecords
            End Get
        End Property

        Public Sub New(ByVal iNumRecords As Integer)
            _iNumRecords = iNumRecords
        End Sub
    End Class

#End Region

End Class
