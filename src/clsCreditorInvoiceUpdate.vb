''' <summary>
''' Posts creditor invoices, adjustment notes and service documents into the creditors ledger, and
''' reverses such postings. GenerateInvoiceUpdate checks the BAS variables and then passes each row
''' ID to UpdateInvoice. ReverseInvoiceUpdate first checks every requested invoice, then negates its
''' amounts and passes it to UpdateInvoice with the reverse flag set. UpdateInvoice runs its checks,
''' then chains the creditor transaction, monthly movement, yearly movement, tax detail and invoice
''' flag writes, each step only if the previous one succeeded, inside its own transaction unless the
''' caller already holds one. One instance keeps the lock messages, updated count and updated value
''' across calls, so a batch must reuse the same instance for its summary to be complete.
''' </summary>
Public Class clsCreditorInvoiceUpdate
    ''' <summary>
    ''' Creditor transaction type IDs, resolved once in the constructor from the
    ''' CREDITOR_TXN_RECORD_TYPE parameters; InsertCreditorTransaction picks one of them by the
    ''' invoice's AdjustNoteFlag.
    ''' </summary>
    Private _lInvoiceTxnTypeID As Long
    Private _lAdjustNoteTxnTypeID As Long
    Private _lServiceInvTxnTypeID As Long
    Private _lServiceAdjTxnTypeID As Long
    ''' <summary>
    ''' The two reverse types are used only when a reversal is posted for an Invoice or
    ''' AdjustmentNote record; service records keep their forward transaction types when reversed.
    ''' </summary>
    Private _lReverseInvTxnTypeID As Long
    Private _lReverseCredTxnTypeID As Long

    ''' <summary>
    ''' Document reference type IDs, used as the DocumentTypeID or PaymentTypeID of creditor
    ''' transactions and as the document type for Thai tax detail lookups.
    ''' </summary>
    Private _lInvoiceTypeID As Long
    Private _lAdjustNoteTypeID As Long

    ''' <summary>
    ''' Record lock type IDs; UpdateInvoice chooses one by AdjustNoteFlag to test whether the
    ''' invoice is locked by a user.
    ''' </summary>
    Private _lInvoiceLockTypeID As Long
    Private _lAdjustNoteLockTypeID As Long
    Private _lServiceInvLockTypeID As Long
    Private _lServiceAdjLockTypeID As Long
    ''' <summary>
    ''' Holds the lock record of the invoice being processed; it is overwritten on each call to
    ''' UpdateInvoice.
    ''' </summary>
    Private _typRecordLock As cls_RecordLock
    ''' <summary>
    ''' Collects one entry per locked invoice, each starting with a tab and ending with vbNewLine,
    ''' so that GenerateInvoiceUpdate can show them all in one message after the loop.
    ''' </summary>
    Private _sMessage As String
    ''' <summary>
    ''' Counts the invoices whose final update statements succeeded, and the sum of their
    ''' NettAmount; both grow across every UpdateInvoice call on this instance.
    ''' </summary>
    Private _iUpdatedCount As Integer
    Private _dUpdatedValue As Decimal
    ''' <summary>
    ''' Passed to the general ledger helper in the constructor, and used by
    ''' ValidateInvoiceDistributions as the default account whose distribution lines must match the
    ''' invoice total.
    ''' </summary>
    Private _lTradeCreditorAccountID As Long

    ''' <summary>
    ''' Each lookup asks the parameter table for the record of the named group whose NumField1
    ''' equals the given number, sorting by ID. An exception is reported through the handler and not
    ''' rethrown, so the caller still gets an instance, with any IDs not yet resolved left at zero.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try
            _lInvoiceTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.ID)
            _lAdjustNoteTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 4, ManageParameters.SearchParam_SortByTypes.ID)
            _lServiceInvTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 7, ManageParameters.SearchParam_SortByTypes.ID)
            _lServiceAdjTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 12, ManageParameters.SearchParam_SortByTypes.ID)
            _lReverseInvTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 9, ManageParameters.SearchParam_SortByTypes.ID)
            _lReverseCredTxnTypeID = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 10, ManageParameters.SearchParam_SortByTypes.ID)

            _lInvoiceTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, 8, ManageParameters.SearchParam_SortByTypes.ID)
            _lAdjustNoteTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, 10, ManageParameters.SearchParam_SortByTypes.ID)

            _lInvoiceLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 40, ManageParameters.SearchParam_SortByTypes.ID)
            _lAdjustNoteLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 41, ManageParameters.SearchParam_SortByTypes.ID)
            _lServiceInvLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 161, ManageParameters.SearchParam_SortByTypes.ID)
            _lServiceAdjLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 215, ManageParameters.SearchParam_SortByTypes.ID)
            gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(_lTradeCreditorAccountID, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Checks the four BAS IDs in a fixed order. The first one below 1 shows its message and leaves
    ''' through Exit Try, which skips setting _blnOK, so the result is False. An exception also
    ''' returns False.
    ''' </summary>
    Public Shared Function ValidateVariables(typVars As clsCreditorInvoiceUpdate_Variables, typConnection As clsConnectionVars) As Boolean
        Dim _blnOK As Boolean = False

        Try
            With typVars

                If .lBASDocTypeID_CreditNote < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_1", MsgBoxStyle.Exclamation)
                    Exit Try
                End If

                If .lBASDocTypeID_Invoice < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_2", MsgBoxStyle.Exclamation)
                    Exit Try
                End If

                If .lG14_ID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_10", MsgBoxStyle.Exclamation)
                    Exit Try
                End If

                If .lG18_ID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_11", MsgBoxStyle.Exclamation)
                    Exit Try
                End If
            End With
            _blnOK = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _blnOK

    End Function

    ''' <summary>
    ''' The table must have an "ID" column. The function returns False only for a Nothing table,
    ''' failed variable checks or an exception. A single invoice that is skipped or fails does not
    ''' change the result, which is True once the summary is shown.
    ''' </summary>
    Public Shared Function GenerateInvoiceUpdate(dtlTable As DataTable, typConnection As clsConnectionVars, Optional bInTransaction As Boolean = False) As Boolean

        Dim _blnFound As Boolean = False
        Try

            If IsNothing(dtlTable) Then Return False

            Dim _intCount As Integer
            ' A single instance serves every row, so its lock messages, count and value add up
            ' over the whole table.
            Dim _typUpdate As New clsCreditorInvoiceUpdate(typConnection)
            Dim _typVariables As New clsCreditorInvoiceUpdate_Variables(typConnection)

            Dim _strMessage As String = ""
            If ValidateVariables(_typVariables, typConnection) = False Then Exit Try

            With dtlTable
                For _intCount = 0 To .Rows.Count - 1
                    ' The result is ignored. A skipped invoice is reported by its own message or
                    ' by an entry in _sMessage, and it is left out of the totals.
                    _typUpdate.UpdateInvoice(_typVariables, .Rows(_intCount)("ID"), bInTransaction, typConnection)
                Next
            End With

            With _typUpdate
                If ._sMessage <> "" Then
                    _strMessage = ._sMessage

                    ' Removes the vbNewLine (two characters) that ends the last entry, so the
                    ' message does not end in a blank line.
                    _strMessage = _strMessage.Substring(0, _strMessage.Length - 2)
                    typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, {_strMessage})
                End If
                ' The summary is shown even when nothing was updated. For example, two invoices
                ' posted with nett 100 and 50 show a count of 2 and a currency value of 150.
                typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_8", MsgBoxStyle.Information, {._iUpdatedCount, typConnection.mlpProcessor.FormatNumber(._dUpdatedValue, "Currency")})
            End With

            _blnFound = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _blnFound
    End Function

    ''' <summary>
    ''' Pass typInvoice to post an already loaded object; ReverseInvoiceUpdate uses this to pass
    ''' copies with negated amounts. With bInTransaction True the caller owns the transaction, and
    ''' this method neither begins, commits nor rolls back. Returns False without a message for an
    ''' invoice on payment hold or already updated on a forward run.
    ''' </summary>
    Public Function UpdateInvoice(ByRef typVariables As clsCreditorInvoiceUpdate_Variables, lInvoiceID As Long, bInTransaction As Boolean, typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_CreditorInvoice = Nothing, Optional bIsReverse As Boolean = False) As Boolean
        Dim _blnNoErrors As Boolean
        Try
            Dim _typCalendar As New cls_FMS_GL_Calendar
            Dim _strSQL As String = ""
            Dim _strLockUserName As String = ""
            Dim _lCalendarLock As Long = 0

            ' Loaded here only when the caller did not supply the invoice.
            If typInvoice Is Nothing Then
                typInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lInvoiceID, typConnection, False, True)
            End If

            'Exit if invoice has a payment hold ID
            If typInvoice.PaymentHoldID > 0 Then Return False

            'exit if invoice has been updated already
            If typInvoice.InvoiceUpdated = DBConnector.YesNoType.Yes And Not bIsReverse Then Return False

            ' For an AdjustNoteFlag value outside these four cases, _lCalendarLock stays 0 and the
            ' lock is checked with that ID.
            Select Case typInvoice.AdjustNoteFlag
                Case eCreditorInvoiceRecType.Invoice
                    _lCalendarLock = _lInvoiceLockTypeID
                Case eCreditorInvoiceRecType.AdjustmentNote
                    _lCalendarLock = _lAdjustNoteLockTypeID
                Case eCreditorInvoiceRecType.ServiceInvoice
                    _lCalendarLock = _lServiceInvLockTypeID
                Case eCreditorInvoiceRecType.ServiceAdjustment
                    _lCalendarLock = _lServiceAdjLockTypeID
            End Select

            'Check line is not locked by user
            _typRecordLock = clsRecordLock.Populate(_lCalendarLock, typInvoice.ID, typConnection, "")
            ' Any result other than False, whether a lock or an error, skips the invoice and adds
            ' its number and the lock holder to _sMessage for the batch summary.
            If clsRecordLock.CheckLock(_typRecordLock, False, typConnection, _strLockUserName, "", False, False, 0) <> DBConnector.TrueFalseErrorType.False Then
                _sMessage &= vbTab & typInvoice.InvoiceNo & " locked by " & _strLockUserName & vbNewLine
                Return False
            End If

            'then get GL Calendar from the invoice date
            If bIsReverse Then
                ' A reversal posts into the GL period the invoice was first posted to. A forward
                ' posting finds the period from the invoice date, and the lookup also checks the
                ' period's creditors invoices status.
                _typCalendar = clsGL_Calendar.GetFMS_GL_Calendar(typInvoice.GLPeriodID, typConnection)
            Else
                If clsGL_CalendarFunction.GetGLPeriodID(typInvoice.InvoiceDate, _typCalendar, True, typConnection, eGLPeriodStatusField.CreditorsInvoicesStatus) = False Then
                    typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_4", MsgBoxStyle.Exclamation, {typConnection.mlpProcessor.FormatDate(typInvoice.InvoiceDate, "DATE_Short"), typInvoice.InvoiceNo})
                    Return False
                End If
            End If

            'need to check that line totals add up to the invoice total
            If ValidateInvoiceDistributions(typInvoice, typConnection, bIsReverse) = False Then
                Return False
            End If

            ' Every check above returns before this point, so an early exit never leaves a
            ' transaction open.
            If bInTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            'create and insert FMS_CreditorTransaction
            _blnNoErrors = InsertCreditorTransaction(typInvoice, _typCalendar, bIsReverse, typConnection)

            'insert into CreditorMonthlyMovement
            If _blnNoErrors = True Then _blnNoErrors = InsertMonthlyMovement(typInvoice, _typCalendar, typConnection)

            'insert into CreditorYearlyMovement
            If _blnNoErrors = True Then _blnNoErrors = InsertYearlyMovement(typInvoice, _typCalendar, typConnection)

            ' Tax details are written only for creditors whose IsMerchant is 0. When the Thai tax
            ' module is installed, Thai tax records are written in place of BAS details.
            If typInvoice._Creditor.IsMerchant = 0 Then

                'Thai Taxes instead of BAS Details
                If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, False) = True Then
                    'Create the Thai Tax Record
                    If _blnNoErrors = True Then _blnNoErrors = InsertThaiTaxDetail(typInvoice, _typCalendar, bIsReverse, typConnection)

                Else
                    ' A failure here, including an empty BAS detail list when the invoice date has
                    ' no BAS period, stops the remaining steps.
                    If _blnNoErrors = True Then _blnNoErrors = InsertBASDetail(typVariables, typInvoice, _typCalendar, typConnection)
                End If

            End If


            'update invoice to be updated
            If _blnNoErrors = True Then
                ' A reversal clears the updated flag so the invoice can be posted again later, and
                ' a forward run sets it. Both record the calendar ID used.
                If bIsReverse = True Then
                    _strSQL = clsCreditorInvoice.GetSQL_UpdateInvoiceUpdatedFlag(lInvoiceID, DBConnector.YesNoType.No, _typCalendar.ID, typConnection)
                Else
                    _strSQL = clsCreditorInvoice.GetSQL_UpdateInvoiceUpdatedFlag(lInvoiceID, DBConnector.YesNoType.Yes, _typCalendar.ID, typConnection)
                End If

                'update creditor balance
                _strSQL &= clsCreditor.GetSQL_Update_CreditorCurrentBalance(typInvoice.CreditorID, typInvoice.NettAmount, typConnection)

                ' Manifests are updated only on a forward posting. The creditor balance statement
                ' added above receives NettAmount, which ReverseInvoiceUpdate has already negated
                ' for a reversal.
                If bIsReverse = False Then
                    _strSQL &= clsCreditorInvoiceContainer.GetSQL_UpdateManifests(lInvoiceID, typConnection)
                End If
                ' The flag, balance and manifest statements run as one batch.
                _blnNoErrors = typConnection.dbcConnector.ExecTransaction(_strSQL)
            End If

            If _blnNoErrors Then
                ' Counted as soon as the update batch succeeds.
                _iUpdatedCount += 1
                _dUpdatedValue += typInvoice.NettAmount
            End If


            ' When this method owns the transaction it commits on success and writes the audit
            ' entry only after the commit succeeds. On any failure it rolls back and reports the
            ' connector's stored exception, if there is one.
            If bInTransaction = False Then
                If _blnNoErrors = True Then _blnNoErrors = typConnection.dbcConnector.CommitTransaction()
                If _blnNoErrors = True Then clsAuditLog.AuditLog(EnumAuditLog_SourceName.Invoice_And_Adjustment_Notes_Update, EnumAuditLog_Action.Edit, lInvoiceID, "Invoice No : " & typInvoice.InvoiceNo, typConnection, False)
                If _blnNoErrors = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only a transaction begun here is rolled back; a caller-owned transaction is left for
            ' the caller to end.
            If bInTransaction = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _blnNoErrors = False
        End Try

        Return _blnNoErrors

    End Function

    ''' <summary>
    ''' Sums the invoice's distribution lines posted to the trade creditor account and compares the
    ''' sum with NettAmount. On a forward posting the sum is negated first: nett 110 with lines
    ''' summing to -110 gives 110 and passes. On a reversal the nett has already been negated to
    ''' -110 and is compared with the raw -110. A query error returns False with no message.
    ''' </summary>
    Private Function ValidateInvoiceDistributions(typInvoice As cls_FMS_CreditorInvoice, typConnection As clsConnectionVars, bIsReverse As Boolean) As Boolean
        Dim _strSQL As String = ""
        Dim _dataset As DataSet
        Dim _decAmount As Decimal
        Dim _GLAccountID As Long = _lTradeCreditorAccountID
        Dim _GLLocationID As Long = 0
        Dim _iTrueFalse As DBConnector.TrueFalseErrorType
        Try

            ' For an invoice in a currency other than the company's operating currency, the
            ' foreign trade creditor account replaces the default; if that lookup fails, the
            ' invoice fails.
            If typInvoice.CurrencyID > 0 Then
                If typInvoice.CurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                    If gcsiClient.GeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID(typInvoice.CurrencyID, _GLAccountID, _GLLocationID) = False Then
                        Return False
                    End If
                End If
            End If

            _strSQL = "SELECT SUM(Amount) AS Amount FROM FMS_CreditorInvoiceDist WHERE CreditorInvoiceID = " & typInvoice.ID & " AND GL_AccountID = " & _GLAccountID
            _dataset = typConnection.dbcConnector.GetDataSet(_strSQL)
            ' A True result means no row came back, and the check then passes without comparing
            ' any amount.
            _iTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(_dataset)
            If _iTrueFalse <> DBConnector.TrueFalseErrorType.Error Then
                If _iTrueFalse = DBConnector.TrueFalseErrorType.False Then

                    _decAmount = gcmlFunction.GetValue(_dataset.Tables(0).Rows(0)("Amount").ToString(), -1)
                    If Not bIsReverse Then
                        _decAmount = _decAmount * -1
                    End If
                    ' A mismatch shows both amounts and stops the posting before any transaction
                    ' is begun.
                    If typInvoice.NettAmount <> _decAmount Then
                        typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_9", MsgBoxStyle.Exclamation, {typInvoice.InvoiceNo, typConnection.mlpProcessor.FormatNumber(_decAmount, "Currency"), typConnection.mlpProcessor.FormatNumber(typInvoice.NettAmount, "Currency")})
                        Return False
                    End If
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns True only for a credit note linked to an invoice (ID above 0) whose BAS period
    ''' differs from the BAS period stored on the original invoice's BAS detail. A credit note with
    ''' no linked invoice, or an exception, gives False.
    ''' </summary>
    Private Shared Function UseG18(ByRef typVar As clsCreditorInvoiceUpdate_Variables, lCreditNotesInvoiceID As Long, lCreditNoteBASPeriodID As Long, typConnection As clsConnectionVars) As Boolean
        Dim _blnUseG18 As Boolean = False
        Try

            'Post into G18 if the period for the credit note does not equal the period for the invoice.
            If lCreditNotesInvoiceID > 0 Then
                _blnUseG18 = (lCreditNoteBASPeriodID <> clsBASDetail.GetFMS_BAS_Detail(typVar.lBASDocTypeID_Invoice, lCreditNotesInvoiceID, typConnection).BASPeriodID)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _blnUseG18
    End Function

    ''' <summary>
    ''' Builds one or two BAS detail records for the invoice. If the invoice date falls in no BAS
    ''' period, a message is shown and an empty array is returned; an exception can also return the
    ''' records built so far. The GST-free amount decides whether a second G14 record is added.
    ''' </summary>
    Private Shared Function GetBASDetailFromInvoice(ByRef typVar As clsCreditorInvoiceUpdate_Variables, lBASDocTypeID As Long, typInvHeader As cls_FMS_CreditorInvoice, bIsCreditNotes As Boolean, typConnection As clsConnectionVars) As cls_FMS_BAS_Detail()
        Dim _bVariables(-1) As cls_FMS_BAS_Detail
        Dim _counter As Integer = 0
        Dim _typBASCalendar As New cls_FMS_BAS_Calendar()
        Dim _decNett As Decimal = 0
        Dim _decTax As Decimal = 0
        Dim _decCF_NettAmount As Decimal = 0
        Dim _decCF_TaxAmount As Decimal = 0
        Dim _decCF_Net_Plus_TaxAmount As Decimal = 0
        Dim _decCF_Net_Less_TaxAmount As Decimal = 0
        Dim _decG14_NettAmount As Decimal = 0
        Dim _decG14_TaxAmount As Decimal = 0
        Dim _decGSTFreeAmount As Decimal = 0
        Dim _blnUpdateExtraRecord As Boolean = False
        Dim _blnUseG18 As Boolean = False

        Dim _strABN As String = "" ' Get ABN/TFN from Creditor/Valued Customer Record instead of Merchant Record

        Try
            'first check if they are putting a transaction into the right BAS Period
            If clsBAS_Calendar.GetBASPeriod(typInvHeader.InvoiceDate, _typBASCalendar, True, typConnection) = False Then
                ' Exit Try jumps to the return with the array still empty, which makes
                ' InsertBASDetail return False.
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_9", MsgBoxStyle.Exclamation, {typInvHeader.InvoiceDate.ToString})
                Exit Try
            End If

            _decNett = typInvHeader.NettAmount
            _decTax = typInvHeader.TaxAmount
            _decCF_Net_Less_TaxAmount = _decNett - _decTax

            ' Only credit notes can be moved to the G18 category; other documents keep the
            ' invoice's own BAS category.
            If bIsCreditNotes Then
                'if the invoice has been included across a period end then
                'post into G18 otherwise post into same G14 as the orig invoice
                _blnUseG18 = UseG18(typVar, typInvHeader.AdjustNoteInvoiceID, _typBASCalendar.ID, typConnection)
            End If


            ' The ABN is read from the creditor record, as the comment on the declaration notes.
            _strABN = clsCreditor.GetCreditor(typInvHeader.CreditorID, typConnection, False).ABN  ' Get ABN/TFN from Creditor/Valued Customer Record instead of Merchant Record

            ' With no GST-free amount there is one record, with gross = nett, GST = tax and net =
            ' nett minus tax; for example, nett 110 and tax 10 give gross 110, GST 10 and net 100.
            If typInvHeader.BasGSTFreeAmount = 0 Then 'If there isn't any GST free, then use the normal rates.
                _decCF_NettAmount = _decNett
                _decCF_TaxAmount = _decTax
                _decCF_Net_Plus_TaxAmount = _decCF_NettAmount - _decCF_TaxAmount
                _blnUpdateExtraRecord = False
            Else 'We've got some GST Free foold in this!
                ' With a GST-free part, net is rebuilt from the tax and gross is that net plus the
                ' tax. For example, with tax 10 and a decDefaultTaxRate of 10, net is 100 and
                ' gross 110. The GST-free amount then goes to a separate G14 record.
                _decCF_Net_Plus_TaxAmount = gcmlFunction.RoundNumber(_decTax * typVar.decDefaultTaxRate, -1)
                _decCF_TaxAmount = _decTax
                _decCF_NettAmount = _decCF_Net_Plus_TaxAmount + _decCF_TaxAmount
                _decGSTFreeAmount = typInvHeader.BasGSTFreeAmount

                _decG14_NettAmount = _decGSTFreeAmount
                _decG14_TaxAmount = 0
                _blnUpdateExtraRecord = True
            End If

            ' The array is declared with upper bound -1, so it starts empty; each ReDim Preserve
            ' adds one slot at index Length, keeping the earlier records.
            _counter = _bVariables.Length
            ReDim Preserve _bVariables(_counter)
            _bVariables(_counter) = New cls_FMS_BAS_Detail()
            With _bVariables(_counter)
                'Insert into BAS Details
                .ABN = _strABN
                ' Set when UseG18 found the credit note in a different BAS period from its
                ' invoice.
                If _blnUseG18 = True Then
                    .BASCategoryID = typVar.lG18_ID
                Else
                    .BASCategoryID = typInvHeader.BasCategoryID
                End If
                .BASPeriodID = _typBASCalendar.ID
                .DocDate = typInvHeader.InvoiceDate
                .DocID = typInvHeader.ID
                .DocTypeID = lBASDocTypeID

                .GrossAmount = _decCF_NettAmount
                .GSTAmount = _decCF_TaxAmount

                ' An ID of 0 marks a new record for the insert SQL.
                .ID = 0
                .NetAmount = _decCF_Net_Plus_TaxAmount
                .RefCode = typInvHeader._Creditor.Code
                .RefName = typInvHeader._Creditor.Name
                .TxnDate = Now
            End With

            ' The extra G14 record carries the GST-free amount as both gross and net, with zero
            ' GST; for example, a GST-free amount of 50 gives gross 50, GST 0 and net 50.
            If _blnUpdateExtraRecord = True Then
                _counter = _bVariables.Length
                ReDim Preserve _bVariables(_counter)
                _bVariables(_counter) = New cls_FMS_BAS_Detail()
                With _bVariables(_counter)
                    'Insert into BAS Details
                    .ABN = _strABN
                    .BASCategoryID = typVar.lG14_ID
                    .BASPeriodID = _typBASCalendar.ID
                    .DocDate = typInvHeader.InvoiceDate
                    .DocID = typInvHeader.ID
                    .DocTypeID = lBASDocTypeID
                    .GrossAmount = _decG14_NettAmount
                    .GSTAmount = _decG14_TaxAmount

                    .ID = 0
                    .NetAmount = _decGSTFreeAmount
                    .RefCode = typInvHeader._Creditor.Code
                    .RefName = typInvHeader._Creditor.Name
                    .TxnDate = Now
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _bVariables

    End Function

    ''' <summary>
    ''' AdjustmentNote records use the credit note document type; every other record type, service
    ''' documents included, uses the invoice document type. All records are inserted in one batch.
    ''' An empty array leaves the SQL empty, and the result stays False.
    ''' </summary>
    Private Function InsertBASDetail(ByRef typVariables As clsCreditorInvoiceUpdate_Variables, typInvoice As cls_FMS_CreditorInvoice, typCalendar As cls_FMS_GL_Calendar, typConnection As clsConnectionVars) As Boolean
        Dim _blnOK As Boolean = False
        Try

            Dim _typBASDetails() As cls_FMS_BAS_Detail = New cls_FMS_BAS_Detail() {}
            Dim _strSQL As String = ""

            With typVariables
                If typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote Then
                    _typBASDetails = GetBASDetailFromInvoice(typVariables, .lBASDocTypeID_CreditNote, typInvoice, True, typConnection)
                Else
                    _typBASDetails = GetBASDetailFromInvoice(typVariables, .lBASDocTypeID_Invoice, typInvoice, False, typConnection)
                End If
            End With

            For _intLoopCount As Integer = 0 To _typBASDetails.Length - 1
                _strSQL &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(_typBASDetails(_intLoopCount), typConnection, "")
            Next

            If _strSQL <> "" Then _blnOK = typConnection.dbcConnector.ExecTransaction(_strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _blnOK
    End Function


    ''' <summary>
    ''' Service invoices and service adjustments return True without writing anything. Detail
    ''' records whose status is Reversed produce reverse statements; the others produce inserts, all
    ''' run as one batch. An empty detail list returns False.
    ''' </summary>
    Private Function InsertThaiTaxDetail(typInvoice As cls_FMS_CreditorInvoice, typCalendar As cls_FMS_GL_Calendar, bIsReverse As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim _blnOK As Boolean = False

        Try
            'exit here as no thai tax calculations for service invoice/adjustments
            If typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.ServiceInvoice Or typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.ServiceAdjustment Then
                Return True
            End If

            Dim _strSQL As String = ""
            Dim _typThaiTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

            ' AdjustmentNote records look up their tax details with the adjustment note document
            ' type, and all other records with the invoice document type.
            If typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote Then
                _typThaiTaxDetail = clsThaiTax_Detail.GetTaxDetailFromCreditorInvoice(_lAdjustNoteTypeID, typInvoice, bIsReverse, typConnection)
            Else
                _typThaiTaxDetail = clsThaiTax_Detail.GetTaxDetailFromCreditorInvoice(_lInvoiceTypeID, typInvoice, bIsReverse, typConnection)
            End If

            For _intLoopCount As Integer = 0 To _typThaiTaxDetail.Length - 1
                If _typThaiTaxDetail(_intLoopCount).Status = eThaiTaxStatus.Reversed Then
                    _strSQL &= clsThaiTax_Detail.GetSQL_Reverse_ThaiTax_Detail(_typThaiTaxDetail(_intLoopCount), typConnection) & vbNewLine & vbNewLine
                Else
                    _strSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(_typThaiTaxDetail(_intLoopCount), typConnection, "") & vbNewLine & vbNewLine
                End If
            Next

            If _strSQL <> "" Then _blnOK = typConnection.dbcConnector.ExecTransaction(_strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _blnOK

    End Function

    ''' <summary>
    ''' Builds one of three transaction shapes. A reversal reuses the existing transaction of the
    ''' invoice, or of the invoice an adjustment points to. A forward adjustment note applies
    ''' against its original invoice's transaction. A plain forward invoice starts a new
    ''' transaction. The forward update SQL, the insert, the fully-paid update and any reversal
    ''' flagging then run as one batch.
    ''' </summary>
    Private Function InsertCreditorTransaction(typInvoice As cls_FMS_CreditorInvoice, typCalendar As cls_FMS_GL_Calendar, bIsReverse As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim _strSQL As String = ""
        Dim _typCreditorTxn As New cls_CreditorTransaction()
        Dim _typInv As cls_FMS_CreditorInvoice
        Dim _strInvDate As String
        Dim _strAdjDate As String
        Dim _strSQLForwardTxns As String = ""
        Dim _blnOK As Boolean

        Try

            ' Checks on the original invoice run only for a forward adjustment; a reversal skips
            ' them.
            If typInvoice.AdjustNoteInvoiceID > 0 Then
                If bIsReverse = False Then

                    _strInvDate = ""
                    _strAdjDate = ""

                    _typInv = clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.AdjustNoteInvoiceID, typConnection, True, False)

                    _strInvDate = typConnection.mlpProcessor.FormatDate(typInvoice.InvoiceDate, "DATE_Short")
                    _strAdjDate = typConnection.mlpProcessor.FormatDate(_typInv.InvoiceDate, "DATE_Short")

                    'check that adjustment date is after invoice date!!!!!!!!!!
                    If _typInv.InvoiceDate > typInvoice.InvoiceDate Then
                        typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_1", MsgBoxStyle.Exclamation, {typInvoice.InvoiceNo, _strInvDate, _strAdjDate})
                        Return False
                    End If

                    'Will stop multi invoice adjustments - that prevent multiples of the same Invoice being selected for an
                    'Invoice Adjustment
                    If _typInv.CreditorID <> typInvoice.CreditorID Then
                        typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_2", MsgBoxStyle.Exclamation, {typInvoice.InvoiceNo})
                        Return False
                    End If

                    'Will stop an Invoice Adjustment for an unposted Invoice (ie not yet fully allocated)
                    If _typInv.InvoiceUpdated = DBConnector.YesNoType.No Then 'the InvoiceUpdated field is the posted flag. So we need to use the posted flag
                        typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_3", MsgBoxStyle.Exclamation, {typInvoice.InvoiceNo})
                        Return False
                    End If

                End If

                'adjust invoice
                _typCreditorTxn = clsCreditorTransaction.GetCreditorTransaction(_lInvoiceTypeID, typInvoice.AdjustNoteInvoiceID, typInvoice.InvoiceDate, typConnection)
            Else
                If bIsReverse Then
                    _typCreditorTxn = clsCreditorTransaction.GetCreditorTransaction(_lInvoiceTypeID, typInvoice.ID, typInvoice.InvoiceDate, typConnection)
                End If
            End If

            With _typCreditorTxn
                .AutoAllocation = DBConnector.YesNoType.Yes
                .CreditorID = typInvoice.CreditorID

                If bIsReverse Then
                    .PaymentReferenceID = typInvoice.ID
                    If typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote Then
                        .PaymentTypeID = _lAdjustNoteTypeID
                    Else
                        .PaymentTypeID = _lInvoiceTypeID
                    End If
                    ' Opening takes the previous closing balance, and the negated nett is then
                    ' added. For example, closing 110 with a reversal nett of -110 opens at 110
                    ' and closes at 0.
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount = .ClosingBalanceAmount + typInvoice.NettAmount
                    .IsReversed = DBConnector.YesNoType.Yes

                ElseIf typInvoice.AdjustNoteInvoiceID > 0 Then
                    .PaymentReferenceID = typInvoice.ID
                    .PaymentTypeID = _lAdjustNoteTypeID
                    ' An adjustment that brings the balance to zero marks the invoice fully paid
                    ' in the posting period. For example, closing 110 plus nett -110 gives 0, so
                    ' the current GL period ID is stored; otherwise the stored ID is 0.
                    If .ClosingBalanceAmount + typInvoice.NettAmount = 0 Then
                        .GLPeriodID_FullyPaid_Allocated = typCalendar.ID
                    Else
                        .GLPeriodID_FullyPaid_Allocated = 0
                    End If
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount = .ClosingBalanceAmount + typInvoice.NettAmount

                Else
                    ' A new invoice opens at 0 and closes at its nett amount, with no payment
                    ' reference.
                    .DocumentReferenceID = typInvoice.ID
                    .DocumentTypeID = _lInvoiceTypeID
                    .GLPeriodID_FullyPaid_Allocated = 0
                    .OriginalDate = typInvoice.InvoiceDate
                    .OriginalAmount = typInvoice.NettAmount
                    .OpeningBalanceAmount = 0
                    .ClosingBalanceAmount = typInvoice.NettAmount
                    .DueDate = typInvoice.DueDate
                    .PaymentReferenceID = 0
                    .PaymentTypeID = 0
                End If

                .GLPeriodID = typCalendar.ID
                .RecordDate = typInvoice.InvoiceDate
                .TransactionAmount = typInvoice.NettAmount
                .CurrencyID = typInvoice.CurrencyID
                ' The type is chosen by AdjustNoteFlag. For a flag outside the four cases,
                ' TransactionTypeID keeps whatever value the object already held.
                If Not bIsReverse Then
                    Select Case typInvoice.AdjustNoteFlag
                        Case eCreditorInvoiceRecType.Invoice
                            .TransactionTypeID = _lInvoiceTxnTypeID
                        Case eCreditorInvoiceRecType.AdjustmentNote
                            .TransactionTypeID = _lAdjustNoteTxnTypeID
                        Case eCreditorInvoiceRecType.ServiceInvoice
                            .TransactionTypeID = _lServiceInvTxnTypeID
                        Case eCreditorInvoiceRecType.ServiceAdjustment
                            .TransactionTypeID = _lServiceAdjTxnTypeID
                    End Select
                Else
                    Select Case typInvoice.AdjustNoteFlag
                        Case eCreditorInvoiceRecType.Invoice
                            .TransactionTypeID = _lReverseInvTxnTypeID
                        Case eCreditorInvoiceRecType.AdjustmentNote
                            .TransactionTypeID = _lReverseCredTxnTypeID
                        Case eCreditorInvoiceRecType.ServiceInvoice
                            .TransactionTypeID = _lServiceInvTxnTypeID
                        Case eCreditorInvoiceRecType.ServiceAdjustment
                            .TransactionTypeID = _lServiceAdjTxnTypeID
                    End Select
                End If
            End With

            _strSQLForwardTxns = clsCreditorTransaction.GetSQL_UpdateForwardTransactions(_typCreditorTxn, typConnection)
            ' The helper returns the string "-1" to signal failure; the posting stops here, before
            ' the insert statement is built.
            If _strSQLForwardTxns = "-1" Then
                Return False
            Else
                _strSQL &= _strSQLForwardTxns & vbNewLine
            End If


            _strSQL &= clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(_typCreditorTxn, typConnection, "", "")

            'Update GLPeriodIDs to indicate when the invoice was fully allocated to 0
            _strSQL &= clsCreditorTransaction.GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid(_typCreditorTxn.DocumentTypeID, _typCreditorTxn.DocumentReferenceID, True, typConnection)

            ' After the insert, a reversal also marks the earlier rows as reversed. Adjustment
            ' rows are matched by payment type and reference, and invoice rows by document type
            ' and reference.
            If bIsReverse Then
                _strSQL &= " UPDATE FMS_CreditorTransaction SET IsReversed = " & DBConnector.YesNoType.Yes
                If typInvoice.AdjustNoteInvoiceID > 0 Then
                    _strSQL &= " WHERE PaymentTypeID = " & _typCreditorTxn.PaymentTypeID
                    _strSQL &= " AND PaymentReferenceID = " & _typCreditorTxn.PaymentReferenceID & vbNewLine
                Else
                    _strSQL &= " WHERE DocumentTypeID = " & _typCreditorTxn.DocumentTypeID
                    _strSQL &= " AND DocumentReferenceID = " & _typCreditorTxn.DocumentReferenceID & vbNewLine
                End If
            End If
            ' A failure in any statement of the batch makes the whole step fail, and UpdateInvoice
            ' then skips its remaining steps.
            _blnOK = typConnection.dbcConnector.ExecTransaction(_strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _blnOK = False
        End Try
        Return _blnOK
    End Function

    ''' <summary>
    ''' Builds a monthly movement for the creditor and GL period that carries only this invoice's
    ''' amount. AdjustmentNote records go to MTDCredits and all other records to MTDInvoices. How it
    ''' combines with existing totals is left to GetSQL_Save_MonthlyMovement.
    ''' </summary>
    Private Function InsertMonthlyMovement(typInvoice As cls_FMS_CreditorInvoice, typCalendar As cls_FMS_GL_Calendar, typConnection As clsConnectionVars) As Boolean
        Dim _strSQL As String = ""
        Dim _blnOK As Boolean
        Dim _typMonthlyMovements As cls_CreditorMonthlyMovement

        Try
            _typMonthlyMovements = New cls_CreditorMonthlyMovement
            With _typMonthlyMovements
                .CreditorID = typInvoice.CreditorID
                .GLPeriodID = typCalendar.ID
                If typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote Then
                    .MTDCredits = typInvoice.NettAmount
                Else
                    .MTDInvoices = typInvoice.NettAmount
                End If
            End With

            _strSQL = clsCreditorMonthlyMovement.GetSQL_Save_MonthlyMovement(_typMonthlyMovements, typConnection)

            _blnOK = typConnection.dbcConnector.ExecTransaction(_strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _blnOK = False
        End Try
        Return _blnOK
    End Function

    ''' <summary>
    ''' The GL year comes from the posting calendar. CurrentBalance and one YTD column both carry
    ''' NettAmount: YTDCredits for an AdjustmentNote record, YTDInvoices for all others.
    ''' </summary>
    Private Function InsertYearlyMovement(typInvoice As cls_FMS_CreditorInvoice, typCalendar As cls_FMS_GL_Calendar, typConnection As clsConnectionVars) As Boolean
        Dim _strSQL As String = ""
        Dim _blnOK As Boolean
        Dim _lYearID As Long = 0
        Dim _typYearlyMovements As cls_CreditorYearlyMovement

        Try
            _typYearlyMovements = New cls_CreditorYearlyMovement
            _lYearID = typCalendar.YearID
            With _typYearlyMovements
                .CreditorID = typInvoice.CreditorID
                .GLYearID = _lYearID
                .CurrentBalance = typInvoice.NettAmount
                If typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote Then
                    .YTDCredits = typInvoice.NettAmount
                Else
                    .YTDInvoices = typInvoice.NettAmount
                End If
            End With

            _strSQL = clsCreditorYearlyMovement.GetSQL_Save_YearlyMovement(_typYearlyMovements, typConnection, True)
            _blnOK = typConnection.dbcConnector.ExecTransaction(_strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _blnOK = False
        End Try
        Return _blnOK
    End Function

    ''' <summary>
    ''' Checks every invoice in a first pass and returns False at the first failure, before any
    ''' invoice is reversed. The second pass reverses the invoices one by one, each in its own
    ''' transaction, and returns True whatever the individual results.
    ''' </summary>
    Public Shared Function ReverseInvoiceUpdate(lstInvoiceIDs As List(Of Long), typConnection As clsConnectionVars) As Boolean
        Dim _typInvoices As New List(Of cls_FMS_CreditorInvoice)
        Dim _typInvoice As cls_FMS_CreditorInvoice
        Dim _strSQL As String = ""
        Dim _dtsDataset As DataSet


        Dim _lstGLCalendarListIDs As New List(Of Long)
        Dim _typGLCalendar As cls_FMS_GL_Calendar

        Try

            Dim _typInvoiceUpdate As New clsCreditorInvoiceUpdate(typConnection)
            Dim _typVariables As New clsCreditorInvoiceUpdate_Variables(typConnection)

            For _intLoopCount As Integer = 0 To lstInvoiceIDs.Count - 1
                _typInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lstInvoiceIDs(_intLoopCount), typConnection, False, True)

                'Check that the invoice record is in a final state
                If _typInvoice.StatusID <> clsParamVar.GetID(typConnection, "INVOICE_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False) Then
                    typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_5", MsgBoxStyle.Exclamation, {_typInvoice.InvoiceNo})
                    Return False
                End If

                ' The allocation check applies only to plain invoices, not to adjustment notes.
                If _typInvoice.AdjustNoteInvoiceID = 0 Then
                    'Check that the Invoice is not being reversed after it has been allocated
                    _strSQL = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_CreditorTransaction"
                    _strSQL &= " WHERE DocumentReferenceID = " & _typInvoice.ID
                    _strSQL &= " AND DocumentTypeID = " & clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 8, ManageParameters.ReturnTypes.NumField1, False)
                    _strSQL &= " ORDER BY RecordDate DESC, ID DESC"
                    _dtsDataset = typConnection.dbcConnector.GetDataSet(_strSQL)

                    ' No transaction rows allows the reversal. A query error is reported, but the
                    ' loop goes on with this invoice.
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(_dtsDataset)
                        Case DBConnector.TrueFalseErrorType.True
                            'Do nothing.
                        Case DBConnector.TrueFalseErrorType.False
                            ' The latest transaction's closing balance must still equal the nett
                            ' amount. For example, nett 110 with a closing balance of 60 means
                            ' part was allocated, so the whole batch stops.
                            If _dtsDataset.Tables(0).Rows(0)("ClosingBalanceAmount") <> _typInvoice.NettAmount Then
                                'Wont be able to reverse the Invoice as it has been partially allocated
                                Dim _strClosingBalance As String = ""
                                Dim _strNettAmount As String = ""

                                _strClosingBalance = typConnection.mlpProcessor.FormatNumber(_dtsDataset.Tables(0).Rows(0)("ClosingBalanceAmount"), "Currency")
                                _strNettAmount = typConnection.mlpProcessor.FormatNumber(_typInvoice.NettAmount, "Currency")

                                typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_6", MsgBoxStyle.Exclamation, {_typInvoice.InvoiceNo, _strClosingBalance, _strNettAmount})
                                Return False
                            End If

                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End Select
                End If

                ' Each distinct GL period is loaded and checked once; periods that pass are
                ' remembered for later invoices.
                If _lstGLCalendarListIDs.Contains(_typInvoice.GLPeriodID) = False Then
                    _typGLCalendar = clsGL_Calendar.GetFMS_GL_Calendar(_typInvoice.GLPeriodID, typConnection)

                    If _typGLCalendar.CreditorsInvoicesStatusID <> clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False) Then
                        typConnection.chlHandler.MLMsg_Handler("clsCreditorInvoiceUpdate_7", MsgBoxStyle.Exclamation, {_typInvoice.InvoiceNo, _typGLCalendar.GLPeriod})
                        Return False
                    Else
                        _lstGLCalendarListIDs.Add(_typInvoice.GLPeriodID)
                    End If
                End If

                ' Negating these amounts makes every later posting subtract. For example, nett 110
                ' becomes -110, so the creditor transaction goes from 110 to 0, and the
                ' distribution check compares -110 with the raw sum.
                _typInvoice.NettAmount *= -1
                _typInvoice.GrossAmount *= -1
                _typInvoice.TaxAmount *= -1
                _typInvoice.Discount *= -1
                _typInvoice.BasGSTFreeAmount *= -1
                _typInvoices.Add(_typInvoice)
            Next

            For _intLoopCount As Integer = 0 To _typInvoices.Count - 1
                ' bInTransaction is False, so each invoice commits or rolls back by itself, and
                ' one failure does not undo the invoices reversed before it.
                _typInvoiceUpdate.UpdateInvoice(_typVariables, _typInvoices(_intLoopCount).ID, False, typConnection, _typInvoices(_intLoopCount), True)
            Next

            Return True

        Catch ex As Exception
            ' A transaction is rolled back here even if none was begun in this method.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
End Class
