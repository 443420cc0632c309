''' <summary>Finance, round 5: the jobs of the area's classes still untried: prompt payments edited, bulk payment summaries, receipts' open documents, reconciliation grids and more; on the stand-in database.</summary>
Public Class FinanceLaterJobsTests

    ''' <summary>Clears the process-wide list of installed modules, as the other tests that install one do.</summary>
    Private Shared Sub ClearModules()
        GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub EditedPromptPaymentChangesItsLineAndChequeAndRewritesItsTaxDetail()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The parameters in the order PromptPaymentTests adds them: the payment and cheque statuses are kept for the process.
        AddAutoNumber(typConnection, "PROMPT_PAYMENT", "FMS_PromptPayment", "PaymentNo", "PP")
        Dim lGSTID As Long = AddParam(typConnection, "TAX", "GST", 10)
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", lGSTID, enumParameterStatus.psACTIVE)
        Dim lEnteredID As Long = AddParam(typConnection, "PROMPT_PAYMENT_STATUS", "ENTERED", ePromptPaymentStatus.Entered)
        AddParam(typConnection, "PROMPT_PAYMENT_STATUS", "CORRECTED", ePromptPaymentStatus.Corrected)
        AddParam(typConnection, "PROMPT_PAYMENT_STATUS", "CORRECTING", ePromptPaymentStatus.Correcting)
        AddParam(typConnection, "PROMPT_PAYMENT_STATUS", "CANCELLED", ePromptPaymentStatus.Cancelled)
        Dim lFirstChequeID As Long
        Dim typPayment As cls_FMS_PromptPayment = PromptPaymentTests.NewPayment(typConnection, lFirstChequeID)
        typPayment.StatusID = lEnteredID
        typPayment.Lines(0).BASCategoryID = lGSTID
        Dim lDocTypeID As Long = AddParam(typConnection, "DOCUMENT_REF_TYPE", "PPAY", eDocumentReferenceType.PromptPayment)
        Dim typCheque As New cls_ChequeRegister With {.ChequeNo = "000101", .BankAccountID = typPayment.BankAccountID, .StatusID = clsChequeStatusVar.GetValue(eChequeStatus.Available, typConnection)}
        Assert.True(clsCheque.InsertCheque(typCheque, typConnection))
        Dim lSecondChequeID As Long = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_ChequeRegister]").Rows(0)(0)
        AddParam(typConnection, "ICS_SYSTEM_MODULE", "WTAX", ICS_Enums.enumICSModules.WithholdingTax, 1)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.WithholdingTax, typConnection, True))
            Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())
            Dim typEdit As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection, True)
            typEdit.Amount = 220
            typEdit.ChequeID = lSecondChequeID
            typEdit.Lines(0).Amount = 220
            typEdit.Lines(0).GSTAmount = 20

            Assert.True(clsPromptPayment.UpdateFMS_PromptPayment(typEdit, typConnection), typConnection.chlHandler.GetMessageHistory())
            Dim typRead As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection, True)
            Assert.Equal(20D, Assert.Single(typRead.Lines).GSTAmount)
            Assert.Equal(lSecondChequeID, typRead.ChequeID)
            ' The first cheque is free again; the second is used for the new amount.
            Assert.Equal(CLng(clsChequeStatusVar.GetValue(eChequeStatus.Available, typConnection)), clsCheque.GetCheque(lFirstChequeID, typConnection).StatusID)
            Dim typUsed As cls_ChequeRegister = clsCheque.GetCheque(lSecondChequeID, typConnection)
            Assert.Equal(typPayment.ID, typUsed.PromptPaymentID)
            Assert.Equal(220D, typUsed.Amount)
            ' The taxed line's tax detail is written anew for the payment.
            Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocTypeID] = " & lDocTypeID & " AND [DocID] = " & typPayment.ID, typConnection)
            Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
            Assert.Equal(lGSTID, typTax.TaxCodeID)
            Assert.Equal(220.0, typTax.GrossAmount)
            Assert.Equal(200.0, typTax.NetAmount)
            Assert.Equal(20.0, typTax.TaxAmount)
            Assert.Equal("INV 55", typTax.RefCode)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearModules()
        End Try
    End Sub


    ''' <summary>Inserts a row with the given columns and values (as parameters @p0, @p1, ...); returns its ID.</summary>
    Private Shared Function AddRow(ByVal typConnection As clsConnectionVars, ByVal sTable As String, ByVal sColumns As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Dim sValues As String = String.Join(", ", Enumerable.Range(0, oValues.Length).Select(Function(i) "@p" & i))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sTable & "] (" & sColumns & ") VALUES (" & sValues & ")", colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub BulkPaymentSummaryListsItsPaymentsByTypeAndCreditor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lChequeTypeID As Long = AddParam(typConnection, "PAYMENT_METHOD", "CHEQUE", 1)
        Dim lEFTTypeID As Long = AddParam(typConnection, "PAYMENT_METHOD", "EFT", 2)
        Dim lZincID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "ZN01", "Zinc Works")
        Dim lAcmeID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "AC01", "Acme Metals")
        Dim lChequeID As Long = AddRow(typConnection, "FMS_ChequeRegister", "[ChequeNo], [Amount]", "000200", 300)
        Dim lZincPaymentID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID], [ChequeID]", lZincID, lChequeTypeID, "March zinc", 300, 7, lChequeID)
        Dim lAcmeEFTID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID]", lAcmeID, lEFTTypeID, "March acme", 50, 7)
        Dim lAcmeChequeID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID]", lAcmeID, lChequeTypeID, "March acme", 80, 7)
        AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[CreditorID], [PaymentMethodID], [PaymentReference], [TotalAmount], [BulkPaymentID]", lAcmeID, lChequeTypeID, "Not in a run", 20, 0)
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsCreditorPayment_Bulk.LoadCreditorTxnSummaryToGrid(grdGrid, 7, typConnection))
        Dim dtvSummary As DataView = CType(grdGrid.DataSource, DataView)
        Assert.Equal({lAcmeChequeID, lZincPaymentID, lAcmeEFTID}, dtvSummary.Cast(Of DataRowView).Select(Function(r) CLng(r("ID"))).ToArray())
        Assert.Equal("Zinc Works", dtvSummary(1)("Creditor").ToString())
        Assert.Equal("000200", dtvSummary(1)("ChequeNo").ToString())
        Assert.Equal(300D, CDec(dtvSummary(1)("TotalPayment")))
        Assert.Equal("EFT", dtvSummary(2)("PaymentType").ToString())
        ' An unsaved run (ID 0) lists nothing, not the payments made outside any run.
        Assert.True(clsCreditorPayment_Bulk.LoadCreditorTxnSummaryToGrid(grdGrid, 0, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorsOpenDocumentsAreOfferedForReceiptAtTheirBalanceOnTheDateWithItsBranchesOnRequest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceTypeID As Long = AddParam(typConnection, "DOCUMENT_REF_TYPE", "DINV", eDocumentReferenceType.Debtor_Invoice)
        Dim lParentID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "D001", "Acme Stores")
        Dim lBranchID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ParentID]", "D002", "Acme North", lParentID)
        Dim lInvoiceID As Long = AddRow(typConnection, "FMS_InvoiceHeader", "[InvoiceNo], [TextField13]", "IN0001", "PO 77")
        Dim lBranchInvoiceID As Long = AddRow(typConnection, "FMS_InvoiceHeader", "[InvoiceNo], [TextField13]", "IN0002", "PO 78")
        Const sColumns As String = "[DocumentTypeID], [DocumentReferenceID], [DebtorID], [RecordDate], [OriginalDate], [OriginalAmount], [ClosingBalanceAmount], [GLPeriodID_FullyPaid_Allocated]"
        ' The invoice of 110, part paid to 70 later on; the branch's invoice of 30.
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lInvoiceTypeID, lInvoiceID, lParentID, #3/2/2026#, #3/2/2026#, 110, 110, 0)
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lInvoiceTypeID, lInvoiceID, lParentID, #3/5/2026#, #3/2/2026#, 110, 70, 0)
        AddRow(typConnection, "FMS_DebtorTransaction", sColumns, lInvoiceTypeID, lBranchInvoiceID, lBranchID, #3/3/2026#, #3/3/2026#, 30, 30, 0)
        Dim lReceiptID As Long = AddRow(typConnection, "FMS_CashReceiptsHeader", "[FolioNo]", "F1")
        AddRow(typConnection, "FMS_CashReceiptsLines", "[CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid], [DiscountAllowed], [WithholdingTaxAmount], [Adjustments]", lReceiptID, lInvoiceTypeID, lInvoiceID, 50, 5, 0, 0)
        Dim typDocRefTypes As New clsDocumentReferenceType(typConnection)
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsCashReceipt.LoadDebtorTxnToGrid(grdGrid, lParentID, lReceiptID, #3/31/2026#, typDocRefTypes, False, typConnection))
        Dim drvInvoice As DataRowView = Assert.Single(CType(grdGrid.DataSource, DataView).Cast(Of DataRowView))
        Assert.Equal("IN0001", drvInvoice("Reference").ToString())
        Assert.Equal("PO 77", drvInvoice("DocumentReference").ToString())
        Assert.Equal(70D, CDec(drvInvoice("BalanceOutstanding")))
        Assert.Equal(50D, CDec(drvInvoice("AmountPaid_Allocated")))
        Assert.Equal(15D, CDec(drvInvoice("NewBalance")))
        Assert.Equal(1, CInt(drvInvoice("Select")))
        ' On an earlier date the invoice stands at its first balance; with branches, the branch's invoice is offered too.
        Assert.True(clsCashReceipt.LoadDebtorTxnToGrid(grdGrid, lParentID, lReceiptID, #3/4/2026#, typDocRefTypes, True, typConnection))
        Dim dtvDocuments As DataView = CType(grdGrid.DataSource, DataView)
        Assert.Equal({"IN0001", "IN0002"}, dtvDocuments.Cast(Of DataRowView).Select(Function(r) r("Reference").ToString()).ToArray())
        Assert.Equal(110D, CDec(dtvDocuments(0)("BalanceOutstanding")))
        Assert.Equal(0, CInt(dtvDocuments(1)("Select")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The bank reconciliation parameters and a bank account, in the order BankingTests adds them (clsBankRecVariables keeps the IDs for the process).</summary>
    Private Shared Function BankRecSetUp(ByVal typConnection As clsConnectionVars, ByRef typAccount As cls_FMS_BankAccount) As Dictionary(Of eDocumentReferenceType, Long)
        AddAutoNumber(typConnection, "BANK_RECONCILIATION", "FMS_BankReconciliation", "ReconciliationNo", "BR")
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        typAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        Return dicTypes
    End Function

    <Fact>
    Public Sub SavedStatementShowsItsAccountsOpenItemsWithItsOwnLinesTicked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAccount As cls_FMS_BankAccount = Nothing
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = BankRecSetUp(typConnection, typAccount)
        Dim lDebtorID As Long = AddRow(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "D007", "Acme Stores")
        Dim lCreditorID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "C001", "Bolt Supplies")
        Dim lReceiptID As Long = AddRow(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [CustomerID], [BankAccountID], [TotalAmount]", "R0001", "", #3/10/2026#, lDebtorID, typAccount.ID, 75)
        AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[PaymentNo], [FolioNo], [PaymentDate], [CreditorID], [BankAccountID], [TotalAmount]", "CP0001", "", #3/12/2026#, lCreditorID, typAccount.ID, 40)
        Dim lStatementID As Long = AddRow(typConnection, "FMS_BankReconciliation", "[StatementNo], [BankAccountID]", "ST-1", typAccount.ID)
        Dim lLineID As Long = AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lStatementID, dicTypes(eDocumentReferenceType.Debtor_Receipt), lReceiptID)
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsBankReconciliation.LoadBankReconciliationDetailToGrid(grdGrid, lStatementID, typAccount.ID, #3/15/2026#, typConnection))
        Dim dtvLines As DataView = CType(grdGrid.DataSource, DataView)
        Assert.Equal({"R0001", "CP0001"}, dtvLines.Cast(Of DataRowView).Select(Function(r) CStr(r("Reference"))).ToArray())
        Assert.Equal({1, 0}, dtvLines.Cast(Of DataRowView).Select(Function(r) CInt(r("Select"))).ToArray())
        Assert.Equal(lLineID, CLng(dtvLines(0)("ID")))
        ' Another statement has none of them ticked; an unsaved one gives the empty grid.
        Assert.True(clsBankReconciliation.LoadBankReconciliationDetailToGrid(grdGrid, lStatementID + 1, typAccount.ID, #3/15/2026#, typConnection))
        Assert.Equal({0, 0}, CType(grdGrid.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CInt(r("Select"))).ToArray())
        Assert.True(clsBankReconciliation.LoadBankReconciliationDetailToGrid(grdGrid, 0, typAccount.ID, #3/15/2026#, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditCardStatementListsItsCreditorsOpenInvoicesAndPaymentsUpToItsDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAccount As cls_FMS_BankAccount = Nothing
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = BankRecSetUp(typConnection, typAccount)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "INVOICE_STATUS", eInvoiceStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim lCardID As Long = AddRow(typConnection, "Creditor", "[Code], [Name]", "VISA", "Card company")
        Const sInvoice As String = "[InvoiceNo], [InvoiceDate], [Notes], [GrossAmount], [AdjustNoteFlag], [CreditorID], [StatusID], [ReconciliatedFlag]"
        ' CI1 and its adjustment CA1 are listed; CI2 is after the date, CI3 cancelled, CI4 already reconciled, CI5 another creditor's.
        Dim lInvoiceID As Long = AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI1", #3/3/2026#, "Fuel", 120, 0, lCardID, 0, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CA1", #3/4/2026#, "Fuel refund", 20, 1, lCardID, 0, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI2", #3/20/2026#, "Tyres", 300, 0, lCardID, 0, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI3", #3/5/2026#, "Tolls", 15, 0, lCardID, lCancelledID, 0)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI4", #3/5/2026#, "Parking", 9, 0, lCardID, 0, 1)
        AddRow(typConnection, "FMS_CreditorInvoice", sInvoice, "CI5", #3/5/2026#, "Stationery", 30, 0, lCardID + 1, 0, 0)
        Dim lPaymentID As Long = AddRow(typConnection, "FMS_CreditorPaymentsHeader", "[PaymentNo], [FolioNo], [PaymentDate], [PaymentReference], [CreditorID], [TotalAmount]", "CP0001", "", #3/8/2026#, "February card", lCardID, 100)

        Dim dtvLines As DataView = clsBankReconciliation.GetCreditReconciliationDataview(#3/15/2026#, lCardID, typConnection)
        Assert.Equal({"CI1", "CA1", "CP0001"}, dtvLines.Cast(Of DataRowView).Select(Function(r) CStr(r("Reference"))).ToArray())
        Assert.Equal({"Creditor_Invoice", "Creditor_AdjustmentNote"}, dtvLines.Cast(Of DataRowView).Take(2).Select(Function(r) CStr(r("TxnType"))).ToArray())
        Assert.Equal({dicTypes(eDocumentReferenceType.Creditor_Invoice), dicTypes(eDocumentReferenceType.Creditor_AdjustmentNote), dicTypes(eDocumentReferenceType.Creditor_Payment)}, dtvLines.Cast(Of DataRowView).Select(Function(r) CLng(r("ReferenceTypeID"))).ToArray())
        Assert.Equal({120D, 20D, 0D}, dtvLines.Cast(Of DataRowView).Select(Function(r) CDec(r("Withdrawal"))).ToArray())
        Assert.Equal(100D, CDec(dtvLines(2)("Deposit")))
        ' A saved statement ticks its own lines.
        Dim lStatementID As Long = AddRow(typConnection, "FMS_BankReconciliation", "[StatementNo], [BankAccountID]", "ST-1", typAccount.ID)
        AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lStatementID, dicTypes(eDocumentReferenceType.Creditor_Invoice), lInvoiceID)
        AddRow(typConnection, "FMS_BankReconciliation_Detail", "[BankReconciliationID], [ReferenceTypeID], [ReferenceID]", lStatementID, dicTypes(eDocumentReferenceType.Creditor_Payment), lPaymentID)
        Dim grdGrid As New ICSGrid.StdGrid
        Assert.True(clsBankReconciliation.LoadCreditReconciliationToGrid(grdGrid, lStatementID, lCardID, #3/15/2026#, typConnection))
        Assert.Equal({1, 0, 1}, CType(grdGrid.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CInt(r("Select"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
