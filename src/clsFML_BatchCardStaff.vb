Imports CentralHandlerLibrary

Public Class clsFML_BatchCardStaff

    ''' <summary>
    ''' This is the key of one shift-batch reconciliation: a work centre, the date its shift starts,
    ''' and the shift.
    ''' </summary>
    Public Class StaffCardDetails
        Implements IComparable(Of StaffCardDetails)
        Implements IEquatable(Of StaffCardDetails)
        Public DateShiftStarts As DateTime
        Public WorkCentreID As Long
        Public Shift As cls_Shift

        Public Function CompareTo(other As StaffCardDetails) As Integer Implements IComparable(Of StaffCardDetails).CompareTo
            ' This only expresses equality. It gives 0 when work centre, shift start date and
            ' shift all match (the shift by cls_Shift.Equals) and 1 otherwise, never a negative
            ' value, so sorting by it gives no meaningful order. other must not be Nothing.
            CompareTo = If(other.WorkCentreID = WorkCentreID AndAlso other.DateShiftStarts = DateShiftStarts AndAlso other.Shift.Equals(Shift), 0, 1)
        End Function

        ''' <summary>
        ''' List.Contains uses this overload through IEquatable, which is how
        ''' SaveEmployeeStaffDataView drops duplicate reconciliation entries.
        ''' </summary>
        Public Overloads Function Equals(other As StaffCardDetails) As Boolean Implements IEquatable(Of StaffCardDetails).Equals
            Equals = Not (CompareTo(other) <> 0)
        End Function
    End Class

    Public Shared Function Populate_FML_BatchCardStaff(dtvView As DataView, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FML_BatchCardStaff
        Dim typFML_BatchCardStaff As New cls_FML_BatchCardStaff


        Try
            ' An empty view returns a new instance with ID 0, which callers treat as not found.
            If dtvView IsNot Nothing AndAlso dtvView.Count > 0 Then
                With dtvView.Item(CInt(lRow))
                    ' Val of the text turns DBNull or non-numeric values into 0 instead of
                    ' throwing.
                    typFML_BatchCardStaff.ID = CLng(Val(.Item("ID").ToString))
                    typFML_BatchCardStaff.WarehouseID = CLng(Val(.Item("WarehouseID").ToString))
                    typFML_BatchCardStaff.WorkCentreID = CLng(Val(.Item("WorkCentreID").ToString))
                    typFML_BatchCardStaff.ShiftID = CLng(Val(.Item("ShiftID").ToString))
                    typFML_BatchCardStaff.BatchCardID = CLng(Val(.Item("BatchCardID").ToString))
                    ' A null ShiftStartDate leaves the field at its default value.
                    If Not IsDBNull(.Item("ShiftStartDate")) Then
                        typFML_BatchCardStaff.ShiftStartDate = CDate(.Item("ShiftStartDate"))
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardStaff

    End Function

    Public Shared Function Populate_FML_BatchCardStaff(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FML_BatchCardStaff
        Dim typFML_BatchCardStaff As New cls_FML_BatchCardStaff


        Try

            ' IsEmpty also yields an unfilled instance with ID 0. Only the error result is
            ' reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    'do nothing - new dataset
                Case DBConnector.TrueFalseErrorType.False
                    ' CLng throws on DBNull here. The exception is reported, and the partly filled
                    ' instance is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typFML_BatchCardStaff.ID = CLng(.Item("ID"))
                        typFML_BatchCardStaff.WarehouseID = CLng(.Item("WarehouseID"))
                        typFML_BatchCardStaff.WorkCentreID = CLng(.Item("WorkCentreID"))
                        typFML_BatchCardStaff.ShiftID = CLng(.Item("ShiftID"))
                        typFML_BatchCardStaff.BatchCardID = CLng(.Item("BatchCardID"))
                        If Not IsDBNull(.Item("ShiftStartDate")) Then
                            typFML_BatchCardStaff.ShiftStartDate = CDate(.Item("ShiftStartDate"))
                        End If
                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardStaff

    End Function

    Public Shared Function UpdateFML_BatchCardStaff(typFML_BatchCardStaff As cls_FML_BatchCardStaff, typConnection As clsConnectionVars) As Boolean
        '---------------------------------------------------------------------------
        ' Does  : Update an instance of cls_FML_BatchCardStaff in the Database.
        '
        ' Pass  : cls_FML_BatchCardStaff
        '         clsConnectionVars
        '
        ' Return: True if successful
        '---------------------------------------------------------------------------

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FML_BatchCardStaff(typFML_BatchCardStaff, typConnection)

            ' The result is False when ExecSQL fails, and the connector's stored exception is
            ' passed to Err_Handler.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    Public Shared Function InsertFML_BatchCardStaff(typFML_BatchCardStaff As cls_FML_BatchCardStaff, typConnection As clsConnectionVars) As Boolean
        '---------------------------------------------------------------------------
        ' Does  : Insert an instance of cls_FML_BatchCardStaff in the Database.
        '
        ' Pass  : cls_FML_BatchCardStaff
        '         clsConnectionVars
        '
        ' Return: True if successful
        '---------------------------------------------------------------------------

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FML_BatchCardStaff(typFML_BatchCardStaff, typConnection)

            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    Public Shared Function GetSQL_Insert_FML_BatchCardStaff(typFML_BatchCardStaff As cls_FML_BatchCardStaff, typConnection As clsConnectionVars) As String
        '---------------------------------------------------------------------------
        ' Does  : Returns the SQL INSERT for cls_FML_BatchCardStaff
        '
        ' Pass  : cls_FML_BatchCardStaff
        '         clsConnectionVars
        '
        ' Return: SQL String
        '---------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            With typFML_BatchCardStaff
                ' ID is left out because the database assigns it. Callers read it from
                ' dbcConnector.Identity after executing the statement.
                sSQL = " INSERT INTO [FML_BatchCardStaff] "
                sSQL += " ( "
                sSQL += "  [WarehouseID] "
                sSQL += ", [WorkCentreID] "
                sSQL += ", [ShiftID] "
                sSQL += ", [BatchCardID] "
                sSQL += ", [ShiftStartDate] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .WarehouseID
                sSQL += ", " & .WorkCentreID
                sSQL += ", " & .ShiftID
                sSQL += ", " & .BatchCardID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                sSQL += " ) "
            End With
        Catch ex As Exception
            'log error in database error table 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            ' On failure the returned text is a call to LogCriticalError instead of an insert, so
            ' executing it logs the failure rather than writing a row. The update and delete
            ' builders behave the same way.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Update_FML_BatchCardStaff(typFML_BatchCardStaff As cls_FML_BatchCardStaff, typConnection As clsConnectionVars) As String
        '---------------------------------------------------------------------------
        ' Does  : Returns the SQL UPDATE for cls_FML_BatchCardStaff
        '
        ' Pass  : cls_FML_BatchCardStaff
        '         clsConnectionVars
        '
        ' Return: SQL String
        '---------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            With typFML_BatchCardStaff
                sSQL = " UPDATE [FML_BatchCardStaff] "
                sSQL += " SET "
                sSQL += "  [WarehouseID] = " & .WarehouseID
                sSQL += ", [WorkCentreID] = " & .WorkCentreID
                sSQL += ", [ShiftID] = " & .ShiftID
                sSQL += ", [BatchCardID] = " & .BatchCardID
                sSQL += ", [ShiftStartDate] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            'log error in database error table 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Delete_FML_BatchCardStaff(typFML_BatchCardStaff As cls_FML_BatchCardStaff, typConnection As clsConnectionVars) As String
        '---------------------------------------------------------------------------
        ' Does  : Returns the SQL DELETE for cls_FML_BatchCardStaff
        '
        ' Pass  : cls_FML_BatchCardStaff
        '         clsConnectionVars
        '
        ' Return: SQL String
        '---------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FML_BatchCardStaff] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typFML_BatchCardStaff.ID
        Catch ex As Exception
            'log error in database error table 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_FML_BatchCardStaff(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        '---------------------------------------------------------------------------
        ' Does  : Returns the SQL SELECT for cls_FML_BatchCardStaff
        '
        ' Pass  : clsConnectionVars
        '         SQL condition (WHERE clause)
        '
        ' Return: SQL String
        '---------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [WarehouseID] "
            sSQL += ", [WorkCentreID] "
            sSQL += ", [ShiftID] "
            sSQL += ", [BatchCardID] "
            sSQL += ", [ShiftStartDate] "
            sSQL += " FROM [FML_BatchCardStaff] "
            ' sCondition is appended right after the table name, so it must begin with a space and
            ' WHERE. An empty condition selects every row.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            'log error in database error table 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetFML_BatchCardStaff(lFML_BatchCardStaffID As Long, typConnection As clsConnectionVars) As cls_FML_BatchCardStaff
        '---------------------------------------------------------------------------
        ' Does  : Get a specific Instance of cls_FML_BatchCardStaff from
        '         the Database.
        '
        ' Pass  : ID of the batch card staff record
        '         clsConnectionVars
        '
        ' Return: Populated instance of cls_FML_BatchCardStaff
        '---------------------------------------------------------------------------
        Dim typFML_BatchCardStaff As New cls_FML_BatchCardStaff

        Try
            typFML_BatchCardStaff = GetFML_BatchCardStaff(" WHERE [ID] = " & lFML_BatchCardStaffID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_BatchCardStaff

    End Function

    Public Shared Function GetFML_BatchCardStaff(sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_BatchCardStaff
        '---------------------------------------------------------------------------
        ' Does  : Get a specific Instance of cls_FML_BatchCardStaff from
        '         the Database.
        '
        ' Pass  : SQL WHERE clause
        '         clsConnectionVars
        '
        ' Return: Populated instance of cls_FML_BatchCardStaff
        '---------------------------------------------------------------------------

        Dim typFML_BatchCardStaff As New cls_FML_BatchCardStaff
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_BatchCardStaff(typConnection, sSearchClause)
            ' Only row 0 of the result is used. With no match the returned instance has ID 0.
            typFML_BatchCardStaff = Populate_FML_BatchCardStaff(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardStaff

    End Function

    Public Shared Function GetLockDetails(dtShiftStartDate As Date, typWorkCentre As cls_MFG_WorkCentre, typShift As cls_Shift, typConnection As clsConnectionVars, Optional ByRef sLockReference As String = "") As cls_RecordLock
        Dim typRecordLock As New cls_RecordLock

        Try
            ' typWorkCentre and typShift must not be Nothing. A null one is reported through
            ' Err_Handler, and sLockReference stays unchanged.
            typRecordLock = GetLockDetails(dtShiftStartDate, typWorkCentre.ID, typShift.ID, typConnection)
            'Set lock reference
            sLockReference = typWorkCentre.Code & ", Shift " & typShift.Code & " starting " & typConnection.mlpProcessor.FormatDate(dtShiftStartDate, "DATE_Short")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRecordLock
    End Function


    Public Shared Function GetLockDetails(dtShiftStartDate As Date, lWorkCentreID As Long, lShiftID As Long, typConnection As clsConnectionVars) As cls_RecordLock
        Dim typRecordLock As New cls_RecordLock

        Try
            'lock is by workcentre, shift start date and shift
            typRecordLock.RefTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(189), ManageParameters.SearchParam_SortByTypes.ID)
            typRecordLock.ReferenceID = lWorkCentreID
            ' Only the date part is kept, so any time on the shift start day gives the same lock.
            typRecordLock.ReferenceDate = dtShiftStartDate.Date
            typRecordLock.ReferenceID_2 = lShiftID

            'set remaining fields
            typRecordLock.UserID = typConnection.chlHandler.UserID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRecordLock

    End Function


    Public Shared Function IsTimeCardRecordLocked(dtShiftStartDate As Date, typConnection As clsConnectionVars, Optional ByRef sLockedByUser As String = "") As Boolean
        '---------------------------------------------------------------------------
        ' Does  : Check whether the time card record for the shift start date is locked
        '
        ' Pass  : shift start date
        '         clsConnectionVars
        '
        ' Return: Returns a boolean to indicate if the record is currently locked
        '         for editing
        '---------------------------------------------------------------------------
        Dim bRecordIsLocked As Boolean = True
        Dim lReportingDate As Long

        ' The result starts as True, so an exception leaves the record reported as locked. Any
        ' CheckLock result other than IsTrue, including an error result, reports it as unlocked.
        Try
            ' The lock reference is the tick count of midnight on the shift start date. Every time
            ' on one calendar day maps to the same value, so one lock covers all work centres and
            ' shifts for that day. For example, 06:00 and 22:00 on the same day give identical
            ' ticks.
            lReportingDate = dtShiftStartDate.Date.Ticks
            bRecordIsLocked = clsRecordLock.CheckLock(eRecordLockType.LockType_TimeCard, lReportingDate, False, typConnection, sLockedByUser, "", 0) = DBConnector.TrueFalseErrorType.True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bRecordIsLocked

    End Function

    ''' <summary>
    ''' Removes one staff row from the grid. A saved row is deleted from the database after a lock
    ''' check and user confirmation, and its time cards are flagged as deleted; an unsaved row only
    ''' leaves the view. Returns True only when the database delete succeeded or the row was never
    ''' saved.
    ''' </summary>
    Public Shared Function DeleteStaffFromGrid(ByRef dtvView As DataView, iIndex As Integer, dtShiftStartDate As Date, typShift As cls_Shift, typConnection As clsConnectionVars, Optional ByRef bChangesMade As Boolean = False, Optional ByRef bDatabaseSaveRequired As Boolean = False) As Boolean

        Dim bResults As Boolean = False


        Try
            Dim sLockedByUser As String = ""
            'need to set shift start and reporting dates here for lock checking
            Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
            Dim dtShiftStartDateTime As DateTime
            Dim lstDatabaseTimeCards As List(Of cls_MFG_TimeCard)

            ' A missing view or a negative index returns False with nothing changed.
            If dtvView Is Nothing Or iIndex < 0 Then Return False
            ' A DBNull ID returns False, so the Else branch below only sees rows whose ID is 0 or
            ' negative, which were never saved.
            If IsDBNull(dtvView.Item(iIndex).Item("ID")) Then Return False

            'carry on IF we have a valid Cell OR we are not new a record
            If Not (IsDBNull(dtvView.Item(iIndex).Item("ID"))) AndAlso dtvView.Item(iIndex).Item("ID") > 0 Then
                typFML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.Populate_FML_BatchCardStaffEmployee(dtvView, typConnection, iIndex)
                ' The lock is checked against the shift's actual start, which may fall on a
                ' different day from dtShiftStartDate. A locked day stops the delete before the
                ' user is asked to confirm.
                dtShiftStartDateTime = clsShift.GetShiftActualStartDateTime(typShift, dtShiftStartDate, typConnection, True, True)

                If IsTimeCardRecordLocked(dtShiftStartDateTime, typConnection, sLockedByUser) Then
                    typConnection.chlHandler.MLMsg_Handler("frmTouchScreenStaff_3", MsgBoxStyle.Exclamation, {dtShiftStartDateTime.Date.ToShortDateString, sLockedByUser})
                    Return False
                End If

                'Ask if you're sure that you want to delete the logged staff member
                If typConnection.chlHandler.MLMsg_Handler("frmTouchScreenStaff_1", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, {dtvView.Item(iIndex).Item("EmployeeName").ToString, dtvView.Item(iIndex).Item("EmployeeNo").ToString}) = MsgBoxResult.No Then Return False

                ' The time cards are loaded before the employee row is deleted. DATEDIFF in days
                ' matches any TimeCardDate on the same calendar day as dtShiftStartDate.
                lstDatabaseTimeCards = clsTimeCard.GetMFG_TimeCards(String.Concat(" WHERE ", "WorkCentreID = ", dtvView.Item(iIndex).Item("WorkCentreID").ToString, " AND ShiftID = ", dtvView.Item(iIndex).Item("ShiftID").ToString, " AND EmployeeID = ", dtvView.Item(iIndex).Item("EmployeeID").ToString, " AND DATEDIFF(d,TimeCardDate,", typConnection.dbcConnector.Date2SQL(dtShiftStartDate) & ")=0"), typConnection)

                'delete the cls_FML_BatchCardStaffEmployee record from the database
                If clsFML_BatchCardStaffEmployee.DeleteFML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection) Then
                    bResults = True
                    bDatabaseSaveRequired = True

                    'delete related time card entries - set status to 'deleted'
                    For Each typCard As cls_MFG_TimeCard In lstDatabaseTimeCards
                        With typCard
                            'No new cards should be allowed at this point
                            'new cards have an ID of 0 and so would be deleted here if they
                            'were not excluded
                            If typCard.ID > 0 Then
                                typCard._IsDeleted = True
                            End If
                        End With
                    Next
                    '...and save the data - reconcilation will need to run to amend related batch postings and set HRS on related timecards
                    '(this allows records with postings associated to them to be deleted before the posting is deleted).
                    clsTimeCard.SaveMFG_TimeCards(lstDatabaseTimeCards, typConnection, False)
                    dtvView.Delete(iIndex)
                    ' AcceptChanges drops the deleted row and marks every other row in the whole
                    ' DataSet as unchanged, so pending edits elsewhere in it no longer show as
                    ' changes.
                    dtvView.Table.DataSet.AcceptChanges()
                End If
            Else
                dtvView.Delete(iIndex)   'remove added row - was never in the database to begin with
                dtvView.Table.DataSet.AcceptChanges()
                bChangesMade = True
                bResults = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResults

    End Function

    ''' <summary>
    ''' Validates and saves every staff row of one work centre and shift in one transaction, then
    ''' reconciles that work centre's shift time cards. On a date problem it returns False and sets
    ''' sDateProblemField and iProblemRow.
    ''' </summary>
    Public Shared Function SaveWorkCentreStaffDataView(dtvView As DataView, dtShiftReportingDate As Date, lWorkCentreID As Long, typShift As cls_Shift, typConnection As clsConnectionVars, Optional ByRef sDateProblemField As String = "", Optional ByRef iProblemRow As Integer = 0) As Boolean
        Dim bInTransaction As Boolean = False

        Try
            Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
            Dim typFML_BatchCardStaff As New cls_FML_BatchCardStaff
            Dim bDateProblemFound = False
            Dim dtShiftActualStartDate As Date
            Dim sFilter As String = ""

            sDateProblemField = ""
            ' This maps the reporting date back to the day the shift actually starts. For example,
            ' a ReportingDateAdjust of 1 turns reporting day N into start day N-1, and the time
            ' part is dropped. The shift times set next are based on this date. The checks below
            ' compare rows against typShift.StartTime and EndTime, so that call must stay before
            ' the loop.
            dtShiftActualStartDate = dtShiftReportingDate.AddDays((typShift.ReportingDateAdjust * -1)).Date

            '20200403 set shift start and end datetimes using shift reporting date
            clsShift.SetShiftActualStartFinishTimes(typShift, dtShiftActualStartDate, typConnection)

            'get data from dv to understand required action
            sFilter = " WorkCentreID = " & lWorkCentreID.ToString & " AND ShiftID = " & typShift.ID.ToString
            ' The filter limits the view to this work centre and shift. The counters below and
            ' iProblemRow index the filtered view, not the underlying table. The filter is cleared
            ' again after the Try on every path.
            dtvView.RowFilter = sFilter

            'Check the data for errors first and exit if errors found
            For lCounter As Integer = 0 To dtvView.Count - 1
                ' Val of a blank or DBNull EmployeeID gives 0, so the grid's empty new row is
                ' skipped by both validation and saving.
                If Val(dtvView.Item(lCounter).Item("EmployeeID").ToString) > 0 Then 'not including blank dataview rows
                    'BatchCard entry to be saved only if it is Active OR in Edit
                    If typFML_BatchCardStaff.ID = 0 Then
                        typFML_BatchCardStaff = clsFML_BatchCardStaff.Populate_FML_BatchCardStaff(dtvView, typConnection, lCounter)
                        typFML_BatchCardStaff.ShiftStartDate = typShift.StartTime
                        typFML_BatchCardStaff.ID = CLng(Val(dtvView.Item(lCounter).Item("BatchCardStaffID").ToString))
                    End If

                    typFML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.Populate_FML_BatchCardStaffEmployee(dtvView, typConnection, lCounter)

                    ' The checks run in this order and the first failing one wins. Only calendar
                    ' days are compared with the shift. A start at 05:00 on the day of a 06:00
                    ' shift passes; only a start on an earlier day, or an end on a later day than
                    ' the shift end, fails.
                    If typFML_BatchCardStaffEmployee.StartDateTime > typFML_BatchCardStaffEmployee.EndDateTime Then
                        bDateProblemFound = True
                        sDateProblemField = "EndDateTime"
                    ElseIf typFML_BatchCardStaffEmployee.StartDateTime.Date < typShift.StartTime.Date Then
                        bDateProblemFound = True
                        sDateProblemField = "StartDateTime"
                    ElseIf typFML_BatchCardStaffEmployee.EndDateTime.Date > typShift.EndTime.Date Then
                        bDateProblemFound = True
                        sDateProblemField = "EndDateTime"
                    End If
                End If

                ' The first bad row stops the method before any transaction begins. Nothing is
                ' written, and the function returns its default False, with sDateProblemField
                ' naming the column and iProblemRow giving the filtered row index.
                If bDateProblemFound = True Then
                    iProblemRow = lCounter
                    Exit Try
                End If

            Next

            'begin a transaction - make it an all or nothing situation
            SaveWorkCentreStaffDataView = typConnection.dbcConnector.BeginTransaction
            ' Nothing has been written yet, so a failed begin only reports the error and returns
            ' False.
            If Not SaveWorkCentreStaffDataView Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            bInTransaction = True
            'if we get to here then all records are OK and changes have been made
            If SaveWorkCentreStaffDataView Then
                'start with the batch cards since the FK for the cards is on the batch card ID
                For lCounter As Integer = 0 To dtvView.Count - 1
                    'need to make sure that batch card data and batch card employee data are saved at the same time
                    'NOTE: BATCH CARDS AND THEIR STAFF HAVE PREVIOUSLY BEEN SAVED WHEN THE BATCH CARD IS CREATED IN BATCHCARDS ENTRY SCREEN

                    If Val(dtvView.Item(lCounter).Item("EmployeeID").ToString) > 0 Then 'skipping off the blank row at the end - the grid is a bit weird
                        ' If the validation loop already loaded a header with a non-zero ID, it is
                        ' reused here unchanged. Its WorkCentreID still equals lWorkCentreID
                        ' because of the row filter.
                        If typFML_BatchCardStaff.ID = 0 Then
                            typFML_BatchCardStaff = clsFML_BatchCardStaff.Populate_FML_BatchCardStaff(dtvView, typConnection, lCounter)
                            typFML_BatchCardStaff.ID = CLng(dtvView.Item(lCounter).Item("BatchCardStaffID"))
                            typFML_BatchCardStaff.ShiftStartDate = typShift.StartTime
                            typFML_BatchCardStaff.WorkCentreID = lWorkCentreID
                            typFML_BatchCardStaff.ShiftID = typShift.ID
                        End If

                        typFML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.Populate_FML_BatchCardStaffEmployee(dtvView, typConnection, lCounter)

                        If typFML_BatchCardStaff.ID = 0 Then
                            SaveWorkCentreStaffDataView = clsFML_BatchCardStaff.InsertFML_BatchCardStaff(typFML_BatchCardStaff, typConnection)
                            ' Identity must be read straight after the insert, before any other
                            ' statement runs on the connection, or the employee row would point at
                            ' the wrong header.
                            typFML_BatchCardStaffEmployee.BatchCardStaffID = typConnection.dbcConnector.Identity
                            typFML_BatchCardStaff.ID = typFML_BatchCardStaffEmployee.BatchCardStaffID
                        Else
                            SaveWorkCentreStaffDataView = clsFML_BatchCardStaff.UpdateFML_BatchCardStaff(typFML_BatchCardStaff, typConnection)
                            typFML_BatchCardStaffEmployee.BatchCardStaffID = typFML_BatchCardStaff.ID
                        End If

                        If Not SaveWorkCentreStaffDataView Then
                            Exit For
                        End If

                        ' An employee row ID of 0 marks a row that is not yet in the database.
                        If typFML_BatchCardStaffEmployee.ID = 0 Then
                            'insert FMC_BatchCardStaffEmployee entry 
                            SaveWorkCentreStaffDataView = clsFML_BatchCardStaffEmployee.InsertFML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
                        Else
                            'update FMC_BatchCardStaffEmployee entry 
                            SaveWorkCentreStaffDataView = clsFML_BatchCardStaffEmployee.UpdateFML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
                        End If

                        If Not SaveWorkCentreStaffDataView Then
                            Exit For
                        End If
                    End If

                    If Not SaveWorkCentreStaffDataView Then
                        Exit For
                    End If
                Next
                'Next do any required reconciliations
                If SaveWorkCentreStaffDataView Then
                    ' Reconciliation runs inside the same transaction and only after every row is
                    ' saved, so a reconciliation failure rolls back the staff changes too.
                    SaveWorkCentreStaffDataView = clsTimeCard.ReconcileShiftBatchTimeCards(dtShiftActualStartDate, lWorkCentreID, typShift, True, typConnection, False)
                End If
            End If

            'commit changes
            If SaveWorkCentreStaffDataView Then
                SaveWorkCentreStaffDataView = typConnection.dbcConnector.CommitTransaction
            End If
            ' This also runs when the commit itself fails.
            If Not SaveWorkCentreStaffDataView Then
                'all changes combined fail - abort to purge original changes
                typConnection.dbcConnector.RollbackTransaction()
            End If
            bInTransaction = False

            'must check for a database exception - was there a database violation ??
            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                ' The error is reported and then cleared after commit or rollback, so a later call
                ' on the same connector does not see it again.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            'ensure there are no orphaned (sic) FML_BatchCardStaff rows (ones without foreign key relationship to FML_BatchCardStaffEmployee rows
            Dim sSQL As String = ""
            ' This runs after the transaction has ended and covers the whole table, not just this
            ' work centre and shift. It also removes headers left without staff by
            ' DeleteStaffFromGrid. It is skipped only when validation, BeginTransaction or an
            ' exception left the Try early.
            sSQL = "DELETE FML_BatchCardStaff "
            sSQL += " FROM FML_BatchCardStaff "
            sSQL += " LEFT JOIN FML_BatchCardStaffEmployee EMP ON FML_BatchCardStaff.ID = EMP.BatchCardStaffID "
            sSQL += " WHERE EMP.ID IS NULL "
            SaveWorkCentreStaffDataView = typConnection.dbcConnector.ExecSQL(sSQL) And SaveWorkCentreStaffDataView
        Catch ex As Exception
            If bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' This sits outside the Try, so the filter is cleared even after a validation failure or a
        ' caught exception.
        dtvView.RowFilter = ""

    End Function

    Public Shared Function SaveEmployeeStaffDataView(dtvView As DataView, dtShiftReportingDate As Date, lEmployeeID As Long, typShift As cls_Shift, typConnection As clsConnectionVars, Optional ByRef sDateProblemField As String = "", Optional ByRef iProblemRow As Integer = 0) As Boolean
        '---------------------------------------------------------------------------
        ' Does  : Save batch card staff data in dataview
        '
        ' Pass  : DataView grid_Staff.dataView, shift reporting date, employeeID,
        '         shift object
        '
        ' Return: Boolean indicating success or failure
        '---------------------------------------------------------------------------
        Dim bInTransaction As Boolean = False
        Try
            Dim typFML_BatchCardStaffEmployee As New cls_FML_BatchCardStaffEmployee
            Dim typFML_BatchCardStaff As New cls_FML_BatchCardStaff
            Dim bDateProblemFound = False
            Dim dtShiftActualStartDate As Date
            Dim sFilter As String = ""

            sDateProblemField = ""
            ' With ReportingDateAdjust 0 the start date equals the reporting date.
            dtShiftActualStartDate = dtShiftReportingDate.AddDays((typShift.ReportingDateAdjust * -1)).Date  'map to actual start date for work purposes

            '20200403 set shift start and end datetimes using shift reporting date
            clsShift.SetShiftActualStartFinishTimes(typShift, dtShiftActualStartDate, typConnection)

            'get data from dv to understand required action
            sFilter = " EmployeeID = " & lEmployeeID.ToString & " AND ShiftID = " & typShift.ID.ToString
            ' Rows for one employee may span several work centres, so the save loop below builds a
            ' header for each row instead of reusing one.
            dtvView.RowFilter = sFilter

            'Check the data for errors first and exit if errors found
            For lCounter As Integer = 0 To dtvView.Count - 1
                If Val(dtvView.Item(lCounter).Item("EmployeeID").ToString) > 0 Then 'not including blank dataview rows
                    'BatchCard entry to be saved only if it is Active OR in Edit
                    If typFML_BatchCardStaff.ID = 0 Then
                        typFML_BatchCardStaff = clsFML_BatchCardStaff.Populate_FML_BatchCardStaff(dtvView, typConnection, lCounter)
                        typFML_BatchCardStaff.ShiftStartDate = typShift.StartTime
                        typFML_BatchCardStaff.ID = CLng(Val(dtvView.Item(lCounter).Item("BatchCardStaffID").ToString))
                    End If

                    typFML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.Populate_FML_BatchCardStaffEmployee(dtvView, typConnection, lCounter)

                    If typFML_BatchCardStaffEmployee.StartDateTime > typFML_BatchCardStaffEmployee.EndDateTime Then
                        bDateProblemFound = True
                        sDateProblemField = "EndDateTime"
                    ElseIf typFML_BatchCardStaffEmployee.StartDateTime.Date < typShift.StartTime.Date Then
                        bDateProblemFound = True
                        sDateProblemField = "StartDateTime"
                    ElseIf typFML_BatchCardStaffEmployee.EndDateTime.Date > typShift.EndTime.Date Then
                        bDateProblemFound = True
                        sDateProblemField = "EndDateTime"
                    End If
                End If

                If bDateProblemFound = True Then
                    iProblemRow = lCounter
                    Exit Try
                End If

            Next

            'begin a transaction - make it an all or nothing situation
            SaveEmployeeStaffDataView = typConnection.dbcConnector.BeginTransaction
            If Not SaveEmployeeStaffDataView Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            bInTransaction = True
            'if we get to here then all records are OK and changes have been made
            Dim lstWorkCentresNeedingReconciliation As New List(Of StaffCardDetails)

            If SaveEmployeeStaffDataView Then
                'start with the batch cards since the FK for the cards is on the batch card ID
                For lCounter As Integer = 0 To dtvView.Count - 1
                    'need to make sure that batch card data and batch card employee data are saved at the same time
                    'NOTE: BATCH CARDS AND THEIR STAFF HAVE PREVIOUSLY BEEN SAVED WHEN THE BATCH CARD IS CREATED IN BATCHCARDS ENTRY SCREEN
                    If Val(dtvView.Item(lCounter).Item("EmployeeID").ToString) > 0 Then 'skipping off the blank row at the end - the grid is a bit weird
                        typFML_BatchCardStaff = clsFML_BatchCardStaff.Populate_FML_BatchCardStaff(dtvView, typConnection, lCounter)
                        typFML_BatchCardStaff.ID = CLng(dtvView.Item(lCounter).Item("BatchCardStaffID"))
                        typFML_BatchCardStaff.ShiftStartDate = typShift.StartTime
                        typFML_BatchCardStaff.WorkCentreID = CLng(dtvView.Item(lCounter).Item("WorkCentreID"))
                        typFML_BatchCardStaff.ShiftID = typShift.ID


                        ' A positive Last_WorkCentreID means the row came from another work
                        ' centre, so that centre's time cards are reconciled as well.
                        Dim lLastWorkCentre As Long = CLng(Val(dtvView.Item(lCounter).Item("Last_WorkCentreID").ToString))

                        If lLastWorkCentre > 0 Then
                            Dim objDetail As New StaffCardDetails
                            objDetail.DateShiftStarts = dtShiftActualStartDate
                            objDetail.WorkCentreID = lLastWorkCentre
                            objDetail.Shift = typShift

                            ' All entries share the same date and shift, so the Contains check
                            ' leaves one entry per work centre.
                            If Not lstWorkCentresNeedingReconciliation.Contains(objDetail) Then
                                lstWorkCentresNeedingReconciliation.Add(objDetail)
                            End If
                        End If

                        Dim objDetail1 As New StaffCardDetails
                        objDetail1.DateShiftStarts = dtShiftActualStartDate
                        objDetail1.WorkCentreID = CLng(dtvView.Item(lCounter).Item("WorkCentreID"))
                        objDetail1.Shift = typShift

                        If Not lstWorkCentresNeedingReconciliation.Contains(objDetail1) Then
                            lstWorkCentresNeedingReconciliation.Add(objDetail1)
                        End If

                        typFML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.Populate_FML_BatchCardStaffEmployee(dtvView, typConnection, lCounter)

                        If typFML_BatchCardStaff.ID = 0 Then
                            SaveEmployeeStaffDataView = clsFML_BatchCardStaff.InsertFML_BatchCardStaff(typFML_BatchCardStaff, typConnection)
                            typFML_BatchCardStaffEmployee.BatchCardStaffID = typConnection.dbcConnector.Identity
                        Else
                            SaveEmployeeStaffDataView = clsFML_BatchCardStaff.UpdateFML_BatchCardStaff(typFML_BatchCardStaff, typConnection)
                            typFML_BatchCardStaffEmployee.BatchCardStaffID = typFML_BatchCardStaff.ID
                        End If

                        If Not SaveEmployeeStaffDataView Then
                            Exit For
                        End If


                        If typFML_BatchCardStaffEmployee.ID = 0 Then
                            'insert FMC_BatchCardStaffEmployee entry 
                            SaveEmployeeStaffDataView = clsFML_BatchCardStaffEmployee.InsertFML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
                        Else
                            'update FMC_BatchCardStaffEmployee entry 
                            SaveEmployeeStaffDataView = clsFML_BatchCardStaffEmployee.UpdateFML_BatchCardStaffEmployee(typFML_BatchCardStaffEmployee, typConnection)
                        End If

                        If Not SaveEmployeeStaffDataView Then
                            Exit For
                        End If
                    End If
                    If Not SaveEmployeeStaffDataView Then
                        Exit For
                    End If
                Next

                'Next do any required reconciliations (existing and changed Work centres)
                If SaveEmployeeStaffDataView Then
                    ' Each work centre is reconciled once inside the transaction. The first
                    ' failure stops the loop, and everything is rolled back.
                    For Each objNewDetail In lstWorkCentresNeedingReconciliation
                        SaveEmployeeStaffDataView = clsTimeCard.ReconcileShiftBatchTimeCards(objNewDetail.DateShiftStarts, objNewDetail.WorkCentreID, objNewDetail.Shift, True, typConnection, False)
                        If Not SaveEmployeeStaffDataView Then Exit For
                    Next
                End If
            End If


            'commit changes
            If SaveEmployeeStaffDataView Then
                SaveEmployeeStaffDataView = typConnection.dbcConnector.CommitTransaction
            End If
            If Not SaveEmployeeStaffDataView Then
                'all changes combined fail - abort to purge original changes
                typConnection.dbcConnector.RollbackTransaction()
            End If
            bInTransaction = False

            'must check for a database exception - was there a database violation ??
            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            'ensure there are no orphaned (sic) FML_BatchCardStaff rows (ones without foreign key relationship to FML_BatchCardStaffEmployee rows
            Dim sSQL As String = ""
            sSQL = "DELETE FML_BatchCardStaff "
            sSQL += " FROM FML_BatchCardStaff "
            sSQL += " LEFT JOIN FML_BatchCardStaffEmployee EMP ON FML_BatchCardStaff.ID = EMP.BatchCardStaffID "
            sSQL += " WHERE EMP.ID IS NULL "
            SaveEmployeeStaffDataView = typConnection.dbcConnector.ExecSQL(sSQL) And SaveEmployeeStaffDataView
        Catch ex As Exception
            If bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        dtvView.RowFilter = ""

    End Function

End Class
