''' <summary>Finance, the checks, look-ups and changes the screens call on their own: supplier invoices found as duplicates, approved, released and marked printed, their distribution lines changed; supplier payments' and customer receipts' numbers, cheques, flags, prepayments and pro-forma deposits; journals created, posted, imported and removed, their lines, bank journals; opening balances of a period; how debtors and creditors are sent documents; GL and BAS years renamed; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    ''' <summary>Saves a supplier invoice of the creditor under the given number and reference; returns its ID.</summary>
    Private Shared Function SavedSupplierInvoice(ByVal typConnection As clsConnectionVars, ByVal lCreditorID As Long, ByVal sInvoiceNo As String, ByVal sInvoiceRef As String, Optional ByVal sReference As String = "") As Long
        ' The invoice is internally consistent, with nett 100 plus tax 10 giving gross 110, and it
        ' has one distribution line of 100 to GL account 61. Tests that read the distributions
        ' back rely on there being exactly this one line.
        Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceNo = sInvoiceNo, .InvoiceRef = sInvoiceRef, .Reference = sReference,
            .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#, .GrossAmount = 110, .TaxAmount = 10, .NettAmount = 100, .ExchangeRate = 1,
            .InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Freight", .Amount = 100}}}
        ' InsertFMS_CreditorInvoice writes the new row's ID back into typInvoice, so the ID
        ' returned on the next line is only meaningful once this insert has succeeded.
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Return typInvoice.ID
    End Function

    <Fact>
    Public Sub SupplierInvoiceIsFoundAsADuplicateByItsNumberOrReferenceUnlessCancelledOrItself()
        ' Every test opens its own connection and ends by asserting that the handler's message
        ' history is empty, which shows the calls under test reported nothing through it.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only this invoice carries the order reference "PO 12", so the reference checks at the
        ' end turn on its creditor and ID alone.
        Dim lID As Long = SavedSupplierInvoice(typConnection, 4, "CI0001", "SUP-881", "PO 12")
        ' The second invoice is saved normally and then cancelled by a direct status update, so
        ' the look-ups below must tell it apart purely by its status.
        Dim lCancelledID As Long = SavedSupplierInvoice(typConnection, 4, "CI0002", "SUP-882")
        ' The cancelled status ID is looked up through clsInvoiceStatus rather than hard-coded, so
        ' the update matches whatever ID the database gives that status.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorInvoice] SET [StatusID] = @Status WHERE [ID] = @ID",
                                                       New Hashtable From {{"@Status", clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)}, {"@ID", lCancelledID}}))

        ' The second argument is an invoice ID to leave out of the search. With 0 nothing is left
        ' out, so the saved invoice counts as a duplicate of itself.
        Assert.True(clsCreditorInvoice.IsExistInvoice("CI0001", 0, 4, typConnection))
        ' Passing the saved invoice's own ID leaves it out, which is how an invoice being edited
        ' avoids clashing with itself.
        Assert.False(clsCreditorInvoice.IsExistInvoice("CI0001", lID, 4, typConnection))
        ' The same number under creditor 5 is not a duplicate, because numbers are only compared
        ' within one creditor.
        Assert.False(clsCreditorInvoice.IsExistInvoice("CI0001", 0, 5, typConnection))
        ' With the last argument True, the value is matched against the invoice reference
        ' "SUP-881" rather than the invoice number.
        Assert.True(clsCreditorInvoice.IsExistInvoice("SUP-881", 0, 4, typConnection, True))
        ' CI0002 exists but is cancelled, so it does not count as a duplicate.
        Assert.False(clsCreditorInvoice.IsExistInvoice("CI0002", 0, 4, typConnection))
        ' CheckInvoiceRefExists takes the creditor before the excluded ID, which is the reverse of
        ' IsExistInvoice's argument order.
        Assert.True(clsCreditorInvoice.CheckInvoiceRefExists("SUP-881", 4, 0, typConnection))
        Assert.False(clsCreditorInvoice.CheckInvoiceRefExists("SUP-881", 4, lID, typConnection))
        ' SUP-882 belongs only to the cancelled invoice, so the reference check ignores cancelled
        ' invoices too.
        Assert.False(clsCreditorInvoice.CheckInvoiceRefExists("SUP-882", 4, 0, typConnection))
        Assert.Equal(lID, clsCreditorInvoice.GetInvoiceID("CI0001", 4, typConnection))
        ' GetInvoiceID returns 0 for the cancelled invoice, just as it would if no invoice had
        ' that number.
        Assert.Equal(0L, clsCreditorInvoice.GetInvoiceID("CI0002", 4, typConnection))
        ' The order reference counts every invoice, and only filters by creditor and the invoice left out when they are given.
        Assert.True(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection))
        ' Given creditor 4 and no invoice to leave out, the lookup finds the saved invoice.
        Assert.True(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection, 4))
        Assert.False(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection, 5))
        ' Leaving out the only invoice that holds "PO 12" removes the sole match.
        Assert.False(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection, 4, lID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedSupplierInvoicesAreApprovedReleasedFromHoldAndMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both invoices start with payment hold 7, but only this one is flagged InvoiceUpdated,
        ' and that flag decides whether approval takes effect.
        Dim lUpdatedID As Long = SavedSupplierInvoice(typConnection, 4, "CI0001", "SUP-881")
        Dim lEnteredID As Long = SavedSupplierInvoice(typConnection, 4, "CI0002", "SUP-882")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorInvoice] SET [InvoiceUpdated] = 1, [PaymentHoldID] = 7 WHERE [ID] = @ID", New Hashtable From {{"@ID", lUpdatedID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorInvoice] SET [PaymentHoldID] = 7 WHERE [ID] = @ID", New Hashtable From {{"@ID", lEnteredID}}))
        ' The same list of IDs drives all three bulk updates below, so each update is applied to
        ' both invoices.
        Dim lstIDs As New List(Of Long) From {lUpdatedID, lEnteredID}

        ' Approval succeeds for the whole list, yet the checks below show that only the updated
        ' invoice gets the approved flag.
        Assert.True(clsCreditorInvoice.ApproveInvoicesForPayment(lstIDs, typConnection))
        Assert.True(clsCreditorInvoice.RemovePaymentHoldForInvoices(lstIDs, typConnection))
        ' The list overload marks both invoices printed. The single-ID overload on the next line,
        ' given False, then clears the flag on the entered invoice only.
        Assert.True(clsCreditorInvoice.SetInvoicePrinted(lstIDs, typConnection))
        Assert.True(clsCreditorInvoice.SetInvoicePrinted(lEnteredID, typConnection, False))

        ' The False argument is passed through to GetFMS_CreditorInvoice unchanged. These checks
        ' read only header fields.
        Dim typUpdated As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lUpdatedID, typConnection, False)
        Dim typEntered As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lEnteredID, typConnection, False)
        Assert.Equal(DBConnector.YesNoType.Yes, typUpdated.PaymentApprovedFlag)
        ' The approver recorded is the user ID held by the connection's handler, not a value
        ' supplied to ApproveInvoicesForPayment.
        Assert.Equal(typConnection.chlHandler.UserID, typUpdated.ApprovedbyID)
        ' The entered invoice was never flagged InvoiceUpdated, so it stays unapproved even though
        ' it was in the list.
        Assert.Equal(DBConnector.YesNoType.No, typEntered.PaymentApprovedFlag)
        Assert.Equal(0L, typUpdated.PaymentHoldID)
        ' Removing the hold sets PaymentHoldID back to 0 for both invoices, whatever their
        ' approval state.
        Assert.Equal(0L, typEntered.PaymentHoldID)
        Assert.Equal(1L, typUpdated.InvoicePrinted)
        ' This 0 comes from the later single-ID call with False, which overrode the bulk call that
        ' had set it to 1.
        Assert.Equal(0L, typEntered.InvoicePrinted)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupplierPaymentGivesItsNumbersChequeUseFlagsAndTheDocumentsItPrepaysOrPaid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The payment uses cheque 31. Its empty BatchReferenceNo is given as a quoted SQL literal,
        ' because AddPaymentHeader pastes the values in as they stand.
        Dim lPaymentID As Long = AddPaymentHeader(typConnection, "FMS_CreditorPaymentsHeader", "[PaymentNo], [FolioNo], [ChequeID], [BatchReferenceNo]", "'CP0001', 'F12', 31, ''")
        ' The payment line pays document type 2, ID 61, in full, which makes that document count
        ' as one this payment prepays.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ID, 2, 61, 110)", New Hashtable From {{"@ID", lPaymentID}}))
        ' Document 61 has a fully-paid period of 3, while document 62 has 0. The fully-paid checks
        ' below turn on that column being non-zero.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorTransaction] ([DocumentTypeID], [DocumentReferenceID], [TransactionAmount], [GLPeriodID_FullyPaid_Allocated]) VALUES (2, 61, 110, 3), (2, 62, 50, 0)"))

        Assert.Equal("CP0001", clsCreditorPaymentsHeader.GetPaymentNo(lPaymentID, typConnection))
        Assert.Equal("F12", clsCreditorPaymentsHeader.GetFolioNo(lPaymentID, typConnection))
        ' IsChequeUsed takes the cheque ID and a payment ID to leave out. With 0, the saved
        ' payment's use of cheque 31 is found.
        Assert.True(clsCreditorPaymentsHeader.IsChequeUsed(31, 0, typConnection))
        ' Leaving out the payment that holds cheque 31 means no other payment uses it, so editing
        ' that payment does not clash with itself.
        Assert.False(clsCreditorPaymentsHeader.IsChequeUsed(31, lPaymentID, typConnection))
        Assert.True(clsCreditorPayment.IsExistPrePaymentLine(2, 61, 0, typConnection))
        Assert.False(clsCreditorPayment.IsExistPrePaymentLine(2, 61, lPaymentID, typConnection))
        ' Document 62 appears in no payment line, so no prepayment line exists for it.
        Assert.False(clsCreditorPayment.IsExistPrePaymentLine(2, 62, 0, typConnection))
        ' IsTransactionFullyPaid takes the document ID before the type ID, which is the reverse of
        ' IsExistPrePaymentLine.
        Assert.True(clsCreditorPayment.IsTransactionFullyPaid(61, 2, typConnection))
        Assert.False(clsCreditorPayment.IsTransactionFullyPaid(62, 2, typConnection))
        ' Neither flag update returns a value, so their effect is checked by reading the header
        ' back.
        clsCreditorPayment.UpdateRemittanceFlag(lPaymentID, typConnection)
        clsCreditorPayment.UpdateVoucherFlag(lPaymentID, typConnection)
        Dim typRead As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        ' The flags are converted with CInt before comparing, so the check passes whatever numeric
        ' or enum type the header uses for them.
        Assert.Equal(1, CInt(typRead.RemittancePrinted))
        Assert.Equal(1, CInt(typRead.VoucherPrinted))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Adds a payment or receipt header with the given columns; returns its ID.</summary>
    Private Shared Function AddPaymentHeader(ByVal typConnection As clsConnectionVars, ByVal sTable As String, ByVal sColumns As String, ByVal sValues As String) As Long
        ' The table, column list and values are joined into the statement exactly as given.
        ' Callers must therefore pass values already written as SQL literals, with text in quotes
        ' and numbers bare.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sTable & "] (" & sColumns & ") VALUES (" & sValues & ")"))
        ' Identity returns the ID generated by the insert just run. The helper is also reused for
        ' bank accounts, creditors and creditor journals, not only for payment headers.
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub CustomerReceiptGivesTheDocumentsItPrepaysOrPaidAndAProFormaInvoicesEnteredDeposits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The receipt statuses are parameter rows. Index 0 is used for the entered receipts and
        ' index 1 for the receipt that must be left out of the deposit totals.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
        Dim lCorrectedID As Long = clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        ' The three receipts all point at pro forma invoice 9. Only the first two carry the
        ' entered status.
        Dim lReceiptID As Long = AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0001', 'F7', '2026-03-10', 40, 9, " & lEnteredID)
        AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0002', '', '2026-03-10', 60, 9, " & lEnteredID)
        ' CR0003 carries 500 under the other status, so any total that counted it would be 600
        ' rather than 100.
        AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0003', 'F8', '2026-03-01', 500, 9, " & lCorrectedID)
        ' The receipt line pays document type 1, ID 71, for 40. This is the customer-side copy of
        ' the supplier payment setup above.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ID, 1, 71, 40)", New Hashtable From {{"@ID", lReceiptID}}))
        ' Document 71 has fully-paid period 3 and document 72 has 0, which mirrors the creditor
        ' transactions in the payment test.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorTransaction] ([DocumentTypeID], [DocumentReferenceID], [TransactionAmount], [GLPeriodID_FullyPaid_Allocated]) VALUES (1, 71, 40, 3), (1, 72, 50, 0)"))

        Assert.True(clsCashReceipt.IsExistPreReceiptLine(1, 71, 0, typConnection))
        ' Leaving out the receipt that owns the line leaves no other receipt prepaying document
        ' 71.
        Assert.False(clsCashReceipt.IsExistPreReceiptLine(1, 71, lReceiptID, typConnection))
        Assert.True(clsCashReceipt.IsTransactionFullyPaid(71, 1, typConnection))
        Assert.False(clsCashReceipt.IsTransactionFullyPaid(72, 1, typConnection))
        ' The total is 40 plus 60, giving 100. CR0003's 500 is not included because of its status.
        Assert.Equal(100D, clsCashReceipt.GetTotalDepositForProFormaInvoice(9, typConnection))
        ' A pro forma invoice with no receipts totals 0 rather than failing.
        Assert.Equal(0D, clsCashReceipt.GetTotalDepositForProFormaInvoice(10, typConnection))
        ' CR0001 and CR0002 share this date, and CR0003's date is earlier, so the last date is the
        ' shared one.
        Assert.Equal(#3/10/2026#, clsCashReceipt.GetLastProFormaDepositDate(9, typConnection))
        ' Of a pro forma invoice's several deposits, the last one's date is given.
        AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0004', '2026-03-12', 30, 11, " & lEnteredID)
        ' This earlier deposit is inserted after the later one, so the result below cannot come
        ' from insertion order alone.
        AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0005', '2026-03-04', 20, 11, " & lEnteredID)
        Assert.Equal(#3/12/2026#, clsCashReceipt.GetLastProFormaDepositDate(11, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorTiedToACreditCardAccountIsInUseForAnyOtherAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The bank account is tied to creditor 8 through its CreditorID, which is what
        ' IsCreditorUsed searches.
        Dim lCardID As Long = AddPaymentHeader(typConnection, "FMS_BankAccount", "[Code], [CreditorID]", "'VISA', 8")

        ' IsCreditorUsed takes the creditor and a bank account ID to leave out. With 0, the card
        ' account counts as using creditor 8.
        Assert.True(clsBankAccount.IsCreditorUsed(8, 0, typConnection))
        ' Leaving out the card account itself lets that account be saved again with the same
        ' creditor.
        Assert.False(clsBankAccount.IsCreditorUsed(8, lCardID, typConnection))
        Assert.False(clsBankAccount.IsCreditorUsed(9, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreviewedJournalIsCreatedUnderTheNextNumberThenPostedWithItsReverseAndAnEmptyOneRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The three review statuses are resolved to their parameter IDs, so the asserts compare
        ' IDs rather than enum values.
        Dim lApprovedID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Approved, ManageParameters.ReturnTypes.NumField1)
        Dim lPostedID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Posted, ManageParameters.ReturnTypes.NumField1)
        Dim lImportedID As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Imported, ManageParameters.ReturnTypes.NumField1)
        ' Insert returns only success. The new ID comes from Identity on the next line, so nothing
        ' may run on the connection between the two calls.
        Assert.True(clsJournalHeader.InsertFMS_JournalHeader(New cls_FMS_JournalHeader With {.JournalDescription = "Accrual", .Amount = 250, .JournalDate = #3/15/2026#}, typConnection))
        Dim lJournalID As Long = typConnection.dbcConnector.Identity()
        ' The reverse journal carries the opposite amount, -250, and is never given lines. This is
        ' why it is the one removed at the end.
        Assert.True(clsJournalHeader.InsertFMS_JournalHeader(New cls_FMS_JournalHeader With {.JournalDescription = "Accrual reversed", .Amount = -250, .JournalDate = #4/1/2026#}, typConnection))
        Dim lReverseID As Long = typConnection.dbcConnector.Identity()
        ' On insert the journal is given folio F0001 rather than a journal number.
        Assert.Equal("F0001", clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection).FolioNo)
        ' This single line gives the journal content, so the empty-journal removal later keeps it.
        Assert.True(clsJournalDetail.InsertFMS_JournalDetail(New cls_FMS_JournalDetail With {.JournalHeaderID = lJournalID, .JournalLineNo = 1, .GL_AccountID = 11, .Amount = 250}, typConnection))

        ' CreateJournal is called before any status change, and it is what assigns the journal
        ' number.
        Assert.True(clsJournalFunction.CreateJournal(lJournalID, typConnection))
        Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
        ' CreateJournal turns the folio entry into journal J0001, clears the folio and sets the
        ' status to Approved.
        Assert.Equal("J0001", typJournal.JournalNo)
        Assert.Equal("", typJournal.FolioNo)
        Assert.Equal(lApprovedID, typJournal.ReviewProcessStatusID)
        typJournal.JournalDescription = "Accrual, March"
        ' The description is changed between creation and posting, so the check after the import
        ' step shows that status changes do not overwrite it.
        Assert.True(clsJournalHeader.UpdateFMS_JournalHeader(typJournal, typConnection))
        ' Passing the reverse journal's ID posts it together with the original, which the next
        ' assert confirms on the reverse journal.
        Assert.True(clsJournalFunction.SetJournalStatus(lJournalID, lPostedID, typConnection, lReverseID))
        Assert.Equal(lPostedID, clsJournalHeader.GetFMS_JournalHeader(lReverseID, typConnection).ReviewProcessStatusID)
        ' Importing comes after posting and replaces the Posted status with Imported.
        Assert.True(clsJournalFunction.UpdateJournalStatusToImported(lJournalID, typConnection))
        typJournal = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
        Assert.Equal(lImportedID, typJournal.ReviewProcessStatusID)
        Assert.Equal("Accrual, March", typJournal.JournalDescription)
        ' Only the journal without lines is removed.
        Assert.False(clsJournalHeader.Remove_IfEmptyJournal(lJournalID, typConnection))
        Assert.True(clsJournalHeader.Remove_IfEmptyJournal(lReverseID, typConnection))
        ' Reading a removed journal gives a header with ID 0 rather than an error, and the test
        ' relies on that.
        Assert.Equal(0L, clsJournalHeader.GetFMS_JournalHeader(lReverseID, typConnection).ID)
        Assert.Equal(lJournalID, clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JournalLinesAreSavedChangedAndReadByTheirJournal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lExpenseID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        Dim lAccruedID As Long = LedgerTests.AddGLAccount(typConnection, "2200")
        ' Both lines belong to journal header 5 and net to zero, 200 against -200. No header row
        ' is inserted, because the lines are saved and read by that ID alone.
        Assert.True(clsJournalDetail.InsertFMS_JournalDetail(New cls_FMS_JournalDetail With {.JournalHeaderID = 5, .JournalLineNo = 1, .GL_AccountID = lExpenseID, .Amount = 200, .Description = "Expense"}, typConnection))
        ' The first line's ID is captured straight after its insert so that this line can be read
        ' back and changed.
        Dim lLineID As Long = typConnection.dbcConnector.Identity()
        Assert.True(clsJournalDetail.InsertFMS_JournalDetail(New cls_FMS_JournalDetail With {.JournalHeaderID = 5, .JournalLineNo = 2, .GL_AccountID = lAccruedID, .Amount = -200, .Description = "Accrued"}, typConnection))

        Dim typLine As cls_FMS_JournalDetail = clsJournalDetail.GetFMS_JournalDetail(lLineID, typConnection)
        Assert.Equal(lExpenseID, typLine.GL_AccountID)
        typLine.Description = "Expense, March"
        ' Only the description changes. The account and amount read back are saved again
        ' unchanged.
        Assert.True(clsJournalDetail.UpdateFMS_JournalDetail(typLine, typConnection))
        Dim typLines() As cls_FMS_JournalDetail = clsJournalDetail.GetJournalDetail(5, typConnection)
        ' GetJournalDetail returns the lines in the order they were saved, which here is also line
        ' number order. The updated description shows on the first line.
        Assert.Equal({"Expense, March", "Accrued"}, typLines.Select(Function(l) l.Description).ToArray())
        Assert.Equal(-200D, typLines(1).Amount)
        ' A journal with no lines gives an empty array rather than Nothing, so Assert.Empty can be
        ' applied to it directly.
        Assert.Empty(clsJournalDetail.GetJournalDetail(6, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JournalWithALineToABankAccountsGLAccountIsABankReconciliationJournal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBankGLID As Long = LedgerTests.AddGLAccount(typConnection, "1000")
        ' GL account 1000 becomes a bank account's GL account through this active bank account
        ' row. That link is what IsBankRec looks for.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BankAccount] ([Code], [Description], [GL_AccountID], [Active]) VALUES ('CHQ', 'Cheque account', @GL, 1)", New Hashtable From {{"@GL", lBankGLID}}))

        ' The journals are built in memory and never saved. IsBankRec judges only the GL accounts
        ' on the lines passed to it.
        Dim typToBank() As cls_FMS_JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = 61, .Amount = 50}, New cls_FMS_JournalDetail With {.GL_AccountID = lBankGLID, .Amount = -50}}
        ' Account 22 is tied to no bank account, so this balanced journal is not a bank
        ' reconciliation journal.
        Dim typNotToBank() As cls_FMS_JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = 61, .Amount = 50}, New cls_FMS_JournalDetail With {.GL_AccountID = 22, .Amount = -50}}
        Assert.Equal(DBConnector.YesNoType.Yes, clsJournalFunction.IsBankRec(typToBank, typConnection))
        Assert.Equal(DBConnector.YesNoType.No, clsJournalFunction.IsBankRec(typNotToBank, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorAndCreditorOpenAPeriodAtTheYearsBalanceLessTheYearsMovementsFromThatPeriodOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The GL year 2026 covers periods 202601 to 202603. Opening balances are worked out from
        ' the year's balance and the monthly movements within it.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_GL_Year] ([Name], [StartDate], [EndDate]) VALUES ('2026', '2026-01-01', '2026-12-31')"))
        Dim hshYear As New Hashtable From {{"@Year", dbc.Identity()}}
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_GL_Calendar] ([YearID], [GLPeriod], [PeriodStartDate], [PeriodEndDate]) VALUES (@Year, '202601', '2026-01-01', '2026-01-31'), (@Year, '202602', '2026-02-01', '2026-02-28'), (@Year, '202603', '2026-03-01', '2026-03-31')", hshYear))
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [ParentID]) VALUES ('D001', 'Acme Stores', 0)"))
        Dim lDebtorID As Long = dbc.Identity()
        ' D002 is a branch whose ParentID is D001. The True flag on GetOpeningBalance brings such
        ' branches into the parent's figure.
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [ParentID]) VALUES ('D002', 'Acme North', @Parent)", New Hashtable From {{"@Parent", lDebtorID}}))
        Dim lChildID As Long = dbc.Identity()
        ' The parent's year: 200, 300 and 100 in January to March, 1000 in all; the branch's: 20 in March, 50 in all.
        Dim hshMovements As New Hashtable From {{"@Year", hshYear("@Year")}, {"@Debtor", lDebtorID}, {"@Child", lChildID}}
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_DebtorYearlyMovement] ([DebtorID], [GLYearID], [CurrentBalance]) VALUES (@Debtor, @Year, 1000), (@Child, @Year, 50)", hshMovements))
        ' Each monthly movement is invoices plus receipts. The parent's January is 400 - 200 =
        ' 200, February is 300 and March is 100.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_DebtorMonthlyMovement] ([DebtorID], [GLPeriodID], [MTDInvoices], [MTDReceipts]) SELECT @Debtor, [ID], 400, -200 FROM [FMS_GL_Calendar] WHERE [GLPeriod] = '202601' " &
                                "UNION ALL SELECT @Debtor, [ID], 300, 0 FROM [FMS_GL_Calendar] WHERE [GLPeriod] = '202602' UNION ALL SELECT @Debtor, [ID], 100, 0 FROM [FMS_GL_Calendar] WHERE [GLPeriod] = '202603' " &
                                "UNION ALL SELECT @Child, [ID], 20, 0 FROM [FMS_GL_Calendar] WHERE [GLPeriod] = '202603'", hshMovements))
        ' Creditor 7's year closes at 500. The next insert gives it 150 - 50 = 100 in each of
        ' February and March and nothing in January.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CreditorYearlyMovement] ([CreditorID], [GLYearID], [CurrentBalance]) VALUES (7, @Year, 500)", hshYear))
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CreditorMonthlyMovement] ([CreditorID], [GLPeriodID], [MTDInvoices], [MTDPayments]) SELECT 7, [ID], 150, -50 FROM [FMS_GL_Calendar] WHERE [GLPeriod] >= '202602'"))

        ' Opening 202602 is the year's 1000 less the February and March movements of 300 and 100,
        ' which gives 600. January's movement is not subtracted.
        Assert.Equal(600D, clsDebtorTransaction.GetOpeningBalance(lDebtorID, "202602", False, typConnection))
        ' With branches, the branch adds 50 - 20 = 30 for the same period, so the total is 600 +
        ' 30 = 630.
        Assert.Equal(630D, clsDebtorTransaction.GetOpeningBalance(lDebtorID, "202602", True, typConnection))
        ' 500 less February's 100 and March's 100 gives 300.
        Assert.Equal(300D, clsCreditorTransaction.GetOpeningBalance(7, "202602", typConnection))
        ' From 202603 on, only March's 100 is subtracted, giving 400.
        Assert.Equal(400D, clsCreditorTransaction.GetOpeningBalance(7, "202603", typConnection))
        ' A creditor with no yearly or monthly rows opens at 0.
        Assert.Equal(0D, clsCreditorTransaction.GetOpeningBalance(8, "202602", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorAndCreditorAreSentEachKindOfDocumentByTheirOwnEmailType()
        ' This test uses FinanceTests.ConnectWithoutGeocoding instead of TestDatabase.Connect
        ' because it inserts a debtor and a creditor.
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim lInvoicesID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lStatementsID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.DebtorStatement, ManageParameters.ReturnTypes.NumField1)
        Dim lEmailID As Long = clsParamVar.GetID(typConnection, "INVOICE_METHOD", eInvoiceMethod.Email, ManageParameters.ReturnTypes.NumField1)
        ' The two email types are added as parameters, so the IDs the debtor and creditor point at
        ' can be told apart.
        Dim lAccountsID As Long = AddParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 1)
        Dim lOrdersID As Long = AddParam(typConnection, "EMAIL_TYPE", "ORDERS", 2)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D010", .DebtorName = "Harbour Cafe"}
        ' The debtor is saved with a single comms row, which sends invoices by email under the
        ' ORDERS type.
        typDebtor.DebtorCommsDetails = {New cls_DebtorCommsDetails With {.ExportMailingTypeID = lInvoicesID, .DeliveryMethodID = lEmailID, .EmailTypeID = lOrdersID}}
        Dim typCreditor As New cls_Creditor With {.Code = "C010", .Name = "Fresh Produce"}
        ' The creditor's single comms row sends debtor statements by email under the ACCOUNTS
        ' type.
        typCreditor.CreditorCommsDetails = {New cls_CreditorCommsDetails With {.ExportMailingTypeID = lStatementsID, .DeliveryMethodID = lEmailID, .EmailTypeID = lAccountsID}}
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        Assert.True(clsCreditor.InsertCreditor(typCreditor, typConnection))

        ' The debtor's statements row is added on its own after the debtor exists, first with the
        ' ORDERS type.
        Assert.True(clsDebtorCommsDetails.InsertDebtorCommsDetails(New cls_DebtorCommsDetails With {.DebtorID = typDebtor.ID, .ExportMailingTypeID = lStatementsID, .DeliveryMethodID = lEmailID, .EmailTypeID = lOrdersID}, typConnection))
        ' The argument is a raw WHERE clause built from the IDs, so it must start with a space and
        ' the WHERE keyword. It picks out the statements row just added.
        Dim typStatements As cls_DebtorCommsDetails = clsDebtorCommsDetails.GetDebtorCommsDetailsForInvoice(" WHERE [DebtorID] = " & typDebtor.ID & " AND [ExportMailingTypeID] = " & lStatementsID, typConnection)
        typStatements.EmailTypeID = lAccountsID
        ' Switching the statements row to ACCOUNTS leaves the invoice row on ORDERS. This is how
        ' one debtor ends up with a different email type per document kind.
        Assert.True(clsDebtorCommsDetails.UpdateDebtorCommsDetails(typStatements, typConnection))

        ' GetDebtorEmailTypeID picks the comms row by export mailing type. Statements therefore
        ' give ACCOUNTS and invoices give ORDERS.
        Assert.Equal(lAccountsID, clsDebtor.GetDebtorEmailTypeID(typDebtor.ID, lStatementsID, typConnection))
        Assert.Equal(lOrdersID, clsDebtor.GetDebtorEmailTypeID(typDebtor.ID, lInvoicesID, typConnection))
        ' The grid shows the export mailing type's name for each of the debtor's two rows. The
        ' names are sorted so the check does not depend on the grid's row order.
        Assert.Equal({"DEBTORSTATEMENT", "INVOICE"}, clsDebtorCommsDetails.GetDebtorCommsDetails_Grid(typDebtor.ID, typConnection).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ExportMailingType").ToString()).OrderBy(Function(s) s).ToArray())
        Assert.Equal(lAccountsID, clsCreditor.GetCreditorEmailTypeID(typCreditor.ID, lStatementsID, typConnection))
        ' The creditor has no invoice row, so the look-up gives 0 rather than failing.
        Assert.Equal(0L, clsCreditor.GetCreditorEmailTypeID(typCreditor.ID, lInvoicesID, typConnection))
        ' The WHERE clause filters by creditor alone, and with only one row the statements row's
        ' email delivery method is returned.
        Assert.Equal(lEmailID, clsCreditorCommsDetails.GetCreditorCommsDetailsForInvoice(" WHERE [CreditorID] = " & typCreditor.ID, typConnection).DeliveryMethodID)
        ' The dataset and the grid both hold the creditor's single comms row.
        Assert.Equal(1, clsCreditorCommsDetails.GetCreditorCommsDetails_Dataset(typCreditor.ID, typConnection).Tables(0).Rows.Count)
        Assert.Equal("DEBTORSTATEMENT", Assert.Single(clsCreditorCommsDetails.GetCreditorCommsDetails_Grid(typCreditor.ID, typConnection).Tables(0).Rows.Cast(Of DataRow))("ExportMailingType").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLAndBASYearsAreRenamedWithTheirPeriodsAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddOpenMarch provides the March period, and its YearID leads to the GL year renamed
        ' below.
        Dim lMarchID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim typMarch As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lMarchID, typConnection)
        Dim typYear As cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(typMarch.YearID, typConnection)
        ' AddBASQuarter returns the BAS year with its calendar loaded. Entry 2 of that calendar is
        ' the period ending on the last day of March.
        Dim typBASYear As cls_FMS_BAS_Year = TaxTests.AddBASQuarter(typConnection)

        typYear.Name = "FY 2026"
        Assert.True(clsGL_Year.UpdateFMS_GL_Year(typYear, typConnection))
        typMarch.PeriodName = "March 2026"
        ' Renaming the period is checked below through the year's period list and through a
        ' WHERE-filtered list.
        Assert.True(clsGL_Calendar.UpdateFMS_GL_Calendar(typMarch, typConnection))
        Dim typApril As New cls_FMS_GL_Calendar With {.YearID = typYear.ID, .GLPeriod = "202604", .PeriodStartDate = #4/1/2026#, .PeriodEndDate = #4/30/2026#, .PeriodName = "April", .PeriodShortName = "Apr"}
        ' April is added to the same year, so the year then holds two periods, 202603 and 202604.
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typApril, typConnection))
        typBASYear.Name = "BAS 2026"
        typBASYear.BAS_Calendar(2).PeriodName = "March quarter end"
        ' UpdateCalendar saves the BAS year's name together with its calendar entries, which is
        ' why the renamed period is updated through the year.
        Assert.True(clsBAS_Calendar.UpdateCalendar(typBASYear, typConnection))

        Assert.Equal("FY 2026", clsGL_Year.GetFMS_GL_Year(typYear.ID, typConnection).Name)
        ' The periods are sorted by GLPeriod, such as 202603 before 202604, so the names are
        ' checked in period order.
        Assert.Equal({"March 2026", "April"}, clsGL_Calendar.GetFMS_GL_CalendarByYearID(typYear.ID, typConnection).OrderBy(Function(p) p.GLPeriod).Select(Function(p) p.PeriodName).ToArray())
        ' The filter is a raw WHERE clause compared on the period code text, so only 202604 comes
        ' after 202603.
        Assert.Equal("April", Assert.Single(clsGL_Calendar.GetFMS_GL_Calendars(" WHERE [GLPeriod] > '202603'", typConnection)).PeriodName)
        ' An empty filter lists every period. The count of 2 relies on the connection's database
        ' holding no periods other than March and April.
        Assert.Equal(2, clsGL_Calendar.GetFMS_GL_Calendars("", typConnection).Count)
        Assert.Equal("BAS 2026", clsBAS_Calendar.GetFinancialYear(typBASYear.ID, typConnection).Name)
        Dim typBASMarch As cls_FMS_BAS_Calendar = clsBAS_Calendar.GetFMS_BAS_Calendar(typBASYear.BAS_Calendar(2).ID, typConnection)
        Assert.Equal("March quarter end", typBASMarch.PeriodName)
        ' Updating the period's name leaves its end date as AddBASQuarter set it.
        Assert.Equal(#3/31/2026#, typBASMarch.PeriodEndDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupplierInvoiceDistributionLineIsChangedAndTheCreditorGroupOfAnInvoiceOrJournalFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The creditor is inserted with creditor group 3. Both GetCreditorGroup calls below reach
        ' that group through the creditor.
        Dim lCreditorID As Long = AddPaymentHeader(typConnection, "Creditor", "[Code], [Name], [CreditorGroupID]", "'C001', 'Bolt Supplies', 3")
        Dim lInvoiceID As Long = SavedSupplierInvoice(typConnection, lCreditorID, "CI0001", "SUP-881")
        ' The creditor journal needs only its CreditorID, which is given as a bare number literal.
        Dim lJournalID As Long = AddPaymentHeader(typConnection, "FMS_CreditorJournal", "[CreditorID]", lCreditorID.ToString())

        ' SavedSupplierInvoice gives the invoice exactly one distribution line, so Assert.Single
        ' both fetches that line and checks there is only one.
        Dim typLine As cls_FMS_CreditorInvoiceDist = Assert.Single(clsCreditorInvoiceDistribution.GetCreditorInvoiceDistributions(lInvoiceID, typConnection))
        typLine.Amount = 90
        typLine.Description = "Freight, net of discount"
        ' The update changes the line's amount from 100 to 90 and its description. It does not
        ' touch the invoice's own totals.
        Assert.True(clsCreditorInvoiceDistribution.UpdateFMS_CreditorInvoiceDist(typLine, typConnection))
        Dim typRead As cls_FMS_CreditorInvoiceDist = Assert.Single(clsCreditorInvoiceDistribution.GetCreditorInvoiceDistributions(lInvoiceID, typConnection))
        ' The amount is compared with a Double literal, so the check depends on how the
        ' distribution's Amount is typed.
        Assert.Equal(90.0, typRead.Amount)
        Assert.Equal("Freight, net of discount", typRead.Description)
        Assert.Equal(3L, clsCreditorInvoiceDistribution.GetCreditorGroup(lInvoiceID, typConnection))
        ' An invoice ID with no row behind it gives group 0 rather than failing.
        Assert.Equal(0L, clsCreditorInvoiceDistribution.GetCreditorGroup(lInvoiceID + 1, typConnection))
        ' For a creditor journal, the group is found through the journal's creditor, the same way
        ' as for an invoice.
        Assert.Equal(3L, clsCreditorJournalDistribution.GetCreditorGroup(lJournalID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
