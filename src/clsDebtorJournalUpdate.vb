' Posts debtor journals and reverses posted ones. Each run writes a debtor transaction, monthly
' and yearly movement rows and an audit entry, all committed or rolled back together. The shared
' GenerateJournalUpdate loops over a table of journal IDs and calls UpdateJournal on one instance,
' which gathers lock conflicts in _sMessage for a single combined warning. UpdateJournal checks
' status, the reversal balance, an open GL period and the record lock. It then begins a
' transaction unless the caller already holds one, and calls the insert helpers in order, stopping
' at the first failure.
Imports DBConnector

Public Class clsDebtorJournalUpdate

    ''' <summary>
    ''' Type IDs are shared across all instances and are loaded from parameters by the constructor.
    ''' Because the constructor tests only this field for zero, all five IDs are reloaded whenever
    ''' it is still zero.
    ''' </summary>
    Public Shared _lJournalTxnTypeID As Long
    Public Shared _lReverseJournalTxnTypeID As Long
    Public Shared _lDocTypeID As Long
    Public Shared _lLockTypeID As Long
    Public Shared _lInvoiceDocTypeID As Long
    ''' <summary>
    ''' Set for each journal in UpdateJournal just before the lock check; it is not kept across
    ''' journals.
    ''' </summary>
    Private _typRecordLock As cls_RecordLock
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Gathers one tab-prefixed, newline-terminated line for each journal skipped because of a
    ''' lock; GenerateJournalUpdate shows them together.
    ''' </summary>
    Public _sMessage As String

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

            ' Only the journal transaction type ID is tested, so the remaining four IDs are
            ' fetched whenever this one is still zero.
            If _lJournalTxnTypeID = 0 Then
                ' Each ID comes from the named parameter group, searched on NumField1 with the
                ' given value passed as a string and sorted by ID.
                _lJournalTxnTypeID = CLng(_typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, _
                                                                                  CStr(6), ManageParameters.SearchParam_SortByTypes.ID))
                _lReverseJournalTxnTypeID = CLng(_typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, _
                                                                                         CStr(12), ManageParameters.SearchParam_SortByTypes.ID))
                _lDocTypeID = CLng(_typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, _
                                                                           CStr(12), ManageParameters.SearchParam_SortByTypes.ID))
                _lLockTypeID = CLng(_typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, _
                                                                            CStr(31), ManageParameters.SearchParam_SortByTypes.ID))

                ' Used by InsertDebtorTransaction to find the last transaction of the invoice a
                ' journal is paid against.
                _lInvoiceDocTypeID = CLng(_typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, _
                                                                                  CStr(1), ManageParameters.SearchParam_SortByTypes.ID))
            End If
        Catch ex As Exception
            ' The error is reported but not rethrown, so the instance is still created and the IDs
            ' may stay zero.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                      ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only for a missing table or an exception. Failures of single journals do not
    ''' change the result, because each one reports its own message from UpdateJournal.
    ''' </summary>
    Public Shared Function GenerateJournalUpdate(ByVal dtlTable As DataTable, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If IsNothing(dtlTable) = True Then
                Return False
            End If
            Dim lCounter As Integer
            ' One instance serves every row, so _sMessage gathers lock conflicts from the whole
            ' batch.
            Dim objUpdate As New clsDebtorJournalUpdate(typConnection)
            Dim sTemp As String = ""
            With dtlTable
                For lCounter = 0 To .Rows.Count - 1
                    ' Each row needs an "ID" column convertible to Long. The Boolean result is
                    ' ignored and the loop carries on with the next journal.
                    objUpdate.UpdateJournal(CLng(.Rows(lCounter)("ID")))
                Next
            End With
            If objUpdate._sMessage <> "" Then
                sTemp = objUpdate._sMessage
                ' Drops the trailing vbNewLine (CR+LF, two characters). For example, a tab, "J1
                ' locked by A", CR+LF, tab, "J2 locked by B", CR+LF becomes a text that ends at
                ' "B".
                sTemp = sTemp.Substring(0, sTemp.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, _
                                                       New String() {sTemp})
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                       ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts a journal (bIsReverse False) or reverses a posted one. With bInTransaction True the
    ''' caller owns the transaction, and this method neither begins, commits nor rolls back. A
    ''' typJournal may be passed in to avoid reloading it; otherwise it is read by lJournalID.
    ''' </summary>
    Public Function UpdateJournal(ByVal lJournalID As Long, Optional ByVal bInTransaction As Boolean = False, Optional ByVal typJournal As cls_FMS_DebtorJournal = Nothing, Optional ByVal bIsReverse As Boolean = False) As Boolean
        Dim bRes As Boolean

        Try
            Dim typCalendar As New cls_FMS_GL_Calendar
            Dim sSQL As String = ""

            Dim estatus_locked_by As String = ""
            Dim strRecordOpenedByOtherUser As String = ""


            Dim blnForUpdate As Boolean
            Dim blnForReverse As Boolean


            'Get the current journal
            If typJournal Is Nothing Then
                ' Loads the journal by ID and takes row 0 of the result.
                sSQL = clsDebtorJournal.GetSQL_FMS_DebtorJournal(_typConnection, " WHERE ID = " & lJournalID)
                typJournal = clsDebtorJournal.Populate_FMS_DebtorJournal(_typConnection.dbcConnector.GetDataSet(sSQL), _typConnection, 0)
            End If

            'updating a journal?
            blnForUpdate = Not (bIsReverse)
            blnForReverse = bIsReverse


            'if updating a journal - must be in an 'Entered' status
            'if reversing a journal - must be in an 'updated' status
            If blnForUpdate And Not (typJournal.StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, _typConnection)) _
                Or blnForReverse And Not (typJournal.StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Updated, _typConnection)) Then
                ' A journal in the wrong status is rejected silently, with no message. And binds
                ' tighter than Or, so each half pairs one mode with the status it needs.
                Return False
            End If

            'Need to check first that amount has not changed between reversing (ie typJournal details=journals current details but the transactions have been altered)
            If bIsReverse = True AndAlso typJournal.InvoiceID = 0 Then
                ' Applies only to reversing a standalone journal (no invoice). The latest
                ' transaction of the journal, ordered by RecordDate then ID, must still carry a
                ' closing balance equal to the journal amount. For example, a journal of 100 with
                ' a later payment of 40 leaves a closing balance of 60, so the reversal is
                ' refused.
                sSQL = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction WHERE DocumentReferenceID = " & typJournal.ID
                sSQL &= " AND DocumentTypeID = " & _lDocTypeID
                sSQL &= " ORDER BY RecordDate DESC, ID DESC"

                Dim dtsData As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
                Dim eDatasetStatus As TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Select Case eDatasetStatus
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                             _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    ' An empty result raises message 4 with a blank transaction amount. A row
                    ' whose closing balance differs from the journal amount raises message 5.
                    Case TrueFalseErrorType.True, TrueFalseErrorType.False
                        'True (0 results returned) Or False - (result returned)
                        If eDatasetStatus = TrueFalseErrorType.True OrElse dtsData.Tables(0).Rows(0)("ClosingBalanceAmount") <> typJournal.Amount Then
                            'No transaction found or they have an outstanding balance - can't reverse this document
                            Dim strTxnAmount As String = ""
                            Dim strJournalAmount As String = ""
                            ' The transaction amount is formatted only when a row was returned.
                            If eDatasetStatus = TrueFalseErrorType.False Then strTxnAmount = _typConnection.mlpProcessor.FormatNumber(CDbl(dtsData.Tables(0).Rows(0)("ClosingBalanceAmount")), "Currency")
                            strJournalAmount = _typConnection.mlpProcessor.FormatNumber(typJournal.Amount, "Currency")

                            _typConnection.chlHandler.MLMsg_Handler("clsDebtorJournalReverse_" & If(eDatasetStatus = TrueFalseErrorType.True, "4", "5"), MsgBoxStyle.Exclamation, _
                                                                   New String() {typJournal.JournalNo, strTxnAmount, strJournalAmount})
                            Return False
                        End If
                End Select
            End If


            'Get the 'opening' Gl period as the current creation date (i.e. the current open period)
            If Not clsGL_CalendarFunction.GetGLPeriodID(typJournal.JournalDate, typCalendar, _
                                         True, _typConnection, eGLPeriodStatusField.DebtorStatus) Then

                'No valid OPEN GLperiod found
                _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse = False, "frmDebtorJournalUpdate_4", "frmDebtorJournalReverse_4"), _
                                                                   MsgBoxStyle.Exclamation, _
                                                                   New String() {typJournal.JournalNo})
                Return False

            End If


            ' The lock key is the lock type plus the journal ID. Any CheckLock result other than
            ' False, whether locked or an error, adds the journal to _sMessage and returns before
            ' any transaction is started.
            _typRecordLock = clsRecordLock.Populate(_lLockTypeID, typJournal.ID, _typConnection, "")
            'Check that no one else has decided to do the same thing
            If clsRecordLock.CheckLock(_typRecordLock, False, _typConnection, estatus_locked_by, strRecordOpenedByOtherUser, False, False, 0) <> TrueFalseErrorType.False Then
                _sMessage &= vbTab & typJournal.JournalNo & " locked by " & estatus_locked_by & vbNewLine
                Return False

            End If

            'Begin the update to the records
            If bInTransaction = False Then _typConnection.dbcConnector.BeginTransaction()

            'Build the function reversal if being done
            If bIsReverse = True Then
                ' The amount is negated on the journal object before any SQL is built, so every
                ' following step books the opposite sign. For example, a journal of 250 becomes
                ' -250 in the debtor balance, in the transaction row, in MTDJournals, and in the
                ' yearly CurrentBalance and YTDJournals.
                typJournal.Amount *= -1

            End If

            'Update the Journal and get the generated update sql
            Dim updatedFlagY As DBConnector.YesNoType
            Dim eAuditSourceName As EnumAuditLog_SourceName

            ' The updated flag becomes Yes on posting and No on reversal. It is stored with the ID
            ' of the open GL period found above.
            updatedFlagY = If(bIsReverse = False, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No)
            sSQL = clsDebtorJournal.GetSQL_UpdateJournalUpdatedFlag(lJournalID, updatedFlagY, typCalendar.ID, _typConnection, bIsReverse)

            'Update the Debtor Current Balance 
            sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typJournal.DebtorID, typJournal.Amount, _typConnection)

            'Execute
            bRes = _typConnection.dbcConnector.ExecTransaction(sSQL)

            'Add to Debtor Transactions
            If bRes = True Then bRes = InsertDebtorTransaction(typJournal, typCalendar, bIsReverse)
            ' Each helper runs only if every step before it succeeded. All of them execute SQL
            ' before the commit below, so a failure makes the rollback undo the earlier steps too.
            If bRes = True Then bRes = InsertMonthlyMovement(typJournal, typCalendar)
            If bRes = True Then bRes = InsertYearlyMovement(typJournal, typCalendar)

            If bIsReverse = False Then
                eAuditSourceName = EnumAuditLog_SourceName.Debtor_Journal_Update
            Else
                eAuditSourceName = EnumAuditLog_SourceName.Debtor_Journal_Reverse
            End If

            ' Audit entry is written only after every database step has succeeded.
            If bRes = True Then clsAuditLog.AuditLog(eAuditSourceName, EnumAuditLog_Action.Edit, CStr(lJournalID), "Journal No : " & typJournal.JournalNo, _typConnection, True)

            'Commit
            If bInTransaction = False Then
                ' The commit result replaces bRes. On any failure the transaction is rolled back,
                ' and the connector's error is shown only if it recorded one.
                If bRes = True Then bRes = _typConnection.dbcConnector.CommitTransaction()
                If bRes = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    If _typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                              _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Exceptions make the method return False after reporting.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                   ex, MsgBoxStyle.Critical)
            bRes = False
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Builds one batch of SQL and executes it in a single call. The batch holds an optional update
    ''' marking the old rows reversed, the forward-transaction updates, the new transaction insert
    ''' and, for payment rows, the fully-paid update. There are three cases: a reversal, a journal
    ''' paid against an invoice, and a standalone journal.
    ''' </summary>
    Private Function InsertDebtorTransaction(ByVal typJournal As cls_FMS_DebtorJournal, ByVal typCalendar As cls_FMS_GL_Calendar, Optional ByVal bIsReverse As Boolean = False) As Boolean

        Dim bRes As Boolean

        Try

            Dim typDebtorTxn As New cls_DebtorTransaction
            Dim strSQL As String = ""
            Dim strUpdateForwardSQL As String = ""
            Dim typInvoice As cls_FMS_InvoiceHeader

            ' A journal paid against an invoice is rejected with a message in three cases: the
            ' invoice date is after the journal date, the invoice belongs to a different debtor,
            ' or the invoice is not marked updated.
            If typJournal.InvoiceID > 0 Then
                'Need to get information on the last transaction that involved this invoice
                Dim sDatePosted As String = ""
                Dim sDateInvoice As String = ""

                ' Loads the invoice header used for the date, debtor and updated-flag checks
                ' below.
                typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(typJournal.InvoiceID, _typConnection)

                'Check the invoice date is not after the journal date
                If typInvoice.DateField1 > typJournal.JournalDate Then
                    'Invoice date greater than journal date for the invoice selected
                    sDatePosted = _typConnection.mlpProcessor.FormatDate(typJournal.JournalDate, "DATE_Short")
                    sDateInvoice = _typConnection.mlpProcessor.FormatDate(typInvoice.DateField1, "DATE_Short")

                    _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse = False, "clsDebtorJournalUpdate_1", "clsDebtorJournalReverse_1"), _
                                                            MsgBoxStyle.Exclamation, New String() {typJournal.JournalNo, sDatePosted, sDateInvoice})

                    Return False
                End If

                'Check this invoice is from the same debtor as the journal
                If typInvoice.CustID <> typJournal.DebtorID Then
                    'different debtors on invoice and journal.
                    _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse = False, "clsDebtorJournalUpdate_2", "clsDebtorJournalReverse_2"), _
                                                            MsgBoxStyle.Exclamation, New String() {typJournal.JournalNo})
                    Return False
                End If

                'Check this invoice is not marked as 'still being updated'
                If typInvoice.InvoiceUpdated = DBConnector.YesNoType.No Then
                    'still being updated
                    _typConnection.chlHandler.MLMsg_Handler(If(bIsReverse = False, "clsDebtorJournalUpdate_3", "clsDebtorJournalReverse_3"), _
                                                            MsgBoxStyle.Exclamation, New String() {typJournal.JournalNo})

                    Return False
                End If

                'Get the current transaction
                typDebtorTxn = clsDebtorTransaction.GetDebtorTransaction(_lInvoiceDocTypeID, typJournal.InvoiceID, typJournal.JournalDate, _typConnection)

            Else

                ' A standalone reversal starts from the journal's own transaction. A standalone
                ' posting keeps the blank cls_DebtorTransaction created above.
                If bIsReverse = True Then
                    'Get the current transaction
                    typDebtorTxn = clsDebtorTransaction.GetDebtorTransaction(_lDocTypeID, typJournal.ID, typJournal.JournalDate, _typConnection)
                End If

            End If

            strSQL = ""
            strUpdateForwardSQL = ""

            With typDebtorTxn

                ' When the loaded transaction is a payment (payment reference differs from
                ' document reference), every row of that payment is marked reversed. Otherwise
                ' every row of the document is marked.
                If bIsReverse Then
                    'Mark existing txn as either reversed or principally part of a reverse 
                    strSQL &= " UPDATE FMS_DebtorTransaction SET IsReversed = " & DBConnector.YesNoType.Yes
                    ' The hidden flag is only ever added, never cleared, so rows already hidden on
                    ' statements stay hidden.
                    If .HideOnStatement = DBConnector.YesNoType.Yes Then strSQL &= ", HideOnStatement = " & DBConnector.YesNoType.Yes
                    If .PaymentReferenceID <> .DocumentReferenceID Then
                        strSQL &= " WHERE PaymentTypeID = " & .PaymentTypeID
                        strSQL &= " AND PaymentReferenceID = " & .PaymentReferenceID & vbNewLine
                    Else
                        strSQL &= " WHERE DocumentTypeID = " & .DocumentTypeID
                        strSQL &= " AND DocumentReferenceID = " & .DocumentReferenceID & vbNewLine
                    End If

                End If

            End With

            'if bIsReverse=true - typDebtorTxn shows the debtor transaction that is to be reversed
            'if bIsReverse=false - typDebtorTxn shows the last debtor transaction that involves this invoice
            'Now we need to create a new txn that gets the debtor to this point
            With typDebtorTxn
                ' The new reversal row continues from the previous closing balance. For example,
                ' closing 100 plus the negated amount -100 gives opening 100 and closing 0, which
                ' sets the fully-paid period below.
                If bIsReverse Then
                    'The opening balance is the the closing balance of the previous (reversed) transaction
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    'The Closing balance is (current closing balance +/-) new transaction amount
                    .ClosingBalanceAmount = .ClosingBalanceAmount + typJournal.Amount

                    .PaymentReferenceID = typJournal.ID
                    .PaymentTypeID = _lReverseJournalTxnTypeID
                    .IsReversed = DBConnector.YesNoType.Yes

                ElseIf typJournal.InvoiceID > 0 Then

                    ' An invoice payment row continues from the invoice's last closing balance.
                    ' For example, closing 500 with a journal of -200 gives opening 500 and
                    ' closing 300, so the invoice is not yet fully paid.
                    .PaymentReferenceID = typJournal.ID
                    .PaymentTypeID = _lDocTypeID

                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount = .ClosingBalanceAmount + typJournal.Amount
                    .IsReversed = DBConnector.YesNoType.No
                Else
                    ' A standalone posting creates a new document row with opening 0 and closing
                    ' equal to the journal amount.
                    .DocumentReferenceID = typJournal.ID
                    .DocumentTypeID = _lDocTypeID
                    .DueDate = typJournal.DueDate
                    .GLPeriodID_FullyPaid_Allocated = 0

                    .OriginalDate = typJournal.JournalDate
                    .OriginalAmount = typJournal.Amount

                    .OpeningBalanceAmount = 0
                    .ClosingBalanceAmount = typJournal.Amount
                    .PaymentReferenceID = 0 'Ensures this is a standard irrespective of weather it is a reverse or not
                    .PaymentTypeID = 0
                    .IsReversed = DBConnector.YesNoType.No
                End If

                ' A closing balance of exactly zero marks the document fully paid or allocated in
                ' the current GL period.
                If .ClosingBalanceAmount = 0 Then
                    .GLPeriodID_FullyPaid_Allocated = typCalendar.ID

                Else
                    'Document txn is not yet fully paid
                    .GLPeriodID_FullyPaid_Allocated = 0

                End If

                .AutoAllocation = DBConnector.YesNoType.Yes

                .DebtorID = typJournal.DebtorID
                .GLPeriodID = typCalendar.ID
                .RecordDate = typJournal.JournalDate
                .TransactionAmount = typJournal.Amount
                ' Reversal rows get the reverse journal type and all others get the journal type;
                ' both come from the shared IDs.
                If bIsReverse Then
                    .TransactionTypeID = _lReverseJournalTxnTypeID
                Else
                    .TransactionTypeID = _lJournalTxnTypeID
                End If


            End With

            'Update forward txn's
            strUpdateForwardSQL = clsDebtorTransaction.GetSQL_UpdateForwardTransactions(typDebtorTxn, _typConnection)

            ' "-1" from the forward-update builder means failure. The method returns False before
            ' anything in the batch has been executed.
            If strUpdateForwardSQL = "-1" Then
                Return False
            Else
                strSQL &= strUpdateForwardSQL
            End If

            'Insert debtor transaction record
            strSQL &= clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typDebtorTxn, _typConnection, "", "")

            'Update the debtor transaction that is now being paid (bIsFullyPaid = true)
            If typDebtorTxn.PaymentReferenceID > 0 Then
                ' Only rows that point at a payment reference (reversals and invoice payments)
                ' update the fully-paid period of the document they refer to. Standalone postings
                ' set PaymentReferenceID to 0 and skip this step.
                strSQL &= clsDebtorTransaction.GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid(typDebtorTxn.DocumentTypeID, typDebtorTxn.DocumentReferenceID, True, _typConnection)
            End If

            ' The whole batch runs in one call, so its parts succeed or fail together.
            bRes = _typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                           ex, MsgBoxStyle.Critical)
            bRes = False
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Builds a monthly movement for the debtor and GL period with only MTDJournals set to the
    ''' journal amount, which is already negated on reversal, and executes its save SQL.
    ''' </summary>
    Private Function InsertMonthlyMovement(ByVal typJournal As cls_FMS_DebtorJournal, ByVal typCalendar As cls_FMS_GL_Calendar) As Boolean
        Dim bRes As Boolean
        Try
            Dim typDebtorMonthlyMovement As cls_DebtorMonthlyMovement
            Dim strSQL As String = ""

            typDebtorMonthlyMovement = New cls_DebtorMonthlyMovement
            With typDebtorMonthlyMovement
                .DebtorID = typJournal.DebtorID
                .GLPeriodID = typCalendar.ID

                .MTDJournals = typJournal.Amount

            End With

            strSQL = clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typDebtorMonthlyMovement, _typConnection)

            bRes = _typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                           ex, MsgBoxStyle.Critical)
            bRes = False
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Builds a yearly movement for the debtor and the GL year of the period found in
    ''' UpdateJournal. Both CurrentBalance and YTDJournals are set to the journal amount, which is
    ''' already negated on reversal.
    ''' </summary>
    Private Function InsertYearlyMovement(ByVal typJournal As cls_FMS_DebtorJournal, ByVal typCalendar As cls_FMS_GL_Calendar) As Boolean

        Dim bRes As Boolean

        Try
            Dim strSQL As String = ""

            Dim typYearlyMovement As New cls_YearlyMovement
            Dim lYearID As Long = 0

            lYearID = typCalendar.YearID

            With typYearlyMovement
                .DebtorID = typJournal.DebtorID
                .GLYearID = lYearID
                .CurrentBalance = typJournal.Amount
                .YTDJournals = typJournal.Amount
            End With

            strSQL = clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, True, _typConnection)

            bRes = _typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                           ex, MsgBoxStyle.Critical)
            bRes = False
        End Try

        Return bRes

    End Function

End Class
