' Posts a batch of invoices into one preview general-ledger journal inside a single database
' transaction, and can later clear the distributed flag of the invoices a journal covers.
' GenerateDistributions drives the work. It loads the shared run-type IDs once and refreshes
' sales-order fields on invoice headers. It then inserts a journal header and, for each
' undistributed invoice in preview status, picks a distribution builder from the invoice's
' NumField10 run type. Each invoice's lines are inserted and the invoice is flagged as distributed
' only if the lines on the trade-debtors account add up to the invoice total. Journal detail and
' the header totals are then built from those lines, and the work is committed only when at least
' one invoice got through. TradeDebtorsAccount reads the shared fields, so InitialiseVariables
' must have run before it is called.
Option Strict Off
Option Explicit On

Imports DBConnector.DBConnectorClass
Imports DBConnector

Public Class clsDistributions_Invoice
    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Shared cache of INVOICE_RUN_TYPE parameter IDs, filled by InitialiseVariables and matched
    ''' against each invoice's NumField10 in GenerateDistributions. A value of 0 means no matching
    ''' parameter row was found.
    ''' </summary>
    Private Shared _lInvoiceTypeID_Consignment As Long
    Private Shared _lInvoiceTypeID_Manual As Long
    Private Shared _lServiceInvoiceTypeID_Manual As Long
    Private Shared _lCreditNotesTypeID_Manual As Long
    Private Shared _lServiceCreditNotesTypeID_Manual As Long
    Private Shared _lInvoiceTypeID_WMS As Long
    Private Shared _lInvoiceTypeID_IMS As Long
    Private Shared _lInvoiceTypeID_SalesOrder As Long
    ''' <summary>
    ''' Fallback debtors account used by TradeDebtorsAccount. It is passed to the GeneralLedger call
    ''' in InitialiseVariables and is not assigned anywhere else in this class.
    ''' </summary>
    Private Shared _lTradeDebtorsGLAccountID As Long
    ''' <summary>
    ''' Debtor defaults read by TradeDebtorsAccount for the TRADEDEBTOR_BY_CUSTGROUP setting. It
    ''' stays Nothing until InitialiseVariables has run.
    ''' </summary>
    Private Shared _typDebtorDefaults As clsDefaultValueVar

    ''' <summary>
    ''' Maps each INVOICE_RUN_TYPE row to a shared field by its NumField1 code, then loads the
    ''' trade-debtors account and debtor defaults. Errors are reported rather than rethrown, so the
    ''' fields can be left partly filled. The consignment ID serves as the loaded marker, so if no
    ''' consignment row exists the whole load repeats on every call.
    ''' </summary>
    Private Shared Sub InitialiseVariables(ByVal typConnection As clsConnectionVars)
        Try

            'We only want to do this once
            If _lInvoiceTypeID_Consignment > 0 Then
                'Already done
                Exit Sub
            End If

            Dim i As Integer
            Dim dstTable As DataSet
            dstTable = typConnection.prmParameters.GetParamDataset("INVOICE_RUN_TYPE", True, False)
            For i = 0 To dstTable.Tables(0).Rows.Count - 1
                ' Held as Object, so the comparisons below are late bound, which Option Strict Off
                ' allows. A row whose NumField1 equals eInvoiceRunType.Manual_Invoice stores its
                ' ID in _lInvoiceTypeID_Manual. Rows matching no code are ignored, and if two rows
                ' share a code the later row wins.
                Dim lngField1 As Object = dstTable.Tables(0).Rows(i).Item("NumField1")
                If lngField1 = eInvoiceRunType.Consignment Then
                    _lInvoiceTypeID_Consignment = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.Manual_Invoice Then
                    _lInvoiceTypeID_Manual = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.Manual_CreditNotes Then
                    _lCreditNotesTypeID_Manual = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.Manual_ServiceInvoice Then
                    _lServiceInvoiceTypeID_Manual = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.Manual_ServiceCreditNote Then
                    _lServiceCreditNotesTypeID_Manual = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.WMS_Invoice Then
                    _lInvoiceTypeID_WMS = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.IMS_Invoice Then
                    _lInvoiceTypeID_IMS = dstTable.Tables(0).Rows(i).Item("ID")
                ElseIf lngField1 = eInvoiceRunType.SalesOrder Then
                    _lInvoiceTypeID_SalesOrder = dstTable.Tables(0).Rows(i).Item("ID")
                End If
            Next i

            gcsiClient.GeneralLedger.SetTradeDebtors_GLAccountID_GLLocationID(_lTradeDebtorsGLAccountID, 0)

            ' Must be set before TradeDebtorsAccount runs its local-currency branch, which calls
            ' GetValue on this object.
            _typDebtorDefaults = New clsDefaultValueVar(typConnection, "DEBTOR")

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Builds an unsaved journal header for the current date. The header fields are only filled
    ''' after every lookup succeeds. Any failed lookup exits early and leaves JournalTypeID
    ''' unassigned, which the caller detects by testing JournalTypeID &gt; 0.
    ''' </summary>
    Private Shared Function GetSaveJournalHeader(ByVal lDocTypeID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader

        Dim typJournalHeader As New cls_FMS_JournalHeader
        Try

            Dim typGLCalendar As New cls_FMS_GL_Calendar
            ' Needs a GL period containing today with a usable period status. Otherwise the user
            ' is warned and the header comes back unfilled.
            If clsGL_CalendarFunction.GetGLPeriodID(Now, typGLCalendar, True, typConnection, eGLPeriodStatusField.PeriodStatus) = False Then
                typConnection.chlHandler.MLMsg_Handler("frmDistribution_Invoice_3", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            Dim lJournalTypeID As Long
            ' Journal type with code 1 is the type stored on the header. Code 12 below is fetched
            ' only to build the description, but a missing code 12 still aborts the header.
            lJournalTypeID = typConnection.prmParameters.GetParamID("JOURNAL_TYPE", , 1)
            If lJournalTypeID < 1 Then
                Exit Try
            End If

            Dim lJournalTypeID_Revalue As Long
            lJournalTypeID_Revalue = typConnection.prmParameters.GetParamID("JOURNAL_TYPE", , 12)
            If lJournalTypeID_Revalue < 1 Then
                Exit Try
            End If

            Dim lStatusID As Long
            ' Review status with code 1; if it is missing the header is also left unfilled.
            lStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", , 1)
            If lStatusID < 1 Then
                Exit Try
            End If

            typJournalHeader.Active = 1
            typJournalHeader.CreatedByID = typConnection.chlHandler.UserID
            typJournalHeader.CreatedDate = Now
            ' The creating user is also recorded as approver, with the same timestamp, so the
            ' preview journal is created already approved.
            typJournalHeader.ApprovedByID = typConnection.chlHandler.UserID
            typJournalHeader.ApprovedDate = typJournalHeader.CreatedDate
            typJournalHeader.BatchNo = ""
            typJournalHeader.JournalDate = Now
            typJournalHeader.GL_PeriodID = typGLCalendar.ID
            ' The description joins both journal type descriptions with " / ", for example "A / B"
            ' for types described as A and B.
            typJournalHeader.JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID).Description & " / " & typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID_Revalue).Description
            typJournalHeader.JournalNo = ""
            typJournalHeader.JournalReference = ""
            typJournalHeader.JournalTypeID = lJournalTypeID
            typJournalHeader.PostedByID = 0
            typJournalHeader.ReverseJournalReferenceID = 0
            typJournalHeader.ReviewProcessStatusID = lStatusID

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try
        Return typJournalHeader
    End Function

    ''' <summary>
    ''' Builds one distribution detail per invoice distribution line, copying amount, GL account,
    ''' location and currency. Each line is stamped with the invoice ID, the invoice's DateField1,
    ''' the given period and the preview journal header. ID 0 marks each line for insert. The array
    ''' grows by one per line through ReDim Preserve. An invoice with no lines yields a zero-length
    ''' array, which GenerateDistributions treats as a failure. On an exception, the lines built so
    ''' far are returned.
    ''' </summary>
    Private Shared Function GetDistributionDetail_ManualInvoice(ByVal lDocumentTypeID As Long, ByVal lPreviewJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        Dim typDistributions(-1) As cls_FMS_DistributionDetail
        Try
            Dim lIndex As Integer

            With typInvoice

                Dim i As Integer
                For i = 0 To .InvoiceDistributions.Length - 1
                    With .InvoiceDistributions(i)
                        lIndex = typDistributions.Length
                        ReDim Preserve typDistributions(lIndex)
                        typDistributions(lIndex) = New cls_FMS_DistributionDetail
                        typDistributions(lIndex).Amount = .Amount
                        typDistributions(lIndex).DocumentDate = typInvoice.DateField1
                        typDistributions(lIndex).DocumentRefID = typInvoice.ID
                        typDistributions(lIndex).DocumentTypeID = lDocumentTypeID
                        typDistributions(lIndex).GL_AccountID = .GL_AccountID
                        typDistributions(lIndex).GL_LocationID = .GL_LocationID
                        typDistributions(lIndex).GL_PeriodID = lGLPeriodID
                        typDistributions(lIndex).ID = 0
                        typDistributions(lIndex).JournalHeaderID = lPreviewJournalHeaderID
                        typDistributions(lIndex).CurrencyID = .CurrencyID
                        ' The exchange rate is copied only for a non-zero currency; otherwise it
                        ' keeps the detail's default. GenerateDistributions then adds the plain
                        ' amount to the journal total when the rate is 0.
                        If .CurrencyID <> 0 Then
                            typDistributions(lIndex).ExchangeRate = typInvoice.ExchangeRate
                        End If
                    End With
                Next i

            End With

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typDistributions
    End Function

    ''' <summary>
    ''' Same mapping as GetDistributionDetail_ManualInvoice. Here the exchange rate is copied when
    ''' the line's _CurrencyID field is greater than 0, rather than when CurrencyID is non-zero.
    ''' </summary>
    Private Shared Function GetDistributionDetail_ManualCreditNotes(ByVal lDocumentTypeID As Long, ByVal lPreviewJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        Dim typDistributions(-1) As cls_FMS_DistributionDetail
        Try
            Dim lIndex As Integer

            With typInvoice

                Dim i As Integer
                For i = 0 To .InvoiceDistributions.Length - 1
                    With .InvoiceDistributions(i)
                        lIndex = typDistributions.Length
                        ReDim Preserve typDistributions(lIndex)
                        typDistributions(lIndex) = New cls_FMS_DistributionDetail
                        typDistributions(lIndex).Amount = .Amount
                        typDistributions(lIndex).DocumentDate = typInvoice.DateField1
                        typDistributions(lIndex).DocumentRefID = typInvoice.ID
                        typDistributions(lIndex).DocumentTypeID = lDocumentTypeID
                        typDistributions(lIndex).GL_AccountID = .GL_AccountID
                        typDistributions(lIndex).GL_LocationID = .GL_LocationID
                        typDistributions(lIndex).GL_PeriodID = lGLPeriodID
                        If ._CurrencyID > 0 Then
                            typDistributions(lIndex).ExchangeRate = typInvoice.ExchangeRate
                        End If
                        typDistributions(lIndex).CurrencyID = .CurrencyID
                        typDistributions(lIndex).ID = 0
                        typDistributions(lIndex).JournalHeaderID = lPreviewJournalHeaderID
                    End With
                Next i

            End With

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try


        Return typDistributions
    End Function

    ''' <summary>
    ''' Runs the whole batch in one transaction: header insert, then per-invoice line inserts plus a
    ''' flag update, then journal detail and header totals. Any failure rolls back everything,
    ''' including the header, and returns False. The header ID is still added to
    ''' lstPreviewJournalIDs, even when it is 0. An empty table returns True without opening a
    ''' transaction.
    ''' </summary>
    Public Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions

        Dim blnOK As Boolean = False
        Try

            Dim lngIndex As Integer
            Dim lngInvoiceID As Long
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim lngDocTypeID As Long
            Dim lngGLPeriodID As Long
            Dim typDistributions() As cls_FMS_DistributionDetail
            Dim typPreviewJournalHeader As cls_FMS_JournalHeader
            Dim strSQL As String = ""
            Dim lngPreviewJournalHeaderID As Long = 0
            Dim sngTotalAmount As Double = 0
            Dim cldNetAmount As Decimal
            Dim blnPostsMade As Boolean = False
            Dim lngNoProcessed As Long = 0
            Dim datPeriodEndDate As Date = Nothing
            Dim typGL_Year As cls_FMS_GL_Calendar
            ' Invoice status whose NumField1 is 1; only invoices in this status are distributed.
            Dim lPreviewStatusID As Long = clsParamVar.GetID(typConnection, "INVOICE_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)

            'Initialise any shared variables
            InitialiseVariables(typConnection)

            ' Document reference type with code 1, stamped on every distribution line created in
            ' this run.
            lngDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", , 1)

            ' Runs before the transaction opens, so its header updates stay in place even if the
            ' batch later rolls back.
            RePopulateSalesOrerFields(typConnection)

            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & CStr(dtlTable.Rows.Count)
            Application.DoEvents()

            With dtlTable
                If .Rows.Count > 0 Then
                    ' Every ExecTransaction below runs inside this transaction until the commit or
                    ' rollback at the end.
                    blnOK = typConnection.dbcConnector.BeginTransaction

                    'Create preview Header
                    typPreviewJournalHeader = GetSaveJournalHeader(lngDocTypeID, typConnection)

                    If blnOK = True Then
                        blnOK = (typPreviewJournalHeader.JournalTypeID > 0)
                    End If

                    If blnOK = True Then
                        strSQL = strSQL & clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typPreviewJournalHeader, True, typConnection) & vbNewLine & vbNewLine
                        blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                        ' The identity is read straight after the insert and gives the new header
                        ' ID. A value below 1 then aborts the batch.
                        lngPreviewJournalHeaderID = typConnection.dbcConnector.Identity()
                    End If
                    lstPreviewJournalIDs.Add(lngPreviewJournalHeaderID)

                    If lngPreviewJournalHeaderID < 1 Then
                        blnOK = False
                    End If

                    'Loop Invoices
                    If blnOK = True Then
                        For lngIndex = 0 To .Rows.Count - 1
                            cldNetAmount = 0

                            'Get Document Information
                            lngInvoiceID = .Rows(lngIndex).Item("ID")
                            typInvoice = clsInvoice.GetInvoiceDetail(lngInvoiceID, typConnection)
                            ' Rows not in preview status, or already distributed, are skipped
                            ' silently. They add nothing to the totals and do not advance the
                            ' progress bar.
                            If typInvoice.StatusID = lPreviewStatusID AndAlso typInvoice.IsDistributed = YesNoType.No Then
                                ' Overwritten for each invoice, so after the loop it holds the
                                ' period of the last invoice processed. That period is used for
                                ' the year lookup and the header update.
                                lngGLPeriodID = typInvoice.GLPeriodID

                                ' Tracks the latest invoice date in the batch. It starts at
                                ' Nothing, which is Date.MinValue, so the first invoice always
                                ' sets it.
                                If datPeriodEndDate < typInvoice.DateField1 Then
                                    datPeriodEndDate = typInvoice.DateField1
                                End If

                                ' The first Case whose cached ID equals NumField10 chooses the
                                ' builder. An unrecognised run type aborts the whole batch, not
                                ' just this invoice.
                                Select Case typInvoice.NumField10
                                    Case _lInvoiceTypeID_Consignment
                                        typDistributions = gcsiClient.GeneralLedger.GetDistributionDetail_ConsInvoice(lngDocTypeID, lngPreviewJournalHeaderID, lngGLPeriodID, typInvoice)
                                    Case _lInvoiceTypeID_Manual, _lServiceInvoiceTypeID_Manual
                                        typDistributions = GetDistributionDetail_ManualInvoice(lngDocTypeID, lngPreviewJournalHeaderID, lngGLPeriodID, typInvoice, typConnection)
                                    Case _lCreditNotesTypeID_Manual, _lServiceCreditNotesTypeID_Manual
                                        typDistributions = GetDistributionDetail_ManualCreditNotes(lngDocTypeID, lngPreviewJournalHeaderID, lngGLPeriodID, typInvoice, typConnection)
                                    Case _lInvoiceTypeID_WMS, _lInvoiceTypeID_IMS
                                        typDistributions = gcsiClient.GeneralLedger.GetDistributionDetail_WMSInvoice(lngDocTypeID, lngPreviewJournalHeaderID, lngGLPeriodID, typInvoice)
                                    Case _lInvoiceTypeID_SalesOrder
                                        typDistributions = gcsiClient.GeneralLedger.GetDistributionDetail_SalesOrderInvoice(lngDocTypeID, lngPreviewJournalHeaderID, lngGLPeriodID, typInvoice)
                                    Case Else
                                        ReDim typDistributions(-1)
                                        blnOK = False
                                        Exit For
                                End Select
                                ' An invoice that produces no distribution lines aborts the batch.
                                If typDistributions.Length = 0 Then
                                    blnOK = False
                                    Exit For
                                End If

                                strSQL = ""

                                'GL Preview Detail - Save DistributionDetail > Preview Journal detail.
                                Dim typTemp2 As cls_FMS_DistributionDetail

                                For Each typTemp2 In typDistributions

                                    ' Only positive amounts go into the journal header total,
                                    ' divided by the exchange rate when one is set. This total
                                    ' runs across every invoice in the batch.
                                    If typTemp2.Amount > 0 Then
                                        If typTemp2.ExchangeRate <> 0 Then
                                            sngTotalAmount += CDbl(gcmlFunction.RoundNumber(typTemp2.Amount / typTemp2.ExchangeRate, -1))
                                        Else
                                            sngTotalAmount += CDbl(typTemp2.Amount)
                                        End If
                                    End If

                                    'Total Amount
                                    If TradeDebtorsAccount(typTemp2.GL_AccountID, typInvoice.CustID, typInvoice.CurrencyID, typConnection) = True Then
                                        cldNetAmount = cldNetAmount + typTemp2.Amount
                                    End If

                                    ' Zero-amount lines are not inserted. blnPostsMade records
                                    ' whether the batch inserted any line at all.
                                    If typTemp2.Amount <> 0 Then
                                        blnPostsMade = True
                                        strSQL = strSQL & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typTemp2, typConnection) & vbNewLine
                                    End If
                                Next

                                'Check Distribution adds up
                                If cldNetAmount <> typInvoice.TotalAmount AndAlso clsClientPreferences.GetClientPrefDefaultID("IMBALANCE_ALLOWED", typConnection) > 0 Then
                                    ' The preference divided by 100 is compared with the absolute
                                    ' difference. For example, a preference of 5 gives 0.05, so a
                                    ' net of 100.03 against a total of 100.00 (difference 0.03) is
                                    ' snapped to the total.
                                    If Math.Abs(cldNetAmount - typInvoice.TotalAmount) < clsClientPreferences.GetClientPrefDefaultID("IMBALANCE_ALLOWED", typConnection) / 100 Then
                                        ' imbalance is within the acceptable % range so set netamount to total amount to bypass the next message and proceed regardless
                                        cldNetAmount = typInvoice.TotalAmount
                                    End If
                                End If

                                ' Both amounts are compared at two decimals. A mismatch shows the
                                ' invoice number with both amounts and aborts the batch.
                                If gcmlFunction.RoundNumber(cldNetAmount, 2) <> gcmlFunction.RoundNumber(typInvoice.TotalAmount, 2) Then
                                    typConnection.chlHandler.MLMsg_Handler("clsDistributions_Invoice_1", MsgBoxStyle.Exclamation, typInvoice.InvoiceNo, typConnection.mlpProcessor.FormatNumber(cldNetAmount, "Currency"), typConnection.mlpProcessor.FormatNumber(typInvoice.TotalAmount, "Currency"))
                                    blnOK = False
                                    Exit For
                                End If

                                ' The distributed flag goes into the same statement batch as this
                                ' invoice's lines, so the two are executed together.
                                strSQL = strSQL & clsInvoiceHeader.GetSQL_UpdateInvoiceDistributedFlag(lngInvoiceID, YesNoType.Yes, typConnection) & vbNewLine & vbNewLine

                                blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                                If blnOK = False Then Exit For

                                lngNoProcessed = lngNoProcessed + 1

                                prgProgress.Increment(1)
                                ' The label shows the row position, not the count processed,
                                ' because skipped rows do not update it.
                                lblProgress.Text = CInt(lngIndex + 1) & " / " & CStr(dtlTable.Rows.Count)
                                Application.DoEvents()
                            End If
                        Next lngIndex
                    End If

                    'Journal Header get Year End
                    typGL_Year = clsGL_Calendar.GetFMS_GL_Calendar(lngGLPeriodID, typConnection)

                    'Validate datPeriodEndDate    (This is the highest date of any invoice found)
                    If datPeriodEndDate < typGL_Year.PeriodStartDate Or datPeriodEndDate > typGL_Year.PeriodEndDate Then
                        datPeriodEndDate = typGL_Year.PeriodStartDate
                    End If

                    'Process Distribution > Preview Journal
                    If blnOK = True Then
                        '   . Save Preview Detail - From Preview Journal Header
                        strSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lngPreviewJournalHeaderID, typConnection) & vbNewLine & vbNewLine
                        blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If

                    If blnOK = True Then
                        '   . Update Preview Journal Header amount and date
                        strSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(sngTotalAmount, lngPreviewJournalHeaderID, datPeriodEndDate, lngGLPeriodID, typConnection) & vbNewLine & vbNewLine
                        blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If

                    If blnOK = True Then
                        ' Commits only if at least one invoice was processed. A table whose rows
                        ' were all skipped therefore rolls back and returns False.
                        If lngNoProcessed > 0 Then
                            blnOK = typConnection.dbcConnector.CommitTransaction
                        Else
                            blnOK = False
                        End If
                    End If

                    If blnOK = False Then
                        ' The rollback also removes the preview header. Any stored connector error
                        ' is reported once and then cleared.
                        typConnection.dbcConnector.RollbackTransaction()
                        If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            typConnection.dbcConnector.ClearErrorException()
                        End If
                    End If
                Else
                    ' An empty table is treated as success; no header is created, so the ID passed
                    ' back is 0.
                    blnOK = True
                End If
            End With

            ' Progress controls stay visible after success and are hidden only on failure.
            If blnOK = False Then
                prgProgress.Visible = False
                lblProgress.Visible = False
            End If

            ' When no non-zero line was posted and Remove_IfEmptyJournal returns True, the
            ' function returns False whatever blnOK was. This check also runs for an empty table,
            ' where the header ID is 0.
            If blnPostsMade = False AndAlso clsJournalHeader.Remove_IfEmptyJournal(lngPreviewJournalHeaderID, typConnection) = True Then
                Return False
            End If

        Catch excError As Exception
            ' An exception inside the batch rolls back the open transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK

    End Function

    ''' <summary>
    ''' Runs only when the security object has the mnupossyncstatus_listing function. It copies
    ''' sales-order fields into NumField1 to NumField9 and ReceiverID of the linked invoice headers.
    ''' Only headers whose NumField1 does not yet hold the sales order ID are updated, so running it
    ''' again changes nothing already synced.
    ''' </summary>
    Private Shared Sub RePopulateSalesOrerFields(typConnection As clsConnectionVars)
        Try
            If Not typConnection.chlHandler.SecurityObject.FunctionExists("mnupossyncstatus_listing") Then Exit Sub

            Dim strSql As New Text.StringBuilder

            strSql.AppendLine("UPDATE FMS_InvoiceHeader SET NumField1 = SalesOrder.ID, ReceiverID = SalesOrder.DestinationID ")
            strSql.AppendLine(", NumField2 = SalesOrder.SalesmanID ")
            strSql.AppendLine(", NumField3 = SalesOrder.WarehouseID ")
            strSql.AppendLine(", NumField4 = SalesOrder.ExciseDutyAmount ")
            strSql.AppendLine(", NumField5 = SalesOrder.DeliveryRunID ")
            strSql.AppendLine(", NumField6 = SalesOrder.DestinationAreaID ")
            strSql.AppendLine(", NumField7 = SalesOrder.DispatchBinID ")
            strSql.AppendLine(", NumField8 = SalesOrder.CarrierID ")
            strSql.AppendLine(", NumField9 = SalesOrder.IsDirectInvoice ")
            strSql.AppendLine(" FROM SalesOrder ")
            ' Links each sales order to its invoice through SalesOrder.InvoiceID. This is an
            ' UPDATE ... FROM join in SQL Server syntax.
            strSql.AppendLine("INNER JOIN FMS_InvoiceHeader ON FMS_InvoiceHeader.ID = SalesOrder.InvoiceID ")
            strSql.AppendLine(" WHERE FMS_InvoiceHeader.NumField1 <> SalesOrder.ID ")

            typConnection.dbcConnector.ExecSQL(strSql.ToString)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Works out which account counts as trade debtors for this invoice and returns True only when
    ''' lGLAccountID equals it. A foreign currency uses that currency's debtors account. A local
    ''' currency uses the customer group's account when TRADEDEBTOR_BY_CUSTGROUP is Yes, or
    ''' otherwise the shared default. A missing specific account (0 or below) falls back to the
    ''' shared default.
    ''' </summary>
    Public Shared Function TradeDebtorsAccount(ByVal lGLAccountID As Long, ByVal lDebtorID As Long, ByVal lCurrencyID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try

            Dim lGLAccountID_Debtors As Long
            ' A currency of 0, or one equal to the company's operating currency, is treated as
            ' local.
            If lCurrencyID <> 0 AndAlso lCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                gcsiClient.GeneralLedger.SetForeignTradeDebtors_GLAccountID_GLLocationID(lCurrencyID, lGLAccountID_Debtors, 0)
                If lGLAccountID_Debtors <= 0 Then
                    lGLAccountID_Debtors = _lTradeDebtorsGLAccountID
                End If
            Else
                ' The default is read as text and converted with Val, then compared with the ID of
                ' the Yes parameter.
                If Val(_typDebtorDefaults.GetValue("TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                    ' The debtor is fetched on every call, and GenerateDistributions calls this
                    ' once per distribution line.
                    Dim lCustGroupID As Long = clsDebtor.GetDebtor(lDebtorID, typConnection, True, False).CustomGroupID
                    gcsiClient.GeneralLedger.SetTradeDebtors_ByCustGroup(lCustGroupID, lGLAccountID_Debtors, 0)
                    If lGLAccountID_Debtors <= 0 Then
                        lGLAccountID_Debtors = _lTradeDebtorsGLAccountID
                    End If
                Else
                    lGLAccountID_Debtors = _lTradeDebtorsGLAccountID
                End If
            End If

            If lGLAccountID = lGLAccountID_Debtors Then blnOK = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' <summary>
    ''' Resets the distributed flag to No on every invoice referenced by the journal's distribution
    ''' lines, so those invoices can be distributed again. The journal and its lines are not changed
    ''' here. A journal with no distribution lines reports an error and returns False.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean
        Try

            Dim strSql As String = ""
            strSql = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            ' The journal ID is concatenated into the query as its numeric string form.
            strSql = strSql & " WHERE JournalHeaderID = " & CStr(typJournal.ID)
            Dim dstTable As DataSet

            dstTable = typConnection.dbcConnector.GetDataSet(strSql)
            If typConnection.dbcConnector.DatasetIsEmpty(dstTable) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            Dim lngIndex As Integer
            Dim lngDocumentRefID As Long
            strSql = ""
            For lngIndex = 0 To dstTable.Tables(0).Rows.Count - 1
                lngDocumentRefID = dstTable.Tables(0).Rows(lngIndex).Item("DocumentRefID")

                ' All flag updates are collected into one batch and run in a single
                ' ExecTransaction, so they are applied together.
                strSql = strSql & clsInvoiceHeader.GetSQL_UpdateInvoiceDistributedFlag(lngDocumentRefID, YesNoType.No, typConnection) & vbNewLine & vbNewLine
            Next lngIndex
            blnOK = typConnection.dbcConnector.ExecTransaction(strSql)
            If blnOK = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return blnOK
    End Function

End Class
