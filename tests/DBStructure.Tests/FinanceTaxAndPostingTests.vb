''' <summary>Finance, tax and postings: invoice run types, a statement's distributed extras, Thai tax of statement extras, cancelled and replaced invoices; on the stand-in database.</summary>
Public Class FinanceTaxAndPostingTests

    ''' <summary>clsBankRecVariables and clsBankReconciliation keep their lookups for the process: forgotten before and after a test whose parameters are added in another order.</summary>
    Friend Shared Sub ForgetBankRecLookups()
        ' With the public flag False, the next Initialise loads the bank reconciliation parameter
        ' IDs again from the current database.
        clsBankRecVariables.Initialised = False
        ' The flag is private and static, so it is reached by reflection under its exact name,
        ' _bInitilised. If the name does not match, GetField returns Nothing and SetValue throws
        ' NullReferenceException.
        GetType(clsBankReconciliation).GetField("_bInitilised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
    End Sub

    ''' <summary>Clears the process-wide list of installed modules, as the other tests that install one do.</summary>
    Private Shared Sub ClearModules()
        ' The private static table of installed modules is set to Nothing by reflection, so a
        ' module installed in one test is not still held for the next.
        GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Leaves clsThaiTax_Detail's document and record types to be looked up again (its invoice type at 0 reloads all six), so this database's IDs are not kept for the process's later tests.</summary>
    Private Shared Sub ClearThaiTaxTypes()
        ' 0L matches the Long field. The field is static, so Nothing is passed as the target
        ' object.
        GetType(clsThaiTax_Detail).GetField("_lDocRefTypeID_Invoice", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0L)
    End Sub

    ''' <summary>Leaves clsCashReceipt's record and document types to be looked up again (its receipt type at 0 reloads them), so this database's IDs are not kept for the process's later tests.</summary>
    Friend Shared Sub ClearReceiptTypes()
        ' Same reflection pattern as above, on clsCashReceipt's private static receipt type field.
        GetType(clsCashReceipt).GetField("_lDebtorTxnTypeID", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0L)
    End Sub

    ''' <summary>Leaves clsCreditorPayment's record and document types to be looked up again (its payment type at 0 reloads them), so this database's IDs are not kept for the process's later tests.</summary>
    Friend Shared Sub ClearPaymentTypes()
        ' Same reflection pattern, on clsCreditorPayment's private static payment type field.
        GetType(clsCreditorPayment).GetField("_lCreditorTxnTypeID_Payment", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0L)
    End Sub

    ''' <summary>Saves a manual invoice of 107.00 (100.00 and 7.00 VAT) to the debtor of typOther.</summary>
    Private Shared Function SavedVATInvoice(ByVal typConnection As clsConnectionVars, ByVal typOther As cls_FMS_InvoiceHeader, ByVal lVAT7ID As Long) As cls_FMS_InvoiceHeader
        ' The invoice takes typOther's customer and credit-or-invoice type. NumField10 is the ID
        ' of the INVOICE_RUN_TYPE parameter coded MINV, found by code. The totals are 100 + 7 =
        ' 107.
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = typOther.CustID, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/12/2026#,
            .SubTotal = 100, .TotalTax = 7, .TotalAmount = 107, .ExchangeRate = 1, .Type_InvCred = typOther.Type_InvCred,
            .NumField10 = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "MINV").ID}
        ' A single line of 100, with NumField3 holding the tax code ID passed in and 7 and 107 in
        ' the next numeric fields.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .NumField3 = lVAT7ID, .NumField5 = 7, .NumField7 = 107, .LineID = 1, .Notes = "Pallets"}}
        typInvoice.InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 41, .Description = "Sales", .Amount = -100},
                                           New cls_FMS_InvoiceDistribution With {.GL_AccountID = 12, .Description = "Debtors", .Amount = 107}}
        ' SaveInvoice fills in typInvoice.ID. The tests that call this helper use that ID, so the
        ' same object is returned.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        Return typInvoice
    End Function

    <Fact>
    Public Sub InvoiceRunTypeIsFoundFromItsParameterID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' PCR's parameter row is found by code; its ID is what is mapped back.
        Dim lPurchaseCreditID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "PCR").ID

        ' GetRunTypeEnum turns a parameter ID back into the eInvoiceRunType member that the row
        ' stands for.
        Assert.Equal(eInvoiceRunType.PurchaseCredit, clsDebtorBAS_Variables.GetRunTypeEnum(lPurchaseCreditID, typConnection))
        ' An ID that is no run type gives none.
        Assert.Equal(CType(0, eInvoiceRunType), clsDebtorBAS_Variables.GetRunTypeEnum(lPurchaseCreditID + 1000, typConnection))
        ' The lookup of an unknown ID posts no message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A statement counts as having a distributed extra only while one of its extras has the
    ''' DISTRIBUTED status. Moving the extra back to ENTERED makes the check false.
    ''' </summary>
    <Fact>
    Public Sub StatementHasADistributedExtraOnlyWhileItsExtraIsDistributed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In the order BankingTests adds them: clsBankRecVariables keeps the IDs for the process.
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim lIncomeID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_TYPE", ManageParameters.ReturnTypes.Code, "INCOME").ID
        Dim lEnteredID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_STATUS", ManageParameters.ReturnTypes.Code, "ENTERED").ID
        Dim lDistributedID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_STATUS", ManageParameters.ReturnTypes.Code, "DISTRIBUTED").ID
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        ' Cleared and then loaded, so clsBankRecVariables holds this database's IDs and not those
        ' of an earlier test.
        ForgetBankRecLookups()
        clsBankRecVariables.Initialise(typConnection)
        ' The extra is created already DISTRIBUTED, so the first check sees it as soon as the
        ' statement is saved.
        Dim typExtra As New cls_FMS_ReconciliationExtra With {.BankAccountID = typAccount.ID, .TypeID = lIncomeID, .TranDate = #3/30/2026#, .GLAccountID = 45, .Amount = 12.5, .Description = "Interest", .StatusID = lDistributedID}
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-7", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1012.5, .BankAccountID = typAccount.ID}
        ' The detail carries the extra in _ReconciliationExtra. GetSQL_InsertBankReconciliation
        ' writes the extra as well, as the read of FMS_ReconciliationExtra below shows.
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.ReconciliationExtra), .StatementDate = #3/30/2026#, ._ReconciliationExtra = typExtra}}
        ' The message history is passed as the assertion message, so a failure shows what the
        ' insert reported.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)), typConnection.chlHandler.GetMessageHistory())
        ' Each table holds only the row just written, so Rows(0) is the statement and the next
        ' line's Rows(0) is the extra.
        Dim lStatementID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankReconciliation]").Rows(0)("ID"))
        Dim lExtraID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ReconciliationExtra]").Rows(0)("ID"))

        Assert.True(clsDistributions_BankReconciliation.ExistsDistributedReconcilationExtra(lStatementID, typConnection))
        ' An ID one past the statement belongs to no statement, so no extra is found.
        Assert.False(clsDistributions_BankReconciliation.ExistsDistributedReconcilationExtra(lStatementID + 1, typConnection))
        ' Put back to entered (as when its journal is cancelled), the statement has none.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsReconciliationExtra.GetSQL_UpdateStatus(lExtraID, lEnteredID, typConnection)))
        Assert.False(clsDistributions_BankReconciliation.ExistsDistributedReconcilationExtra(lStatementID, typConnection))
        ' Cleared again so later tests load their own IDs. This happens only if the assertions
        ' above passed.
        ForgetBankRecLookups()
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' With the Thai GST module installed, saving a statement whose extra has both a taxed part and
    ''' a VAT-free part writes two ThaiTax_Detail rows. No BAS detail is written.
    ''' </summary>
    <Fact>
    Public Sub StatementsExtraEntersItsVATAndItsVATFreePartInTheThaiTaxDetailWithTheThaiGSTModule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In the order BankingTests adds them: clsBankRecVariables and clsBankReconciliation keep the IDs for the process.
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim lIncomeID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_TYPE", ManageParameters.ReturnTypes.Code, "INCOME").ID
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        ForgetBankRecLookups()
        clsBankRecVariables.Initialise(typConnection)
        ' Clears and reloads both classes' lookups from this database before the statement SQL is
        ' built.
        clsBankReconciliation.InitialiseVar(typConnection)
        ' The open March period, whose ID every tax row is expected to carry.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        ' A TAX parameter coded VAT7 with 7 in its numeric field; its ID is the tax code the extra
        ' carries.
        Dim lVAT7ID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
        ' Income of 107.00 with 7.00 VAT, and 20.00 free of VAT.
        Dim typExtra As New cls_FMS_ReconciliationExtra With {.BankAccountID = typAccount.ID, .TypeID = lIncomeID, .TranDate = #3/30/2026#, .GLAccountID = 45, .Amount = 107, .TaxAmount = 7, .TaxRate = 7,
            .BAS_CategoryID = lVAT7ID, .BasGSTFreeAmount = 20, .RefCode = "KB", .RefName = "City Bank", .ABN = "0107536000315", .Description = "Interest"}
        ' The closing balance is 1000 + 107 + 20 = 1127, the opening balance plus both parts of
        ' the extra.
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-8", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1127, .BankAccountID = typAccount.ID}
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.ReconciliationExtra), .StatementDate = #3/30/2026#, ._ReconciliationExtra = typExtra}}
        ' The module is installed before the statement SQL is built, so the insert takes the Thai
        ' tax path.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.enumICSThaiGST)
        Try
            ' The third argument True is passed when asking whether the module is installed, after
            ' the install above.
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.enumICSThaiGST, typConnection, True))

            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)), typConnection.chlHandler.GetMessageHistory())

            Dim lExtraID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ReconciliationExtra]").Rows(0)("ID"))
            ' Ordered by ID, so row 0 is the taxed part and row 1 the VAT-free part.
            Dim dtaTax As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocID], [DocTypeID], [GLPeriodID], [TaxCodeID], [GrossAmount], [TaxAmount], [NetAmount], [TaxIDCode] FROM [ThaiTax_Detail] ORDER BY [ID]")
            Assert.Equal(2, dtaTax.Rows.Count)
            ' Both rows point to the same extra, the reconciliation extra document type and the
            ' March period.
            Assert.All(dtaTax.Rows.Cast(Of DataRow), Sub(r) Assert.Equal({lExtraID, dicTypes(eDocumentReferenceType.ReconciliationExtra), lPeriodID}, {CLng(r("DocID")), CLng(r("DocTypeID")), CLng(r("GLPeriodID"))}))
            Assert.Equal(lVAT7ID, CLng(dtaTax.Rows(0)("TaxCodeID")))
            ' Taxed part: gross 107, tax 7, net 107 − 7 = 100, under the VAT7 code.
            Assert.Equal({107D, 7D, 100D}, {CDec(dtaTax.Rows(0)("GrossAmount")), CDec(dtaTax.Rows(0)("TaxAmount")), CDec(dtaTax.Rows(0)("NetAmount"))})
            ' VAT-free part: the extra's BasGSTFreeAmount of 20, with tax 0, so net equals gross
            ' at 20.
            Assert.Equal({20D, 0D, 20D}, {CDec(dtaTax.Rows(1)("GrossAmount")), CDec(dtaTax.Rows(1)("TaxAmount")), CDec(dtaTax.Rows(1)("NetAmount"))})
            ' The tax ID code on the taxed row comes from the extra's ABN field.
            Assert.Equal("0107536000315", CStr(dtaTax.Rows(0)("TaxIDCode")))
            ' Thai tax instead of the BAS, never both.
            Assert.Empty(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_Detail]").Rows)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Runs in Finally so that both the cached lookups and the installed module list are
            ' dropped even when an assertion fails.
            ForgetBankRecLookups()
            ClearModules()
        End Try
    End Sub

    <Fact>
    Public Sub CancelledInvoiceEntersItsVATAsCancelledWithTheReason()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        ' InvoiceToUpdate adds the receivables parameters and an invoice, and fills the ByRef
        ' period, document type, transaction type and debtor IDs.
        Dim typOther As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' Saves a 107 invoice (100 + 7 VAT) to the same debtor, with a fresh VAT7 tax code.
        Dim typInvoice As cls_FMS_InvoiceHeader = SavedVATInvoice(typConnection, typOther, AddParam(typConnection, "TAX", "VAT7", 7))
        ' The cancel reason is coded Duplicate; its text ends up after the colon in the row's
        ' notes.
        Dim lReasonID As Long = AddParam(typConnection, "INV_CANCEL_REASON", "Duplicate", 1)
        ' A TRANSLATIONS row for Cancelled, the word that opens the row's notes.
        AddParam(typConnection, "TRANSLATIONS", "Cancelled", 0)
        ' Cleared before the call, so the Thai tax types are looked up from this database.
        ClearThaiTaxTypes()
        Try
            ' InsertCancelledInvoice builds the tax row from the saved invoice's ID and the reason
            ' ID.
            Assert.True(clsThaiTax_Detail.InsertCancelledInvoice(typInvoice.ID, lReasonID, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typTax As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocID] = " & typInvoice.ID, typConnection)
            ' The row takes the invoice document type and the period ID that InvoiceToUpdate
            ' handed back.
            Assert.Equal(lInvoiceDocTypeID, CLng(typTax.DocTypeID))
            Assert.Equal(lPeriodID, typTax.GLPeriodID)
            Assert.Equal(CLng(eThaiTaxStatus.Cancelled), CLng(typTax.Status))
            ' The gross is the invoice total of 107.
            Assert.Equal(107.0, CDbl(typTax.GrossAmount))
            ' The notes join the translated word and the reason: "Cancelled" + ": " + "Duplicate".
            Assert.Equal("Cancelled: Duplicate", typTax.Notes)
            ' Exactly one row is written for the cancellation.
            Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Cleared again so later tests do not keep this database's IDs.
            ClearThaiTaxTypes()
        End Try
    End Sub

    <Fact>
    Public Sub ReplacementOfAnInvoiceNotYetUpdatedEntersTheOriginalsVATAsReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order ReceivablesTests adds them: clsInvoiceUpdate keeps their IDs for the process.
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typOther As cls_FMS_InvoiceHeader = ReceivablesTests.InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' One VAT7 tax code is shared by both invoices.
        Dim lVAT7ID As Long = AddParam(typConnection, "TAX", "VAT7", 7)
        Dim typOriginal As cls_FMS_InvoiceHeader = SavedVATInvoice(typConnection, typOther, lVAT7ID)
        ' The replacement is a second invoice with the same amounts as the original.
        Dim typReplacement As cls_FMS_InvoiceHeader = SavedVATInvoice(typConnection, typOther, lVAT7ID)
        Dim lReasonID As Long = AddParam(typConnection, "REPLACEMENT_REASON", "Wrong address", 1)
        ' Installs the Thai_Tax module, a different enum member from the Thai GST module used
        ' above.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.Thai_Tax)
        ' Cleared before the update so the types come from this database.
        ClearThaiTaxTypes()
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Thai_Tax, typConnection, True))
            ' The original was never updated, so its tax rows are not yet in the detail.
            Dim typDetail As New cls_FMS_ReplacementDetail With {.InvoiceID = typReplacement.ID, .OrigInvoiceID = typOriginal.ID, .OrigUpdated = DBConnector.YesNoType.No, .ReasonID = lReasonID, .ReplacementDate = #3/13/2026#}
            Assert.True(clsFMS_ReplacementDetail.InsertFMS_ReplacementDetail(typDetail, typConnection))

            ' GenerateInvoiceUpdate takes a progress bar and a label to report on; plain new
            ' controls are passed here, and only the replacement's ID is given.
            Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typReplacement.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim dtaTax As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocID], [DocTypeID], [Status], [GrossAmount], [TaxAmount] FROM [ThaiTax_Detail] ORDER BY [ID]")
            ' Two rows in ID order: first the replacement's own, then one written for the
            ' original.
            Assert.Equal({typReplacement.ID, typOriginal.ID}, dtaTax.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("DocID"))).ToArray())
            ' The replacement's row is marked Replacement and the original's is marked Replaced.
            Assert.Equal({CLng(eThaiTaxStatus.Replacement), CLng(eThaiTaxStatus.Replaced)}, dtaTax.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("Status"))).ToArray())
            Assert.Equal(lInvoiceDocTypeID, CLng(dtaTax.Rows(1)("DocTypeID")))
            ' The original's row carries its own 107 gross and 7 tax.
            Assert.Equal({107D, 7D}, {CDec(dtaTax.Rows(1)("GrossAmount")), CDec(dtaTax.Rows(1)("TaxAmount"))})
            ' The update reports what it posted, and nothing else.
            Assert.Contains("clsInvoiceUpdate_18", typConnection.chlHandler.GetMessageHistory())
            ' Every non-empty line of the history contains the clsInvoiceUpdate_18 key. Splitting
            ' on both CRLF and LF copes with either line ending.
            Assert.All(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries), Sub(sLine) Assert.Contains("clsInvoiceUpdate_18", sLine))
        Finally
            ' The module list and the Thai tax types are cleared in Finally, so later tests start
            ' without them.
            ClearModules()
            ClearThaiTaxTypes()
        End Try
    End Sub

    <Fact>
    Public Sub CommittedReceiptPostsItsDiscountAdjustmentAndUnallocatedAmountsToTheDebtorsLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Each ID is found through the NumField1 of its parameter row, matched against the enum
        ' value.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt, ManageParameters.ReturnTypes.NumField1)
        Dim lDiscountTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Settlement_Discount, ManageParameters.ReturnTypes.NumField1)
        Dim lAdjustmentTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Adjustment, ManageParameters.ReturnTypes.NumField1)
        Dim lUnallocatedCashID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocatedCash, ManageParameters.ReturnTypes.NumField1)
        Dim lUnallocatedDiscountID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocatedDiscount, ManageParameters.ReturnTypes.NumField1)
        Dim lUnallocatedAdjustmentID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.DebtorUnallocatedAdjustment, ManageParameters.ReturnTypes.NumField1)
        ' Period 3 is passed both to the posted invoice and to the receipt.
        Const lPeriodID As Long = 3
        Dim lDebtorID As Long
        ' PostedInvoice posts an invoice of 110 and fills the debtor's ID through the ByRef
        ' argument.
        Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)
        ' 100.00 paid, 5.00 discount and 5.00 adjusted settle the invoice's 110.00; 20.00 more paid on account, with 2.00 of discount and 3.00 of adjustment not yet allocated.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 120, .UnAllocatedCash = 20, .UnAllocatedDiscount = 2, .UnAllocatedAdjustment = 3,
            .PaymentReference = "EFT 44", .ExchangeRate = 1, ._CustomerCode = "D001", ._CustomerName = "Acme Stores"}
        ' The line settles 100 + 5 + 5 = 110 of the invoice.
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 100, .DiscountAllowed = 5, .Adjustments = 5,
                              ._DebtorID = lDebtorID, ._OpeningBalance = 110, ._OriginalAmount = 110, ._OriginalDate = #3/10/2026#, ._DueDate = #4/9/2026#}}
        ' Cleared before the SQL is built, so the receipt types are looked up from this database.
        ClearReceiptTypes()
        Try
            ' GetSQL_InsertCashReceipt takes the receipt, True and the period ID, and returns SQL
            ' that CompleteTransaction runs.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, lPeriodID, typConnection)), typConnection.chlHandler.GetMessageHistory())

            ' [ID] > 1 leaves out the first ledger row; the remaining rows' closing balances start
            ' from the invoice's 110.
            Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [TransactionTypeID], [TransactionAmount], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [DebtorID] = @ID AND [ID] > 1 ORDER BY [ID]", New Hashtable From {{"@ID", lDebtorID}})
            Dim sRows() As String = dtaLedger.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", CLng(r("DocumentTypeID")), CLng(r("TransactionTypeID")), CDec(r("TransactionAmount")).ToString("0.00"), CDec(r("ClosingBalanceAmount")).ToString("0.00"))).ToArray()
            ' The invoice rows run 110 − 100 = 10, then 10 − 5 = 5, then 5 − 5 = 0. Each
            ' unallocated row stands alone, closing at its own amount, and all three carry the
            ' receipt transaction type with their own document type.
            Assert.Equal({String.Join(" ", lInvoiceDocTypeID, lReceiptTypeID, "-100.00", "10.00"), String.Join(" ", lInvoiceDocTypeID, lDiscountTypeID, "-5.00", "5.00"), String.Join(" ", lInvoiceDocTypeID, lAdjustmentTypeID, "-5.00", "0.00"),
                          String.Join(" ", lUnallocatedCashID, lReceiptTypeID, "-20.00", "-20.00"), String.Join(" ", lUnallocatedDiscountID, lReceiptTypeID, "-2.00", "-2.00"), String.Join(" ", lUnallocatedAdjustmentID, lReceiptTypeID, "-3.00", "-3.00")}, sRows)
            ' −20 − 2 − 3 = −25. The invoice is fully settled, so only the unallocated amounts
            ' remain on the debtor.
            Assert.Equal(-25.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Cleared again in Finally so later tests reload the types.
            ClearReceiptTypes()
        End Try
    End Sub

    <Fact>
    Public Sub ThaiTaxRowEnteredByHandIsCorrectedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A tax row written directly, with no source document behind it: 107 gross, 100 net and 7
        ' tax at 7 percent.
        Dim typTax As New cls_ThaiTax_Detail With {.GLPeriodID = 3, .TaxCategory = 1, .TaxCodeID = 11, .GrossAmount = 107, .NetAmount = 100, .TaxAmount = 7, .Percentage = 7, .DocTypeID = 4, .DocID = 9,
            .DocDate = #3/12/2026#, .TxnDate = #3/12/2026#, .RefCode = "D001", .RefName = "Acme Stores", .TaxIDCode = "0107536000315", .Claimable = DBConnector.YesNoType.Yes, .Status = eThaiTaxStatus.Normal}
        Assert.True(clsThaiTax_Detail.InsertThaiTax_Detail(typTax, typConnection))
        ' Read back by DocID, since the insert returns only a Boolean.
        Dim typRead As cls_ThaiTax_Detail = clsThaiTax_Detail.GetThaiTax_Detail(" WHERE [DocID] = 9", typConnection)
        Assert.Equal(107.0, CDbl(typRead.GrossAmount))
        ' All three amounts are doubled and a note is added on the object read back.
        typRead.GrossAmount = 214 : typRead.NetAmount = 200 : typRead.TaxAmount = 14 : typRead.Notes = "Two pallets"

        ' The update writes the changed object back to its row by ID.
        Assert.True(clsThaiTax_Detail.UpdateThaiTax_Detail(typRead, typConnection))

        typRead = clsThaiTax_Detail.GetThaiTax_Detail(typRead.ID, typConnection)
        ' All three amounts come back doubled: 214 = 200 + 14.
        Assert.Equal({214.0, 200.0, 14.0}, {CDbl(typRead.GrossAmount), CDbl(typRead.NetAmount), CDbl(typRead.TaxAmount)})
        Assert.Equal("Two pallets", typRead.Notes)
        ' A field that was not changed keeps its value through the update.
        Assert.Equal("0107536000315", typRead.TaxIDCode)
        ' Still one row, so the update changed the existing row rather than adding one.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [ThaiTax_Detail]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PostingWrittenToTheDebtorsAndTheCreditorsLedgerIsReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Document type 22 with reference 9 and the document date are the fields the read below
        ' looks the row up by.
        Dim typDebtorTxn As New cls_DebtorTransaction With {.TransactionTypeID = 21, .DocumentTypeID = 22, .DocumentReferenceID = 9, .DebtorID = 7, .OriginalDate = #3/10/2026#, .RecordDate = #3/10/2026#,
            .TransactionDate = #3/10/2026#, .DueDate = #4/9/2026#, .TransactionAmount = 110, .OriginalAmount = 110, .ClosingBalanceAmount = 110, .GLPeriodID = 3}
        Dim typCreditorTxn As New cls_CreditorTransaction With {.TransactionTypeID = 31, .DocumentTypeID = 32, .DocumentReferenceID = 9, .CreditorID = 8, .OriginalDate = #3/5/2026#, .RecordDate = #3/5/2026#,
            .TransactionDate = #3/5/2026#, .DueDate = #4/4/2026#, .TransactionAmount = 55, .OriginalAmount = 55, .ClosingBalanceAmount = 55, .GLPeriodID = 3}

        ' Each insert returns only success. The rows are found again through their document type,
        ' reference and date.
        Assert.True(clsDebtorTransaction.InsertDebtorTransaction(typDebtorTxn, typConnection))
        Assert.True(clsCreditorTransaction.InsertCreditorTransaction(typCreditorTxn, typConnection))

        Dim typDebtorRead As cls_DebtorTransaction = clsDebtorTransaction.GetDebtorTransaction(22, 9, #3/10/2026#, typConnection)
        ' Each value is cast to Double so that one array can be compared: debtor 7, amount 110,
        ' transaction type 21.
        Assert.Equal({7.0, 110.0, 21.0}, {CDbl(typDebtorRead.DebtorID), typDebtorRead.TransactionAmount, CDbl(typDebtorRead.TransactionTypeID)})
        Dim typCreditorRead As cls_CreditorTransaction = clsCreditorTransaction.GetCreditorTransaction(32, 9, #3/5/2026#, typConnection)
        ' The creditor read matches in the same way: creditor 8, amount 55, transaction type 31.
        Assert.Equal({8.0, 55.0, 31.0}, {CDbl(typCreditorRead.CreditorID), CDbl(typCreditorRead.TransactionAmount), CDbl(typCreditorRead.TransactionTypeID)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLMatrixScreenListsAMatrixsEntriesUnderItsTablesColumnsInTheUsersLanguage()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Adds the LANGCOMBO system preference, passing 0 and an extra 1.
        AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "SYD")
        Dim lStockID As Long = LedgerTests.AddGLAccount(typConnection, "1300")
        ' The cost centre is ADM in both code and description at base level; its language 2 row
        ' below supplies the translated description.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_CostCentre] ([Code], [Description]) VALUES ('ADM', 'ADM')"))
        ' Identity() right after the insert gives the cost centre's ID.
        Dim lCostCentreID As Long = typConnection.dbcConnector.Identity()
        ' The location's and the cost centre's names in language 2.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Location_ML] ([GL_LocationID], [LanguageID], [Code], [Description]) VALUES (@ID, 2, 'SYD', 'Sydney Buero')", New Hashtable From {{"@ID", lLocationID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_CostCentre_ML] ([GL_CostCentreID], [LanguageID], [Code], [Description]) VALUES (@ID, 2, 'ADM', 'Verwaltung')", New Hashtable From {{"@ID", lCostCentreID}}))
        ' The warehouse whose description the grid's first column shows.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('W4', 'Dandenong')"))
        Dim lWarehouseID As Long = typConnection.dbcConnector.Identity()
        ' The matrix is keyed by warehouse (its description shown) and gives a location, an account and a cost centre.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField3], [TextField4]) VALUES ('MATRIX_TABLE', 'WAREHOUSE', 'Warehouse', 'WMS_Warehouse', 'Description')"))
        Dim lWarehouseTableID As Long = typConnection.dbcConnector.Identity()
        ' NumField1 points the matrix name at the warehouse table parameter; the three flags are
        ' all set to 1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1], [FlagField2], [FlagField3]) VALUES ('GL_MATRIX_NAME', 'STOCK', 'Stock', @Table, 1, 1, 1)", New Hashtable From {{"@Table", lWarehouseTableID}}))
        Dim lMatrixNameID As Long = typConnection.dbcConnector.Identity()
        Dim typMatrix As New cls_GLMatrix
        ' The entry is keyed by the warehouse table type and the warehouse's ID, and gives the
        ' account, location and cost centre in its detail.
        With typMatrix.GLMatrix
            .GLMatrixCodeID = lMatrixNameID
            .GLMatrixTableTypeID_1 = lWarehouseTableID
            .GLMatrixTableID_1 = lWarehouseID
            .GLMatrixDetail = New cls_GLMatrixDetail With {.AccountID = lStockID, .LocationID = lLocationID, .CostCentreID = lCostCentreID, .Active = DBConnector.YesNoType.Yes}
        End With
        ' InsertGLMatrix returns SQL, which CompleteTransaction runs.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsGLMatrix.InsertGLMatrix(typMatrix, typConnection)), typConnection.chlHandler.GetMessageHistory())
        Dim grdGrid As New ICSGrid.DBGrid
        ' The calling program keeps the handler's language and its own in step.
        Dim iLanguageID As Integer = Mod_GlobalVariables.sysInfo.CurrentLanguageID
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        Mod_GlobalVariables.sysInfo.CurrentLanguageID = 2
        Try
            ' Fills the matrix table grid for this matrix name while both languages are 2.
            clsGLMatrix_Listing.SetGrid_GLMatrixTable(grdGrid, lMatrixNameID, True, typConnection)
        Finally
            ' Restored in Finally so later tests read in the original language even if the fill
            ' fails.
            Mod_GlobalVariables.sysInfo.CurrentLanguageID = iLanguageID
            typConnection.chlHandler.Language.CurrentLanguageID = 1
        End Try

        ' Assert.Single checks that the grid's bound table has exactly one row and returns it.
        Dim rowEntry As DataRow = Assert.Single(CType(grdGrid.DataSource, DataSet).Tables(grdGrid.DataMember).Rows)
        ' The account shows number and description joined by " - ". Location and cost centre show
        ' their language 2 descriptions and are trimmed before comparing.
        Assert.Equal({"Dandenong", "1300 - 1300", "SYD - Sydney Buero", "ADM - Verwaltung"}, {CStr(rowEntry("TableDesc1")), CStr(rowEntry("Account")), CStr(rowEntry("Location")).Trim(), CStr(rowEntry("CostCentre")).Trim()})
        ' The warehouse column is headed by its table's name.
        Assert.Equal("Warehouse", grdGrid.TableStyles(0).GridColumnStyles("TableDesc1").HeaderText)
        ' A width above zero shows that the cost centre column is visible.
        Assert.True(grdGrid.TableStyles(0).GridColumnStyles("CostCentre").Width > 0)
        ' The screen's other two grids: the matrix names, and the chosen warehouse's entries.
        Dim grdNames As New ICSGrid.DBGrid, grdDetail As New ICSGrid.DBGrid
        ' The table style is set before the grid is filled.
        clsGLMatrix_Listing.SetTableStyle_GLMatrixName(grdNames, typConnection)
        clsGLMatrix_Listing.SetGrid_GLMatrixName(grdNames, True, typConnection)
        ' The names grid lists one matrix, coded STOCK.
        Assert.Equal("STOCK", CStr(Assert.Single(CType(grdNames.DataSource, DataSet).Tables(grdNames.DataMember).Rows)("Code")))
        clsGLMatrix_Listing.SetTableStyle_Detail(grdDetail, typConnection)
        ' The detail grid is filled for one warehouse table type, warehouse and matrix name.
        clsGLMatrix_Listing.SetGrid_Detail(True, grdDetail, lWarehouseTableID, lWarehouseID, lMatrixNameID, typConnection)
        ' The detail row carries the location ID from the saved entry.
        Assert.Equal(lLocationID, CLng(Assert.Single(CType(grdDetail.DataSource, DataSet).Tables(grdDetail.DataMember).Rows)("LocationID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CommittedSupplierPaymentPostsItsAdjustmentAndUnallocatedAmountsToTheCreditorsLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' IDs are found through NumField1 of the parameter rows, matched against the enum values.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lPaymentTypeID As Long = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.Payment, ManageParameters.ReturnTypes.NumField1)
        Dim lAdjustmentTypeID As Long = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.Adjustments, ManageParameters.ReturnTypes.NumField1)
        Dim lUnallocatedPaymentID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocated_Payment, ManageParameters.ReturnTypes.NumField1)
        Dim lUnallocatedAdjustmentID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.CreditorUnallocatedAdjustment, ManageParameters.ReturnTypes.NumField1)
        Const lPeriodID As Long = 3
        Dim lCreditorID As Long
        ' PostedInvoice posts a supplier invoice of 110 and fills the creditor's ID through the
        ' ByRef argument.
        Dim typInvoice As cls_FMS_CreditorInvoice = PayablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lCreditorID)
        ' 100.00 paid and 10.00 adjusted settle the invoice's 110.00; 20.00 more paid on account and 3.00 adjusted, not yet allocated (the screen keeps these as negative amounts, as the payment's distribution reads them).
        Dim typPayment As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/20/2026#, .CreditorID = lCreditorID, .TotalAmount = 120, .UnAllocatedCash = -20, .UnAllocatedAdjustment = -3, .PaymentReference = "EFT 8", .ExchangeRate = 1}
        ' The line settles 100 + 10 = 110 of the invoice.
        typPayment.Details = {New cls_FMS_CreditorPaymentsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 100, .Adjustments = 10,
                              ._OpeningBalance = 110, ._ClosingBalance = 10, ._OriginalAmount = 110, ._OriginalDate = #3/5/2026#, ._DueDate = #4/4/2026#}}
        ' Cleared before the insert, so the payment types come from this database.
        ClearPaymentTypes()
        Try
            ' InsertCreditorPayment returns a number; any value above zero is taken as success.
            Assert.True(clsCreditorPayment.InsertCreditorPayment(typPayment, True, lPeriodID, typConnection) > 0, typConnection.chlHandler.GetMessageHistory())

            ' [ID] > 1 leaves out the first ledger row, as in the receipt test.
            Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [TransactionTypeID], [TransactionAmount], [ClosingBalanceAmount] FROM [FMS_CreditorTransaction] WHERE [CreditorID] = @ID AND [ID] > 1 ORDER BY [ID]", New Hashtable From {{"@ID", lCreditorID}})
            Dim sRows() As String = dtaLedger.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", CLng(r("DocumentTypeID")), CLng(r("TransactionTypeID")), CDec(r("TransactionAmount")).ToString("0.00"), CDec(r("ClosingBalanceAmount")).ToString("0.00"))).ToArray()
            ' The invoice rows run 110 − 100 = 10, then 10 − 10 = 0. The unallocated −20 and −3
            ' each close at their own amount and carry the payment transaction type.
            Assert.Equal({String.Join(" ", lInvoiceDocTypeID, lPaymentTypeID, "-100.00", "10.00"), String.Join(" ", lInvoiceDocTypeID, lAdjustmentTypeID, "-10.00", "0.00"),
                          String.Join(" ", lUnallocatedPaymentID, lPaymentTypeID, "-20.00", "-20.00"), String.Join(" ", lUnallocatedAdjustmentID, lPaymentTypeID, "-3.00", "-3.00")}, sRows)
            ' −20 − 3 = −23 remains on the creditor once the invoice is settled.
            Assert.Equal(-23.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Cleared in Finally so later tests reload the types.
            ClearPaymentTypes()
        End Try
    End Sub

    <Fact>
    Public Sub PromptPaymentsTaxedLinesEnterTheBASPeriodOfItsDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' First, as the other BAS tests add it: clsBAS_Calendar keeps the open status for the process.
        Dim typBASYear As cls_FMS_BAS_Year = TaxTests.AddBASQuarter(typConnection)
        ' A GST tax code at 10.
        Dim lGSTID As Long = AddParam(typConnection, "TAX", "GST", 10)
        ' A saved payment of 110.00 to a plumber: 110.00 of repairs with 10.00 GST, and 5.00 of stamps with no tax code.
        Dim typPayment As New cls_FMS_PromptPayment With {.PayeeName = "Quick Plumbing", .PaymentDate = #3/12/2026#, .Amount = 115}
        ' The date is written as an ISO string. Identity() then gives the header's ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_PromptPayment] ([PaymentNo], [PayeeName], [PaymentDate], [Amount]) VALUES ('PP0001', 'Quick Plumbing', '2026-03-12', 115)"))
        typPayment.ID = typConnection.dbcConnector.Identity()
        ' One taxed line and one line with tax code 0.
        For Each oLine In {New With {.Amount = 110D, .GST = 10D, .Tax = lGSTID}, New With {.Amount = 5D, .GST = 0D, .Tax = 0L}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_PromptPaymentLine] ([PromptPaymentID], [Amount], [GSTAmount], [BASCategoryID]) VALUES (@ID, @Amount, @GST, @Tax)",
                                                           New Hashtable From {{"@ID", typPayment.ID}, {"@Amount", oLine.Amount}, {"@GST", oLine.GST}, {"@Tax", oLine.Tax}}))
        Next

        ' InsertBASDetail reads the payment's lines and writes BAS detail for them.
        Assert.True(clsPromptPaymentDist.InsertBASDetail(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Only one BAS row exists, so the line with tax code 0 produced none.
        Dim rowBAS As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [BASPeriodID], [BASCategoryID], [DocTypeID], [DocID], [GrossAmount], [NetAmount], [GSTAmount], [RefName] FROM [FMS_BAS_Detail]").Rows)
        ' The period is the BAS calendar entry at index 2 of the year built above, the one holding
        ' the payment date.
        Assert.Equal({typBASYear.BAS_Calendar(2).ID, lGSTID, typPayment.ID}, {CLng(rowBAS("BASPeriodID")), CLng(rowBAS("BASCategoryID")), CLng(rowBAS("DocID"))})
        ' The document type is the BAS_DOCUMENT_TYPE parameter coded PP.
        Assert.Equal(clsParamVar.GetClass(typConnection, "BAS_DOCUMENT_TYPE", ManageParameters.ReturnTypes.Code, "PP").ID, CLng(rowBAS("DocTypeID")))
        ' Net is gross minus GST: 110 − 10 = 100.
        Assert.Equal({110D, 100D, 10D}, {CDec(rowBAS("GrossAmount")), CDec(rowBAS("NetAmount")), CDec(rowBAS("GSTAmount"))})
        Assert.Equal("Quick Plumbing", CStr(rowBAS("RefName")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PaymentsLinesAreReadWithTheInvoiceEachPaysAndItsFirstPosting()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lCreditorID As Long
        ' Posts a supplier invoice of 110 in period 3 and fills the creditor ID by ByRef.
        Dim typInvoice As cls_FMS_CreditorInvoice = PayablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, 3, lCreditorID)
        ' Payment 5 pays 60.00 of the invoice; payment 6 pays something else.
        For Each lHeaderID As Long In {5, 6}
            ' Header 5's line refers to the invoice and header 6's line to document 0; both pay
            ' 60.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid], [WithholdingTaxAmount], [Adjustments], [PaymentReference]) VALUES (@Header, @Type, @Doc, 60, 0, 0, 'EFT 9')",
                                                           New Hashtable From {{"@Header", lHeaderID}, {"@Type", lInvoiceDocTypeID}, {"@Doc", If(lHeaderID = 5, typInvoice.ID, 0L)}}))
        Next

        ' Only header 5's line is returned. Assert.Single also checks that no second line is
        ' included.
        Dim typLine As cls_FMS_CreditorPaymentsLines = Assert.Single(clsCreditorPaymentsLines.GetCreditorPaymentsLinesDetails(5, typConnection))

        Assert.Equal({typInvoice.ID, 5L}, {typLine.DocRefID, typLine.CreditorPaymentsHeaderID})
        Assert.Equal(60D, typLine.AmountPaid)
        ' The original amount of 110 and the rate of 1 are read from the invoice that the line
        ' pays.
        Assert.Equal({110.0, 1.0}, {typLine._OriginalAmount, CDbl(typLine._OrigExchangeRate)})
        ' The reference comes from the posted invoice, not from the line's own EFT payment
        ' reference.
        Assert.Equal("SUP-881", typLine._Reference)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ServiceChargeReadyForInvoiceBecomesADetailedPreInvoiceOfItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order PreInvoiceTests adds them: clsWMS_Variables keeps their IDs for the process.
        Dim lReadyID As Long = clsParamVar.GetID(typConnection, "SERVICE_CHARGE_STATUS", 3, ManageParameters.ReturnTypes.NumField1)
        ' A translation row whose text appears on each pre-invoice line.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('TRANSLATIONS', 'Extra Charge', 'Extra Charge')"))
        Dim lUOMID As Long = AddParam(typConnection, "UOM", "PLT", 0)
        Dim lHandlingID As Long = AddParam(typConnection, "SERVICE_CHARGE_TYPE", "HANDLING", 0)
        ' Called after the parameters are added, so clsWMS_Variables loads their IDs.
        clsWMS_Variables.Initialise(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        ' Identity() right after the debtor insert gives its ID.
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        ' SC0001 (60.00 and 6.00 tax, handling of 40.00 and 20.00) is ready for invoice; SC0002 is not.
        For Each sNo As String In {"SC0001", "SC0002"}
            ' Both charges are alike except the status: SC0001 gets the ready ID and SC0002 gets
            ' 0.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ServiceCharge] ([ServiceChargeNo], [DebtorID], [WarehouseID], [ChargeDate], [CustomerReference], [SubTotal], [Tax], [ChargeTotal], [Notes], [StatusID]) VALUES (@No, @DebtorID, 2, '2026-03-20', 'PO 88', 60, 6, 66, 'Pallet handling', @StatusID)",
                                                           New Hashtable From {{"@No", sNo}, {"@DebtorID", lDebtorID}, {"@StatusID", If(sNo = "SC0001", lReadyID, 0L)}}))
        Next
        For Each dTotal As Decimal In {40D, 20D}
            ' Both lines belong to charge 1, SC0001. The quantity is total / 2 at rate 2 and the
            ' tax is total / 10, so 40 gives 20 units and 4 tax.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ServiceChargeLine] ([ServiceChargeID], [ChargeTypeID], [UOMID], [ChargeQuantity], [ChargeRate], [LineTotal], [Tax], [Notes]) VALUES (1, @TypeID, @UOMID, @Qty, 2, @Total, @Tax, 'Handling')",
                                                           New Hashtable From {{"@TypeID", lHandlingID}, {"@UOMID", lUOMID}, {"@Qty", dTotal / 2}, {"@Total", dTotal}, {"@Tax", dTotal / 10}}))
        Next
        ' Ordered by ID, so row 0 is SC0001 and row 1 is SC0002.
        Dim dtvCharges As New DataView(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [WMS_ServiceCharge] ORDER BY [ID]"))
        Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(lDebtorID, typConnection, True)
        Dim lRunTypeID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "WMS").ID
        ' Starts as Nothing; SetPreInvoice_Detail creates the pre-invoice through the ByRef
        ' argument.
        Dim typInvoice As cls_FMS_PreInvoiceHeader = Nothing

        ' The index 0 picks SC0001 from the view.
        clsPreInvoice_ServiceCharge.SetPreInvoice_Detail(lRunTypeID, 1, typDebtor, typInvoice, dtvCharges, 0, typConnection)

        ' The run type goes into NumField10, the credit-or-invoice type 1 into Type_InvCred and
        ' the debtor into CustID.
        Assert.Equal({lRunTypeID, 1L, lDebtorID}, {CLng(typInvoice.NumField10), typInvoice.Type_InvCred, typInvoice.CustID})
        Assert.Equal(("D007", "Acme Stores"), (typInvoice.CustCode, typInvoice.CustName))
        ' The charge number goes into TextField1 and the charge total of 66 into TotalAmount; the
        ' pre-invoice is not consolidated.
        Assert.Equal(("SC0001", 66.0, DBConnector.YesNoType.No), (typInvoice.TextField1, CDbl(typInvoice.TotalAmount), typInvoice.ConsolidateInv))
        Assert.Equal({40.0, 20.0}, typInvoice.InvoiceLines.Select(Function(l) CDbl(l.Amount)).ToArray())
        ' NumField4 carries each line's quantity: 40 / 2 = 20 and 20 / 2 = 10.
        Assert.Equal({20.0, 10.0}, typInvoice.InvoiceLines.Select(Function(l) CDbl(l.NumField4)).ToArray())
        Assert.All(typInvoice.InvoiceLines, Sub(l) Assert.Equal("Extra Charge", l.TextField1))
        ' The pre-invoice records the ID of the single charge it came from.
        Assert.Equal({1L}, typInvoice._DocumentID.Select(Function(d) CLng(d)).ToArray())
        ' A charge not ready for invoice leaves the pre-invoice as it was.
        Dim typBefore As cls_FMS_PreInvoiceHeader = typInvoice
        ' Index 1 is SC0002, which is not ready, so the same object comes back unchanged.
        clsPreInvoice_ServiceCharge.SetPreInvoice_Detail(lRunTypeID, 1, typDebtor, typInvoice, dtvCharges, 1, typConnection)
        Assert.Same(typBefore, typInvoice)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JournalsTaxIsPutOnItsGSTAccountInTheFirstDistributionLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lGSTID As Long = LedgerTests.AddGLAccount(typConnection, "2200")
        ' The journal screen's distribution grid with an expense line of 100.00 entered, and its browse box for accounts.
        Dim grdGrid As New ICSGrid.StdGrid With {.BindingContext = New System.Windows.Forms.BindingContext}
        ' The view for journal 0 gives the distribution table's columns with no rows, as a new
        ' journal's grid has.
        Dim dtvLines As DataView = clsJournalDetail.GetJournalDetail_Dataview(0, typConnection)
        Dim rowExpense As DataRow = dtvLines.Table.NewRow()
        ' The expense line holds an account and an amount of 100 only.
        rowExpense("GL_AccountID") = 61 : rowExpense("Amount") = 100D
        dtvLines.Table.Rows.Add(rowExpense)
        grdGrid.DataSource = dtvLines

        ' Adds a tax line of 10 on the GST account at the location, through the grid bound to the
        ' view.
        clsJournalFunction.SetTaxToGLDistribution(grdGrid, New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = typConnection.chlHandler}, lLocationID, lGSTID, 10D, New clsAccount, typConnection)

        Assert.Equal(2, dtvLines.Count)
        ' The tax line sits at position 0, ahead of the expense line.
        Dim rowTax As DataRowView = dtvLines(0)
        Assert.Equal({lGSTID, lLocationID}, {CLng(rowTax("GL_AccountID")), CLng(rowTax("GL_LocationID"))})
        ' The location code and account number are filled in for display along with their IDs.
        Assert.Equal(("HO", "2200"), (CStr(rowTax("GL_Location")), CStr(rowTax("GL_AcctNo"))))
        Assert.Equal(10D, CDec(rowTax("Amount")))
        ' The expense line moves to position 1 and is otherwise kept.
        Assert.Equal(61L, CLng(dtvLines(1)("GL_AccountID")))
        ' A changed tax total changes the same line.
        clsJournalFunction.SetTaxToGLDistribution(grdGrid, New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = typConnection.chlHandler}, lLocationID, lGSTID, 12D, New clsAccount, typConnection)
        ' Still two lines: the existing tax line takes 12 instead of a third line being added.
        Assert.Equal((2, 12D), (dtvLines.Count, CDec(dtvLines(0)("Amount"))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LedgerEnquiriesOfferTheirRecordTypesInTheirOrderToTick()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Each list has its own BindingContext so that its data binding works off a form.
        Dim lstDebtorTypes As New System.Windows.Forms.CheckedListBox With {.BindingContext = New System.Windows.Forms.BindingContext}
        Dim lstCreditorTypes As New System.Windows.Forms.CheckedListBox With {.BindingContext = New System.Windows.Forms.BindingContext}

        ' Each fill returns True and binds the record types as DataRowViews.
        Assert.True(clsDebtorTransaction.FillRecordTypesToCheckListbox(lstDebtorTypes, typConnection))
        Assert.True(clsCreditorTransaction.FillRecordTypesToCheckListbox(lstCreditorTypes, typConnection))

        ' The debtor list shows twelve record types in this order, read through GetItemText.
        Assert.Equal({"Invoice", "Journal", "Receipt", "Credit", "Settlement discount", "Debtor journal", "Initial loading", "Withholding tax", "Reverse invoice update", "Reverse credit update", "Adjustment", "Reverse debtor journal"}, lstDebtorTypes.Items.Cast(Of Object).Select(Function(o) lstDebtorTypes.GetItemText(o)).ToArray())
        ' The first item's ValueMember holds the Invoice enum value, compared as Decimal.
        Assert.Equal(CDec(eDebtorTransactionRecordType.Invoice), CDec(CType(lstDebtorTypes.Items(0), DataRowView)(lstDebtorTypes.ValueMember)))
        ' The creditor list shows thirteen record types, in a different order from the debtors'
        ' list.
        Assert.Equal({"Invoice", "Journal", "Payment", "Credit", "Creditor journal", "Initial loading", "Service invoice", "Withholding tax", "Reverse invoice", "Reverse credit", "Adjustments", "Service adjustment", "Reverse creditor journal"}, lstCreditorTypes.Items.Cast(Of Object).Select(Function(o) lstCreditorTypes.GetItemText(o)).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomerAndSupplierScreensShowWhichDocumentsGoByWhichMethod()
        ' Connects through FinanceTests' helper without geocoding, instead of TestDatabase.Connect
        ' as elsewhere in this file.
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The EXPORT_MAILING_TYPE row with NumField1 1 is the one the grid shows as INVOICE.
        Dim lInvoicesID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lEmailID As Long = clsParamVar.GetID(typConnection, "INVOICE_METHOD", eInvoiceMethod.Email, ManageParameters.ReturnTypes.NumField1)
        ' An EMAIL_TYPE parameter coded ACCOUNTS.
        Dim lAccountsID As Long = AddParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 1)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D010", .DebtorName = "Harbour Cafe"}
        typDebtor.DebtorCommsDetails = {New cls_DebtorCommsDetails With {.ExportMailingTypeID = lInvoicesID, .DeliveryMethodID = lEmailID, .EmailTypeID = lAccountsID}}
        Dim typCreditor As New cls_Creditor With {.Code = "C010", .Name = "Fresh Produce"}
        typCreditor.CreditorCommsDetails = {New cls_CreditorCommsDetails With {.ExportMailingTypeID = lInvoicesID, .DeliveryMethodID = lEmailID, .EmailTypeID = lAccountsID}}
        ' Each insert saves the customer or supplier with its comms details and fills in its ID,
        ' which the grid calls use.
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        Assert.True(clsCreditor.InsertCreditor(typCreditor, typConnection))
        Dim grdDebtor As New ICSGrid.StdGrid With {.BindingContext = New System.Windows.Forms.BindingContext}
        Dim grdCreditor As New ICSGrid.StdGrid With {.BindingContext = New System.Windows.Forms.BindingContext}

        ' SetTableStyle is an instance method, so a new instance is made just to call it; SetGrid
        ' is called on the class.
        Call New clsDebtorCommsDetails().SetTableStyle(grdDebtor, typConnection)
        clsDebtorCommsDetails.SetGrid(grdDebtor, typDebtor.ID, typConnection)
        Call New clsCreditorCommsDetails().SetTableStyle(grdCreditor, typConnection)
        clsCreditorCommsDetails.SetGrid(grdCreditor, typCreditor.ID, typConnection)

        For Each grdGrid As ICSGrid.StdGrid In {grdDebtor, grdCreditor}
            ' Each grid shows the one comms row saved.
            Assert.Equal(1, grdGrid.Rows_Count)
            ' The mailing type column shows the parameter's code.
            Assert.Equal("INVOICE", grdGrid.Item(0, grdGrid.ColIndex("ExportMailingType")).ToString())
            ' The delivery method column holds the email method's ID.
            Assert.Equal(lEmailID, CLng(grdGrid.Item(0, grdGrid.ColIndex("DeliveryMethodID"))))
        Next
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupplierInvoicesDistributionLineAndContainerAreAddedOneAtATime()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' A distribution line and a container are inserted separately for supplier invoice 9. No
        ' invoice row is written.
        Assert.True(clsCreditorInvoiceDistribution.InsertFMS_CreditorInvoiceDist(New cls_FMS_CreditorInvoiceDist With {.CreditorInvoiceID = 9, .GL_AccountID = 61, .GL_LocationID = 2, .Description = "Freight", .Amount = 100}, typConnection))
        Assert.True(clsCreditorInvoiceContainer.InsertFMS_CreditorInvoiceContainer(New cls_FMS_CreditorInvoiceContainer With {.CreditorInvoiceID = 9, .ManifestID = 4, .ContainerNo = "MSKU1234567"}, typConnection))

        ' The SQL for invoice 9's distribution is run into a DataSet, and
        ' Populate_FMS_CreditorInvoiceDist builds the line from it.
        Dim typDist As cls_FMS_CreditorInvoiceDist = clsCreditorInvoiceDistribution.Populate_FMS_CreditorInvoiceDist(typConnection.dbcConnector.GetDataSet(clsCreditorInvoiceDistribution.GetSQL_FMS_CreditorInvoiceDist(9, typConnection)), typConnection)
        ' The line's account, description and amount match the inserted values.
        Assert.Equal((61L, "Freight", 100.0), (typDist.GL_AccountID, typDist.Description, CDbl(typDist.Amount)))
        ' Invoice 9 has exactly one container, with its manifest and container number.
        Dim typContainer As cls_FMS_CreditorInvoiceContainer = Assert.Single(clsCreditorInvoiceContainer.GetCreditorInvoiceContainers_GenericList(9, typConnection))
        Assert.Equal((4L, "MSKU1234567"), (typContainer.ManifestID, typContainer.ContainerNo))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoiceEmailTakesTheAttachmentsItsDebtorAsksForAndTheDebtorsLogo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The debtor wants the consignment list with its invoices, not the summary, and has a 3 x 2 logo.
        Dim bytLogo() As Byte
        ' A 3 by 2 bitmap saved as PNG bytes, the logo stored on the debtor.
        Using bmpLogo As New System.Drawing.Bitmap(3, 2), stmLogo As New IO.MemoryStream
            bmpLogo.Save(stmLogo, System.Drawing.Imaging.ImageFormat.Png)
            bytLogo = stmLogo.ToArray()
        End Using
        ' The debtor row wants the consignment list (1) and not the invoice summary (0); the logo
        ' goes in as a parameter.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [AttachConnoteListToInvoiceEmail], [AttachInvoiceSummary], [Logo]) VALUES ('D001', 'Acme Stores', 1, 0, @Logo)", New Hashtable From {{"@Logo", bytLogo}}))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = lDebtorID, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/10/2026#, .SubTotal = 100, .TotalTax = 10, .TotalAmount = 110, .ExchangeRate = 1}
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 1, .Notes = "Pallets"}}
        ' An empty distribution array is enough for SaveInvoice here.
        typInvoice.InvoiceDistributions = {}
        ' SaveInvoice fills in typInvoice.ID, which the attachment checks then use.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The consignment list flag is read through the invoice's ID, which leads to its debtor.
        Assert.True(clsDebtor.AttachConsignmentListWithInvoiceForEmailing(typInvoice.ID, typConnection))
        ' The summary flag is 0 on that debtor, so the check returns False.
        Assert.False(clsDebtor.AttachInvoiceSummaryWithInvoiceForEmailing(typInvoice.ID, typConnection))
        ' The stored bytes load back as a 3 by 2 image. The image is disposed once the size is
        ' checked.
        Using imgLogo As System.Drawing.Image = clsDebtor.GetDebtorLogo(CInt(lDebtorID), typConnection)
            Assert.Equal(New System.Drawing.Size(3, 2), imgLogo.Size)
        End Using
        ' An ID with no debtor returns Nothing rather than an image.
        Assert.Null(clsDebtor.GetDebtorLogo(CInt(lDebtorID) + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
