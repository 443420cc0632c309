' Reads, writes and posts rows of the FMS_DebtorInitialLoad table for debtors. Small builders
' return SQL text, and the Insert, Update and Save functions run that text through the
' connection's connector. SaveDebtorInitialLoad uses one transaction to replace a debtor's
' unposted rows. UpdateLoading walks a table of load IDs, giving each row its own transaction. For
' each row it finds an open GL period with GetOpenPeriodID, checks the debtor's record lock, then
' posts a debtor transaction, monthly and yearly movements, the IsUpdated flag and the balance
' change. Errors go to the connection's Err_Handler and are not rethrown.
Imports System.Windows.Forms

Imports CentralHandlerLibrary
Imports AdvancedTextBox.ATB

Public Class clsDebtorInitialLoad

    ''' <summary>
    ''' Parameter IDs cached across calls. All four are loaded together the first time UpdateLoading
    ''' finds _lTxnTypeID at 0. GetOpenPeriodID's database fallback reads _lOpenStatusID, so it
    ''' depends on UpdateLoading having filled this cache first.
    ''' </summary>
    Private Shared _lTxnTypeID, _lDocTypeID, _lLockTypeID, _lOpenStatusID As Long

    ''' <summary>
    ''' Builds a load object from row lRow of the first table. A new object is created first and
    ''' handed back from Finally, so the caller never gets Nothing. An empty dataset, a connector
    ''' error or an exception all return that object with its fields left as a new instance holds
    ''' them.
    ''' </summary>
    Public Shared Function Populate_FMS_DebtorInitialLoad(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_DebtorInitialLoad
        Dim dtrDatarow As DataRow
        Dim ynResult As DBConnector.TrueFalseErrorType
        Dim typClasstobepopulated As cls_FMS_DebtorInitialLoad

        typClasstobepopulated = New cls_FMS_DebtorInitialLoad

        Try
            ' DatasetIsEmpty gives three states: Error, True for no rows and False for rows
            ' present. Fields are filled only on False.
            ynResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If ynResult <> DBConnector.TrueFalseErrorType.Error Then
                If ynResult = DBConnector.TrueFalseErrorType.False Then
                    ' An lRow outside the table's row range throws here, and the Catch reports it.
                    dtrDatarow = dtsDataset.Tables(0).Rows(lRow)
                    ' ID, DebtorID, Amount and IsUpdated are converted without a DBNull check, so
                    ' a null in any of them throws into the Catch. The object then keeps whatever
                    ' fields were already set.
                    typClasstobepopulated.ID = CLng(dtrDatarow.Item("ID"))
                    typClasstobepopulated.DebtorID = CLng(dtrDatarow.Item("DebtorID"))
                    typClasstobepopulated.Reference = dtrDatarow.Item("Reference").ToString
                    typClasstobepopulated.Description = dtrDatarow.Item("Description").ToString
                    ' Null dates are skipped rather than converted, so TranDate and DueDate keep
                    ' the new object's default values.
                    If IsDBNull(dtrDatarow.Item("TranDate")) = False Then typClasstobepopulated.TranDate = CDate(dtrDatarow.Item("TranDate"))
                    If IsDBNull(dtrDatarow.Item("DueDate")) = False Then typClasstobepopulated.DueDate = CDate(dtrDatarow.Item("DueDate"))
                    typClasstobepopulated.Amount = CDbl(dtrDatarow.Item("Amount"))
                    typClasstobepopulated.IsUpdated = CInt(dtrDatarow.Item("IsUpdated"))
                    dtrDatarow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
        Finally
            ' Assigning the result in Finally means the partly or fully filled object is returned
            ' even after an exception.
            Populate_FMS_DebtorInitialLoad = typClasstobepopulated
        End Try
    End Function
    ''' <summary>
    ''' Runs the UPDATE through ExecSQL, outside any transaction. Returns True only when ExecSQL
    ''' reports success; a failure or an exception is reported and returns False.
    ''' </summary>
    Public Shared Function UpdateFMS_DebtorInitialLoad(ByVal typFMS_DebtorInitialLoad As cls_FMS_DebtorInitialLoad, ByVal typConnection As clsConnectionVars) As Boolean
        Dim ynSuccess As Boolean

        ynSuccess = False

        Try
            Dim sSQLStatement As String = ""
            ' If the builder failed, the text it returns is the EXEC LogCriticalError call, and
            ' that is what ExecSQL then runs.
            sSQLStatement = GetSQL_Update_FMS_DebtorInitialLoad(typFMS_DebtorInitialLoad, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQLStatement) Then
                ynSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
            ynSuccess = False
        End Try

        UpdateFMS_DebtorInitialLoad = ynSuccess
    End Function
    ''' <summary>
    ''' Same pattern as UpdateFMS_DebtorInitialLoad, but for a new row. The ID column is not part of
    ''' the INSERT.
    ''' </summary>
    Public Shared Function InsertFMS_DebtorInitialLoad(ByVal typFMS_DebtorInitialLoad As cls_FMS_DebtorInitialLoad, ByVal typConnection As clsConnectionVars) As Boolean
        Dim ynSuccess As Boolean

        ynSuccess = False

        Try
            Dim sSQLStatement As String = ""
            sSQLStatement = GetSQL_Insert_FMS_DebtorInitialLoad(typFMS_DebtorInitialLoad, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQLStatement) Then
                ynSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
            ynSuccess = False
        End Try

        InsertFMS_DebtorInitialLoad = ynSuccess
    End Function

    ''' <summary>
    ''' Builds the INSERT for one load row. Text goes through Str2SQL and dates through Date2SQL,
    ''' while DebtorID, Amount and IsUpdated are appended as VB formats them. SaveDebtorInitialLoad
    ''' also uses this builder inside its transaction.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_DebtorInitialLoad(ByVal typFMS_DebtorInitialLoad As cls_FMS_DebtorInitialLoad, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLStatement As String = ""
        Try
            Dim typMyClass As cls_FMS_DebtorInitialLoad
            typMyClass = typFMS_DebtorInitialLoad
            sSQLStatement = " INSERT INTO [FMS_DebtorInitialLoad] "
            sSQLStatement = sSQLStatement & " ( "
            sSQLStatement = sSQLStatement & "  [DebtorID] "
            sSQLStatement = sSQLStatement & ", [Reference] "
            sSQLStatement = sSQLStatement & ", [Description] "
            sSQLStatement = sSQLStatement & ", [TranDate] "
            sSQLStatement = sSQLStatement & ", [DueDate] "
            sSQLStatement = sSQLStatement & ", [Amount] "
            sSQLStatement = sSQLStatement & ", [IsUpdated] "
            sSQLStatement = sSQLStatement & " ) "
            sSQLStatement = sSQLStatement & " VALUES "
            sSQLStatement = sSQLStatement & " ( "
            ' The column list above and this VALUES list must stay in the same order; adding a
            ' column means adding it to both.
            sSQLStatement = sSQLStatement & "  " & typMyClass.DebtorID
            sSQLStatement = sSQLStatement & ", " & typConnection.dbcConnector.Str2SQL(typMyClass.Reference)
            sSQLStatement = sSQLStatement & ", " & typConnection.dbcConnector.Str2SQL(typMyClass.Description)
            sSQLStatement = sSQLStatement & ", " & typConnection.dbcConnector.Date2SQL(typMyClass.TranDate)
            sSQLStatement = sSQLStatement & ", " & typConnection.dbcConnector.Date2SQL(typMyClass.DueDate)
            sSQLStatement = sSQLStatement & ", " & typMyClass.Amount
            sSQLStatement = sSQLStatement & ", " & typMyClass.IsUpdated
            sSQLStatement = sSQLStatement & " ) "
            typMyClass = Nothing
        Catch excError As Exception
            ' On failure the caller gets a statement that logs the failing method name instead of
            ' a half-built INSERT. Both ExecSQL and ExecTransaction callers will execute it as is.
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            GetSQL_Insert_FMS_DebtorInitialLoad = sSQLStatement
        End Try
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites all seven data columns of the row whose ID matches. A row is
    ''' never found by DebtorID here, so ID must be set on the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_DebtorInitialLoad(ByVal typFMS_DebtorInitialLoad As cls_FMS_DebtorInitialLoad, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLStatement As String = ""
        Try
            Dim typMyClass As cls_FMS_DebtorInitialLoad
            typMyClass = typFMS_DebtorInitialLoad
            sSQLStatement = " UPDATE [FMS_DebtorInitialLoad] "
            sSQLStatement = sSQLStatement & " SET "
            sSQLStatement = sSQLStatement & " [DebtorID] = " & typMyClass.DebtorID & ", "
            sSQLStatement = sSQLStatement & " [Reference] = " & typConnection.dbcConnector.Str2SQL(typMyClass.Reference) & ", "
            sSQLStatement = sSQLStatement & " [Description] = " & typConnection.dbcConnector.Str2SQL(typMyClass.Description) & ", "
            sSQLStatement = sSQLStatement & " [TranDate] = " & typConnection.dbcConnector.Date2SQL(typMyClass.TranDate) & ", "
            sSQLStatement = sSQLStatement & " [DueDate] = " & typConnection.dbcConnector.Date2SQL(typMyClass.DueDate) & ", "
            sSQLStatement = sSQLStatement & " [Amount] = " & typMyClass.Amount & ", "
            sSQLStatement = sSQLStatement & " [IsUpdated] = " & typMyClass.IsUpdated & " "
            sSQLStatement = sSQLStatement & " WHERE "
            sSQLStatement = sSQLStatement & " [ID] "
            sSQLStatement = sSQLStatement & " = "
            sSQLStatement = sSQLStatement & typMyClass.ID
            typMyClass = Nothing
        Catch excError As Exception
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            GetSQL_Update_FMS_DebtorInitialLoad = sSQLStatement
        End Try
    End Function

    ''' <summary>
    ''' Deletes a debtor's rows whose IsUpdated equals No, leaving posted rows in place. For
    ''' example, a debtor with three rows of which one is posted keeps only the posted row.
    ''' SaveDebtorInitialLoad runs this before re-inserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_DebtorInitialLoad(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLStatement As String = ""
        Try
            sSQLStatement = " DELETE [FMS_DebtorInitialLoad] "
            sSQLStatement = sSQLStatement & " WHERE "
            sSQLStatement = sSQLStatement & " [DebtorID] = " & lDebtorID
            sSQLStatement = sSQLStatement & " AND "
            ' Concatenating the enum appends its numeric value, so the comparison is against the
            ' stored number.
            sSQLStatement = sSQLStatement & " [IsUpdated] = " & DBConnector.YesNoType.No
        Catch excError As Exception
            sSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
        Finally
            GetSQL_Delete_FMS_DebtorInitialLoad = sSQLStatement
        End Try
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause. It must start with a space and its
    ''' own keyword, such as " WHERE [ID] = 5"; an empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_DebtorInitialLoad(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLSelect As String = ""
        Try
            sSQLSelect = " SELECT "
            sSQLSelect = sSQLSelect & "  [ID] "
            sSQLSelect = sSQLSelect & ", [DebtorID] "
            sSQLSelect = sSQLSelect & ", [Reference] "
            sSQLSelect = sSQLSelect & ", [Description] "
            sSQLSelect = sSQLSelect & ", [TranDate] "
            sSQLSelect = sSQLSelect & ", [DueDate] "
            sSQLSelect = sSQLSelect & ", [Amount] "
            sSQLSelect = sSQLSelect & ", [IsUpdated] "
            sSQLSelect = sSQLSelect & " FROM [FMS_DebtorInitialLoad] "
            sSQLSelect = sSQLSelect & sCondition
        Catch excError As Exception
            sSQLSelect = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
        Finally
            GetSQL_FMS_DebtorInitialLoad = sSQLSelect
        End Try
    End Function

    ''' <summary>
    ''' Sets IsUpdated and the posting period on one load row. UpdateLoading appends the debtor
    ''' balance statement directly after this text and sends both as one batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateFlag(ByVal lLoadingID As Long, ByVal ynNewValue As DBConnector.YesNoType, ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLSelect As String = ""
        Try
            sSQLSelect = " UPDATE FMS_DebtorInitialLoad "
            sSQLSelect = sSQLSelect & " SET IsUpdated = " & ynNewValue
            sSQLSelect = sSQLSelect & ", GLPeriodID = " & lGLPeriodID
            sSQLSelect = sSQLSelect & " WHERE ID = " & lLoadingID

        Catch excError As Exception
            sSQLSelect = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
        Finally
            GetSQL_UpdateFlag = sSQLSelect
        End Try
    End Function

    ''' <summary>
    ''' Looks up by ID by passing " WHERE [ID] = n" to the string overload. A missing ID comes back
    ''' as a new, unfilled object rather than Nothing.
    ''' </summary>
    Public Shared Function GetFMS_DebtorInitialLoad(ByVal lFMS_DebtorInitialLoadID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorInitialLoad

        Dim typClassReturned As New cls_FMS_DebtorInitialLoad

        Try
            typClassReturned = GetFMS_DebtorInitialLoad(" WHERE [ID] = " & lFMS_DebtorInitialLoadID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
        Finally
            GetFMS_DebtorInitialLoad = typClassReturned
        End Try
    End Function
    ''' <summary>
    ''' Selects with the given clause and fills from row 0 only, so when several rows match, all but
    ''' the first are ignored. When nothing matches, the new object comes back unfilled.
    ''' </summary>
    Public Shared Function GetFMS_DebtorInitialLoad(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorInitialLoad
        Dim sSQLSelect As String = ""
        Dim dtsDatabase As DataSet
        Dim typReturnedClass As New cls_FMS_DebtorInitialLoad

        Try
            sSQLSelect = GetSQL_FMS_DebtorInitialLoad(typConnection, sSearchClause)
            dtsDatabase = typConnection.dbcConnector.GetDataSet(sSQLSelect)

            typReturnedClass = Populate_FMS_DebtorInitialLoad(dtsDatabase, typConnection, 0)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical) 'An error has occurred with the Database - Contact your System Administrator
        Finally
            GetFMS_DebtorInitialLoad = typReturnedClass
        End Try
    End Function

    ''' <summary>
    ''' Replaces a debtor's unposted load rows in one transaction. It deletes them, inserts each
    ''' supplied row, then commits. On a failed step or commit it reports the connector's error and
    ''' rolls back. Returns whether the whole sequence succeeded.
    ''' </summary>
    Public Shared Function SaveDebtorInitialLoad(ByVal lDebtorID As Long, ByVal typInitialLoads() As cls_FMS_DebtorInitialLoad, ByVal typConnection As clsConnectionVars) As Boolean
        Dim ynSuccess As Boolean
        Try
            Dim sSQL As String = ""
            Dim iLoop As Integer
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Delete_FMS_DebtorInitialLoad(lDebtorID, typConnection)
            ' ynSuccess starts from the delete's result. Each insert below runs only while it is
            ' still True, so the first failure stops further execution but the loop still
            ' finishes.
            ynSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A Nothing array is treated as empty, so the call then only removes the debtor's
            ' unposted rows.
            If typInitialLoads Is Nothing Then typInitialLoads = New cls_FMS_DebtorInitialLoad() {}
            For iLoop = 0 To typInitialLoads.Length - 1
                sSQL = GetSQL_Insert_FMS_DebtorInitialLoad(typInitialLoads(iLoop), typConnection)
                If ynSuccess Then ynSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            Next iLoop
            If ynSuccess = True Then
                ' The commit's own result decides success, so a failed commit also falls into the
                ' rollback below.
                ynSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            If ynSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch excError As Exception
            ' An exception is reported, and the function returns whatever ynSuccess held when it
            ' was thrown.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return ynSuccess
    End Function

'================================================================================================================================================================================================================================================
'================================================================================================================================================================================================================================================





    '********************************************************************************
    '   UpdateLoading
    '********************************************************************************
    ' Description:
    '   Update the Initial Loadings
    ' Parameters:
    '   dtlTable          datatable which contains the records to update
    '   prgProgress       progress bar
    '   lblProgress       related label
    '   dtvPeriods        dataview on gl periods
    ' Return:
    '   Success
    '********************************************************************************
    Public Shared Function UpdateLoading(ByVal dtlTable As DataTable, _
                                         ByVal prgProgress As ProgressBar, _
                                         ByVal lblProgress As Label, _
                                         ByRef dtvPeriods As DataView, _
                                         ByVal typConnection As clsConnectionVars) As Boolean

        ' Return value. It is overwritten on every row, so the function returns the outcome of the
        ' last row handled. A row that is skipped (bad period, locked debtor or already posted)
        ' counts as True.
        Dim ynOKToPost As Boolean
        Try
            Dim lLoop As Integer
            Dim typFDIL As cls_FMS_DebtorInitialLoad
            Dim sSQL As String = ""
            ' Lock results cached per DebtorID for this run, so each debtor's lock is checked
            ' once. True means locked or unreadable, and False means free.
            Dim hsbDebtorLocked As New Hashtable
            Dim sLockedBy As String = ""
            Dim sProcessSuccess As Boolean
            Dim dtePeriodStartDate As Date
            Dim lGLPeriodID As Long
            Dim lGLYearID As Long
            Dim bPeriodOK As Boolean

            Dim sDebtorNo As String = ""
            Dim sAccountName As String = ""

            Dim sFaultedTransactions As String = ""

            Dim clsDebtorDetails As New clsDebtor

            ' Loads the shared IDs on first use by matching each parameter group's numeric field.
            ' Later calls reuse them until the application restarts.
            If _lTxnTypeID = 0 Then
                _lTxnTypeID = typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(7), ManageParameters.SearchParam_SortByTypes.ID)
                _lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(13), ManageParameters.SearchParam_SortByTypes.ID)
                _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(71), ManageParameters.SearchParam_SortByTypes.ID)
                _lOpenStatusID = typConnection.prmParameters.GetParamID("GL_PERIOD_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.ID)
            End If

            'get period id's
            If dtvPeriods Is Nothing Then
                ' When the caller passes no view, loads the GL periods whose debtor invoicing
                ' status is open. dtvPeriods is ByRef, so the loaded view returns to the caller
                ' for reuse on later calls.
                sSQL = "SELECT ID,YearID,PeriodStartDate,PeriodEndDate "
                sSQL &= "  FROM FMS_GL_Calendar WHERE DebtorsInvoicingStatusID = " & _lOpenStatusID
                dtvPeriods = typConnection.dbcConnector.GetDataView(sSQL)

                ' A view with no Table means the query failed rather than returned nothing.
                If dtvPeriods.Table Is Nothing Then
                    'Request execution failed
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)
                    Return False
                End If
                ' With no open periods nothing can be posted, so the user is warned and the run
                ' stops before any transaction begins.
                If dtvPeriods.Count = 0 Then
                    typConnection.chlHandler.MLMsg_Handler("frmDebtorInitialLoadUpdate_4", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Value = 0
            prgProgress.Visible = True
            lblProgress.Text = "0 / " & dtlTable.Rows.Count

            ' Each row gets its own transaction, so a failure rolls back only that row's postings.
            ' Rows committed earlier stay posted.
            For lLoop = 0 To dtlTable.Rows.Count - 1

                'begin a transaction
                typConnection.dbcConnector.BeginTransaction()
                sProcessSuccess = True

                ' Reloads the row from the database by its ID, so posting uses current values and
                ' the current IsUpdated flag rather than the grid's copy.
                typFDIL = GetFMS_DebtorInitialLoad(Long.Parse(dtlTable.Rows(lLoop).Item("ID").ToString), typConnection)

                'determine GL Period
                If dtePeriodStartDate <> typFDIL.TranDate Then
                    ' The period is looked up only when TranDate differs from the previous row's.
                    ' Consecutive rows with the same date reuse lGLPeriodID, lGLYearID and
                    ' bPeriodOK. dtePeriodStartDate starts at the Date default, so the first row
                    ' looks up unless its TranDate equals that default.
                    dtePeriodStartDate = typFDIL.TranDate
                    sProcessSuccess = GetOpenPeriodID(dtvPeriods, _
                                                 dtePeriodStartDate, _
                                                 lGLPeriodID, _
                                                 lGLYearID, _
                                                 typConnection)
                    bPeriodOK = sProcessSuccess
                    If sProcessSuccess = False Then
                        ' A failed lookup adds a tab-indented message line with the
                        ' short-formatted date to the summary shown after the loop.
                        sFaultedTransactions &= vbTab & typConnection.chlHandler.GetMLMessage("frmDebtorInitialLoadUpdate_3")
                        sFaultedTransactions &= " " & typConnection.mlpProcessor.FormatDate(dtePeriodStartDate, "DATE_Short") & vbCrLf
                    End If
                Else
                    sProcessSuccess = bPeriodOK
                End If

                'check record lock
                If sProcessSuccess = True Then
                    ' Nothing means this debtor has not been checked in this run.
                    If hsbDebtorLocked(typFDIL.DebtorID) Is Nothing Then
                        Dim rlkLock As cls_RecordLock = clsRecordLock.Populate(_lLockTypeID, typFDIL.DebtorID, typConnection)
                        ' Any result other than False, whether locked or error, blocks the debtor.
                        ' The debtor number, account name and lock holder are added to the summary
                        ' once.
                        If clsRecordLock.CheckLock(rlkLock, False, typConnection, sLockedBy) <> DBConnector.TrueFalseErrorType.False Then
                            hsbDebtorLocked(typFDIL.DebtorID) = True
                            clsDebtorDetails.GetDetails(typFDIL.DebtorID, sDebtorNo, sAccountName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                            sFaultedTransactions &= vbTab & "[" & sDebtorNo & "] " & sAccountName & " locked by " & sLockedBy & vbCrLf
                        Else
                            hsbDebtorLocked(typFDIL.DebtorID) = False
                        End If
                    End If
                    sProcessSuccess = Not CBool(hsbDebtorLocked(typFDIL.DebtorID))
                End If

                If sProcessSuccess = True Then
                    ' Rows already flagged as updated are skipped so they are not posted twice.
                    sProcessSuccess = (typFDIL.IsUpdated = DBConnector.YesNoType.No)
                End If

                If sProcessSuccess = False Then
                    ' A skipped row sets ynOKToPost to True so the commit below closes its empty
                    ' transaction instead of taking the rollback path.
                    ynOKToPost = True
                End If

                ' Posting order is debtor transaction, then monthly movement, then yearly
                ' movement, then the flag and balance batch. Each step runs only if the previous
                ' one succeeded, and all run inside this row's transaction.
                If sProcessSuccess = True Then
                    'insert debtor transaction
                    ynOKToPost = InsertDebtorTransaction(typFDIL, _lTxnTypeID, _lDocTypeID, lGLPeriodID, typConnection)

                    'insert monthly movement
                    If ynOKToPost Then
                        ynOKToPost = InsertMonthlyMovement(typFDIL, lGLPeriodID, typConnection)
                    End If

                    'insert yearly movement
                    If ynOKToPost Then
                        ynOKToPost = InsertYearlyMovement(typFDIL, lGLYearID, typConnection)
                    End If

                    If ynOKToPost Then
                        'update is updated
                        sSQL = GetSQL_UpdateFlag(typFDIL.ID, DBConnector.YesNoType.Yes, lGLPeriodID, typConnection)
                        'update debtor current balance
                        sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typFDIL.DebtorID, typFDIL.Amount, typConnection)

                        ' If the flag and balance batch fails, the row is rolled back and the loop
                        ' stops. Remaining rows stay unprocessed, and the summary below is still
                        ' shown.
                        ynOKToPost = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If ynOKToPost = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            typConnection.chlHandler.Err_Handler( _
                                      System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                            Exit For
                        End If
                    End If

                End If

                ' Commit runs for posted rows and for skipped rows; a failed commit turns
                ' ynOKToPost False and leads to the rollback below.
                If ynOKToPost = True Then ynOKToPost = typConnection.dbcConnector.CommitTransaction()

                'Create the Audit_Log record
                If ynOKToPost = True AndAlso sProcessSuccess = True Then
                    ' The audit entry is written only for rows actually posted and committed. It
                    ' records the load ID and the debtor number with the row's reference.
                    Dim clsDeb As New cls_Debtor

                    clsDeb = clsDebtor.GetDebtor(typFDIL.DebtorID, typConnection)
                    clsAuditLog.AuditLog(EnumAuditLog_SourceName.Initial_Loading_Debtors_Update, _
                                         EnumAuditLog_Action.Edit, _
                                         CStr(typFDIL.ID), _
                                         "Debtor No : " & clsDeb.DebtorNo & "( " & typFDIL.Reference & " )", _
                                         typConnection)
                End If

                ' Any failure rolls back the row. The handler is called only when the connector
                ' holds an exception, so step failures that set none are not reported here.
                If ynOKToPost = False Then
                    typConnection.dbcConnector.RollbackTransaction

                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                             typConnection.dbcConnector.GetErrorException(), _
                                                             MsgBoxStyle.Critical)
                    End If
                End If
                prgProgress.Increment(1)
                lblProgress.Text = CStr(lLoop + 1) & " / " & dtlTable.Rows.Count
                ' DoEvents lets the form repaint the progress bar and label during the loop.
                Application.DoEvents()
            Next lLoop

            prgProgress.Value = prgProgress.Maximum

            If sFaultedTransactions <> "" Then
                ' Each summary line ends in vbCrLf, so two characters are trimmed to drop the last
                ' line break before the message is shown.
                sFaultedTransactions = sFaultedTransactions.Substring(0, sFaultedTransactions.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("frmDebtorInitialLoadUpdate_1", MsgBoxStyle.Exclamation, sFaultedTransactions)
            End If

        Catch excError As Exception
            ' An unexpected exception rolls back the transaction open for the current row. The
            ' function then returns ynOKToPost as it stood.
            typConnection.dbcConnector.RollbackTransaction
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        UpdateLoading = ynOKToPost
    End Function


    '********************************************************************************
    '   GetOpenPeriodID
    '********************************************************************************
    ' Description:
    '   determines the start date, can be next date
    ' Parameters:
    '   dteDate>          date to test
    '   dtvPeriods        filtered dataview on gl periods
    ' Return:
    '   Success if match found
    '********************************************************************************
    Private Shared Function GetOpenPeriodID(ByVal dtvPeriods As DataView, _
                                            ByVal dteDate As Date, _
                                            ByRef lGLPeriodID As Long, _
                                            ByRef lGLYearID As Long, _
                                            ByVal typConnection As clsConnectionVars) As Boolean

        ' Finds the period containing dteDate or, failing that, the earliest open period after it.
        ' For example, a date inside period 3 with periods 2, 3 and 4 in the view picks 3; if
        ' period 3 is absent, it picks 4. Sets lGLPeriodID and lGLYearID ByRef and returns True
        ' only when a period is found.
        Try
            Dim sFilter As String = ""
            Dim dtsResult As DataSet
            Dim sWHERE As String = ""
            Dim sSQL As String = ""

            sFilter = " ( ("
            sFilter &= " [PeriodStartDate] <= " & typConnection.dbcConnector.Date2RowFilter(dteDate) & vbCrLf
            sFilter &= " AND " & vbCrLf
            sFilter &= " [PeriodEndDate] >= " & typConnection.dbcConnector.Date2RowFilter(dteDate) & vbCrLf
            sFilter &= "  ) OR ( " & vbCrLf
            sFilter &= " [PeriodStartDate] > " & typConnection.dbcConnector.Date2RowFilter(dteDate) & vbCrLf
            sFilter &= " ) ) " & vbCrLf
            ' The filter and sort are set on the caller's view object, so they stay in place after
            ' return; each call sets them again before reading.
            dtvPeriods.RowFilter = sFilter
            ' The ascending sort places the containing period ahead of any later one, so row 0 is
            ' the best match.
            dtvPeriods.Sort = "PeriodStartDate ASC"
            ' When the view has no match, the same criteria, limited to open periods, are queried
            ' from the database. The result is merged into the DataSet that holds the view's
            ' table, so the view must belong to a DataSet.
            If dtvPeriods.Count = 0 Then
                sWHERE = "WHERE DebtorsInvoicingStatusID = " & _lOpenStatusID
                sWHERE &= " AND ( ("
                sWHERE &= " [PeriodStartDate] <= " & typConnection.dbcConnector.Date2SQL(dteDate) & vbCrLf
                sWHERE &= " AND " & vbCrLf
                sWHERE &= " [PeriodEndDate] >= " & typConnection.dbcConnector.Date2SQL(dteDate) & vbCrLf
                sWHERE &= "  ) OR ( " & vbCrLf
                sWHERE &= " [PeriodStartDate] > " & typConnection.dbcConnector.Date2SQL(dteDate) & vbCrLf
                sWHERE &= " ) ) " & vbCrLf


                sSQL = "SELECT ID,YearID,PeriodStartDate,PeriodEndDate "
                sSQL &= "  FROM FMS_GL_Calendar  " & sWHERE
                dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)

                dtvPeriods.Table.DataSet.Merge(dtsResult)
            End If
            ' Reapplying the filter makes the view re-evaluate after the merge.
            dtvPeriods.RowFilter = sFilter

            If dtvPeriods.Count = 0 Then
                Return False
            Else
                lGLPeriodID = CLng(dtvPeriods(0).Item("ID"))
                lGLYearID = CLng(dtvPeriods(0).Item("YearID"))
                Return True
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    '********************************************************************************
    '   InsertDebtorTransaction
    '********************************************************************************
    ' Description:
    '   Insert the corresponding Debtor Transaction
    ' Parameters:
    '   typLoading        initial loading class
    '   lTxnTypeID        txn type id
    '   lDocTypeID        doc type id
    ' Return:
    '   Success
    '********************************************************************************
    Private Shared Function InsertDebtorTransaction(ByVal typLoading As cls_FMS_DebtorInitialLoad, _
                                                    ByVal lTxnTypeID As Long, _
                                                    ByVal lDocTypeID As Long, _
                                                    ByVal lGLPeriodID As Long, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        ' Builds a debtor transaction for the full loaded amount, with opening balance 0 and
        ' closing balance equal to the amount. Both dates come from TranDate, and
        ' DocumentReferenceID links back to the load row's ID. It runs inside the caller's open
        ' transaction. After an exception the Boolean default False is returned.
        Try
            Dim typTxn As New cls_DebtorTransaction
            Dim sSQL As String = ""

            typTxn.AutoAllocation = DBConnector.YesNoType.Yes
            typTxn.DebtorID = typLoading.DebtorID
            typTxn.DocumentReferenceID = typLoading.ID
            typTxn.DocumentTypeID = lDocTypeID
            typTxn.DueDate = typLoading.DueDate
            typTxn.GLPeriodID = lGLPeriodID
            typTxn.GLPeriodID_FullyPaid_Allocated = 0
            typTxn.OriginalDate = typLoading.TranDate
            typTxn.OriginalAmount = typLoading.Amount
            typTxn.OpeningBalanceAmount = 0
            typTxn.ClosingBalanceAmount = typLoading.Amount
            typTxn.RecordDate = typLoading.TranDate
            typTxn.TransactionAmount = typLoading.Amount
            typTxn.TransactionTypeID = lTxnTypeID

            sSQL = clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typTxn, typConnection)
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    '********************************************************************************
    '   InsertMonthlyMovement
    '********************************************************************************
    ' Description:
    '   Updates the Monthly Movement
    ' Parameters:
    '   typLoading        initial loading class
    '   lGLPeriodID       gl period id
    ' Return:
    '   Success
    '********************************************************************************
    Private Shared Function InsertMonthlyMovement(ByVal typLoading As cls_FMS_DebtorInitialLoad, _
                                                  ByVal lGLPeriodID As Long, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        ' Saves a monthly movement for the debtor and period, with MTDInvoices set to the loaded
        ' amount. It runs inside the caller's transaction, and an exception returns the Boolean
        ' default False.
        Try
            Dim sSQL As String = ""
            Dim clsMonthly As New cls_DebtorMonthlyMovement

            clsMonthly.DebtorID = typLoading.DebtorID
            clsMonthly.GLPeriodID = lGLPeriodID
            clsMonthly.MTDInvoices = typLoading.Amount
            sSQL = clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(clsMonthly, typConnection)

            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    '********************************************************************************
    '   InsertYearlyMovement
    '********************************************************************************
    ' Description:
    '   Updates the yearly movement
    ' Parameters:
    '   typLoading        initial loading class
    '   lGLYearID         gl year id
    ' Return:
    '   Success
    '********************************************************************************
    Private Shared Function InsertYearlyMovement(ByVal typLoading As cls_FMS_DebtorInitialLoad, _
                                                 ByVal lGLYearID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        ' Saves a yearly movement for the debtor and GL year, with CurrentBalance and YTDInvoices
        ' both set to the loaded amount. It runs inside the caller's transaction.
        Try
            Dim sSQL As String = ""
            Dim clsYearly As New cls_YearlyMovement

            clsYearly.DebtorID = typLoading.DebtorID
            clsYearly.GLYearID = lGLYearID
            clsYearly.CurrentBalance = typLoading.Amount
            clsYearly.YTDInvoices = typLoading.Amount

            sSQL = clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(clsYearly, True, typConnection)

            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            ' Returning False sends UpdateLoading to its rollback path for this row.
            Return False
        End Try
    End Function

End Class
