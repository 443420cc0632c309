''' <summary>
''' Loads, stores and posts a creditor's opening-balance rows held in FMS_CreditorInitialLoad. The
''' GetSQL_ functions only build SQL text; the Insert, Update, Get and Save functions run that text
''' through typConnection.dbcConnector and map the results back with
''' Populate_FMS_CreditorInitialLoad. SaveCreditorInitialLoad replaces a creditor's unposted rows
''' inside one transaction. UpdateLoading posts chosen rows with one transaction per row: it finds
''' an open GL period for the row's date, skips locked creditors and rows already posted, writes the
''' creditor transaction and the monthly and yearly movements, then flags the row and adjusts the
''' creditor balance. Four shared parameter IDs are filled by the first UpdateLoading call and
''' reused afterwards, and GetOpenPeriodID reads _lOpenStatusID, so it relies on UpdateLoading
''' having loaded it.
''' </summary>
Public Class clsCreditorInitialLoad

    ''' <summary>
    ''' Shared parameter IDs, filled together at the start of UpdateLoading while _lTxnTypeID is
    ''' still 0 and kept for every later call; if the lookup returns 0, all four are looked up again
    ''' on the next call.
    ''' </summary>
    Private Shared _lTxnTypeID As Long
    Private Shared _lDocTypeID  As Long
    Private Shared _lLockTypeID As Long
    Private Shared _lOpenStatusID As Long

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Maps one row of the first table (lRow, default the first row) onto a new object. An empty
    ''' dataset returns the object untouched, as New left it. A connector error reports through the
    ''' handler and also returns that untouched object, so callers cannot tell "not found" from
    ''' "failed" by the result alone.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorInitialLoad(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars _
          , Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInitialLoad

        Dim typData As New cls_FMS_CreditorInitialLoad
        Dim drwRow As DataRow

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    ' No action here
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid index in Tables(0); an out-of-range value throws and is
                    ' reported by the Catch below, still returning the partly filled object.
                    drwRow = dtsDataset.Tables(0).Rows(lRow)
                    typData.ID = drwRow.Item("ID")
                    typData.CreditorID = drwRow.Item("CreditorID")
                    typData.Reference = drwRow.Item("Reference").ToString
                    typData.Description = drwRow.Item("Description").ToString
                    ' Null dates are skipped, so TranDate and DueDate keep their default values;
                    ' the other columns are assigned directly and must not be null, or the Catch
                    ' reports the cast failure.
                    If Not IsDBNull(drwRow.Item("TranDate")) Then typData.TranDate = drwRow.Item("TranDate")
                    If Not IsDBNull(drwRow.Item("DueDate")) Then typData.DueDate = drwRow.Item("DueDate")
                    typData.Amount = drwRow.Item("Amount")
                    typData.IsUpdated = drwRow.Item("IsUpdated")
                    drwRow = Nothing
                Case Else
                    typConnection.chlHandler.Err_Handler( _
                            System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typData

    End Function


    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_FMS_CreditorInitialLoad through ExecSQL, not
    ''' ExecTransaction, so it is meant for use outside an open transaction. Returns True only when
    ''' ExecSQL succeeds; any failure is reported through the handler and returns False.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorInitialLoad(ByVal typFMS_CreditorInitialLoad As cls_FMS_CreditorInitialLoad _
            , ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False
        Dim Sql As String = ""

        Try
            Sql = GetSQL_Update_FMS_CreditorInitialLoad(typFMS_CreditorInitialLoad, typConnection)
            If typConnection.dbcConnector.ExecSQL(Sql) Then
                bOK = True
            Else
                typConnection.chlHandler.Err_Handler( _
                  System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                      System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Same pattern as the update above, using the INSERT text; returns True only when ExecSQL
    ''' reports success.
    ''' </summary>
    Public Shared Function InsertFMS_CreditorInitialLoad(ByVal typFMS_CreditorInitialLoad As cls_FMS_CreditorInitialLoad _
            , ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False
        Dim Sql As String = ""

        Try
            Sql = GetSQL_Insert_FMS_CreditorInitialLoad(typFMS_CreditorInitialLoad, typConnection)
            If typConnection.dbcConnector.ExecSQL(Sql) Then
                bOK = True
            Else
                typConnection.chlHandler.Err_Handler( _
                  System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                  System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Builds the INSERT for one row. ID is not in the column list, so the database supplies it.
    ''' Strings and dates go through Str2SQL and Date2SQL, while CreditorID, Amount and IsUpdated
    ''' are concatenated as their plain string form.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorInitialLoad(ByVal typFMS_CreditorInitialLoad As cls_FMS_CreditorInitialLoad _
            , ByVal typConnection As clsConnectionVars) As String

        Dim Sql As String = ""
        Dim typData As cls_FMS_CreditorInitialLoad

        Try
            With typFMS_CreditorInitialLoad
                typData = typFMS_CreditorInitialLoad

                Sql = " INSERT INTO [FMS_CreditorInitialLoad] "
                Sql = Sql & " ( "
                Sql = Sql & "  [CreditorID] "
                Sql = Sql & ", [Reference] "
                Sql = Sql & ", [Description] "
                Sql = Sql & ", [TranDate] "
                Sql = Sql & ", [DueDate] "
                Sql = Sql & ", [Amount] "
                Sql = Sql & ", [IsUpdated] "
                Sql = Sql & " ) "
                Sql = Sql & " VALUES "
                Sql = Sql & " ( "
                Sql = Sql & "  " & typData.CreditorID
                Sql = Sql & ", " & typConnection.dbcConnector.Str2SQL(typData.Reference)
                Sql = Sql & ", " & typConnection.dbcConnector.Str2SQL(typData.Description)
                Sql = Sql & ", " & typConnection.dbcConnector.Date2SQL(typData.TranDate)
                Sql = Sql & ", " & typConnection.dbcConnector.Date2SQL(typData.DueDate)
                Sql = Sql & ", " & typData.Amount
                Sql = Sql & ", " & typData.IsUpdated
                Sql = Sql & " ) "
            End With
        Catch ex As Exception
            ' On an exception, the returned text becomes a call to LogCriticalError naming this
            ' method rather than a half-built statement, so the caller's execute still runs
            ' something complete.
            Sql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return Sql

    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every data column of the row whose ID matches typData.ID;
    ''' with an ID that matches no row, the statement runs but changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorInitialLoad(ByVal typFMS_CreditorInitialLoad As cls_FMS_CreditorInitialLoad _
            , ByVal typConnection As clsConnectionVars) As String

        Dim Sql As String = ""
        Dim typData As cls_FMS_CreditorInitialLoad

        Try
            With typFMS_CreditorInitialLoad
                typData = typFMS_CreditorInitialLoad

                Sql = " UPDATE [FMS_CreditorInitialLoad] "
                Sql = Sql & " SET "
                Sql = Sql & " [CreditorID] = " & typData.CreditorID & ", "
                Sql = Sql & " [Reference] = " & typConnection.dbcConnector.Str2SQL(typData.Reference) & ", "
                Sql = Sql & " [Description] = " & typConnection.dbcConnector.Str2SQL(typData.Description) & ", "
                Sql = Sql & " [TranDate] = " & typConnection.dbcConnector.Date2SQL(typData.TranDate) & ", "
                Sql = Sql & " [DueDate] = " & typConnection.dbcConnector.Date2SQL(typData.DueDate) & ", "
                Sql = Sql & " [Amount] = " & typData.Amount & ", "
                Sql = Sql & " [IsUpdated] = " & typData.IsUpdated & " "
                Sql = Sql & " WHERE "
                Sql = Sql & " [ID] "
                Sql = Sql & " = "
                Sql = Sql & typData.ID
            End With
        Catch ex As Exception
            Sql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return Sql

    End Function

    ''' <summary>
    ''' Builds the DELETE used by SaveCreditorInitialLoad. Only rows of this creditor whose
    ''' IsUpdated is No are removed, so rows already posted by UpdateLoading stay in the table.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorInitialLoad(ByVal lCreditorID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim Sql As String = ""

        Try
            Sql = " DELETE [FMS_CreditorInitialLoad] "
            Sql = Sql & " WHERE "
            Sql = Sql & " [CreditorID] = " & lCreditorID
            Sql = Sql & " AND [IsUpdated] = " & DBConnector.YesNoType.No
        Catch ex As Exception
            Sql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return Sql

    End Function

    ''' <summary>
    ''' Returns the SELECT for all eight columns; sCondition is appended verbatim after the FROM
    ''' clause, so it must be a complete clause such as " WHERE [ID] = 5". An empty sCondition
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorInitialLoad(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim Sql As String = ""

        Try
            Sql = " SELECT "
            Sql = Sql & "  [ID] "
            Sql = Sql & ", [CreditorID] "
            Sql = Sql & ", [Reference] "
            Sql = Sql & ", [Description] "
            Sql = Sql & ", [TranDate] "
            Sql = Sql & ", [DueDate] "
            Sql = Sql & ", [Amount] "
            Sql = Sql & ", [IsUpdated] "
            Sql = Sql & " FROM [FMS_CreditorInitialLoad] "
            Sql = Sql & sCondition

        Catch ex As Exception
            Sql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return Sql

    End Function


    ''' <summary>
    ''' Builds the statement that marks one loading row as posted (or not) and records the GL period
    ''' it was posted to. UpdateLoading appends the balance update SQL straight after this text, so
    ''' both run in a single ExecTransaction call.
    ''' </summary>
    Public Shared Function GetSQL_UpdateFlag(ByVal lLoadingID As Long, ByVal ynNewValue As DBConnector.YesNoType, _
                ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try
            sSql = " UPDATE FMS_CreditorInitialLoad "
            sSql = sSql & " SET IsUpdated = " & ynNewValue
            sSql = sSql & " , GLPeriodID = " & lGLPeriodID
            sSql = sSql & " WHERE ID = " & lLoadingID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sSql

    End Function

    ''' <summary>
    ''' Lookup by primary key: wraps the ID in a WHERE clause and delegates to the string overload,
    ''' so an unknown ID returns the untouched new object.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInitialLoad(lFMS_CreditorInitialLoadID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInitialLoad

        Dim typData As New cls_FMS_CreditorInitialLoad
        Dim sSearchClause As String

        Try
            sSearchClause = " WHERE [ID] = " & lFMS_CreditorInitialLoadID
            typData = GetFMS_CreditorInitialLoad(sSearchClause, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typData

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row; when the clause
    ''' matches several rows, the others are ignored.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInitialLoad(ByVal sSearchClause As String _
          , ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInitialLoad

        Dim typData As New cls_FMS_CreditorInitialLoad
        Dim Sql As String = ""

        Try
            Sql = GetSQL_FMS_CreditorInitialLoad(typConnection, sSearchClause)
            typData = Populate_FMS_CreditorInitialLoad(typConnection.dbcConnector.GetDataSet(Sql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typData

    End Function


    ''' <summary>
    ''' Replaces the unposted loading rows of one creditor in a single transaction: delete the
    ''' unposted rows first, then insert every element of typInitialLoads. Each element's own
    ''' CreditorID is what gets inserted; nothing here compares it with lCreditorID. Returns True
    ''' only when the delete, every insert and the commit all succeed.
    ''' </summary>
    Public Shared Function SaveCreditorInitialLoad(ByVal lCreditorID As Long, _
            ByVal typInitialLoads() As cls_FMS_CreditorInitialLoad, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean
        Dim Sql As String = ""
        Dim iCounter As Integer

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' Delete all previously loading for this supplier
            Sql = GetSQL_Delete_FMS_CreditorInitialLoad(lCreditorID, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(Sql)

            ' Insert new ones
            If typInitialLoads Is Nothing Then
                ' A Nothing array becomes a zero-length array, so the loop below is skipped and
                ' the call only clears the creditor's unposted rows.
                ReDim typInitialLoads(-1)
            End If

            For iCounter = 0 To typInitialLoads.Length - 1
                Sql = GetSQL_Insert_FMS_CreditorInitialLoad(typInitialLoads(iCounter), typConnection)
                ' Once one statement fails, later inserts are still built but no longer executed,
                ' so the first failure is the one left in the connector's error state.
                If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(Sql)
            Next

            ' Commit
            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any failure in the delete, an insert or the commit is reported with the connector's
            ' last error, and the whole transaction is rolled back, leaving the previous rows in
            ' place.
            If Not (bOK) Then
                typConnection.chlHandler.Err_Handler( _
                          System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                typConnection.dbcConnector.RollbackTransaction()
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                       System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Posts each loading row whose ID is listed in dtlTable, giving each row its own transaction,
    ''' and shows progress on the given controls. dtvPeriods is ByRef so the caller can keep the
    ''' open-period view between calls. Problems that do not stop the run (closed period, locked
    ''' creditor) are collected in sErrorMsg and shown together at the end. The return value is
    ''' overwritten for every row, so it reflects the last row handled, or False when the loop stops
    ''' early.
    ''' </summary>
    Public Shared Function UpdateLoading(ByVal dtlTable As DataTable, ByVal prgProgress As System.Windows.Forms.ProgressBar _
            , ByVal lblProgress As System.Windows.Forms.Label _
            , ByRef dtvPeriods As DataView, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean
        Dim sSQL As String = ""
        Dim iCounter As Integer
        Dim typLoading As cls_FMS_CreditorInitialLoad
        Dim lGLPeriodID As Long
        Dim lGLYearID As Long
        Dim cCreditor As New clsCreditor
        Dim htbCreditorLocked As New Hashtable
        Dim sErrorMsg As String = ""
        Dim sLockedBy As String = ""
        Dim sCreditorCode As String = ""
        Dim sCreditorName As String = ""
        Dim bOKCommitAllowed As Boolean
        Dim sLogin As String

        Dim dteChange As Date
        Dim bPeriodOK As Boolean

        Try

            ' Get Transaction constants
            If _lTxnTypeID = 0 Then
                _lTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, eCreditorTransactionRecordType.InitialLoading, ManageParameters.SearchParam_SortByTypes.ID)
                _lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_InitialLoading, ManageParameters.SearchParam_SortByTypes.ID)
                _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, eRecordLockType.Creditor, ManageParameters.SearchParam_SortByTypes.ID)
                _lOpenStatusID = typConnection.prmParameters.GetParamID("GL_PERIOD_STATUS", ManageParameters.SearchParam_Types.NumField1, eGL_Period_Status.OPEN, ManageParameters.SearchParam_SortByTypes.ID)
            End If

            'Get open periods
            If dtvPeriods Is Nothing Then
                sSQL = "SELECT ID,YearID,PeriodStartDate,PeriodEndDate "
                sSQL = sSQL & "  FROM FMS_GL_Calendar WHERE CreditorsInvoicesStatusID = " & _lOpenStatusID
                dtvPeriods = typConnection.dbcConnector.GetDataView(sSQL)

                If dtvPeriods.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                End If

                If dtvPeriods.Count = 0 Then
                    typConnection.chlHandler.MLMsg_Handler("frmCreditorInitialLoadUpdate_4", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            ' Inititalize Progress
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Value = 0
            prgProgress.Visible = True
            lblProgress.Text = "0" & " / " & dtlTable.Rows.Count


            ' Each iteration opens its own transaction, so rows committed earlier stay committed
            ' even if a later row fails.
            For iCounter = 0 To dtlTable.Rows.Count - 1

                typConnection.dbcConnector.BeginTransaction()
                bOKCommitAllowed = True

                typLoading = GetFMS_CreditorInitialLoad(CLng(dtlTable.Rows(iCounter).Item("ID").ToString), typConnection)

                ' Following code queries the database on changes of date
                If dteChange <> typLoading.TranDate Then
                    dteChange = typLoading.TranDate
                    bOKCommitAllowed = GetOpenPeriodID(dtvPeriods, typLoading.TranDate, lGLPeriodID, lGLYearID, typConnection)
                    bPeriodOK = bOKCommitAllowed
                    If Not (bOKCommitAllowed) Then
                        ' Each failed date adds one tab-indented line built from the multilingual
                        ' message and the short-formatted date.
                        sErrorMsg = sErrorMsg & ControlChars.Tab
                        sErrorMsg = sErrorMsg & typConnection.chlHandler.GetMLMessage("frmCreditorInitialLoadUpdate_3")
                        sErrorMsg = sErrorMsg & " " & typConnection.mlpProcessor.FormatDate(dteChange, "DATE_Short")
                        sErrorMsg = sErrorMsg & ControlChars.NewLine
                    End If
                Else
                    bOKCommitAllowed = bPeriodOK
                End If

                ' Check record lock
                If bOKCommitAllowed Then
                    ' Lock state is cached per CreditorID in htbCreditorLocked (True means
                    ' locked), so each creditor is checked against the record lock at most once
                    ' per run. Any CheckLock result other than False, including an error, counts
                    ' as locked, and the creditor code, name and holding login are added to the
                    ' message list.
                    If htbCreditorLocked.Item(typLoading.CreditorID) Is Nothing Then
                        Dim typRecLockType As cls_RecordLock = clsRecordLock.Populate(_lLockTypeID, typLoading.CreditorID, typConnection)
                        Dim sErrorTitle As String = ""
                        If clsRecordLock.CheckLock(typRecLockType, False, typConnection, sLogin, sErrorTitle) _
                                         <> DBConnector.TrueFalseErrorType.False Then
                            htbCreditorLocked.Item(typLoading.CreditorID) = True
                            cCreditor.GetDetails(typLoading.CreditorID, sCreditorCode, sCreditorName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                            sErrorMsg = sErrorMsg & ControlChars.Tab & "[" & sCreditorCode & "] " & sCreditorName & " locked by " & sLogin & ControlChars.NewLine
                        Else
                            htbCreditorLocked.Item(typLoading.CreditorID) = False
                        End If

                    End If
                    bOKCommitAllowed = Not (htbCreditorLocked.Item(typLoading.CreditorID))
                End If

                ' Check that it is not already updated yet
                If bOKCommitAllowed Then bOKCommitAllowed = (typLoading.IsUpdated = DBConnector.YesNoType.No)
                ' A skipped row is not an error: bOK is set so the empty transaction below is
                ' committed and the loop goes on to the next row.
                If Not (bOKCommitAllowed) Then bOK = True

                ' All is okey, then update
                If bOKCommitAllowed Then

                    ' The posting steps run in a fixed order inside the row's transaction, and
                    ' each runs only if the previous one succeeded: creditor transaction, monthly
                    ' movement, yearly movement, then the posted flag together with the balance
                    ' update.
                    bOK = InsertCreditorTransaction(typLoading, _lTxnTypeID, _lDocTypeID, lGLPeriodID, typConnection)
                    If bOK Then
                        bOK = InsertMonthlyMovement(typLoading, lGLPeriodID, typConnection)
                    End If
                    If bOK Then
                        bOK = InsertYearlyMovement(typLoading, lGLYearID, typConnection)
                    End If
                    If bOK Then
                        sSQL = GetSQL_UpdateFlag(typLoading.ID, DBConnector.YesNoType.Yes, lGLPeriodID, typConnection)
                        ' The balance update uses typLoading.Amount; for example, a row of 500
                        ' updates the creditor's current balance with 500 and marks the row posted
                        ' with the period found above.
                        sSQL = sSQL & clsCreditor.GetSQL_Update_CreditorCurrentBalance(typLoading.CreditorID, typLoading.Amount, typConnection)
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not (bOK) Then
                            typConnection.dbcConnector.RollbackTransaction()
                            typConnection.chlHandler.Err_Handler( _
                                      System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                            ' A failure in the flag and balance statement rolls back and leaves
                            ' the loop at once, so the remaining rows are not processed and the
                            ' function returns False.
                            Exit For
                        End If
                    End If

                End If

                If bOK Then
                    bOK = typConnection.dbcConnector.CommitTransaction
                End If

                ' The audit entry is written only after a successful commit of a row that was
                ' actually posted, never for skipped rows; it reads the creditor again to log its
                ' code with the row's reference.
                If bOK AndAlso bOKCommitAllowed Then

                    Dim typu As New cls_Creditor

                    typu = clsCreditor.GetCreditor(typLoading.CreditorID, typConnection, False)

                    clsAuditLog.AuditLog(EnumAuditLog_SourceName.Initial_Loading_Creditors_Update, EnumAuditLog_Action.Edit, _
                                         typLoading.ID, "Creditor No : " & typu.Code + "( " + typLoading.Reference + " )", _
                                         typConnection, False)

                End If

                ' Earlier failures (transaction or movement inserts, or the commit) roll back only
                ' this row; the error is reported only when the connector holds one, and the loop
                ' continues with the next row.
                If Not bOK Then

                    typConnection.dbcConnector.RollbackTransaction()
                    If Not (typConnection.dbcConnector.GetErrorException Is Nothing) Then
                        typConnection.chlHandler.Err_Handler( _
                                  System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    End If

                End If

                prgProgress.Increment(1)
                lblProgress.Text = iCounter + 1 & " / " & dtlTable.Rows.Count
                ' DoEvents lets the form repaint the progress bar and label during the long loop.
                System.Windows.Forms.Application.DoEvents()

            Next


            ' Fills the bar even when the loop ended early through Exit For.
            prgProgress.Value = prgProgress.Maximum

            If sErrorMsg <> "" Then
                ' Removes the final two-character line break left by the last collected message
                ' before showing the list in one warning.
                sErrorMsg = sErrorMsg.Substring(0, sErrorMsg.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("frmCreditorInitialLoadUpdate_1", MsgBoxStyle.Exclamation, sErrorMsg)
            End If

        Catch ex As Exception
            ' An unexpected exception rolls back whatever transaction is open for the current row;
            ' rows committed earlier stay posted.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Picks the GL period for dteDate from the open-period view: the filter keeps periods that
    ''' contain the date or start after it, sorted by start date, so row 0 is the containing period
    ''' or, failing that, the next open one. For example, with March closed and April open, a 15
    ''' March date posts into April. Returns False, leaving the ByRef IDs unchanged, when no such
    ''' period exists.
    ''' </summary>
    Private Shared Function GetOpenPeriodID(ByVal dtvPeriods As DataView, ByVal dteDate As Date, _
                ByRef lGLPeriodID As Long, ByRef lGLYearID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sFilter As String = ""
        Dim sWhereStatement As String = ""
        Dim sSQL As String = ""

        Try

            sFilter = " ( ("
            sFilter = sFilter & " [PeriodStartDate] <= " & _
                                typConnection.dbcConnector.Date2RowFilter(dteDate) & vbNewLine
            sFilter = sFilter & " AND " & vbNewLine
            sFilter = sFilter & " [PeriodEndDate] >= " & _
                                typConnection.dbcConnector.Date2RowFilter(dteDate) & vbNewLine
            sFilter = sFilter & "  ) OR ( " & vbNewLine
            sFilter = sFilter & " [PeriodStartDate] > " & _
                                typConnection.dbcConnector.Date2RowFilter(dteDate) & vbNewLine
            sFilter = sFilter & " ) ) " & vbNewLine

            ' The filter is left on the view, so callers see the view filtered to this date until
            ' the next call sets it again.
            dtvPeriods.RowFilter = sFilter
            dtvPeriods.Sort = "PeriodStartDate ASC"

            ' When the cached view has no match, the same condition is queried from
            ' FMS_GL_Calendar (restricted to open periods) and merged into the view's dataset, so
            ' later dates can match without another query.
            If dtvPeriods.Count = 0 Then
                sWhereStatement = "WHERE CreditorsInvoicesStatusID = " & _lOpenStatusID
                sWhereStatement = sWhereStatement & " AND ( ("
                sWhereStatement = sWhereStatement & " [PeriodStartDate] <= " & _
                                    typConnection.dbcConnector.Date2SQL(dteDate) & vbNewLine
                sWhereStatement = sWhereStatement & " AND " & vbNewLine
                sWhereStatement = sWhereStatement & " [PeriodEndDate] >= " & _
                                    typConnection.dbcConnector.Date2SQL(dteDate) & vbNewLine
                sWhereStatement = sWhereStatement & "  ) OR ( " & vbNewLine
                sWhereStatement = sWhereStatement & " [PeriodStartDate] > " & _
                                    typConnection.dbcConnector.Date2SQL(dteDate) & vbNewLine
                sWhereStatement = sWhereStatement & " ) ) " & vbNewLine

                sSQL = "SELECT ID,YearID,PeriodStartDate,PeriodEndDate "
                sSQL = sSQL & "  FROM FMS_GL_Calendar  " & sWhereStatement
                Dim dtlDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                dtvPeriods.Table.DataSet.Merge(dtlDataSet)
            End If

            ' Setting the filter again makes the view re-evaluate after the merge, so rows that
            ' have just been merged can be selected.
            dtvPeriods.RowFilter = sFilter

            If dtvPeriods.Count = 0 Then
                 Return False
            Else
                lGLPeriodID = dtvPeriods(0).Item("ID")
                lGLYearID = dtvPeriods(0).Item("YearID")
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                       System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the creditor transaction for one loading row as a fresh invoice-like entry: opening
    ''' balance 0, and closing, original and transaction amounts all equal to Amount (a 500 row
    ''' gives 0 opening and 500 closing). Both record and original dates are TranDate.
    ''' DocumentReferenceID points back to the loading row's ID. The statement runs inside the
    ''' caller's open transaction; an exception returns False.
    ''' </summary>
    Private Shared Function InsertCreditorTransaction(ByVal typLoading As cls_FMS_CreditorInitialLoad, ByVal lTxnTypeID As Long, _
        ByVal lDocTypeID As Long, _
        ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean

        Try
            Dim typTransaction As New cls_CreditorTransaction
            Dim sSQL As String = ""

            typTransaction.AutoAllocation = DBConnector.YesNoType.Yes
            typTransaction.CreditorID = typLoading.CreditorID
            typTransaction.DocumentReferenceID = typLoading.ID
            typTransaction.DocumentTypeID = lDocTypeID
            typTransaction.DueDate = typLoading.DueDate
            typTransaction.GLPeriodID = lGLPeriodID
            typTransaction.GLPeriodID_FullyPaid_Allocated = 0
            typTransaction.OriginalDate = typLoading.TranDate
            typTransaction.OriginalAmount = typLoading.Amount
            typTransaction.OpeningBalanceAmount = 0
            typTransaction.ClosingBalanceAmount = typLoading.Amount
            typTransaction.RecordDate = typLoading.TranDate
            typTransaction.TransactionAmount = typLoading.Amount
            typTransaction.TransactionTypeID = lTxnTypeID

            sSQL = clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(typTransaction, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                       System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Saves the row's amount as month-to-date invoices for this creditor and GL period, run inside
    ''' the caller's transaction. Returns the ExecTransaction result.
    ''' </summary>
    Private Shared Function InsertMonthlyMovement(ByVal typLoading As cls_FMS_CreditorInitialLoad, ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean
        Dim sSQL As String = ""

        Try

            Dim typMonthlyMovement As New cls_CreditorMonthlyMovement
            typMonthlyMovement.CreditorID = typLoading.CreditorID
            typMonthlyMovement.GLPeriodID = lGLPeriodID
            typMonthlyMovement.MTDInvoices = typLoading.Amount

            sSQL = clsCreditorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            Return bOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                       System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves the row's amount as both current balance and year-to-date invoices for this creditor
    ''' and GL year, inside the caller's transaction. An exception is reported and returns False,
    ''' which stops the remaining posting steps for the row.
    ''' </summary>
    Private Shared Function InsertYearlyMovement(ByVal typLoading As cls_FMS_CreditorInitialLoad, ByVal lGLYearID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try
            Dim typYearlyMovement As New cls_CreditorYearlyMovement
            typYearlyMovement.CreditorID = typLoading.CreditorID
            typYearlyMovement.GLYearID = lGLYearID
            typYearlyMovement.CurrentBalance = typLoading.Amount
            typYearlyMovement.YTDInvoices = typLoading.Amount
            sSQL = clsCreditorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, typConnection)
            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                       System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

End Class
