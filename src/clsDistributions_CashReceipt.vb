' Posts a batch of cash receipts to the general ledger under one new journal, and can later undo
' that posting by clearing the receipts' distributed flags. GenerateDistributions builds the
' journal header through GetSaveJournalHeader and inserts it inside a database transaction. For
' each listed receipt it then checks the totals, inserts the distribution lines and marks the
' receipt distributed, all in that same transaction. Journal detail and the header's amount and
' date are written last, and the work is committed only when every step succeeded and at least one
' receipt was posted. CancelJournal resets the flag for every receipt referenced by a given
' journal's distribution lines.
Option Strict On
Option Explicit On


Public Class clsDistributions_CashReceipt

    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Builds an unsaved journal header for the open GL period containing today, with journal type
    ''' and review status looked up from parameters, created and approved by the current user. Any
    ''' failed lookup exits early and returns the header as first constructed, and the caller
    ''' detects this through its JournalTypeID check.
    ''' </summary>
    Private Shared Function GetSaveJournalHeader(lDocTypeID As Long, typConnection As clsConnectionVars) As cls_FMS_JournalHeader

        GetSaveJournalHeader = New cls_FMS_JournalHeader

        Try

            Dim typCalendar As New cls_FMS_GL_Calendar
            Dim lJournalTypeID As Long
            Dim lReviewProcessStatusID As Long

            ' Finds the GL period containing the current date, filtered on period status; without
            ' one, no header field is filled.
            If clsGL_CalendarFunction.GetGLPeriodID(Now, typCalendar, True, typConnection,
                    eGLPeriodStatusField.PeriodStatus) = False Then Exit Function

            lJournalTypeID = CLng(typConnection.prmParameters.GetParamID("JOURNAL_TYPE", ,
                            CStr(5), SearchParam_SortByTypes.ID))

            If lJournalTypeID < 1 Then Exit Function

            lReviewProcessStatusID = CLng(typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ,
                            CStr(1), SearchParam_SortByTypes.ID))

            If lReviewProcessStatusID < 1 Then Exit Function

            With GetSaveJournalHeader
                .Active = DBConnector.YesNoType.Yes
                .CreatedByID = typConnection.chlHandler.UserID
                .CreatedDate = Now
                .ApprovedByID = typConnection.chlHandler.UserID
                .ApprovedDate = .CreatedDate
                ' Batch number, journal number and reference start blank, and the posted-by and
                ' reversal IDs start at zero for the insert.
                .BatchNo = ""
                .JournalDate = Now
                .GL_PeriodID = typCalendar.ID
                .JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID).Description
                .JournalNo = ""
                .JournalReference = ""
                .JournalTypeID = lJournalTypeID
                .PostedByID = 0
                .ReverseJournalReferenceID = 0
                .ReviewProcessStatusID = lReviewProcessStatusID
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Posts every listed receipt not yet distributed into one new journal within a single
    ''' transaction. Returns True on success, when the table is empty, or when every receipt was
    ''' already distributed. Returns False and rolls back on any failure. The new journal ID is
    ''' appended to lstPreviewJournalIDs only after a successful commit.
    ''' </summary>
    Public Function GenerateDistributions(dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions

        GenerateDistributions = False

        Dim bolOK As Boolean = False
        Dim lGLPeriodID As Long

        Try

            Dim intRow As Integer
            Dim lRecID As Long
            Dim typCR As cls_FMS_CashReceiptsHeader
            Dim typCalendar As New cls_FMS_GL_Calendar
            Dim typDist() As cls_FMS_DistributionDetail
            Dim strSQL As String = ""
            Dim typJournal As cls_FMS_JournalHeader
            Dim dec_HeaderAmount As Double = 0
            Dim lDocTypeID As Long
            Dim lCount As Long = 0
            Dim dtDate As Date
            Dim j_ID As Long = 0

            ' Document reference type stored on every distribution line of this run.
            lDocTypeID = CLng(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ,
                                            CStr(3), SearchParam_SortByTypes.ID))

            ' The bar's maximum is the full row count, but it only advances for rows actually
            ' posted, so skipped rows leave it short of full.
            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & CStr(dtlTable.Rows.Count)

            Application.DoEvents()

            Dim dtl As DataTable

            dtl = dtlTable

            If dtl.Rows.Count > 0 Then

                ' The header is built before the transaction opens; a JournalTypeID above zero is
                ' what shows it was filled.
                typJournal = GetSaveJournalHeader(lDocTypeID, typConnection)

                bolOK = typConnection.dbcConnector.BeginTransaction()

                If bolOK = True Then bolOK = typJournal.JournalTypeID > 0

                If bolOK = True Then

                    strSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbNewLine & vbNewLine

                    bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                    ' The identity of the inserted header becomes the JournalHeaderID of every
                    ' distribution line and the target of the later detail and amount updates; a
                    ' value below 1 aborts the run.
                    j_ID = typConnection.dbcConnector.Identity

                End If

                If j_ID < 1 Then bolOK = False

                If bolOK = True Then

                    For intRow = 0 To dtl.Rows.Count - 1

                        lRecID = CLng(dtl.Rows(intRow)("ID"))

                        typCR = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lRecID, typConnection)

                        ' When the currency module is installed and the receipt has a currency
                        ' (CurrencyID above zero), its lines come from the details loader; every
                        ' other case uses the plain line loader.
                        If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.CurrencyModule, typConnection, False) = True Then
                            If typCR.CurrencyID > 0 Then
                                typCR.Details = clsCashReceiptsLines.GetCashReceiptLinesDetails(lRecID, typConnection)
                            Else
                                typCR.Details = clsCashReceiptsLines.GetCashReceiptLines(typCR.ID, typConnection, False)
                            End If
                        Else
                            typCR.Details = clsCashReceiptsLines.GetCashReceiptLines(typCR.ID, typConnection, False)
                        End If

                        Dim dec_CheckTotal As Decimal = CDec(0)

                        ' The receipt must balance: line payments plus withholding tax plus
                        ' unallocated cash must equal its total. Example: a total of 1,000 with
                        ' payments of 700 and 200, 50 withholding and 50 unallocated gives 1,000
                        ' and passes. With no unallocated cash the sum is 950, and the whole run
                        ' stops and rolls back.
                        For Each typLines As cls_FMS_CashReceiptsLines In typCR.Details

                            dec_CheckTotal = dec_CheckTotal + typLines.AmountPaid + typLines.WithholdingTaxAmount

                        Next

                        If typCR.TotalAmount <> (dec_CheckTotal + typCR.UnAllocatedCash) Then

                            typConnection.chlHandler.MLMsg_Handler(
                            "clsDistributions_CashReceipt_1", MsgBoxStyle.Exclamation,
                            {typConnection.mlpProcessor.FormatNumber(CDbl(typCR.TotalAmount), "Currency"),
                            typConnection.mlpProcessor.FormatNumber(CDbl(dec_CheckTotal), "Currency"), typCR.ReceiptNo})

                            bolOK = False

                            Exit For

                        End If

                        ' Adjustments are attached to the receipt before it is handed to the
                        ' distribution builder below.
                        typCR.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(lRecID, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection)

                        ' The last row posted decides the period used for the calendar check and the
                        ' header update.
                        If typCR.IsDistributed = DBConnector.YesNoType.No Then lGLPeriodID = typCR.GLPeriodID

                        If typCR.IsDistributed = DBConnector.YesNoType.No Then

                            ' dtDate keeps the latest receipt date among posted rows; it starts at
                            ' the Date default, so the first posted receipt always replaces it.
                            If typCR.ReceiptDate > dtDate Then
                                dtDate = typCR.ReceiptDate
                            End If

                            ' A receipt yielding no distribution lines is treated as an error that
                            ' aborts the whole run.
                            typDist = gcsiClient.GeneralLedger.GetDistributionDetail_CashReceipt(lDocTypeID, j_ID, lGLPeriodID, typCR)

                            If typDist.Length = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("clsDistributions_CashReceipt_2", MsgBoxStyle.Exclamation, {typCR.ReceiptNo})

                                bolOK = False

                                Exit For
                            End If

                            strSQL = ""

                            ' Only positive amounts add to the header total, so a balanced pair
                            ' counts once. Example: lines of +500 and -500 add 500 to
                            ' dec_HeaderAmount.
                            For intLoop As Integer = 0 To typDist.Length - 1

                                If typDist(intLoop).Amount > CDec(0) Then dec_HeaderAmount += CDbl(typDist(intLoop).Amount)

                                strSQL = strSQL & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typDist(intLoop), typConnection) & vbNewLine

                            Next intLoop

                            ' The distribution inserts and the distributed-flag update go out as
                            ' one batch in the open transaction, so a receipt cannot be left with
                            ' lines but no flag.
                            strSQL = strSQL & clsCashReceiptsHeader.GetSQL_UpdateCashReceiptDistributedFlag(lRecID, DBConnector.YesNoType.Yes, typConnection) & vbNewLine & vbNewLine

                            bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                            If bolOK = False Then Exit For

                            lCount = lCount + 1

                            prgProgress.Increment(1)

                            lblProgress.Text = (intRow + 1) & " / " & CStr(dtl.Rows.Count)

                            Application.DoEvents()

                        End If

                    Next intRow

                End If

                ' The calendar is read for the last posted period even after a failure;
                ' lGLPeriodID stays at zero when no row was posted.
                typCalendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)

                ' A journal date outside that period falls back to the period start. Example: a
                ' latest receipt dated after PeriodEndDate, or no posted row leaving dtDate at its
                ' default, both give PeriodStartDate.
                If dtDate < typCalendar.PeriodStartDate Or dtDate > typCalendar.PeriodEndDate Then dtDate = typCalendar.PeriodStartDate

                If bolOK = True Then

                    ' Journal detail is generated from the distribution lines already inserted
                    ' under j_ID, so this step must follow the row loop.
                    strSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(j_ID, typConnection) & vbNewLine & vbNewLine

                    bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                End If

                If bolOK = True Then

                    strSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(CDec(dec_HeaderAmount), j_ID, dtDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine

                    bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                End If

                If bolOK = True Then

                    ' When every row was already distributed, the header insert is rolled back and
                    ' no journal ID is reported, yet the result stays True.
                    If lCount > 0 Then

                        bolOK = typConnection.dbcConnector.CommitTransaction

                        If bolOK = True Then lstPreviewJournalIDs.Add(j_ID)

                    Else

                        typConnection.dbcConnector.RollbackTransaction()

                    End If

                Else

                    typConnection.dbcConnector.RollbackTransaction()

                    ' Validation failures were already shown by message; only a stored connector
                    ' exception is reported here.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then

                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    End If

                End If

            Else

                bolOK = True

            End If

            ' The progress controls are hidden only on failure and stay visible after success.
            If bolOK = False Then

                prgProgress.Visible = False
                lblProgress.Visible = False

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        GenerateDistributions = bolOK

    End Function

    ''' <summary>
    ''' Undoes a journal's effect on cash receipts by setting IsDistributed back to No for each
    ''' distinct receipt its distribution lines reference. An empty result is reported and returns
    ''' False. Updates run through ExecTransaction; this method itself neither begins, commits nor
    ''' rolls back a transaction and deletes no rows.
    ''' </summary>
    Public Shared Function CancelJournal(typJournal As cls_FMS_JournalHeader, typConnection As clsConnectionVars) As Boolean

        CancelJournal = False

        Try

            Dim strSQL As String = ""
            Dim dtlDist As DataSet
            Dim intLoop As Integer
            Dim lCR_ID As Long

            strSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            strSQL += " WHERE JournalHeaderID = " & CStr(typJournal.ID)

            dtlDist = typConnection.dbcConnector.GetDataSet(strSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtlDist) = DBConnector.TrueFalseErrorType.True Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Function

            End If

            strSQL = ""

            ' DISTINCT yields one reset per receipt even when a receipt has many distribution
            ' lines.
            For intLoop = 0 To dtlDist.Tables(0).Rows.Count - 1

                lCR_ID = CLng(dtlDist.Tables(0).Rows(intLoop)("DocumentRefID"))

                strSQL = strSQL & clsCashReceiptsHeader.GetSQL_UpdateCashReceiptDistributedFlag(lCR_ID, DBConnector.YesNoType.No, typConnection) & vbNewLine & vbNewLine

            Next

            CancelJournal = typConnection.dbcConnector.ExecTransaction(strSQL)

            If CancelJournal = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
