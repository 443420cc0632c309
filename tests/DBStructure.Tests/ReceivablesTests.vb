''' <summary>Receivables: saving a debtor invoice and receipting cash against it, on the stand-in database.</summary>
Public Class ReceivablesTests

    ''' <summary>A debtor invoice of one line of 100.00 plus 10.00 tax, distributed to two GL accounts.</summary>
    Private Shared Function NewInvoice() As cls_FMS_InvoiceHeader
        ' Header figures agree with each other: SubTotal 100 plus TotalTax 10 gives TotalAmount
        ' 110. ExchangeRate 1 keeps foreign and local amounts equal. Each call builds a fresh
        ' object, so a test can change its copy without affecting another test.
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/10/2026#,
            .SubTotal = 100, .TotalTax = 10, .TotalAmount = 110, .ExchangeRate = 1}
        ' A single line of two at 50 each, matching the subtotal of 100. The Notes value is what
        ' the first test reads back to prove the line was stored.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 2, .Amount = 50, .LineID = 1, .Notes = "Pallets"}}
        ' Sales is entered as -100 and Debtors as +110. The first test orders these rows by
        ' GL_AccountID, so account 12 (110) comes back before account 41 (-100).
        typInvoice.InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 41, .Description = "Sales", .Amount = -100},
                                           New cls_FMS_InvoiceDistribution With {.GL_AccountID = 12, .Description = "Debtors", .Amount = 110}}
        ' The caller owns the returned header and may set CustID, Type_InvCred or totals before
        ' saving it.
        Return typInvoice
    End Function

    ''' <summary>
    ''' Every test here expects its numbers to start at 0001 (INV0001, CRN0001, R0001, DEP0001).
    ''' That relies on each TestDatabase.Connect call giving a database with no earlier documents.
    ''' </summary>
    <Fact>
    Public Sub NewInvoiceIsNumberedAndSavedWithItsLinesAndDistributions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_InvoiceHeader = NewInvoice()

        ' SaveInvoice writes the new ID and InvoiceNo back onto typInvoice. The read on the next
        ' line and every later query use typInvoice.ID.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        ' Reads the header back through a separate path, so the asserts check what was stored and
        ' not just the object in memory.
        Dim typRead As cls_FMS_InvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection)

        ' The number is asserted both on the saved object and on the row read back. This shows
        ' SaveInvoice assigns it and also persists it.
        Assert.Equal("INV0001", typInvoice.InvoiceNo)
        Assert.Equal("INV0001", typRead.InvoiceNo)
        Assert.Equal("Acme Stores", typRead.CustName)
        Assert.Equal(110.0, typRead.TotalAmount)
        Assert.Equal(#3/10/2026#, typRead.DateField1)
        ' The filter is built by joining the Long ID into the SQL text, so no parameters are
        ' needed.
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [Qty], [Amount], [Notes] FROM [FMS_InvoiceLines] WHERE [InvoiceHeaderID] = " & typInvoice.ID)
        ' Assert.Single fails unless exactly one line row exists, then returns that row for the
        ' Notes check.
        Assert.Equal("Pallets", CStr(Assert.Single(dtaLines.Rows)("Notes")))
        Dim dtaDistribution As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_InvoiceDistribution] WHERE [InvoiceHeaderID] = " & typInvoice.ID & " ORDER BY [GL_AccountID]")
        Assert.Equal(2, dtaDistribution.Rows.Count)
        ' Row 0 is GL account 12, the Debtors distribution of 110, because of the ORDER BY on the
        ' query above.
        Assert.Equal(110D, CDec(dtaDistribution.Rows(0)("Amount")))
        ' A credit note is numbered from its own sequence.
        Dim typCredit As cls_FMS_InvoiceHeader = NewInvoice()
        ' The only change from the invoice saved above is the credit-note flag. Getting CRN0001
        ' rather than INV0002 shows credit notes draw on a separate counter.
        typCredit._IsCreditNotes = True
        Assert.True(clsInvoice.SaveInvoice(typCredit, typConnection))
        Assert.Equal("CRN0001", typCredit.InvoiceNo)
        ' An empty message history means no step reported an error or warning during either save.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavingAnExistingInvoiceReplacesItsLinesAndDistributions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_InvoiceHeader = NewInvoice()
        ' This first save gives the invoice its ID and INV0001. The second save below reuses the
        ' same object, so it acts on the existing row.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))

        ' Only TotalAmount changes on the header, from 110 to 220. SubTotal and TotalTax keep
        ' their earlier values.
        typInvoice.TotalAmount = 220
        ' Two new lines (100 + 100) take the place of the single original line.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 1, .Notes = "Freight"},
                                   New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 2, .Notes = "Storage"}}
        typInvoice.InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 12, .Description = "Debtors", .Amount = 220}}
        ' A save on an object that already has an ID updates that invoice rather than inserting a
        ' new one.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))

        ' 220 here shows the header row was overwritten with the new total.
        Assert.Equal(220.0, clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection).TotalAmount)
        ' The invoice keeps INV0001, so saving again does not draw a fresh number.
        Assert.Equal("INV0001", clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection).InvoiceNo)
        ' Ordered by LineID, row 1 is the line with LineID 2.
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [Notes] FROM [FMS_InvoiceLines] WHERE [InvoiceHeaderID] = " & typInvoice.ID & " ORDER BY [LineID]")
        ' Two rows, not three: the original line was removed rather than added to.
        Assert.Equal(2, dtaLines.Rows.Count)
        Assert.Equal("Storage", CStr(dtaLines.Rows(1)("Notes")))
        ' Only the single new distribution remains. Both earlier distribution rows are gone.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_InvoiceDistribution] WHERE [InvoiceHeaderID] = " & typInvoice.ID).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Saves an invoice of 110.00 to a new debtor owing 110.00 and posts it to the debtor's ledger; returns the invoice.</summary>
    Friend Shared Function PostedInvoice(ByVal typConnection As clsConnectionVars, ByVal lInvoiceDocTypeID As Long, ByVal lPeriodID As Long, ByRef lDebtorID As Long) As cls_FMS_InvoiceHeader
        ' The debtor is created already owing 110. That matches the invoice posting added below,
        ' so a full receipt can bring the balance to 0.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES ('D001', 'Acme Stores', 110)"))
        ' Identity returns the key of the row just inserted, so it must be read before any other
        ' insert on the connection.
        lDebtorID = typConnection.dbcConnector.Identity()
        Dim typInvoice As cls_FMS_InvoiceHeader = NewInvoice()
        ' Points the invoice at the new debtor. The receipt tests later look rows up by this ID.
        typInvoice.CustID = lDebtorID
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        ' Named parameters supply the IDs to the insert on the next line instead of being joined
        ' into the SQL text.
        Dim colParameters As New Hashtable From {{"@DocType", lInvoiceDocTypeID}, {"@InvoiceID", typInvoice.ID}, {"@DebtorID", lDebtorID}, {"@PeriodID", lPeriodID}}
        ' Posts the invoice to the debtor ledger: opening 0 plus 110 gives a closing balance of
        ' 110. Receipts and reversals in later tests settle against this row.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorTransaction] ([DocumentTypeID], [DocumentReferenceID], [DebtorID], [RecordDate], [TransactionAmount], [GLPeriodID], [OriginalAmount], [OpeningBalanceAmount], [ClosingBalanceAmount]) " &
                                                       "VALUES (@DocType, @InvoiceID, @DebtorID, '2026-03-10', 110, @PeriodID, 110, 0, 110)", colParameters))
        Return typInvoice
    End Function

    <Fact>
    Public Sub CommittedReceiptIsNumberedAndSettlesTheInvoiceInTheDebtorsLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        FinanceTaxAndPostingTests.ClearReceiptTypes()
        ' These document-type and transaction-type IDs are what the ledger rows written by the
        ' receipt are compared against.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Receipt, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptTxnTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt, ManageParameters.ReturnTypes.NumField1)
        ' The same period is used for the invoice posting and the receipt. It is expected back as
        ' the receipt's GLPeriodID and as the invoice's fully-paid period.
        Const lPeriodID As Long = 3
        Dim lDebtorID As Long
        ' PostedInvoice fills lDebtorID through its ByRef parameter.
        Dim typInvoice As cls_FMS_InvoiceHeader = PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)

        ' The receipt total equals the 110 invoice, so the invoice is settled in full.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 110, .PaymentReference = "EFT 42", .ExchangeRate = 1}
        ' Each line names the invoice it pays and carries its opening balance. An opening balance
        ' of 110 less 110 paid leaves the closing balance of 0 checked below.
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 110,
                              ._DebtorID = lDebtorID, ._OpeningBalance = 110, ._OriginalAmount = 110, ._OriginalDate = #3/10/2026#, ._DueDate = #4/9/2026#}}
        ' True asks for a committed receipt. The later pre-receipt tests pass False and get a
        ' folio number and no ledger posting instead.
        Dim sSQL As String = clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, lPeriodID, typConnection)
        ' GetSQL_InsertCashReceipt only builds the SQL. CompleteTransaction is what runs it
        ' against the database.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, sSQL))

        ' Only one receipt exists in this test, so the first row's ID is the receipt's ID.
        Dim lReceiptID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]").Rows(0)("ID"))
        Dim typRead As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lReceiptID, typConnection)
        Assert.Equal("R0001", typRead.ReceiptNo)
        Assert.Equal(lPeriodID, typRead.GLPeriodID)
        Assert.Equal("EFT 42", typRead.PaymentReference)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocRefID], [AmountPaid] FROM [FMS_CashReceiptsLines] WHERE [CashReceiptsHeaderID] = " & lReceiptID)
        Assert.Equal(typInvoice.ID, CLng(Assert.Single(dtaLines.Rows)("DocRefID")))
        ' The receipt posts -110 against the invoice, closing it at 0; the invoice's postings, now summing to 0, are marked paid in the latest period.
        Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [ClosingBalanceAmount], [TransactionTypeID], [PaymentTypeID], [PaymentReferenceID], [GLPeriodID_FullyPaid_Allocated] FROM [FMS_DebtorTransaction] WHERE [DocumentReferenceID] = " & typInvoice.ID & " ORDER BY [ID]")
        ' Two ledger rows exist for the invoice. Ordered by ID, they are the invoice's own posting
        ' followed by the receipt's posting.
        Assert.Equal(2, dtaLedger.Rows.Count)
        Assert.Equal(-110D, CDec(dtaLedger.Rows(1)("TransactionAmount")))
        Assert.Equal(0D, CDec(dtaLedger.Rows(1)("ClosingBalanceAmount")))
        ' The receipt row records the receipt transaction type, its document type and its own ID
        ' as the payment reference.
        Assert.Equal(lReceiptTxnTypeID, CLng(dtaLedger.Rows(1)("TransactionTypeID")))
        Assert.Equal(lReceiptDocTypeID, CLng(dtaLedger.Rows(1)("PaymentTypeID")))
        Assert.Equal(lReceiptID, CLng(dtaLedger.Rows(1)("PaymentReferenceID")))
        ' Row 0, the invoice's own posting, is stamped with the period in which it became fully
        ' paid.
        Assert.Equal(lPeriodID, CLng(dtaLedger.Rows(0)("GLPeriodID_FullyPaid_Allocated")))
        ' The debtor's balance falls from 110 to 0.
        Assert.Equal(0.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BankDepositIsNumberedAndTakesInTheReceiptsItCovers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three slots, indexes 0 to 2, one for each receipt inserted below.
        Dim lReceiptIDs(2) As Long
        For i As Integer = 0 To 2
            ' Receipts R0001 to R0003 are for 100, 200 and 300 in bank account 5.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [BankAccountID], [TotalAmount]) VALUES (@No, 5, @Amount)",
                                                           New Hashtable From {{"@No", "R000" & (i + 1)}, {"@Amount", 100 * (i + 1)}}))
            lReceiptIDs(i) = typConnection.dbcConnector.Identity()
        Next
        ' Only the first and third receipts are listed for the deposit. The 200 receipt stays out
        ' of it.
        Dim typDeposit As New cls_FMS_BankDeposit With {.BankAccountID = 5, .UserID = 1, .ReceiptDate = #3/21/2026#, ._CashReceiptIDs = {lReceiptIDs(0), lReceiptIDs(2)}}

        ' InsertFMS_BankDeposit sets ID and DepositNo on typDeposit, as the asserts below read
        ' them from it.
        Assert.True(clsBankDeposit.InsertFMS_BankDeposit(typDeposit, typConnection))
        Dim typRead As cls_FMS_BankDeposit = clsBankDeposit.GetFMS_BankDeposit(typDeposit.ID, typConnection)

        Assert.Equal("DEP0001", typDeposit.DepositNo)
        Assert.Equal("DEP0001", typRead.DepositNo)
        Assert.Equal(5L, typRead.BankAccountID)
        Assert.Equal(#3/21/2026#, typRead.ReceiptDate)
        ' Only the receipts named are deposited: 100 + 300.
        Dim dtaDeposited As DataTable = typConnection.dbcConnector.GetDataTable("SELECT SUM([TotalAmount]) AS [Total], COUNT(*) AS [Receipts] FROM [FMS_CashReceiptsHeader] WHERE [BankDepositID] = " & typDeposit.ID)
        ' 100 + 300 = 400 across 2 receipts.
        Assert.Equal(400D, CDec(dtaDeposited.Rows(0)("Total")))
        Assert.Equal(2L, CLng(dtaDeposited.Rows(0)("Receipts")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A deposit whose receipts were never set fails and leaves no transaction open.
        Assert.False(clsBankDeposit.InsertFMS_BankDeposit(New cls_FMS_BankDeposit With {.BankAccountID = 5, .UserID = 1}, typConnection))
        ' The failed insert must not leave a transaction open on the connection.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        ' Only the first deposit row exists, so the failed attempt wrote nothing.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankDeposit]").Rows)
    End Sub

    ''' <summary>The parameters clsBankRecVariables loads: every reference type a reconciliation line may name, the statuses, and the names of the extra items' tax matrices.</summary>
    Friend Shared Function AddBankRecParams(ByVal typConnection As clsConnectionVars) As Dictionary(Of eDocumentReferenceType, Long)
        ' Maps each reference type to its parameter ID. The reconciliation test uses these IDs to
        ' tag its detail lines.
        Dim dicTypes As New Dictionary(Of eDocumentReferenceType, Long)
        ' Nine reference types are looked up, one per kind of document a detail line may name.
        For Each eType As eDocumentReferenceType In {eDocumentReferenceType.Debtor_Receipt, eDocumentReferenceType.Creditor_Payment, eDocumentReferenceType.Creditor_Payment_AutoEFT,
                                                     eDocumentReferenceType.Journal, eDocumentReferenceType.ReconciliationExtra, eDocumentReferenceType.Creditor_Invoice,
                                                     eDocumentReferenceType.Creditor_AdjustmentNote, eDocumentReferenceType.PromptPayment, eDocumentReferenceType.BankDeposit}
            dicTypes(eType) = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eType, ManageParameters.ReturnTypes.NumField1)
        Next
        ' AddParam's return value is not used here. These two calls only make sure the parameters
        ' exist.
        AddParam(typConnection, "GL_MATRIX_NAME", "BANK_REC_TAX_INCOME", 0)
        AddParam(typConnection, "GL_MATRIX_NAME", "BANK_REC_TAX_EXPENSE", 0)
        Return dicTypes
    End Function

    <Fact>
    Public Sub ReconciledStatementMarksItsDepositAndReceiptAndPresentsTheCheque()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = AddBankRecParams(typConnection)
        ' The deposit, receipt and cheque-backed payment are inserted directly. Their reconciled
        ' flags and the cheque's presented date start unset, so the asserts below show the
        ' reconciliation changed them.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BankDeposit] ([DepositNo], [BankAccountID]) VALUES ('DEP0001', 5)"))
        Dim lDepositID As Long = typConnection.dbcConnector.Identity()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [BankAccountID], [TotalAmount]) VALUES ('R0009', 5, 75)"))
        Dim lReceiptID As Long = typConnection.dbcConnector.Identity()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_ChequeRegister] ([PresentedDate]) VALUES (NULL)"))
        Dim lChequeID As Long = typConnection.dbcConnector.Identity()
        ' The creditor payment points at the cheque. Reconciling the payment is what should
        ' present the cheque.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsHeader] ([ChequeID]) VALUES (@ChequeID)", New Hashtable From {{"@ChequeID", lChequeID}}))
        Dim lPaymentID As Long = typConnection.dbcConnector.Identity()
        ' The caller loads the reconciliation variables before building a statement.
        clsBankRecVariables.Initialise(typConnection)

        ' The header carries the statement number, its period, and its opening and closing
        ' balances. The closing 1375 is read back unchanged below.
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-3", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1375, .BankAccountID = 5}
        ' The three details come in the order deposit, receipt, payment. The read-back expects the
        ' receipt at index 1, so this order is kept.
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.BankDeposit), .ReferenceID = lDepositID, .StatementDate = #3/22/2026#},
                                New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.Debtor_Receipt), .ReferenceID = lReceiptID, .StatementDate = #3/23/2026#},
                                New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.Creditor_Payment), .ReferenceID = lPaymentID, .StatementDate = #3/25/2026#}}
        ' As with receipts, the insert only returns SQL. CompleteTransaction runs it.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)))

        Dim lStatementID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankReconciliation]").Rows(0)("ID"))
        ' True is passed so the read includes the details counted and indexed below.
        Dim typRead As cls_FMS_BankReconciliation = clsBankReconciliation.GetBankReconciliation(lStatementID, True, typConnection)
        ' BR0001 is the number the system assigns. ST-3 is the statement's own number as entered.
        Assert.Equal("BR0001", typRead.ReconciliationNo)
        Assert.Equal("ST-3", typRead.StatementNo)
        Assert.Equal(1375.0, typRead.ClosingBalance)
        Assert.Equal(3, typRead.Details.Length)
        Assert.Equal(lReceiptID, typRead.Details(1).ReferenceID)
        ' Each reconciled document gets a 1 in its own flag column: IsReconciled on the deposit
        ' and ReconciliatedFlag on the receipt and payment.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [IsReconciled] FROM [FMS_BankDeposit] WHERE [ID] = " & lDepositID).Rows(0)(0)))
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [ReconciliatedFlag] FROM [FMS_CashReceiptsHeader] WHERE [ID] = " & lReceiptID).Rows(0)(0)))
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [ReconciliatedFlag] FROM [FMS_CreditorPaymentsHeader] WHERE [ID] = " & lPaymentID).Rows(0)(0)))
        ' The cheque that paid the creditor is presented on the day the statement shows it.
        Assert.Equal(#3/25/2026#, CDate(typConnection.dbcConnector.GetDataTable("SELECT [PresentedDate] FROM [FMS_ChequeRegister] WHERE [ID] = " & lChequeID).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StatementWithoutAStatementNumberIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' StatementNo is left unset, which is the case this test covers.
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementDate = #3/31/2026#, .BankAccountID = 5}

        ' An empty string comes back instead of SQL, and the reason is written to the message
        ' history.
        Assert.Equal("", clsFMS_BankReconciliation.GetSQL_Insert_FMS_BankReconciliation(typStatement, typConnection))
        Assert.Contains("[StatementNo] cannot be empty.", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreReceiptIsRolledBackWithItsLinesButACommittedReceiptIsNot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameters in the order the test below adds them: clsCashReceipt keeps their IDs for the process.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lDebtorID As Long
        ' The invoice is posted in period 3 and owes 110.
        Dim typInvoice As cls_FMS_InvoiceHeader = PostedInvoice(typConnection, lInvoiceDocTypeID, 3, lDebtorID)
        ' A receipt for 60 against the 110 invoice.
        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 60}
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 60, ._DebtorID = lDebtorID, ._OpeningBalance = 110}}
        ' False makes this a pre-receipt rather than a committed receipt.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, False, 3, typConnection)))
        ' This overload takes a WHERE clause. The debtor is new, so it matches only this receipt.
        Dim lReceiptID As Long = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(" WHERE [CustomerID] = " & lDebtorID, typConnection).ID

        ' The message history is passed as the assert's message, so a failure shows what was
        ' reported.
        Assert.True(clsCashReceipt.RollbackPreCashReceipt(lReceiptID, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Header and lines are both gone, so the rollback removes the lines along with their
        ' header.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]").Rows.Count)
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsLines]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A committed receipt (no folio number) is refused.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [CustomerID], [TotalAmount]) VALUES ('R0001', '', '', @DebtorID, 60)", New Hashtable From {{"@DebtorID", lDebtorID}}))
        ' Identity must be read straight after the insert above to get that receipt's ID.
        Assert.False(clsCashReceipt.RollbackPreCashReceipt(typConnection.dbcConnector.Identity(), typConnection))
        ' The refusal is reported under the message key clsCashReceipt_1.
        Assert.Contains("clsCashReceipt_1", typConnection.chlHandler.GetMessageHistory())
        ' The committed receipt is still there.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]").Rows)
    End Sub

    <Fact>
    Public Sub PreReceiptTakesAFolioNumberAndPostsNothingToTheLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = PostedInvoice(typConnection, lInvoiceDocTypeID, 3, lDebtorID)

        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = #3/20/2026#, .CustomerID = lDebtorID, .TotalAmount = 60}
        typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 60, ._DebtorID = lDebtorID, ._OpeningBalance = 110}}
        ' A pre-receipt for 60 of the 110 invoice, saved with False.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, False, 3, typConnection)))

        Dim typRead As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(" WHERE [CustomerID] = " & lDebtorID, typConnection)
        ' A pre-receipt gets a PR folio number and no receipt number.
        Assert.Equal("PR0001", typRead.FolioNo)
        Assert.Equal("", typRead.ReceiptNo)
        ' No GL period is stamped on it.
        Assert.Equal(0L, typRead.GLPeriodID)
        ' The line still records the 60 applied to the invoice.
        Assert.Equal(60D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [AmountPaid] FROM [FMS_CashReceiptsLines] WHERE [CashReceiptsHeaderID] = " & typRead.ID).Rows(0)(0)))
        ' Only the invoice's own posting is in the ledger and the debtor still owes it all.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorTransaction]").Rows.Count)
        ' The debtor still owes the full 110, because nothing was posted.
        Assert.Equal(110.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The open March 2026 period and its BAS quarter, the parameters an invoice update reads, and a saved 110.00 invoice (10.00 GST) to a new debtor; returns the invoice.</summary>
    Friend Shared Function InvoiceToUpdate(ByVal typConnection As clsConnectionVars, ByRef typBASYear As cls_FMS_BAS_Year, ByRef lPeriodID As Long, ByRef lInvoiceDocTypeID As Long, ByRef lInvoiceTxnTypeID As Long, ByRef lDebtorID As Long) As cls_FMS_InvoiceHeader
        ' Sets up the BAS quarter before the open period. typBASYear is returned so the caller can
        ' find the BAS period the invoice lands in.
        typBASYear = TaxTests.AddBASQuarter(typConnection)
        lPeriodID = LedgerTests.AddOpenMarch(typConnection)
        lInvoiceDocTypeID = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        lInvoiceTxnTypeID = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        ' The inner AddParam creates a GST tax parameter with 10 and returns its ID. That ID
        ' becomes the value of the BAS default-tax parameter.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        ' The debtor's ABN is stored so the BAS detail can copy it. The value is checked exactly,
        ' never interpreted.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [ABN]) VALUES ('D001', 'Acme Stores', '51 824 753 556')"))
        lDebtorID = typConnection.dbcConnector.Identity()
        Dim typInvoice As cls_FMS_InvoiceHeader = NewInvoice()
        typInvoice.CustID = lDebtorID
        ' Marks the record as an invoice rather than a credit note before it is saved.
        typInvoice.Type_InvCred = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        ' The invoice is only saved. GenerateInvoiceUpdate in the calling test is what posts it.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        Return typInvoice
    End Function

    <Fact>
    Public Sub UpdatedInvoiceEntersTheDebtorsLedgerAndItsTaxTheBAS()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)

        ' GenerateInvoiceUpdate takes a list of invoice IDs. It is given new, unshown WinForms
        ' progress controls because it needs something to report progress to.
        Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_FMS_InvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection)
        ' The update flags the invoice as posted.
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.InvoiceUpdated)
        ' Exactly one ledger row exists for the debtor. It is written by the update itself, since
        ' this setup inserted none.
        Dim rowLedger As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [TransactionTypeID], [TransactionAmount], [ClosingBalanceAmount], [GLPeriodID] FROM [FMS_DebtorTransaction] WHERE [DebtorID] = " & lDebtorID).Rows)
        Assert.Equal(lInvoiceDocTypeID, CLng(rowLedger("DocumentTypeID")))
        Assert.Equal(lInvoiceTxnTypeID, CLng(rowLedger("TransactionTypeID")))
        ' Opening 0 plus 110 gives a closing balance of 110.
        Assert.Equal(110D, CDec(rowLedger("ClosingBalanceAmount")))
        Assert.Equal(lPeriodID, CLng(rowLedger("GLPeriodID")))
        Assert.Equal(110.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' The invoice's sales and tax go into the BAS period of its date.
        Dim typBAS As cls_FMS_BAS_Detail = clsBASDetail.GetFMS_BAS_Detail(clsDebtorBAS_Variables.lBASDocTypeID_Invoice, typInvoice.ID, typConnection)
        ' The calendar entry at index 2 of the BAS year is the period the invoice's date falls in.
        Assert.Equal(typBASYear.BAS_Calendar(2).ID, typBAS.BASPeriodID)
        Assert.Equal(clsBASCategory.GetBASCategoryID(eBASCategories.G01, typConnection), typBAS.BASCategoryID)
        ' The gross amount is the full 110 including the 10 of GST.
        Assert.Equal(110.0, typBAS.GrossAmount)
        Assert.Equal(10.0, typBAS.GSTAmount)
        Assert.Equal("51 824 753 556", typBAS.ABN)
        ' The update reports what it posted, and nothing else.
        Assert.Equal(1, typConnection.chlHandler.GetMessageHistory().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' That single line is the update's report, under the key clsInvoiceUpdate_18.
        Assert.Contains("clsInvoiceUpdate_18", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReversedInvoiceUpdateTakesTheInvoiceBackOutOfTheDebtorsLedgerUnlessItIsPaid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        Dim typInvoice As cls_FMS_InvoiceHeader = InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' A second invoice for the same debtor is updated alongside the first. It is the one later
        ' found to be part paid.
        Dim typPaid As cls_FMS_InvoiceHeader = NewInvoice()
        typPaid.CustID = lDebtorID
        typPaid.Type_InvCred = typInvoice.Type_InvCred
        Assert.True(clsInvoice.SaveInvoice(typPaid, typConnection))
        ' Both invoices are posted, so the debtor owes 220.
        Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typInvoice.ID, typPaid.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The update reports what it posted.
        Dim sUpdateReport As String = typConnection.chlHandler.GetMessageHistory()

        ' Only the first invoice is reversed.
        Assert.True(clsInvoiceUpdate.ReverseInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The reversal posts -110 against the invoice, closing it at 0; the debtor owes only the other invoice.
        Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction] WHERE [DocumentReferenceID] = " & typInvoice.ID & " ORDER BY [ID]")
        ' The ledger holds the original 110 followed by a reversing -110.
        Assert.Equal({110D, -110D}, dtaLedger.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TransactionAmount"))).ToArray())
        Assert.Equal(0D, CDec(dtaLedger.Rows(1)("ClosingBalanceAmount")))
        ' 220 less the reversed 110 leaves the other invoice's 110.
        Assert.Equal(110.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        Assert.Equal(sUpdateReport, typConnection.chlHandler.GetMessageHistory())
        ' An invoice part paid (40.00 received) is not reversed.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorTransaction] ([DocumentTypeID], [DocumentReferenceID], [DebtorID], [RecordDate], [TransactionAmount], [GLPeriodID], [ClosingBalanceAmount]) VALUES (@DocType, @InvoiceID, @DebtorID, '2026-03-31', -40, @PeriodID, 70)",
                                                       New Hashtable From {{"@DocType", lInvoiceDocTypeID}, {"@InvoiceID", typPaid.ID}, {"@DebtorID", lDebtorID}, {"@PeriodID", lPeriodID}}))
        ' A part-paid invoice is refused and the call returns False.
        Assert.False(clsInvoiceUpdate.ReverseInvoiceUpdate(New List(Of Long) From {typPaid.ID}, typConnection))
        ' The refusal is reported under the key clsInvoiceUpdate_16.
        Assert.Contains("clsInvoiceUpdate_16", typConnection.chlHandler.GetMessageHistory())
        ' Two ledger rows remain for the second invoice (its posting and the 40), so no reversal
        ' row was added.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorTransaction] WHERE [DocumentReferenceID] = " & typPaid.ID).Rows.Count)
    End Sub

    <Fact>
    Public Sub ReversedSalesOrderInvoiceTakesItsSalesAndExtrasBackOutOfTheDebtorsSales()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBASYear As cls_FMS_BAS_Year = Nothing
        Dim lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID As Long
        ' typOther is saved but never updated, so none of the sales totals come from it.
        Dim typOther As cls_FMS_InvoiceHeader = InvoiceToUpdate(typConnection, typBASYear, lPeriodID, lInvoiceDocTypeID, lInvoiceTxnTypeID, lDebtorID)
        ' A sales order's invoice: 90.00 of goods and 10.00 of freight, 10.00 GST.
        Dim typInvoice As cls_FMS_InvoiceHeader = NewInvoice()
        typInvoice.CustID = lDebtorID
        typInvoice.Type_InvCred = typOther.Type_InvCred
        ' Tags the invoice with the run type whose code is SO.
        typInvoice.NumField10 = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "SO").ID
        ' Goods of 90 plus freight of 10 make the 100 before tax. TotalTax stays 10 and
        ' TotalAmount stays 110.
        typInvoice.SubTotal = 90
        typInvoice.TotalExtras = 10
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        Assert.True(clsInvoiceUpdate.GenerateInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Sums the debtor's month-to-date and year-to-date sales in a single row.
        Const sSales As String = "SELECT (SELECT SUM([MTDSales]) FROM [FMS_DebtorMonthlyMovement] WHERE [DebtorID] = @ID), (SELECT SUM([YTDSales]) FROM [FMS_DebtorYearlyMovement] WHERE [DebtorID] = @ID)"
        Dim rowSales As DataRow = typConnection.dbcConnector.GetDataTable(sSales, New Hashtable From {{"@ID", lDebtorID}}).Rows(0)
        ' Both come to 100, which is goods plus freight without the 10 of GST.
        Assert.Equal((100D, 100D), (CDec(rowSales(0)), CDec(rowSales(1))))

        Assert.True(clsInvoiceUpdate.ReverseInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The goods and the freight both come back off the month's and the year's sales.
        rowSales = typConnection.dbcConnector.GetDataTable(sSales, New Hashtable From {{"@ID", lDebtorID}}).Rows(0)
        ' The reversal removes the whole 100 from both month and year.
        Assert.Equal((0D, 0D), (CDec(rowSales(0)), CDec(rowSales(1))))
    End Sub

    <Fact>
    Public Sub ReplacementInvoiceIsLinkedWithTheInvoiceItReplaces()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typOriginal As cls_FMS_InvoiceHeader = NewInvoice()
        ' The original invoice takes INV0001.
        Assert.True(clsInvoice.SaveInvoice(typOriginal, typConnection))
        Dim typReplacement As cls_FMS_InvoiceHeader = NewInvoice()
        ' The replacement takes INV0002.
        Assert.True(clsInvoice.SaveInvoice(typReplacement, typConnection))
        ' AddParam returns the new reason's ID, which the replacement detail stores.
        Dim lReasonID As Long = AddParam(typConnection, "REPLACEMENT_REASON", "PRICE", 1)
        Dim typDetail As New cls_FMS_ReplacementDetail With {.InvoiceID = typReplacement.ID, .OrigInvoiceID = typOriginal.ID, .ReasonID = lReasonID}

        ' InsertFMS_ReplacementDetail writes the new ID back onto typDetail, which is used for the
        ' read and query below.
        Assert.True(clsFMS_ReplacementDetail.InsertFMS_ReplacementDetail(typDetail, typConnection))

        Dim typRead As cls_FMS_ReplacementDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(typDetail.ID, typConnection, True)
        Assert.Equal(typOriginal.ID, typRead.OrigInvoiceID)
        ' _ReplInvoiceNo holds the replacement invoice's number, not the original's.
        Assert.Equal("INV0002", typRead._ReplInvoiceNo)
        ' The replacement date is stamped at insert. Only its date part is compared, so the time
        ' of day does not matter.
        Assert.Equal(Today, typRead.ReplacementDate.Date)
        ' Both invoices point at the replacement.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_InvoiceHeader] WHERE [ReplacementDetailID] = " & typDetail.ID).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
