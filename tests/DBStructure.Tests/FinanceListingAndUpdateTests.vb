''' <summary>Finance, jobs of the area's classes that list and update: prompt payments edited, bulk payment summaries, receipts' open documents, reconciliation grids and more; on the stand-in database.</summary>
Public Class FinanceListingAndUpdateTests

    ''' <summary>Clears the process-wide list of installed modules, as the other tests that install one do.</summary>
    Private Shared Sub ClearModules()
        ' Reaches the private shared field by reflection and sets it to Nothing. The first
        ' SetValue argument is Nothing because the field is Shared. If the field is renamed,
        ' GetField returns Nothing and this line throws a NullReferenceException inside every
        ' Finally block that calls it.
        GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Inserts a prompt payment whose one line is taxed under the GST parameter and paid by the
    ''' first cheque. It then edits the payment to 220, with 20 of GST, on a second cheque. The
    ''' assertions check that the update moves the payment between cheques in the register. They
    ''' also check that exactly one tax-detail row is left for the payment, with gross 220, tax 20
    ''' and net 200 (220 - 20).
    ''' </summary>
    <Fact>
    Public Sub EditedPromptPaymentChangesItsLineAndChequeAndRewritesItsTaxDetail()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The parameters in the order PromptPaymentTests adds them: the payment and cheque statuses are kept for the process.
        Dim lGSTID As Long = AddParam(typConnection, "TAX", "GST", 10)
        ' BAS_DEFAULT_TAX stores the GST parameter's ID as its value and is added as active. It
        ' must come after the TAX row so that lGSTID already exists.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", lGSTID, enumParameterStatus.psACTIVE)
        ' Reads the ID behind the Entered prompt-payment status, taking the NumField1 value as the
        ' ID. The payment is saved in that status before it is edited.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        ' Declared without a value. The NewPayment call on the next line is the only place it can
        ' get the first cheque's ID, which is read back after the edit to check that cheque was
        ' released.
        Dim lFirstChequeID As Long
        Dim typPayment As cls_FMS_PromptPayment = PromptPaymentTests.NewPayment(typConnection, lFirstChequeID)
        typPayment.StatusID = lEnteredID
        ' Tagging the line with the GST parameter is what the later tax-detail row is keyed on:
        ' its TaxCodeID is asserted to equal lGSTID.
        typPayment.Lines(0).BASCategoryID = lGSTID
        ' The document type ID for prompt payments. Together with the payment's ID, it finds the
        ' tax-detail row written for this payment.
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.PromptPayment, ManageParameters.ReturnTypes.NumField1)
        ' The replacement cheque is registered on the same bank account as the payment and starts
        ' as Available, so the update can take it.
        Dim typCheque As New cls_ChequeRegister With {.ChequeNo = "000101", .BankAccountID = typPayment.BankAccountID, .StatusID = clsChequeStatusVar.GetValue(eChequeStatus.Available, typConnection)}
        Assert.True(clsCheque.InsertCheque(typCheque, typConnection))
        ' Takes the highest cheque ID as the one just inserted. This holds only while nothing else
        ' inserts into the cheque register between these two lines.
        Dim lSecondChequeID As Long = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_ChequeRegister]").Rows(0)(0)
        ' Installs the withholding-tax module in the process-wide module list. The Finally block
        ' clears that list again so later tests in the same process do not see the module.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.WithholdingTax)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.WithholdingTax, typConnection, True))
            ' The second argument of Assert.True is the failure message, so a failed insert
            ' reports whatever the handler logged.
            Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' The edit is made on a copy read back from the database rather than on typPayment, so
            ' the update starts from what was actually stored.
            Dim typEdit As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection, True)
            ' Payment and line amounts are both raised to 220, of which 20 is GST, so the stored
            ' tax detail must then show a net of 200.
            typEdit.Amount = 220
            typEdit.ChequeID = lSecondChequeID
            typEdit.Lines(0).Amount = 220
            typEdit.Lines(0).GSTAmount = 20

            Assert.True(clsPromptPayment.UpdateFMS_PromptPayment(typEdit, typConnection), typConnection.chlHandler.GetMessageHistory())
            Dim typRead As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection, True)
            ' Assert.Single fails unless the payment still has exactly one line, and it returns
            ' that line. An update that added a line instead of changing it is caught here.
            Assert.Equal(20D, Assert.Single(typRead.Lines).GSTAmount)
            Assert.Equal(lSecondChequeID, typRead.ChequeID)
            ' The first cheque is free again; the second is used for the new amount.
            Assert.Equal(CLng(clsChequeStatusVar.GetValue(eChequeStatus.Available, typConnection)), clsCheque.GetCheque(lFirstChequeID, typConnection).StatusID)
            ' The second cheque now carries the payment's ID and the new amount of 220, showing
            ' that the update writes to the cheque it moves to.
            Dim typUsed As cls_ChequeRegister = clsCheque.GetCheque(lSecondChequeID, typConnection)
            Assert.Equal(typPayment.ID, typUsed.PromptPaymentID)
            Assert.Equal(220D, typUsed.Amount)
            ' The taxed line's tax detail is written anew for the payment.
            Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocTypeID] = " & lDocTypeID & " AND [DocID] = " & typPayment.ID, typConnection)
            ' Counts over the whole tax-detail table, not just this payment's rows. A row left
            ' over from the insert beside the rewritten one would make this 2.
            Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
            Assert.Equal(lGSTID, typTax.TaxCodeID)
            Assert.Equal(220.0, typTax.GrossAmount)
            Assert.Equal(200.0, typTax.NetAmount)
            Assert.Equal(20.0, typTax.TaxAmount)
            ' The test never sets this reference. It comes from the payment built by
            ' PromptPaymentTests.NewPayment and is copied into the tax detail.
            Assert.Equal("INV 55", typTax.RefCode)
            ' An empty history means that no step of the insert, update or reads logged a message.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Runs even when an assertion fails, so the installed module never carries over into
            ' other tests in the process.
            ClearModules()
        End Try
    End Sub


    ''' <summary>Inserts a row with the given columns and values (as parameters @p0, @p1, ...); returns its ID.</summary>
    Private Shared Function AddRow(ByVal typConnection As clsConnectionVars, ByVal sTable As String, ByVal sColumns As String, ParamArray oValues() As Object) As Long
        ' Parameters are named by position: value i becomes @pi, so the values must be passed in
        ' the same order as the columns in sColumns. With the columns "[Code], [Name]" and two
        ' values, the statement is INSERT INTO [Creditor] ([Code], [Name]) VALUES (@p0, @p1).
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' Enumerable.Range(0, n) yields 0 to n-1, so two values give the placeholder list "@p0,
        ' @p1". The table and column names, by contrast, are pasted into the SQL as given, so
        ' callers bracket them themselves.
        Dim sValues As String = String.Join(", ", Enumerable.Range(0, oValues.Length).Select(Function(i) "@p" & i))
        ' On failure, the assertion message is the connector's last exception message. The ?.
        ' operator yields Nothing when there is no exception, so building the message cannot
        ' itself throw.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sTable & "] (" & sColumns & ") VALUES (" & sValues & ")", colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        ' Read straight after the insert on the same connector, before any other statement runs.
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Three creditor payments share bulk run 7 and a fourth has run 0. The run-7 summary is
    ''' expected in a fixed order that groups by payment type rather than by insertion. Only one
    ''' payment has a cheque-register row, and its cheque number and amount are read back from the
    ''' summary's second row.
    ''' </summary>
    <Fact>
    Public Sub BulkPaymentSummaryListsItsPaymentsByTypeAndCreditor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lChequeTypeID As Long = AddParam(typConnection, "PAYMENT_METHOD", "CHEQUE", 1)
        Dim lEFTTypeID As Long = AddParam(typConnection, "PAYMENT_METHOD", "EFT", 2)
        Dim lZincID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "ZN01", "Zinc Works")
        Dim lAcmeID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "AC01", "Acme Metals")
        ' A cheque-register row of 300, linked only to the first payment. The summary's ChequeNo
        ' column is expected to show its number.
        Dim lChequeID As Long = AddRow(typConnection, "FMS_ChequeRegister", "[ChequeNo], [Amount]", "000200", 300)
        Dim lZincPaymentID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID], [ChequeID]", lZincID, lChequeTypeID, "March zinc", 300, 7, lChequeID)
        Dim lAcmeEFTID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID]", lAcmeID, lEFTTypeID, "March acme", 50, 7)
        Dim lAcmeChequeID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID]", lAcmeID, lChequeTypeID, "March acme", 80, 7)
        ' A payment with run ID 0. The second load below asks for run 0 and must not return this
        ' row.
        AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID]", lAcmeID, lChequeTypeID, "Not in a run", 20, 0)
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsCreditorPayment_Bulk.LoadCreditorTxnSummaryToGrid(grdGrid, 7, typConnection))
        Dim dtvSummary As DataView = CType(grdGrid.DataSource, DataView)
        ' Both cheque payments come before the EFT one. Of those two, the creditor inserted second
        ' (code AC01) comes before the one inserted first (code ZN01), so insertion order does not
        ' decide the listing.
        Assert.Equal({lAcmeChequeID, lZincPaymentID, lAcmeEFTID}, dtvSummary.Cast(Of DataRowView).Select(Function(r) CLng(r("ID"))).ToArray())
        Assert.Equal("Zinc Works", dtvSummary(1)("Creditor").ToString())
        Assert.Equal("000200", dtvSummary(1)("ChequeNo").ToString())
        Assert.Equal(300D, CDec(dtvSummary(1)("TotalPayment")))
        Assert.Equal("EFT", dtvSummary(2)("PaymentType").ToString())
        ' An unsaved run (ID 0) lists nothing, not the payments made outside any run.
        Assert.True(clsCreditorPayment_Bulk.LoadCreditorTxnSummaryToGrid(grdGrid, 0, typConnection))
        ' Run 0 gives an empty view rather than a Nothing data source, so Count can still be read.
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A parent debtor and a branch (ParentID set) each have an open invoice. The parent's invoice
    ''' has two transaction records: an earlier one at the full 110 and a later one at 70. A saved
    ''' receipt already allocates 50 plus 5 discount against that invoice. Each load shows which
    ''' record gives the balance at a cut-off, whether the branch's invoice is offered, and how the
    ''' receipt's own allocation is ticked.
    ''' </summary>
    <Fact>
    Public Sub DebtorsOpenDocumentsAreOfferedForReceiptAtTheirBalanceOnTheDateWithItsBranchesOnRequest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lParentID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "D001", "Acme Stores")
        Dim lBranchID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ParentID]", "D002", "Acme North", lParentID)
        ' TextField13 is what the grid shows as DocumentReference, as asserted below.
        Dim lInvoiceID As Long = AddRow(typConnection, "FMS_InvoiceHeader", "[InvoiceNo], [TextField13]", "IN0001", "PO 77")
        Dim lBranchInvoiceID As Long = AddRow(typConnection, "FMS_InvoiceHeader", "[InvoiceNo], [TextField13]", "IN0002", "PO 78")
        ' The two records of the parent's invoice share OriginalDate and differ only in RecordDate
        ' and ClosingBalanceAmount. The different balances at different cut-offs can therefore
        ' only come from RecordDate.
        Const sColumns As String = "[DocumentTypeID], [DocumentReferenceID], [DebtorID], [RecordDate], [OriginalDate], [OriginalAmount], [ClosingBalanceAmount], [GLPeriodID_FullyPaid_Allocated]"
        ' The invoice of 110, part paid to 70 later on; the branch's invoice of 30.
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lInvoiceTypeID, lInvoiceID, lParentID, #3/2/2026#, #3/2/2026#, 110, 110, 0)
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lInvoiceTypeID, lInvoiceID, lParentID, #3/5/2026#, #3/2/2026#, 110, 70, 0)
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lInvoiceTypeID, lBranchInvoiceID, lBranchID, #3/3/2026#, #3/3/2026#, 30, 30, 0)
        Dim lReceiptID As Long = AddRow(typConnection, "FMS_CashReceiptsHeader", "[FolioNo]", "F1")
        ' The receipt's one line allocates 50 paid and 5 discount to the parent's invoice. Loading
        ' for this receipt ties that allocation to the invoice's row.
        AddRow(typConnection, "FMS_CashReceiptsLines", "[CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid], [DiscountAllowed], [WithholdingTaxAmount], [Adjustments]", lReceiptID, lInvoiceTypeID, lInvoiceID, 50, 5, 0, 0)
        Dim typDocRefTypes As New clsDocumentReferenceType(typConnection)
        Dim grdGrid As New ICSGrid.StdGrid

        ' The sixth argument, False, leaves branches out, so only the parent's invoice is offered.
        ' Its two records give one row, not two.
        Assert.True(clsCashReceipt.LoadDebtorTxnToGrid(grdGrid, lParentID, lReceiptID, #3/31/2026#, typDocRefTypes, False, typConnection))
        Dim drvInvoice As DataRowView = Assert.Single(CType(grdGrid.DataSource, DataView).Cast(Of DataRowView))
        Assert.Equal("IN0001", drvInvoice("Reference").ToString())
        Assert.Equal("PO 77", drvInvoice("DocumentReference").ToString())
        ' At the end-of-month cut-off both records qualify, and the later one's closing balance of
        ' 70 is shown.
        Assert.Equal(70D, CDec(drvInvoice("BalanceOutstanding")))
        Assert.Equal(50D, CDec(drvInvoice("AmountPaid_Allocated")))
        ' The new balance takes the allocation and the discount off the outstanding balance: 70 -
        ' 50 - 5 = 15.
        Assert.Equal(15D, CDec(drvInvoice("NewBalance")))
        ' Ticked because this receipt already has a line against the invoice.
        Assert.Equal(1, CInt(drvInvoice("Select")))
        ' On an earlier date the invoice stands at its first balance; with branches, the branch's invoice is offered too.
        Assert.True(clsCashReceipt.LoadDebtorTxnToGrid(grdGrid, lParentID, lReceiptID, #3/4/2026#, typDocRefTypes, True, typConnection))
        Dim dtvDocuments As DataView = CType(grdGrid.DataSource, DataView)
        Assert.Equal({"IN0001", "IN0002"}, dtvDocuments.Cast(Of DataRowView).Select(Function(r) r("Reference").ToString()).ToArray())
        ' The cut-off falls between the invoice's two records, so only the first one, with its
        ' balance of 110, counts.
        Assert.Equal(110D, CDec(dtvDocuments(0)("BalanceOutstanding")))
        ' The branch's invoice is offered but not ticked, as the receipt has no line for it.
        Assert.Equal(0, CInt(dtvDocuments(1)("Select")))
        ' With no cut-off date the invoice is offered at its latest balance.
        Assert.True(clsCashReceipt.LoadDebtorTxnToGrid(grdGrid, lParentID, lReceiptID, Date.MinValue, typDocRefTypes, False, typConnection))
        Assert.Equal(70D, CDec(Assert.Single(CType(grdGrid.DataSource, DataView).Cast(Of DataRowView))("BalanceOutstanding")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The bank reconciliation parameters and a bank account, in the order BankingTests adds them (clsBankRecVariables keeps the IDs for the process).</summary>
    Private Shared Function BankRecSetUp(ByVal typConnection As clsConnectionVars, ByRef typAccount As cls_FMS_BankAccount) As Dictionary(Of eDocumentReferenceType, Long)
        ' The dictionary maps each document reference type to the parameter ID it was given. The
        ' tests use it to write reconciliation lines with the same type IDs the loaders look for.
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        typAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        Return dicTypes
    End Function

    ''' <summary>
    ''' A receipt of 75 and a creditor payment of 40 are posted to the account, and statement ST-1
    ''' holds one line for the receipt. Loading that statement lists both items, receipt first, with
    ''' only the receipt ticked. The ticked row carries the statement line's ID rather than the
    ''' receipt's.
    ''' </summary>
    <Fact>
    Public Sub SavedStatementShowsItsAccountsOpenItemsWithItsOwnLinesTicked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Filled by BankRecSetUp through its ByRef parameter.
        Dim typAccount As cls_FMS_BankAccount = Nothing
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = BankRecSetUp(typConnection, typAccount)
        Dim lDebtorID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "D007", "Acme Stores")
        Dim lCreditorID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "C001", "Bolt Supplies")
        Dim lReceiptID As Long = AddRow(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [CustomerID], [BankAccountID], [TotalAmount]", "R0001", "", #3/10/2026#, lDebtorID, typAccount.ID, 75)
        AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[PaymentNo], [FolioNo], [PaymentDate], [CreditorID], [BankAccountID], [TotalAmount]", "CP0001", "", #3/12/2026#, lCreditorID, typAccount.ID, 40)
        Dim lStatementID As Long = AddRow(typConnection, "FMS_BankReconciliation", "[StatementNo], [BankAccountID]", "ST-1", typAccount.ID)
        ' The line points at the receipt by its reference type ID and the receipt's ID. That pair
        ' is how the receipt's row is matched to the statement line.
        Dim lLineID As Long = AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lStatementID, dicTypes(eDocumentReferenceType.Debtor_Receipt), lReceiptID)
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsBankReconciliation.LoadBankReconciliationDetailToGrid(grdGrid, lStatementID, typAccount.ID, #3/15/2026#, typConnection))
        Dim dtvLines As DataView = CType(grdGrid.DataSource, DataView)
        Assert.Equal({"R0001", "CP0001"}, dtvLines.Cast(Of DataRowView).Select(Function(r) CStr(r("Reference"))).ToArray())
        Assert.Equal({1, 0}, dtvLines.Cast(Of DataRowView).Select(Function(r) CInt(r("Select"))).ToArray())
        ' The ticked row's ID is the statement line's ID, not the receipt's.
        Assert.Equal(lLineID, CLng(dtvLines(0)("ID")))
        ' Another statement has none of them ticked; an unsaved one gives the empty grid.
        Assert.True(clsBankReconciliation.LoadBankReconciliationDetailToGrid(grdGrid, lStatementID + 1, typAccount.ID, #3/15/2026#, typConnection))
        Assert.Equal({0, 0}, CType(grdGrid.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CInt(r("Select"))).ToArray())
        Assert.True(clsBankReconciliation.LoadBankReconciliationDetailToGrid(grdGrid, 0, typAccount.ID, #3/15/2026#, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Six creditor invoices or adjustment notes and one payment are stored. The list is expected
    ''' to hold the card creditor's open invoice and adjustment note, then its payment. Invoices and
    ''' adjustments are listed as withdrawals and the payment as a deposit. A saved statement then
    ''' ticks the invoice and the payment it holds lines for.
    ''' </summary>
    <Fact>
    Public Sub CreditCardStatementListsItsCreditorsOpenInvoicesAndPaymentsUpToItsDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAccount As cls_FMS_BankAccount = Nothing
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = BankRecSetUp(typConnection, typAccount)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "INVOICE_STATUS", eInvoiceStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim lCardID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "VISA", "Card company")
        ' AdjustNoteFlag 1 marks CA1 as the adjustment note. Each left-out row differs from CI1 in
        ' one column: date, StatusID, ReconciliatedFlag or CreditorID.
        Const sInvoice As String = "[InvoiceNo], [InvoiceDate], [Notes], [GrossAmount], [AdjustNoteFlag], [CreditorID], [StatusID], [ReconciliatedFlag]"
        ' CI1 and its adjustment CA1 are listed; CI2 is after the date, CI3 cancelled, CI4 already reconciled, CI5 another creditor's.
        Dim lInvoiceID As Long = AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI1", #3/3/2026#, "Fuel", 120, 0, lCardID, 0, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CA1", #3/4/2026#, "Fuel refund", 20, 1, lCardID, 0, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI2", #3/20/2026#, "Tyres", 300, 0, lCardID, 0, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI3", #3/5/2026#, "Tolls", 15, 0, lCardID, lCancelledID, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI4", #3/5/2026#, "Parking", 9, 0, lCardID, 0, 1)
        ' lCardID + 1 is simply another creditor ID. No creditor row is needed for this invoice to
        ' be left out.
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI5", #3/5/2026#, "Stationery", 30, 0, lCardID + 1, 0, 0)
        Dim lPaymentID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[PaymentNo], [FolioNo], [PaymentDate], [PaymentReference], [CreditorID], [TotalAmount]", "CP0001", "", #3/8/2026#, "February card", lCardID, 100)

        Dim dtvLines As DataView = clsBankReconciliation.GetCreditReconciliationDataview(#3/15/2026#, lCardID, typConnection)
        Assert.Equal({"CI1", "CA1", "CP0001"}, dtvLines.Cast(Of DataRowView).Select(Function(r) CStr(r("Reference"))).ToArray())
        ' The first two rows' TxnType values are compared as text, so the column's stored type
        ' does not matter.
        Assert.Equal({"8", "10"}, dtvLines.Cast(Of DataRowView).Take(2).Select(Function(r) CStr(r("TxnType"))).ToArray())
        Assert.Equal({dicTypes(eDocumentReferenceType.Creditor_Invoice), dicTypes(eDocumentReferenceType.Creditor_AdjustmentNote), dicTypes(eDocumentReferenceType.Creditor_Payment)}, dtvLines.Cast(Of DataRowView).Select(Function(r) CLng(r("ReferenceTypeID"))).ToArray())
        ' The adjustment note's 20 is listed as a positive withdrawal, like the invoice's 120, not
        ' netted against it. The payment has 0 here and its 100 under Deposit.
        Assert.Equal({120D, 20D, 0D}, dtvLines.Cast(Of DataRowView).Select(Function(r) CDec(r("Withdrawal"))).ToArray())
        Assert.Equal(100D, CDec(dtvLines(2)("Deposit")))
        ' A saved statement ticks its own lines.
        Dim lStatementID As Long = AddRow(typConnection, "FMS_BankReconciliation", "[StatementNo], [BankAccountID]", "ST-1", typAccount.ID)
        AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lStatementID, dicTypes(eDocumentReferenceType.Creditor_Invoice), lInvoiceID)
        AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lStatementID, dicTypes(eDocumentReferenceType.Creditor_Payment), lPaymentID)
        ' CI1 also has a line on another, cancelled, statement: it is still listed once.
        Dim lOtherID As Long = AddRow(typConnection, "FMS_BankReconciliation", "[StatementNo], [BankAccountID]", "ST-0", typAccount.ID)
        ' Only ST-1 is loaded below, and the three-row result shows that this line on another
        ' statement adds no second CI1 row.
        AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lOtherID, dicTypes(eDocumentReferenceType.Creditor_Invoice), lInvoiceID)
        Dim grdGrid As New ICSGrid.StdGrid
        Assert.True(clsBankReconciliation.LoadCreditReconciliationToGrid(grdGrid, lStatementID, lCardID, #3/15/2026#, typConnection))
        ' Rows keep the dataview's order: CI1 and the payment are ticked by ST-1's lines, and CA1
        ' is not.
        Assert.Equal({1, 0, 1}, CType(grdGrid.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CInt(r("Select"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two adjustments are saved for receipt 9 and one of 7 for creditor payment 9, so the loader
    ''' must filter by reference type as well as by ID. The grid is styled without the
    ''' additional-adjustment option. The totals then count the rounding adjustment marked
    ''' Additional as normal, giving 2.5 + 0.05 = 2.55 in both the total and the normal amount.
    ''' </summary>
    <Fact>
    Public Sub ReceiptsAdjustmentsAreLoadedIntoTheScreenAndTotalledFromIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBankFeeID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "FEE", 1)
        Dim lRoundingID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "ROUND", 2)
        Dim lstAdjustments As New List(Of cls_PaymentAdjustments) From {New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Debtor_CashReceipt, .AdjustmentTypeID = lBankFeeID, .Amount = 2.5},
                                                                         New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Debtor_CashReceipt, .AdjustmentTypeID = lRoundingID, .Amount = 0.05, .Additional = DBConnector.YesNoType.Yes}}
        ' SaveAdjustments is called inside an explicit transaction that the test commits itself.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsPaymentAdjustments.SaveAdjustments(9, ePaymentAdjustmentRefType.Debtor_CashReceipt, lstAdjustments, typConnection))
        ' Same ID 9 as the receipt but another reference type. If this adjustment leaked into the
        ' receipt's grid, the total would be 9.55.
        Assert.True(clsPaymentAdjustments.SaveAdjustments(9, ePaymentAdjustmentRefType.Creditor_Payment, New List(Of cls_PaymentAdjustments) From {New cls_PaymentAdjustments With {.AdjustmentTypeID = lBankFeeID, .Amount = 7}}, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        ' The receipt screen's adjustments grid, without the additional option, in the display formats the program loads at start (one table for the process, put back after).
        Dim hstFormats As Hashtable = typConnection.chlHandler.Language.Formats
        typConnection.chlHandler.Language.Formats = New Hashtable From {{"Currency", "#,##0.00"}}
        Try
            ' The grid is not placed on a form, so it is given its own BindingContext for its data
            ' binding.
            Dim grdGrid As New ICSGrid.StdGrid With {.BindingContext = New System.Windows.Forms.BindingContext}
            ' False turns the additional option off. The grid styled here is the one the loads and
            ' totals below use.
            Assert.True(New clsPaymentAdjustments().SetTableStyle_Adjustments(grdGrid, Nothing, Nothing, False, typConnection), typConnection.chlHandler.GetMessageHistory())

            Assert.True(clsPaymentAdjustments.LoadAdjustmentsToGrid(grdGrid, 9, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection))
            ' Sorted before comparing, as the order in which the adjustments are loaded is not
            ' checked.
            Assert.Equal({"FEE", "ROUND"}, CType(grdGrid.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CStr(r("Code"))).OrderBy(Function(s) s).ToArray())
            Dim decTotal, decAdditional, decNormal As Decimal
            ' The three totals come back through ByRef arguments and are worked out from the rows
            ' in the grid passed in.
            Assert.True(clsPaymentAdjustments.GetTotalAdjustmentsAmount(grdGrid, decTotal, decAdditional, decNormal, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' Without the option every adjustment is a normal one.
            Assert.Equal(2.55D, decTotal)
            Assert.Equal(0D, decAdditional)
            Assert.Equal(2.55D, decNormal)
            ' A receipt not yet saved starts with no adjustments.
            Assert.True(clsPaymentAdjustments.LoadAdjustmentsToGrid(grdGrid, 0, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection))
            Assert.True(clsPaymentAdjustments.GetTotalAdjustmentsAmount(grdGrid, decTotal, decAdditional, decNormal, typConnection))
            ' The total is 0, not the earlier 2.55, so each call sets the ByRef totals afresh
            ' instead of adding to them.
            Assert.Equal(0D, decTotal)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            typConnection.chlHandler.Language.Formats = hstFormats
        End Try
    End Sub

    ''' <summary>
    ''' Withholding tax at 3% is saved for receipt 9 on two invoices: 3 on 100 for invoice 41 and
    ''' 1.5 on 50 for invoice 42. Loading shows both with their tax code. DeleteRowFromGrid then
    ''' removes rows by invoice ID and returns True even when no row matches.
    ''' </summary>
    <Fact>
    Public Sub ReceiptsWithholdingTaxIsLoadedIntoTheScreenAndAnInvoicesRowTakenOut()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTaxID As Long = AddParam(typConnection, "WTAX", "WHT3", 3)
        Dim lstTaxes As New List(Of cls_FMS_WithholdingTax) From {New cls_FMS_WithholdingTax With {.RefType = eWTReferenceType.Debtor_CashReceipt, .TaxID = lTaxID, .TaxRate = 3, .WTAmount = 3, .PaymentAmount = 100, .InvoiceID = 41},
                                                                   New cls_FMS_WithholdingTax With {.RefType = eWTReferenceType.Debtor_CashReceipt, .TaxID = lTaxID, .TaxRate = 3, .WTAmount = 1.5, .PaymentAmount = 50, .InvoiceID = 42}}
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsWithholdingTax.SaveWithholdingTax(True, 9, eWTReferenceType.Debtor_CashReceipt, lstTaxes, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsWithholdingTax.LoadWithholdingTaxToGrid(grdGrid, 9, eWTReferenceType.Debtor_CashReceipt, typConnection))
        Dim dtvTaxes As DataView = CType(grdGrid.DataSource, DataView)
        ' Sorted first because the row order is not checked.
        Assert.Equal({41L, 42L}, dtvTaxes.Cast(Of DataRowView).Select(Function(r) CLng(r("InvoiceID"))).OrderBy(Function(l) l).ToArray())
        ' The TaxCode column shows the parameter's code, WHT3, for the saved TaxID.
        Assert.Equal("WHT3", dtvTaxes(0)("TaxCode").ToString())
        ' Taking invoice 41 off the receipt takes its row out; an invoice without a row leaves the rest.
        Assert.True(clsWithholdingTax.DeleteRowFromGrid(grdGrid, 41, typConnection))
        Assert.True(clsWithholdingTax.DeleteRowFromGrid(grdGrid, 77, typConnection))
        ' dtvTaxes was taken before the deletions and now holds only invoice 42. DeleteRowFromGrid
        ' therefore removes rows from the view the grid is already bound to.
        Assert.Equal(42L, CLng(Assert.Single(dtvTaxes.Cast(Of DataRowView))("InvoiceID")))
        ' Receipt 10 has no withholding tax saved, giving an empty view.
        Assert.True(clsWithholdingTax.LoadWithholdingTaxToGrid(grdGrid, 10, eWTReferenceType.Debtor_CashReceipt, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two stock transaction requests are stored: one for consignment 31 (batch B20, quantity 4)
    ''' and one reached from customer order 8 through a CustomerOrderLine (batch B21, quantity 6).
    ''' Six advice calls produce four advice rows. Consignment 32, which has no request, adds none,
    ''' and neither does the repeated order call. Each advice copies the batch and quantity of its
    ''' request.
    ''' </summary>
    <Fact>
    Public Sub OutsideWarehouseIsAdvisedOfDeliveredOrCancelledPickupsAndCustomerOrders()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The message stored under this code in the current language is what the order's
        ' cancellation advice carries in Comments.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ML_Messages] ([Code], [LanguageID], [Message]) VALUES ('CancelCustomerOrder_3', @Language, 'Order cancelled')",
                                                       New Hashtable From {{"@Language", typConnection.chlHandler.Language.CurrentLanguageID}}))
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(New cls_GM_StockTransactionRequest With {.BatchNo = "B20", .LineNumber = 1, .MessageType = "S", .ConsignmentID = 31, .ProductCode = "BOLT10", .TransactionQty = 4}, typConnection))
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(New cls_GM_StockTransactionRequest With {.BatchNo = "B21", .LineNumber = 2, .MessageType = "O", .CustomerOrderNo = "CO-8", .ProductCode = "NUT5", .TransactionQty = 6}, typConnection))
        ' The order request's ID is read back by batch so that the order line can point at it.
        Dim lOrderRequestID As Long = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(" WHERE [BatchNo] = 'B21'", typConnection).ID
        ' This order line is the only link from customer order 8 to batch B21. The order advice
        ' calls reach the request through it.
        AddRow(typConnection, "CustomerOrderLine", "[CustomerOrderID], [TransactionRequestID]", 8, lOrderRequestID)

        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsGMStockTransactionAdvice.AddPickupAdvice(31, True, typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddPickupAdvice(31, False, typConnection))
        ' Consignment 32 has no request, so this call succeeds yet writes no advice, as the
        ' four-row result shows.
        Assert.True(clsGMStockTransactionAdvice.AddPickupAdvice(32, True, typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddCustomerOrderAdvice(8, True, typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddCustomerOrderAdvice(8, False, typConnection))
        ' The order's cancellation is advised once.
        Assert.True(clsGMStockTransactionAdvice.AddCustomerOrderAdvice(8, False, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        ' Ordered by ID, so rows come out in the order the advice calls wrote them.
        Dim dtaAdvices As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [MessageType], [BatchNo], [TransactionQty], [Comments] FROM [GM_StockTransactionAdvice] ORDER BY [ID]")
        ' Traced against the calls above: consignment 31 gave F then G, and order 8 gave D then E.
        Assert.Equal({"F", "G", "D", "E"}, dtaAdvices.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MessageType"))).ToArray())
        Assert.Equal({"B20", "B20", "B21", "B21"}, dtaAdvices.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BatchNo"))).ToArray())
        Assert.Equal({4.0, 4.0, 6.0, 6.0}, dtaAdvices.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("TransactionQty"))).ToArray())
        ' The fourth row, from the order's first False call, carries the stored message as its
        ' comment.
        Assert.Equal("Order cancelled", CStr(dtaAdvices.Rows(3)("Comments")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A carrier's creditor invoice is inserted with two containers on one manifest, and the insert
    ''' also saves the containers. The listing shows each container with the manifest's number and
    ''' carrier cost. Saving again after one container is removed leaves only the other. An invoice
    ''' ID with no containers gives an empty list.
    ''' </summary>
    <Fact>
    Public Sub CarriersInvoiceIsSavedWithItsManifestsContainersAndListsThemWithTheManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "C010", "Harbour Haulage")
        Dim lManifestID As Long = AddRow(typConnection, "TMS_Manifest", "[ManifestNumber], [CarrierInvoiceRef], [CarrierCost]", "M0042", "HH-881", 450)
        Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceRef = "HH-881", .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#, .GrossAmount = 450, .NettAmount = 450, .ExchangeRate = 1, ._AutoInvoiceNo = True}
        typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Cartage", .Amount = 450}}
        typInvoice.InvoiceContainers.Add(New cls_FMS_CreditorInvoiceContainer With {.ManifestID = lManifestID, .ContainerNo = "TCLU1234567"})
        typInvoice.InvoiceContainers.Add(New cls_FMS_CreditorInvoiceContainer With {.ManifestID = lManifestID, .ContainerNo = "MSCU7654321"})

        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim dtvContainers As DataView = clsCreditorInvoiceContainer.GetCreditorInvoiceContainers(typInvoice.ID, typConnection)
        ' Sorted because the order of the listed containers is not checked.
        Assert.Equal({"MSCU7654321", "TCLU1234567"}, dtvContainers.Cast(Of DataRowView).Select(Function(r) CStr(r("ContainerNo"))).OrderBy(Function(s) s).ToArray())
        ' Both containers are on the same manifest, so row 0 shows its number and cost whichever
        ' container it is.
        Assert.Equal("M0042", dtvContainers(0)("ManifestNumber").ToString())
        Assert.Equal(450D, CDec(dtvContainers(0)("CarrierCost")))
        ' Saving the invoice again with one container replaces the list.
        typInvoice.InvoiceContainers.RemoveAt(1)
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' Saved within a transaction the test opens and commits. The single row read back shows
        ' the stored list was replaced by the object's list, not added to.
        Assert.True(clsCreditorInvoiceContainer.SaveCreditorInvoiceContainers(typInvoice, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        Assert.Equal("TCLU1234567", CStr(Assert.Single(clsCreditorInvoiceContainer.GetCreditorInvoiceContainers(typInvoice.ID, typConnection).Cast(Of DataRowView))("ContainerNo")))
        Assert.Empty(clsCreditorInvoiceContainer.GetCreditorInvoiceContainers(typInvoice.ID + 1, typConnection).Cast(Of DataRowView))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A purchase-order link of 100 is inserted for creditor invoice 5 and changed to 250. The
    ''' dataset queries then find it by purchase order and find nothing for invoice 6.
    ''' </summary>
    <Fact>
    Public Sub SupplierInvoicesPurchaseOrderLinkIsChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOrderID As Long = AddRow(typConnection, "PurchaseOrder", "[OrderNo]", "PO-1")
        Assert.True(clsCreditorInvoicePurchaseOrder.InsertFMS_CreditorInvoicePurchaseOrder(New cls_FMS_CreditorInvoicePurchaseOrder With {.CreditorInvoiceID = 5, .PurchaseOrderID = lOrderID, .Amount = 100}, typConnection))
        ' Found here by a where clause and, after the update, by ID, so both lookups are used.
        Dim typLink As cls_FMS_CreditorInvoicePurchaseOrder = clsCreditorInvoicePurchaseOrder.GetFMS_CreditorInvoicePurchaseOrder(" WHERE [CreditorInvoiceID] = 5", typConnection)

        typLink.Amount = 250
        Assert.True(clsCreditorInvoicePurchaseOrder.UpdateFMS_CreditorInvoicePurchaseOrder(typLink, typConnection))
        Dim typRead As cls_FMS_CreditorInvoicePurchaseOrder = clsCreditorInvoicePurchaseOrder.GetFMS_CreditorInvoicePurchaseOrder(typLink.ID, typConnection)
        Assert.Equal(250D, typRead.Amount)
        ' The update changes Amount and leaves the purchase order as it was.
        Assert.Equal(lOrderID, typRead.PurchaseOrderID)
        Assert.Equal(1, clsCreditorInvoicePurchaseOrder.GetFMS_CreditorInvoicePurchaseOrderDataSet(" WHERE [PurchaseOrderID] = " & lOrderID, typConnection).Tables(0).Rows.Count)
        Assert.Equal(0, clsCreditorInvoicePurchaseOrder.GetFMS_CreditorInvoicePurchaseOrderDataSet(" WHERE [CreditorInvoiceID] = 6", typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two databases are used: the head office's, holding the account mapping, and a child's, with
    ''' two accounts that both require approval. The mapping for the first child account is edited,
    ''' then remapped from account 10 to 11 and saved with the child company's details. Afterwards
    ''' the head office mapping points at 11. In the child database, only the mapped account no
    ''' longer requires approval.
    ''' </summary>
    <Fact>
    Public Sub HeadOfficeRemapsAChildsAccountAndTheChildsAccountNeedsNoMoreApproval()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A separate database file stands for the child company, and typChildConnection writes
        ' straight to it.
        Dim sChildFile As String = TestDatabase.CreateDatabase()
        Dim typChildConnection As clsConnectionVars = TestDatabase.Connect(sChildFile)
        Dim lChildAccountID As Long = AddRow(typChildConnection, "FMS_Account", "[RequiresApproval]", 1)
        Dim lOtherChildAccountID As Long = AddRow(typChildConnection, "FMS_Account", "[RequiresApproval]", 1)
        ' The mapping is stored in the head office database. It records child company 2, the
        ' child's account ID, code and description, and head office account 10.
        Assert.True(clsChildAccountMapping.InsertChildAccountMapping(New cls_ChildAccountMapping With {.CompanyChildID = 2, .ChildAccountID = lChildAccountID, .ChildAccountCode = "6100", .ChildAccountDesc = "Freight", .AccountID = 10}, typConnection))
        Dim typMapping As cls_ChildAccountMapping = clsChildAccountMapping.GetChildAccountMapping(" WHERE [ChildAccountID] = " & lChildAccountID, typConnection)
        typMapping.ChildAccountDesc = "Freight inwards"
        Assert.True(clsChildAccountMapping.UpdateChildAccountMapping(typMapping, typConnection))
        typMapping = clsChildAccountMapping.GetChildAccountMapping(" WHERE [ChildAccountID] = " & lChildAccountID, typConnection)
        Assert.Equal("Freight inwards", typMapping.ChildAccountDesc)
        ' The account held before the change goes into _OrigAccountID before AccountID is changed.
        ' The object then holds both the old account (10) and the new one (11) when it is saved.
        typMapping._OrigAccountID = typMapping.AccountID
        typMapping.AccountID = 11
        ' The only object naming the child's database file, so the change seen in the child
        ' database after the save comes through it.
        Dim typChild As New cls_CompanyChild With {.CompanyCode = "NZ", .IPAddress = "localhost", .DatabaseName = sChildFile}

        Assert.True(clsChildAccountMapping.SaveChildAccountMapping(typChild, New List(Of cls_ChildAccountMapping) From {typMapping}, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(11L, clsChildAccountMapping.GetChildAccountMapping(" WHERE [ChildAccountID] = " & lChildAccountID, typConnection).AccountID)
        Dim dtaChildAccounts As DataTable = typChildConnection.dbcConnector.GetDataTable("SELECT [RequiresApproval] FROM [FMS_Account] ORDER BY [ID]")
        ' Ordered by ID: the mapped account is now 0 and the other account stays at 1.
        Assert.Equal({0, 1}, dtaChildAccounts.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("RequiresApproval"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A depreciation row for asset 4, with book 20 and tax 25, is inserted and its book figure
    ''' overridden by hand to 18.5. Read back by ID, it keeps the tax figure and date and carries
    ''' the override flag. An unknown ID is read too.
    ''' </summary>
    <Fact>
    Public Sub AssetsMonthOfDepreciationIsOverriddenByHandAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsAssetDepreciation.InsertAMS_Depreciation(New cls_AMS_Depreciation With {.AssetID = 4, .TranDate = #1/31/2026#, .DeprDate = #1/31/2026#, .GLYearID = 1, .GLPeriodID = 1, .BookDepr = 20, .TaxDepr = 25}, typConnection))
        Dim typDepr As cls_AMS_Depreciation = clsAssetDepreciation.GetAMS_Depreciation(" WHERE [AssetID] = 4", typConnection)

        typDepr.BookDepr = 18.5
        typDepr.BookOverride = DBConnector.YesNoType.Yes
        Assert.True(clsAssetDepreciation.UpdateAMS_Depreciation(typDepr, typConnection))
        Dim typRead As cls_AMS_Depreciation = clsAssetDepreciation.GetAMS_Depreciation(typDepr.ID, typConnection)
        Assert.Equal(18.5, typRead.BookDepr)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.BookOverride)
        Assert.Equal(25.0, typRead.TaxDepr)
        Assert.Equal(#1/31/2026#, typRead.DeprDate)
        ' A missing ID returns an object with ID 0 rather than Nothing, since .ID is read here
        ' without a null check.
        Assert.Equal(0L, clsAssetDepreciation.GetAMS_Depreciation(typDepr.ID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' ValidateBankDetail is given the creditor, the EFT type and, optionally, the type this
    ''' payment uses. With bank details the check passes. Without them it passes only when this
    ''' payment is by cheque, and otherwise fails with a logged message. IsValidBSB accepts 062000
    ''' and rejects 062-000, also logging a message.
    ''' </summary>
    <Fact>
    Public Sub SuppliersBankDetailsAreCheckedBeforeAnElectronicPayment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEFTID As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.EFT_Manual, ManageParameters.ReturnTypes.NumField1)
        Dim lChequeTypeID As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.Cheque_Manual, ManageParameters.ReturnTypes.NumField1)
        Dim typNoBank As New cls_Creditor With {.Code = "C001", .Name = "Bolt Supplies", .PaymentTypeID = lEFTID}
        Dim typWithBank As New cls_Creditor With {.Code = "C002", .Name = "Nut Traders", .PaymentTypeID = lEFTID, .BSB = "062000", .AccountNo = "10001000", .AccountName = "Nut Traders"}

        Assert.True(clsCreditor.ValidateBankDetail(0, typWithBank, lEFTID, typConnection))
        ' Paid by cheque this time, the supplier needs no bank details.
        Assert.True(clsCreditor.ValidateBankDetail(0, typNoBank, lEFTID, typConnection, lChequeTypeID))
        ' The BSB check reads a TextBox's text. The box is made in memory and never shown.
        Assert.True(clsCreditorPayment.IsValidBSB(New System.Windows.Forms.TextBox With {.Text = "062000"}, typConnection))
        ' Checked before the failing calls, because the message history only grows and the later
        ' assertions look for codes in it.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Without bank details, or with a branch number in another form, the user is told.
        Assert.False(clsCreditor.ValidateBankDetail(0, typNoBank, lEFTID, typConnection))
        ' Messages are recorded by their code, so the assertion looks for the code rather than the
        ' text.
        Assert.Contains("CreditorBankDetail_1", typConnection.chlHandler.GetMessageHistory())
        Assert.False(clsCreditorPayment.IsValidBSB(New System.Windows.Forms.TextBox With {.Text = "062-000"}, typConnection))
        Assert.Contains("frmPromptPayment_9", typConnection.chlHandler.GetMessageHistory())
        ' A supplier paid by cheque by default needs bank details too when this payment is electronic.
        Assert.False(clsCreditor.ValidateBankDetail(0, New cls_Creditor With {.Code = "C003", .Name = "Cog Works", .PaymentTypeID = lChequeTypeID}, lEFTID, typConnection, lEFTID))
    End Sub

    ''' <summary>
    ''' A GL matrix entry links warehouse 4 to a GL location through the WAREHOUSE_LOCATION matrix
    ''' and the WAREHOUSE table type. The location is then found from warehouse 4 but not from
    ''' warehouse 5. The header lookup matches the stored header only while the matrix still names
    ''' warehouse 4.
    ''' </summary>
    <Fact>
    Public Sub WarehousesGLLocationAndMatrixEntryAreFoundByTheWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "MEL")
        Dim lMatrixNameID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "WAREHOUSE_LOCATION", 1)
        Dim lWarehouseTableID As Long = AddParam(typConnection, "MATRIX_TABLE", "WAREHOUSE", 1)
        Dim typMatrix As New cls_GLMatrix
        With typMatrix.GLMatrix
            .GLMatrixCodeID = lMatrixNameID
            .GLMatrixTableTypeID_1 = lWarehouseTableID
            ' GLMatrixTableID_1 holds the warehouse ID, 4, which is the value the lookups below
            ' query by.
            .GLMatrixTableID_1 = 4
            .GLMatrixDetail = New cls_GLMatrixDetail With {.LocationID = lLocationID}
        End With
        ' InsertGLMatrix's result is handed to CompleteTransaction, whose True return is what is
        ' asserted.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsGLMatrix.InsertGLMatrix(typMatrix, typConnection)), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal(lLocationID, clsGLMatrix.GetGLLocationID_FromWarehouseID(4, typConnection))
        ' No matrix entry names warehouse 5, so the lookup gives 0 rather than an error.
        Assert.Equal(0L, clsGLMatrix.GetGLLocationID_FromWarehouseID(5, typConnection))
        Dim lHeaderID As Long = clsGLMatrix.GetGLMatrixHeaderID_JustHeader(typMatrix, typConnection)
        ' The header found is the one with the highest ID, which is the one just inserted.
        Assert.Equal(CLng(typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [GLMatrixHeader]").Rows(0)(0)), lHeaderID)
        ' Changing only the warehouse ID on the same object makes the header lookup find nothing.
        typMatrix.GLMatrix.GLMatrixTableID_1 = 5
        Assert.Equal(0L, clsGLMatrix.GetGLMatrixHeaderID_JustHeader(typMatrix, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A payment is inserted with the second flag True. After an update with True it has folio
    ''' number F0001 and no payment number. An update with False then gives it payment number CP0001
    ''' and clears the folio. Its created date, moved back by hand, is kept through the change.
    ''' </summary>
    <Fact>
    Public Sub DraftSupplierPaymentIsCommittedUnderTheNextPaymentNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "C001", "Bolt Supplies")
        Dim typDraft As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/12/2026#, .CreditorID = lCreditorID, .TotalAmount = 40, .BatchReferenceNo = ""}
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPaymentsHeader.GetSQL_Insert_FMS_CreditorPaymentsHeader(typDraft, True, False, typConnection)))
        Dim lPaymentID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_CreditorPaymentsHeader]").Rows(0)(0))
        ' The created date is set back by hand, with Date2SQL formatting the literal, so the last
        ' assertion can tell a kept date from one reset by the update.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorPaymentsHeader] SET [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(#3/1/2026#) & " WHERE [ID] = " & lPaymentID))
        Dim typPayment As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        typPayment.PaymentReference = "EFT 12"

        Assert.True(clsCreditorPaymentsHeader.Update_FMS_CreditorPaymentsHeader(typPayment, True, typConnection))
        Dim typSaved As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        Assert.Equal("F0001", typSaved.FolioNo)
        Assert.Equal("EFT 12", typSaved.PaymentReference)
        Assert.Equal("", typSaved.PaymentNo)
        Assert.True(clsCreditorPaymentsHeader.Update_FMS_CreditorPaymentsHeader(typSaved, False, typConnection))
        Dim typCommitted As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        ' In a table with no numbered payments the number given is CP0001. The next test shows the
        ' same number given at once when a payment is inserted with False.
        Assert.Equal("CP0001", typCommitted.PaymentNo)
        Assert.Equal("", typCommitted.FolioNo)
        Assert.Equal(40D, CDec(typCommitted.TotalAmount))
        ' The draft keeps the day it was created.
        Assert.Equal(#3/1/2026#, typCommitted.CreatedDate.Date)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A payment inserted with the flag False gets CP0001 at once. An update with False then
    ''' changes its reference and keeps the same number rather than taking the next one.
    ''' </summary>
    <Fact>
    Public Sub SavingAnEditToAStoredSupplierPaymentKeepsItsPaymentNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "C001", "Bolt Supplies")
        Dim typNew As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/12/2026#, .CreditorID = lCreditorID, .TotalAmount = 40, .BatchReferenceNo = ""}
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCreditorPaymentsHeader.GetSQL_Insert_FMS_CreditorPaymentsHeader(typNew, False, False, typConnection)))
        Dim lPaymentID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_CreditorPaymentsHeader]").Rows(0)(0))
        Dim typPayment As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        Assert.Equal("CP0001", typPayment.PaymentNo)
        typPayment.PaymentReference = "EFT 14"

        Assert.True(clsCreditorPaymentsHeader.Update_FMS_CreditorPaymentsHeader(typPayment, False, typConnection))
        Dim typSaved As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        Assert.Equal("CP0001", typSaved.PaymentNo)
        Assert.Equal("EFT 14", typSaved.PaymentReference)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A GL_MAPPING_TYPE parameter is found by a where clause on Param and Code, and an unknown
    ''' code gives ID 0. A mapping header for that type is then inserted, its notes changed, and
    ''' read back by ID with its other fields intact.
    ''' </summary>
    <Fact>
    Public Sub GLMappingOfAnExportTypeIsSavedChangedAndItsTypeFoundByItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTypeID As Long = AddParam(typConnection, "GL_MAPPING_TYPE", "OUTSIDE", 1)
        Assert.Equal(lTypeID, clsGLMappingHeader.GetGLMappingCodeIDFromParam(" WHERE [Param] = 'GL_MAPPING_TYPE' AND [Code] = 'OUTSIDE'", typConnection).ID)
        Assert.Equal(0L, clsGLMappingHeader.GetGLMappingCodeIDFromParam(" WHERE [Param] = 'GL_MAPPING_TYPE' AND [Code] = 'OTHER'", typConnection).ID)

        ' LastUpdatedByID is set only here, on insert, and is read back as 3 after the update.
        Assert.True(clsGLMappingHeader.InsertFMS_GL_MappingHeader(New cls_FMS_GLMappingHeader With {.GLMappingTypeID = lTypeID, .TypeDescription = "Outside ledger", .LastUpdatedByID = 3}, typConnection))
        Dim typMapping As cls_FMS_GLMappingHeader = clsGLMappingHeader.GetFMS_GL_MappingHeader(" WHERE [GLMappingTypeID] = " & lTypeID, typConnection)
        typMapping.Notes = "Monthly export"
        Assert.True(clsGLMappingHeader.UpdateFMS_GL_MappingHeader(typMapping, typConnection))
        Dim typRead As cls_FMS_GLMappingHeader = clsGLMappingHeader.GetFMS_GL_MappingHeader(typMapping.ID, typConnection)
        Assert.Equal("Monthly export", typRead.Notes)
        Assert.Equal("Outside ledger", typRead.TypeDescription)
        Assert.Equal(3L, typRead.LastUpdatedByID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two entered journals of 25 and 40 are posted for a debtor whose balance starts at 0.
    ''' GenerateJournalUpdate takes a table of the chosen journal IDs and marks each journal
    ''' Updated. It writes one debtor transaction per journal and raises the balance to 65 (0 + 25 +
    ''' 40). Passing Nothing returns False and logs no message.
    ''' </summary>
    <Fact>
    Public Sub DebtorJournalsChosenForUpdateAreEachPostedToTheDebtorsLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order PayablesTests adds them: clsDebtorJournalUpdate keeps their IDs for the process.
        Dim lYearID As Long
        Dim lPeriodID As Long = PayablesTests.OpenMarch2026(typConnection, lYearID)
        Dim lDebtorID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName], [CurrentBalance]", "D001", "Acme Stores", 0)
        Dim lEnteredID As Long = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection)
        Const sColumns As String = "[JournalNo], [DebtorID], [Amount], [JournalDate], [DueDate], [StatusID], [ExchangeRate]"
        Dim lFirstID As Long = AddRow(typConnection, "FMS_DebtorJournal", sColumns, "DJ0001", lDebtorID, 25, #3/12/2026#, #4/11/2026#, lEnteredID, 1)
        Dim lSecondID As Long = AddRow(typConnection, "FMS_DebtorJournal", sColumns, "DJ0002", lDebtorID, 40, #3/13/2026#, #4/12/2026#, lEnteredID, 1)
        ' The chosen table needs only an ID column of type Long, with one row per journal to post.
        Dim dtlChosen As New DataTable
        dtlChosen.Columns.Add("ID", GetType(Long))
        dtlChosen.Rows.Add(lFirstID)
        dtlChosen.Rows.Add(lSecondID)

        Assert.True(clsDebtorJournalUpdate.GenerateJournalUpdate(dtlChosen, typConnection))

        Dim lUpdatedID As Long = clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection)
        Assert.Equal(lUpdatedID, clsDebtorJournal.GetFMS_DebtorJournal(lFirstID, typConnection).StatusID)
        Assert.Equal(lUpdatedID, clsDebtorJournal.GetFMS_DebtorJournal(lSecondID, typConnection).StatusID)
        ' One transaction row for each journal posted.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorTransaction] WHERE [DebtorID] = " & lDebtorID).Rows.Count)
        Assert.Equal(65.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' Nothing as the table returns False, and the next line shows that it logs no message.
        Assert.False(clsDebtorJournalUpdate.GenerateJournalUpdate(Nothing, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' With one active bank account, AutoPopulateRecordIfOnlyOneRecord fills the text box's ID and
    ''' code from that account. Once a second account exists, a fresh box is left at ID 0.
    ''' </summary>
    <Fact>
    Public Sub PaymentScreensBankAccountIsFilledInWhenOnlyOneAccountIsActive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        Dim txtBankAccount As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = typConnection.chlHandler, .DetailsObject = New clsBankAccount}

        clsBankAccount.AutoPopulateRecordIfOnlyOneRecord(txtBankAccount, typConnection)
        Assert.Equal(typAccount.ID, txtBankAccount.ID)
        Assert.Equal("OPS", txtBankAccount.Code)
        ' With a second active account the user chooses.
        BankingTests.AddBankAccount(typConnection, "CHQ")
        ' A fresh box is used so that the first box's values cannot be taken for a second fill.
        Dim txtChoose As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = typConnection.chlHandler, .DetailsObject = New clsBankAccount}
        clsBankAccount.AutoPopulateRecordIfOnlyOneRecord(txtChoose, typConnection)
        Assert.Equal(0L, txtChoose.ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The BAS tax code is BAS_GST until the THAILAND module is installed and VAT afterwards. The
    ''' Finally block clears the module list again.
    ''' </summary>
    <Fact>
    Public Sub TaxCodeOfTheBASIsTheThaiOneOnlyWithTheThaiModule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Try
            ' Fails if an earlier test left the module installed, which is why tests that install
            ' one clear the list in Finally.
            Assert.False(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.THAILAND, typConnection, True))
            Assert.Equal("BAS_GST", clsTax.GetBASTaxCode(typConnection))
            CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.THAILAND)
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.THAILAND, typConnection, True))
            Assert.Equal("VAT", clsTax.GetBASTaxCode(typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearModules()
        End Try
    End Sub

    ''' <summary>
    ''' A creditor invoice of 107, with 7 of VAT at 7%, is inserted and then updated with the Thai
    ''' tax module installed. The update writes a Thai tax detail row for the invoice in the open
    ''' period with the amounts negated: gross -107, tax -7 and net -107 - (-7) = -100. The row
    ''' takes the creditor's code as reference and its ABN as tax ID code. Nothing is written to the
    ''' BAS detail table.
    ''' </summary>
    <Fact>
    Public Sub UpdatedSupplierInvoiceEntersItsVATInTheThaiTaxDetailWithTheThaiTaxModule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Sets the global library so that its general ledger is PayablesTests.ClientLedger. The
        ' Finally block initialises it again with Nothing so later tests do not use it.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            ' The parameters in the order PayablesTests adds them.
            Dim lYearID As Long
            Dim lPeriodID As Long = PayablesTests.OpenMarch2026(typConnection, lYearID)
            Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
            Dim lVATID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
            CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.Thai_Tax)
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, True))
            Dim lCreditorID As Long = AddRow(typConnection, "Creditor", "[Code], [Name], [ABN], [IsMerchant], [CurrentBalance]", "C001", "Siam Traders", "0105551234567", 0, 0)
            Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceRef = "TI-55", .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#,
                .GrossAmount = 107, .TaxAmount = 7, .NettAmount = 107, .ExchangeRate = 1, .BasCategoryID = lVATID, ._AutoInvoiceNo = True}
            ' Distributions of 100 and 7 against -107 sum to zero.
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Stock", .Amount = 100},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 23, .Description = "VAT", .Amount = 7},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 22, .Description = "Trade creditors", .Amount = -107}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))

            Assert.True(New clsCreditorInvoiceUpdate(typConnection).UpdateInvoice(Nothing, typInvoice.ID, False, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocTypeID] = " & lInvoiceDocTypeID & " AND [DocID] = " & typInvoice.ID, typConnection)
            Assert.Equal(lVATID, typTax.TaxCodeID)
            ' The tax detail is filed in the period opened above.
            Assert.Equal(lPeriodID, typTax.GLPeriodID)
            Assert.Equal(-107.0, typTax.GrossAmount)
            Assert.Equal(-7.0, typTax.TaxAmount)
            Assert.Equal(-100.0, typTax.NetAmount)
            Assert.Equal(7.0, typTax.Percentage)
            Assert.Equal("C001", typTax.RefCode)
            Assert.Equal("0105551234567", typTax.TaxIDCode)
            ' The BAS detail table stays empty for this invoice with the Thai tax module
            ' installed.
            Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_Detail]").Rows)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearModules()
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    ''' <summary>
    ''' Three debtor transactions are posted across two periods. The first debtor has 200 in the
    ''' earlier period and 50 in the later one, and the second has 80 in the later one. Aged at the
    ''' later period, the first debtor's 250 splits into 50 current and 200 in 30Days, while the
    ''' second's 80 is current. Aged at the earlier period only the first debtor appears.
    ''' </summary>
    <Fact>
    Public Sub EveryDebtorsAgedBalanceIsListedWithItsNumberAndName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The calendar rows give each GLPeriodID a period code. GetAgeingsFull is called with that
        ' code, not with the ID.
        Dim lFebruaryID As Long = AddRow(typConnection, "FMS_GL_Calendar", "[YearID], [GLPeriod], [PeriodStartDate], [PeriodEndDate]", 1, "202602", #2/1/2026#, #2/28/2026#)
        Dim lMarchID As Long = AddRow(typConnection, "FMS_GL_Calendar", "[YearID], [GLPeriod], [PeriodStartDate], [PeriodEndDate]", 1, "202603", #3/1/2026#, #3/31/2026#)
        Dim lAcmeID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "D001", "Acme Stores")
        Dim lBoltID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "D002", "Bolt Traders")
        Const sColumns As String = "[DebtorID], [DocumentTypeID], [DocumentReferenceID], [GLPeriodID], [TransactionAmount]"
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lAcmeID, 1, 1, lFebruaryID, 200)
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lAcmeID, 1, 2, lMarchID, 50)
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lBoltID, 1, 3, lMarchID, 80)

        Dim dtaAgeings As DataTable = clsDebtorTransaction.GetAgeingsFull("202603", False, typConnection).Tables(0)
        ' DataTable.Select filters by DebtorID, and Single fails unless the debtor has exactly one
        ' row.
        Dim rowAcme As DataRow = dtaAgeings.Select("[DebtorID] = " & lAcmeID).Single()
        Assert.Equal("Acme Stores", CStr(rowAcme("DebtorName")))
        Assert.Equal(250D, CDec(rowAcme("Balance")))
        Assert.Equal(50D, CDec(rowAcme("Current")))
        ' The earlier period's 200 is one period old at the later period and so falls in 30Days.
        Assert.Equal(200D, CDec(rowAcme("30Days")))
        Assert.Equal(80D, CDec(dtaAgeings.Select("[DebtorID] = " & lBoltID).Single()("Current")))
        ' In February only Acme owed anything; no period gives no listing.
        Assert.Equal("D001", CStr(Assert.Single(clsDebtorTransaction.GetAgeingsFull("202602", False, typConnection).Tables(0).Rows)("DebtorNo")))
        ' A blank period code returns Nothing rather than an empty DataSet.
        Assert.Null(clsDebtorTransaction.GetAgeingsFull(" ", False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two locations and two cost centres are stored, one of each inactive. Filtering on Active = 1
    ''' lists only the active one of each, and an empty filter lists both cost centres.
    ''' </summary>
    <Fact>
    Public Sub ActiveGLLocationsAndCostCentresAreListedForAChoice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        LedgerTests.AddLocation(typConnection, "MEL")
        Dim lClosedID As Long = LedgerTests.AddLocation(typConnection, "SYD")
        ' The second location is made inactive after it is added, using a parameterised update.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_GL_Location] SET [Active] = 0 WHERE [ID] = @ID", New Hashtable From {{"@ID", lClosedID}}))
        AddRow(typConnection, "FMS_GL_CostCentre", "[Code], [Description], [Active]", "ADM", "Administration", 1)
        AddRow(typConnection, "FMS_GL_CostCentre", "[Code], [Description], [Active]", "OLD", "Old branch", 0)

        Dim dtaLocations As DataTable = clsGL_Location.GetFMS_GL_Location_Dataset(" WHERE [Active] = 1", typConnection).Tables(0)
        Assert.Equal("MEL", CStr(Assert.Single(dtaLocations.Rows)("Code")))
        Dim dtaCostCentres As DataTable = clsGLCostCentre.GetFMS_GL_CostCentre_Dataset(" WHERE [Active] = 1", typConnection).Tables(0)
        Assert.Equal("Administration", CStr(Assert.Single(dtaCostCentres.Rows)("Description")))
        ' An empty filter string lists every cost centre, inactive ones included.
        Assert.Equal(2, clsGLCostCentre.GetFMS_GL_CostCentre_Dataset("", typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A sub-line allocating 60, with 2 discount, to document 501 and invoice 41 is saved for
    ''' receipt 9 and read back by its ID. An unknown ID gives an object with ID 0.
    ''' </summary>
    <Fact>
    Public Sub ReceiptsAllocationToADocumentIsReadBackByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the receipt's ID is set. The sub-line's CashReceiptsHeaderID is asserted as 9, so
        ' the save takes it from the receipt.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ID = 9}
        typReceipt.SubLines.Add(New cls_FMS_CashReceiptSubLine With {.DocumentRefID = 501, .DocumentType = CType(3, eReceiptSubLineDoctype), .InvoiceID = 41, .Amount = 60, .DiscountAmount = 2, .Notes = "Paid in full"})
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceiptSubLine.GetSQL_SaveCashReceiptSubLines(typReceipt, False, typConnection)))
        ' The highest sub-line ID is the one just saved, as nothing else writes to that table in
        ' this test.
        Dim lSubLineID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_CashReceiptSubLine]").Rows(0)(0))

        Dim typRead As cls_FMS_CashReceiptSubLine = clsCashReceiptSubLine.GetFMS_CashReceiptSubLine(lSubLineID, typConnection)
        Assert.Equal(9L, typRead.CashReceiptsHeaderID)
        Assert.Equal(501L, typRead.DocumentRefID)
        Assert.Equal(41L, typRead.InvoiceID)
        Assert.Equal(60D, typRead.Amount)
        Assert.Equal(2D, typRead.DiscountAmount)
        ' A missing ID gives an object with ID 0, not Nothing.
        Assert.Equal(0L, clsCashReceiptSubLine.GetFMS_CashReceiptSubLine(lSubLineID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
