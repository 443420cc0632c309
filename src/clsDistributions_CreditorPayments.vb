' Posts distributions for a batch of creditor payments into one mass-transactions journal, all
' inside a single database transaction. GenerateDistributions gets a journal header from
' GetSaveJournalHeader and inserts it. For each payment row it then loads the lines, withholding
' tax and adjustments, checks that the header balances against the lines, and appends unallocated
' amounts through AddUnallocatedMoneyToDetailsForDistribution. It then writes the distribution
' rows and the distributed flag. After the loop it builds journal details from those rows, stamps
' the journal amount and date, and commits only when at least one payment was posted.
' CancelJournal clears the distributed flag on each distinct payment referenced by a journal's
' distribution rows.
Imports Pricing

''' <summary>
''' Calculates distributions for Creditor Payments
''' </summary>
Public Class clsDistributions_CreditorPayments
    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Calculates distributions for creditor payments
    ''' </summary>
    Public Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions
        ' Success flag that gates every later step; each database step reassigns it, and the
        ' method returns whatever it holds at the end.
        Dim blnGenerateJournals As Boolean = False
        Try
            Dim lngDocID As Long
            Dim typCreditorPaymentsHeader As cls_FMS_CreditorPaymentsHeader
            Dim typTmpCreditorPaymentsHeader As cls_FMS_DistributionDetail()
            Dim lngGLPeriodID As Long
            Dim typGLPeriod As New cls_FMS_GL_Calendar
            Dim typJournal As cls_FMS_JournalHeader
            Dim strBalancedSQL As String = ""
            Dim dblJournalAmount As Decimal = 0.0
            Dim dblTotalAmount As Decimal = 0.0
            Dim lngRowsPerformed As Long = 0
            Dim dtmJournalDate As Date = Nothing
            Dim lngLastJournalHeaderID As Long = 0
            Dim lngDocumentRefType As Long

            ' Parameter ID for the creditor-payment document reference type, passed both to the
            ' header builder and to the distribution generator so the rows are tagged with this
            ' document type.
            lngDocumentRefType = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(eDocumentReferenceType.Creditor_Payment), SearchParam_SortByTypes.ID)

            ' The bar's maximum is the input row count, but it advances only for payments actually
            ' posted, so already-distributed payments leave it short of the maximum.
            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dtlTable.Rows.Count
            Application.DoEvents()

            With dtlTable
                If .Rows.Count > 0 Then
                    ' The header is built before the transaction opens; a JournalTypeID below 1
                    ' means GetSaveJournalHeader stopped early (no current period or a missing
                    ' parameter), and that blocks all posting.
                    typJournal = GetSaveJournalHeader(lngDocumentRefType, typConnection)
                    blnGenerateJournals = typConnection.dbcConnector.BeginTransaction()
                    If blnGenerateJournals = True Then
                        blnGenerateJournals = (typJournal.JournalTypeID > 0)
                    End If
                    If blnGenerateJournals = True Then
                        ' The header insert runs as its own batch so that Identity, read next,
                        ' returns the new journal ID that every distribution row and the later
                        ' header updates depend on.
                        strBalancedSQL = strBalancedSQL & clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & VbNewLine & vbNewLine
                        blnGenerateJournals = typConnection.dbcConnector.ExecTransaction(strBalancedSQL)
                        lngLastJournalHeaderID = typConnection.dbcConnector.Identity
                    End If
                    ' Treats an insert that reported success but produced no identity as a
                    ' failure.
                    If lngLastJournalHeaderID < 1 Then blnGenerateJournals = False
                    ' The ID is added even when it is 0 or the run later fails, so callers can
                    ' receive a non-positive or rolled-back ID in the preview list.
                    lstPreviewJournalIDs.Add(lngLastJournalHeaderID)
                    If blnGenerateJournals = True Then
                        ' Payments are processed in table order; any failure leaves the loop, and
                        ' the later rollback discards everything, including the journal header.
                        For i As Integer = 0 To .Rows.Count - 1
                            lngDocID = CLng(.Rows(i).Item("ID"))
                            typCreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lngDocID, typConnection)
                            ' Which line loader runs depends on two conditions: the
                            ' foreign-currency module must be installed and the payment must carry
                            ' a currency.
                            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.mdlFinancials_Foreign_Currency, typConnection, False) = True AndAlso typCreditorPaymentsHeader.CurrencyID > 0 Then
                                typCreditorPaymentsHeader.Details = clsCreditorPaymentsLines.GetCreditorPaymentsLinesDetails(typCreditorPaymentsHeader.ID, typConnection)
                            Else
                                typCreditorPaymentsHeader.Details = clsCreditorPaymentsLines.GetCreditorPaymentsLines(typCreditorPaymentsHeader.ID, typConnection)
                            End If
                            typCreditorPaymentsHeader.WithholdingTax = clsWithholdingTax.GetWithholdingTax(typCreditorPaymentsHeader.ID, eWTReferenceType.Creditor_Payment, typConnection)
                            typCreditorPaymentsHeader.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(typCreditorPaymentsHeader.ID, ePaymentAdjustmentRefType.Creditor_Payment, typConnection)
                            ' Balance rule: the lines' paid, withholding-tax and adjustment
                            ' amounts must sum to the header total plus unallocated cash plus
                            ' header withholding tax plus non-additional adjustments. Example:
                            ' total 900, unallocated 100, WHT 50, adjustments 0 gives 1050, so the
                            ' lines must sum to 1050.
                            Dim decSumDetails As Decimal = 0
                            For Each detLine In typCreditorPaymentsHeader.Details
                                decSumDetails = decSumDetails + detLine.AmountPaid + detLine.WithholdingTaxAmount + detLine.Adjustments
                            Next
                            Dim decWHTAdjusted As Decimal = 0
                            For Each wht In typCreditorPaymentsHeader.WithholdingTax
                                decWHTAdjusted = decWHTAdjusted + wht.WTAmount
                            Next
                            Dim decPaymentAdjusted As Decimal = 0
                            For Each pa In typCreditorPaymentsHeader.Adjustments
                                ' Adjustments flagged as additional are left out of the
                                ' header-side total.
                                If pa.Additional = DBConnector.YesNoType.No Then
                                    decPaymentAdjusted = decPaymentAdjusted + pa.Amount
                                End If
                            Next
                            dblTotalAmount = typCreditorPaymentsHeader.TotalAmount + typCreditorPaymentsHeader.UnAllocatedCash + decWHTAdjusted + decPaymentAdjusted
                            ' Exact Decimal equality; any mismatch shows both formatted figures,
                            ' marks failure and abandons the whole batch rather than skipping the
                            ' one payment.
                            If dblTotalAmount = decSumDetails Then
                                typCreditorPaymentsHeader.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(lngDocID, ePaymentAdjustmentRefType.Creditor_Payment, typConnection)
                                ' The GL period is overwritten by each undistributed payment, so
                                ' the journal ends up with the period of the last such payment in
                                ' the batch.
                                If typCreditorPaymentsHeader.IsDistributed = DBConnector.YesNoType.No Then lngGLPeriodID = typCreditorPaymentsHeader.GLPeriodID
                                If typCreditorPaymentsHeader.IsDistributed = DBConnector.YesNoType.No Then
                                    ' The journal date becomes the latest payment date among
                                    ' posted payments; it starts from Nothing, the minimum Date,
                                    ' so the first payment always replaces it.
                                    If typCreditorPaymentsHeader.PaymentDate > dtmJournalDate Then dtmJournalDate = typCreditorPaymentsHeader.PaymentDate
                                    ' Unallocated cash and adjustment must be appended as extra
                                    ' lines before the distribution generator reads Details, so
                                    ' that they get distributed too.
                                    blnGenerateJournals = AddUnallocatedMoneyToDetailsForDistribution(typCreditorPaymentsHeader, typConnection)
                                    typTmpCreditorPaymentsHeader = gcsiClient.GeneralLedger.GetDistributionDetail_CreditorPayments(lngDocumentRefType, lngLastJournalHeaderID, lngGLPeriodID, typCreditorPaymentsHeader)
                                    ' An empty distribution result is treated as failure for the
                                    ' entire batch.
                                    If typTmpCreditorPaymentsHeader.Length = 0 Then
                                        blnGenerateJournals = False
                                        Exit For
                                    End If
                                    ' The buffer is reset for each payment, so a payment's
                                    ' distribution rows and its distributed flag execute together
                                    ' in one batch.
                                    strBalancedSQL = ""
                                    For k As Integer = 0 To typTmpCreditorPaymentsHeader.Length - 1
                                        ' Only positive amounts are added. Example: rows of +500
                                        ' and -500 add 500 to the journal amount.
                                        If typTmpCreditorPaymentsHeader(k).Amount > 0 Then dblJournalAmount += typTmpCreditorPaymentsHeader(k).Amount
                                        strBalancedSQL = strBalancedSQL & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typTmpCreditorPaymentsHeader(k), typConnection) & VbNewLine
                                    Next
                                    ' The flag is set in the same batch as the rows, so a payment
                                    ' is marked distributed only if its rows were inserted.
                                    strBalancedSQL = strBalancedSQL & clsCreditorPaymentsHeader.GetSQL_UpdateCreditorPaymentsDistributedFlag(lngDocID, DBConnector.YesNoType.Yes, typConnection) & VbNewLine & vbNewLine
                                    blnGenerateJournals = typConnection.dbcConnector.ExecTransaction(strBalancedSQL)
                                    If blnGenerateJournals = False Then Exit For
                                    lngRowsPerformed += 1
                                    prgProgress.Increment(1)
                                    ' The label shows the row position, not the number posted, so
                                    ' it can run ahead of the bar when payments are skipped.
                                    lblProgress.Text = i + 1 & " / " & dtlTable.Rows.Count
                                    Application.DoEvents()
                                End If
                            Else
                                typConnection.chlHandler.MLMsg_Handler("clsDistributions_CreditorPayments_1", MsgBoxStyle.Exclamation, typConnection.mlpProcessor.FormatNumber(dblTotalAmount, "Currency"), typConnection.mlpProcessor.FormatNumber(decSumDetails, "Currency"))
                                blnGenerateJournals = False
                                Exit For
                            End If
                        Next
                    End If
                    ' If no undistributed payment was reached, the period ID is still 0 and this
                    ' lookup is made with 0.
                    typGLPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lngGLPeriodID, typConnection)
                    ' Dates outside the GL period of the last payment posted fall back to that
                    ' period's start date.
                    If dtmJournalDate < typGLPeriod.PeriodStartDate Or dtmJournalDate > typGLPeriod.PeriodEndDate Then dtmJournalDate = typGLPeriod.PeriodStartDate
                    If blnGenerateJournals Then
                        ' Journal detail rows are generated from the distribution rows already
                        ' stored under this journal ID, so this step must come after the loop.
                        strBalancedSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lngLastJournalHeaderID, typConnection) & VbNewLine & vbNewLine
                        blnGenerateJournals = typConnection.dbcConnector.ExecTransaction(strBalancedSQL)
                    End If
                    If blnGenerateJournals = True Then
                        ' Writes the positive-side total, the clamped date and the period onto the
                        ' header inserted at the start.
                        strBalancedSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(dblJournalAmount, lngLastJournalHeaderID, dtmJournalDate, lngGLPeriodID, typConnection) & VbNewLine & vbNewLine
                        blnGenerateJournals = typConnection.dbcConnector.ExecTransaction(strBalancedSQL)
                    End If

                    If blnGenerateJournals = True Then
                        ' When no payment was posted, the transaction is rolled back even though
                        ' no step failed, which discards the empty header; the method still
                        ' returns True.
                        If lngRowsPerformed > 0 Then
                            blnGenerateJournals = typConnection.dbcConnector.CommitTransaction
                        Else
                            typConnection.dbcConnector.RollbackTransaction()
                        End If
                    Else
                        typConnection.dbcConnector.RollbackTransaction()
                        ' Reports the connector's last error; after a balance mismatch this
                        ' follows the mismatch message.
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                Else
                    ' An empty table counts as success, with no transaction opened and nothing
                    ' written.
                    blnGenerateJournals = True
                End If
                ' The progress controls are hidden only on failure; on success they stay visible
                ' for the caller to handle.
                If blnGenerateJournals = False Then
                    prgProgress.Visible = False
                    lblProgress.Visible = False
                End If
            End With

        Catch ex As Exception
            ' Any exception rolls back the whole batch, including the journal header.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnGenerateJournals
    End Function

    ''' <summary>
    ''' Builds an unsaved header dated now in the current GL period. When the period or a parameter
    ''' lookup fails, it returns a header with JournalTypeID left unset, which the caller rejects.
    ''' </summary>
    Private Shared Function GetSaveJournalHeader(ByVal lDocTypeID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader
        Dim typJournal As New cls_FMS_JournalHeader

        Try

            Dim typGLPeriod As New cls_FMS_GL_Calendar
            ' The current period is found from the system clock, not from the payments being
            ' posted; GenerateDistributions later overwrites the period and date.
            Dim blnGLPeriodFound As Boolean = clsGL_CalendarFunction.GetGLPeriodID(Now, typGLPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus)
            If blnGLPeriodFound = False Then
                typConnection.chlHandler.MLMsg_Handler("CurrentPeriodNotFound", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            ' Exit Try skips all field assignments, so the returned header keeps its defaults.
            Dim lngJournalType As Long = typConnection.prmParameters.GetParamID("JOURNAL_TYPE", SearchParam_Types.NumField1, CStr(eJournalType.Mass_Transactions_Journal), SearchParam_SortByTypes.ID)
            If lngJournalType < 1 Then Exit Try

            Dim lngProcessStatus As Long = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.NumField1, CStr(eJournalReviewProcessStatus.Posted), SearchParam_SortByTypes.ID)
            If lngProcessStatus < 1 Then Exit Try

            ' Created and approved by the current user at the same timestamp and given the posted
            ' review status, with PostedByID 0 and a blank number and reference.
            typJournal.Active = DBConnector.YesNoType.Yes
            typJournal.CreatedByID = typConnection.chlHandler.UserID
            typJournal.CreatedDate = Now
            typJournal.ApprovedByID = typConnection.chlHandler.UserID
            typJournal.ApprovedDate = typJournal.CreatedDate
            typJournal.BatchNo = ""
            typJournal.JournalDate = Now
            typJournal.GL_PeriodID = typGLPeriod.ID
            typJournal.JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lngJournalType).Description
            typJournal.JournalNo = ""
            typJournal.JournalReference = ""
            typJournal.JournalTypeID = lngJournalType
            typJournal.PostedByID = 0
            typJournal.ReverseJournalReferenceID = 0
            typJournal.ReviewProcessStatusID = lngProcessStatus
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typJournal
    End Function

    ''' <summary>
    ''' Adds the unallocated cash and adjustment amounts as extra detail rows for distribution
    ''' </summary>
    Public Shared Function AddUnallocatedMoneyToDetailsForDistribution(ByRef typCreditorPaymentsHeader As cls_FMS_CreditorPaymentsHeader, _
                                                                       ByVal typConnection As clsConnectionVars) As Boolean
        ' Each non-zero unallocated amount grows Details by one slot and fills the new last
        ' element; ReDim Preserve keeps the existing lines. Example: with 3 lines and unallocated
        ' cash 100, Details becomes 4 lines and the last has AmountPaid -100. If Details is
        ' Nothing, reading Length throws and the method returns False.
        Dim blnSuccess As Boolean = False
        Try
            With typCreditorPaymentsHeader
                If .UnAllocatedCash <> 0 Then
                    ReDim Preserve .Details(.Details.Length)
                    ' The new slot starts as Nothing after ReDim, so it must be created before its
                    ' fields are set.
                    .Details(.Details.Length - 1) = New cls_FMS_CreditorPaymentsLines
                    With .Details(.Details.Length - 1)
                        .AmountPaid = typCreditorPaymentsHeader.UnAllocatedCash * -1
                        .CreditorPaymentsHeaderID = 0
                        .PaymentReference = ""
                        .DocRefID = 0
                        .DocRefTypeID = 0
                        ' Zero IDs mark these as synthetic lines that are not tied to a stored
                        ' payment line or document.
                        .ID = 0
                    End With
                End If

                ' The unallocated adjustment goes into the Adjustments field of its own line,
                ' separate from any unallocated-cash line, and is negated the same way.
                If .UnAllocatedAdjustment <> 0 Then
                    ReDim Preserve .Details(.Details.Length)
                    .Details(.Details.Length - 1) = New cls_FMS_CreditorPaymentsLines
                    With .Details(.Details.Length - 1)
                        .Adjustments = typCreditorPaymentsHeader.UnAllocatedAdjustment * -1
                        .CreditorPaymentsHeaderID = 0
                        .PaymentReference = ""
                        .DocRefID = 0
                        .DocRefTypeID = 0
                        .ID = 0
                    End With
                End If
            End With
            blnSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Cancels the Journal - i.e. sets Distributed flag to zero.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False
        Dim blnSQLSuccess As Boolean
        Try
            Dim strSQL As String = ""
            ' Distinct avoids resetting the same payment once per distribution row when a payment
            ' has several rows in the journal.
            strSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            strSQL &= " WHERE JournalHeaderID = " & typJournal.ID

            Dim dstProcess As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' A DatasetIsEmpty result of -1 is treated as a query failure, and the method returns
            ' False.
            If CInt(typConnection.dbcConnector.DatasetIsEmpty(dstProcess)) = -1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If
            Dim intRow As Integer
            Dim lngDocID As Long
            strSQL = ""
            For intRow = 0 To dstProcess.Tables(0).Rows.Count - 1
                lngDocID = CLng(dstProcess.Tables(0).Rows(intRow).Item("DocumentRefID"))
                ' All flag resets are concatenated into one batch so they succeed or fail
                ' together.
                strSQL = strSQL & clsCreditorPaymentsHeader.GetSQL_UpdateCreditorPaymentsDistributedFlag(lngDocID, DBConnector.YesNoType.No, typConnection) & VbNewLine & vbNewLine
            Next
            ' A journal with no distribution rows returns success without executing anything.
            If strSQL = "" Then
                blnSQLSuccess = True
            Else
                ' Only the payments' distributed flags change here; the journal header and its
                ' distribution rows are left untouched.
                blnSQLSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If blnSQLSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSQLSuccess
    End Function

End Class
