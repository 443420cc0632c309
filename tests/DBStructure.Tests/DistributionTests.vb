''' <summary>Finance, GL distributions: the documents of a subledger gathered into one journal for the general ledger; on the stand-in database.</summary>
Public Class DistributionTests

    ''' <summary>
    ''' The open GL period of this month (distribution journals are dated now), and the journal types, review status and
    ''' folio number a distribution journal takes.
    ''' </summary>
    Friend Shared Function AddDistributionSetUp(ByVal typConnection As clsConnectionVars) As Long
        ' The OPEN status ID is used below for the period and for every subledger's status, so
        ' each ledger finds the period open.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        Dim dteStart As New Date(Today.Year, Today.Month, 1)
        ' GLPeriod is the four-digit year followed by the two-digit month. The end is the start
        ' plus one month less one second, which is the last second of the month, so any document
        ' dated today falls inside the period.
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = dteStart.ToString("yyyyMM"), .PeriodStartDate = dteStart,
            .PeriodEndDate = dteStart.AddMonths(1).AddSeconds(-1), .PeriodName = "This month", .PeriodShortName = "Now", .PeriodStatusID = lOpenID,
            .DebtorsInvoicingStatusID = lOpenID, .CreditorsInvoicesStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID}, typConnection))
        ' Identity is read straight after the calendar insert, so it returns that new row's ID.
        Dim lPeriodID As Long = typConnection.dbcConnector.Identity()
        Return lPeriodID
    End Function

    <Fact>
    Public Sub SupplierInvoicesAreDistributedIntoOneJournalWithALinePerAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
        ' This document type ID is compared below with the one stamped on every distribution
        ' detail row.
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lFreightID As Long = LedgerTests.AddGLAccount(typConnection, "6200")
        Dim lCreditorsID As Long = LedgerTests.AddGLAccount(typConnection, "2100")
        ' There are two invoices, of 100 and 40. Each one debits freight and credits creditors by
        ' the same amount, so each invoice nets to zero.
        For Each decAmount As Decimal In {100D, 40D}
            Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceRef = "SUP-" & decAmount, .InvoiceDate = Today, .DueDate = Today.AddDays(30),
                .GrossAmount = decAmount, .NettAmount = decAmount, .ExchangeRate = 1, .GLPeriodID = lPeriodID, ._AutoInvoiceNo = True}
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Description = "Freight", .Amount = decAmount},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = lCreditorsID, .GL_LocationID = lLocationID, .Description = "Creditors", .Amount = -decAmount}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Next
        ' Every invoice ID in the table goes into one run, and the run decides which of them to
        ' gather.
        Dim dtlInvoices As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoice]")
        Dim lstJournalIDs As New List(Of Long)

        ' The progress bar and label are new controls that are never shown. The handler's message
        ' history is the failure text, so a failing run reports why.
        Assert.True(New clsDistributions_CreditorInvoice().GenerateDistributions(dtlInvoices, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Assert.Single fails unless both invoices went into one journal.
        Dim lJournalID As Long = Assert.Single(lstJournalIDs)
        Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
        ' This is the first folio number issued, because this is the only journal made.
        Assert.Equal("F0001", typJournal.FolioNo)
        ' The header amount is 140, the sum of the debits (100 + 40), not the lines' net of zero.
        Assert.Equal(140.0, typJournal.Amount)
        Assert.Equal(lPeriodID, typJournal.GL_PeriodID)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [JournalLineNo], [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & lJournalID & " ORDER BY [JournalLineNo]")
        ' The four source distribution lines collapse to one line per account: freight +140 and
        ' creditors −140.
        Assert.Equal(2, dtaLines.Rows.Count)
        Assert.Equal({1L, 2L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("JournalLineNo"))).ToArray())
        Assert.Equal(140D, dtaLines.Rows.Cast(Of DataRow).Where(Function(r) CLng(r("GL_AccountID")) = lFreightID).Sum(Function(r) CDec(r("Amount"))))
        Dim dtaDistribution As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [JournalLineID] FROM [FMS_DistributionDetail] WHERE [JournalHeaderID] = " & lJournalID)
        ' There is one detail row per source distribution line (2 invoices × 2 lines), and each
        ' one links to the journal line it was summed into.
        Assert.Equal(4, dtaDistribution.Rows.Count)
        Assert.Equal(lDocTypeID, CLng(dtaDistribution.Rows(0)("DocumentTypeID")))
        Assert.True(dtaDistribution.Rows.Cast(Of DataRow).All(Function(r) CLng(r("JournalLineID")) > 0))
        ' Both invoices are flagged as distributed, so a later run skips them.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoice] WHERE [IsDistributed] = 1").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedManualInvoiceIsDistributedIntoOneJournal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The invoice distribution runs through a general ledger object supplied by the test. The
        ' Finally block resets the globals, so later tests do not inherit this ledger.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        ' A security object for the handler's user is attached before the invoice is saved.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.chlHandler.UserID)
        Try
            Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
            Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
            ' This is the ID of the MINV run type, stored on the invoice in NumField10.
            Dim lManualID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "MINV").ID
            ' Sales 100.00 and GST 10.00 against trade debtors (GL account 12, the client's) 110.00.
            Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = Today, .SubTotal = 100, .TotalTax = 10, .TotalAmount = 110,
                .ExchangeRate = 1, .NumField10 = lManualID, .GLPeriodID = lPeriodID}
            typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 110, .LineID = 1, .Notes = "Storage"}}
            ' The three distribution lines sum to zero: −100 − 10 + 110.
            typInvoice.InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 41, .Description = "Sales", .Amount = -100},
                                               New cls_FMS_InvoiceDistribution With {.GL_AccountID = 23, .Description = "GST", .Amount = -10},
                                               New cls_FMS_InvoiceDistribution With {.GL_AccountID = 12, .Description = "Debtors", .Amount = 110}}
            Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
            ' The invoice has been updated into the debtors' ledger.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_InvoiceHeader] SET [StatusID] = @StatusID WHERE [ID] = @ID", New Hashtable From {{"@StatusID", clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection)}, {"@ID", typInvoice.ID}}))
            Dim lstJournalIDs As New List(Of Long)

            ' Every invoice header goes into the run, but only the updated invoice is expected to
            ' be gathered.
            Assert.True(New clsDistributions_Invoice().GenerateDistributions(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_InvoiceHeader]"), lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim lJournalID As Long = Assert.Single(lstJournalIDs)
            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
            ' The journal amount is the debit side, 110.
            Assert.Equal(110.0, typJournal.Amount)
            Assert.Equal(lPeriodID, typJournal.GL_PeriodID)
            Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & lJournalID & " ORDER BY [GL_AccountID]")
            ' Ordered by account, the lines are 12 at +110, 23 at −10 and 41 at −100, which are
            ' the invoice's own three distribution lines.
            Assert.Equal({12L, 23L, 41L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
            Assert.Equal({110D, -10D, -100D}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
            ' Rows(0) is enough, since every detail row of the run comes from the same debtor
            ' invoice.
            Assert.Equal(lDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
            Assert.Equal(DBConnector.YesNoType.Yes, clsInvoiceHeader.GetFMS_InvoiceHeader(typInvoice.ID, typConnection).IsDistributed)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub DebtorJournalsAreDistributedIntoOneJournalWithTheirOwnLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Journal, ManageParameters.ReturnTypes.NumField1)
        Dim lFeesID As Long = LedgerTests.AddGLAccount(typConnection, "4900")
        Dim lDebtorsID As Long = LedgerTests.AddGLAccount(typConnection, "1200")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' The journal's status is set to Updated when it is inserted, with no separate status
        ' update.
        Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = 7, .Amount = 15, .JournalDate = Today, .DueDate = Today.AddDays(30), .GLPeriodID = lPeriodID,
            .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection), .ExchangeRate = 1}
        ' The late fee is credited −15 and debtors are debited +15, so the journal nets to zero.
        typJournal.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = lFeesID, .GL_LocationID = lLocationID, .Description = "Late fee", .Amount = -15},
                                           New cls_FMS_DebtorJournalDist With {.GL_AccountID = lDebtorsID, .GL_LocationID = lLocationID, .Description = "Debtors", .Amount = 15}}
        Assert.True(clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, typConnection))
        Dim lstJournalIDs As New List(Of Long)

        Assert.True(New clsDistributions_DebtorJournal().GenerateDistributions(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorJournal]"), lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim lJournalID As Long = Assert.Single(lstJournalIDs)
        Assert.Equal(15.0, clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection).Amount)
        ' Its lines' one document period is kept, and no line is forward dated.
        Dim dtaHeader As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentPeriodID], [ForwardDatedDocsFlag] FROM [FMS_JournalHeader] WHERE [ID] = " & lJournalID)
        Assert.Equal({lPeriodID, 0L}, {CLng(dtaHeader.Rows(0)(0)), CLng(dtaHeader.Rows(0)(1))})
        ' Ordering by amount puts the −15 fee line before the +15 debtors line.
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & lJournalID & " ORDER BY [Amount]")
        Assert.Equal({lFeesID, lDebtorsID}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
        Assert.Equal(lDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
        ' Reading the journal back checks the IsDistributed flag as the program stores it.
        Assert.Equal(DBConnector.YesNoType.Yes, clsDebtorJournal.GetFMS_DebtorJournal(typJournal.ID, typConnection).IsDistributed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorJournalsAreDistributedIntoOneJournalWithTheirOwnLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Journal, ManageParameters.ReturnTypes.NumField1)
        Dim lStockID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        Dim lCreditorsID As Long = LedgerTests.AddGLAccount(typConnection, "2100")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' The journal's own Amount is −40, while its lines are ±40.
        Dim typJournal As New cls_FMS_CreditorJournal With {.CreditorID = 4, .Amount = -40, .JournalDate = Today, .DueDate = Today.AddDays(30), .GLPeriodID = lPeriodID,
            .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection), .ExchangeRate = 1}
        typJournal.JournalDistributions = {New cls_FMS_CreditorJournalDist With {.GL_AccountID = lStockID, .GL_LocationID = lLocationID, .Description = "Short delivery", .Amount = -40},
                                           New cls_FMS_CreditorJournalDist With {.GL_AccountID = lCreditorsID, .GL_LocationID = lLocationID, .Description = "Creditors", .Amount = 40}}
        Assert.True(clsCreditorJournal.InsertFMS_CreditorJournal(typJournal, typConnection))
        Dim lstJournalIDs As New List(Of Long)

        Assert.True(New clsDistributions_CreditorJournal().GenerateDistributions(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorJournal]"), lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim lJournalID As Long = Assert.Single(lstJournalIDs)
        ' The distribution journal's amount is still positive 40, the size of its debit side.
        Assert.Equal(40.0, clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection).Amount)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & lJournalID & " ORDER BY [Amount]")
        Assert.Equal({lStockID, lCreditorsID}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
        Assert.Equal(lDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
        ' The flag is read raw from the table here, and 1 is the stored value for distributed.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [IsDistributed] FROM [FMS_CreditorJournal]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorPaymentsAreDistributedThroughTheClientsLedgerAndReopenedWhenTheJournalIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
            Dim lPaymentDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Payment, ManageParameters.ReturnTypes.NumField1)
            Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
            Dim lCreditorID As Long
            ' The helper posts an invoice for the payment to settle, and it is given the IDs of
            ' the document type and the period.
            Dim typInvoice As cls_FMS_CreditorInvoice = PayablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lCreditorID)
            Dim typPayment As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = Today, .CreditorID = lCreditorID, .TotalAmount = 110, .PaymentReference = "EFT 7", .ExchangeRate = 1}
            ' The payment clears the whole invoice: 110 paid against an opening balance of 110,
            ' which leaves a closing balance of 0.
            typPayment.Details = {New cls_FMS_CreditorPaymentsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 110,
                                  ._OpeningBalance = 110, ._ClosingBalance = 0, ._OriginalAmount = 110, ._OriginalDate = #3/5/2026#, ._DueDate = #4/4/2026#}}
            ' InsertCreditorPayment returns the new payment's ID, and that ID is checked to be
            ' above zero as the sign of success.
            Dim lPaymentID As Long = clsCreditorPayment.InsertCreditorPayment(typPayment, True, lPeriodID, typConnection)
            Assert.True(lPaymentID > 0, typConnection.chlHandler.GetMessageHistory())
            Dim lstJournalIDs As New List(Of Long)

            Assert.True(New clsDistributions_CreditorPayments().GenerateDistributions(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorPaymentsHeader]"), lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
            Assert.Equal(110.0, typJournal.Amount)
            Assert.Equal(lPeriodID, typJournal.GL_PeriodID)
            Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [Amount]")
            ' Ordered by amount, account 10 takes −110 and account 22 takes +110; both accounts
            ' come from the ledger object set up above.
            Assert.Equal({10L, 22L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
            Assert.Equal({-110D, 110D}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
            ' The journal's detail rows carry the payment's document type, not the type of the
            ' invoice it paid.
            Assert.Equal(lPaymentDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
            Assert.Equal(DBConnector.YesNoType.Yes, clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection).IsDistributed)
            ' Cancelling the journal leaves the payment to be distributed again.
            Assert.True(clsDistributions_CreditorPayments.CancelJournal(typJournal, typConnection))
            Assert.Equal(DBConnector.YesNoType.No, clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection).IsDistributed)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub CashReceiptsAreDistributedThroughTheClientsLedgerOnlyWhenTheyBalance()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            ' The parameters in the order the receivables tests add them: clsCashReceipt keeps their IDs for the process.
            Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
            Dim lReceiptDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Receipt, ManageParameters.ReturnTypes.NumField1)
            Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
            Dim lDebtorID As Long
            Dim typInvoice As cls_FMS_InvoiceHeader = ReceivablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lDebtorID)
            Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.ReceiptDate = Today, .CustomerID = lDebtorID, .TotalAmount = 110, .PaymentReference = "EFT 42", .ExchangeRate = 1, .BatchReferenceNo = ""}
            typReceipt.Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 110,
                                  ._DebtorID = lDebtorID, ._OpeningBalance = 110, ._OriginalAmount = 110, ._OriginalDate = #3/10/2026#, ._DueDate = #4/9/2026#}}
            ' GetSQL_InsertCashReceipt builds the receipt's statements, and CompleteTransaction
            ' runs them together as one unit.
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, lPeriodID, typConnection)))
            Dim dtlReceipts As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CashReceiptsHeader]")
            ' This is the only receipt, so Rows(0) is the one that was just inserted.
            Dim lReceiptID As Long = CLng(dtlReceipts.Rows(0)("ID"))
            Dim lstJournalIDs As New List(Of Long)

            Assert.True(New clsDistributions_CashReceipt().GenerateDistributions(dtlReceipts, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
            Assert.Equal(110.0, typJournal.Amount)
            Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [Amount]")
            ' Ordered by amount, account 12 holds the negative line and account 10 holds the
            ' positive line, for 110 each.
            Assert.Equal({12L, 10L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
            Assert.Equal(lReceiptDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
            Assert.Equal(DBConnector.YesNoType.Yes, clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lReceiptID, typConnection).IsDistributed)
            ' Cancelling flips IsDistributed back, which lets the balance check below run against
            ' a receipt that is again undistributed.
            Assert.True(clsDistributions_CashReceipt.CancelJournal(typJournal, typConnection))
            Assert.Equal(DBConnector.YesNoType.No, clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lReceiptID, typConnection).IsDistributed)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
            ' A receipt whose total no longer matches its lines stops the run, and nothing is distributed.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CashReceiptsHeader] SET [TotalAmount] = 120 WHERE [ID] = @ID", New Hashtable From {{"@ID", lReceiptID}}))
            ' The same ID table is passed again with a fresh list. The run returns False and,
            ' unlike the runs above, logs a message.
            Assert.False(New clsDistributions_CashReceipt().GenerateDistributions(dtlReceipts, New List(Of Long), New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection))
            ' The message key identifies the distribution class that refused the receipt.
            Assert.Contains("clsDistributions_CashReceipt_1", typConnection.chlHandler.GetMessageHistory())
            ' The receipt remains undistributed after the failed run.
            Assert.Equal(DBConnector.YesNoType.No, clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lReceiptID, typConnection).IsDistributed)
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub DepreciationIsDistributedThroughTheClientsLedgerAndReopenedWhenTheJournalIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
            Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 17, ManageParameters.ReturnTypes.NumField1)
            ' This row of 40 is inserted first but filtered out of the view below, so it must come
            ' through the run untouched.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [AMS_Depreciation] ([AssetID], [DeprDate], [GLPeriodID], [BookDepr], [TaxDepr]) VALUES (6, @Date, @PeriodID, 40, 40)", New Hashtable From {{"@Date", Today}, {"@PeriodID", lPeriodID}}))
            Dim lHiddenDeprID As Long = typConnection.dbcConnector.Identity()
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [AMS_Depreciation] ([AssetID], [DeprDate], [GLPeriodID], [BookDepr], [TaxDepr]) VALUES (5, @Date, @PeriodID, 31, 31)", New Hashtable From {{"@Date", Today}, {"@PeriodID", lPeriodID}}))
            Dim lDeprID As Long = typConnection.dbcConnector.Identity()
            ' The depreciation screen's rows: each with its asset's category and expense account 70.
            ' The screen's filter hides the first row, so only the row it shows is distributed.
            Dim dtvDepreciation As New DataView(typConnection.dbcConnector.GetDataTable("SELECT [ID], [AssetID], [BookDepr], 2 AS [CategoryID], 70 AS [GLAccountID], 0 AS [GLLocationID], [DeprDate] FROM [AMS_Depreciation]")) With {.RowFilter = "ID = " & lDeprID}
            ' Depreciation's GenerateDistributions is shared and takes a single journal ID instead
            ' of a list. It fills lJournalID, which is then used to read the journal.
            Dim lJournalID As Long

            ' Unlike the subledger runs, this call is given the period explicitly along with the
            ' filtered view.
            Assert.True(clsDistributions_Depreciation.GenerateDistributions(dtvDepreciation, lJournalID, lPeriodID, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)
            ' Only the shown row's 31 is journalled; the hidden row's 40 is left out.
            Assert.Equal(31.0, typJournal.Amount)
            Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & lJournalID & " ORDER BY [Amount]")
            ' Ordered by amount, account 15 holds the credit, and the view's expense account 70
            ' holds the debit.
            Assert.Equal({15L, 70L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
            Assert.Equal(lDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
            Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [IsDistributed] FROM [AMS_Depreciation] WHERE [ID] = " & lDeprID).Rows(0)(0)))
            ' The filtered-out row keeps IsDistributed at 0.
            Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [IsDistributed] FROM [AMS_Depreciation] WHERE [ID] = " & lHiddenDeprID).Rows(0)(0)))
            Assert.True(clsDistributions_Depreciation.CancelJournal(typJournal, typConnection))
            ' Cancelling the journal resets only the row that it distributed.
            Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [IsDistributed] FROM [AMS_Depreciation] WHERE [ID] = " & lDeprID).Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub DepreciationRunWithoutLedgerLinesLeavesNoJournalOrOpenTransaction()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger}, typConnection)
        Try
            Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
            ' There is a single row of 31, and GLAccountID is forced to 0 in the view built below.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [AMS_Depreciation] ([AssetID], [DeprDate], [GLPeriodID], [BookDepr], [TaxDepr]) VALUES (5, @Date, @PeriodID, 31, 31)", New Hashtable From {{"@Date", Today}, {"@PeriodID", lPeriodID}}))
            ' A row without an expense account: the client's ledger gives it no lines.
            Dim dtvDepreciation As New DataView(typConnection.dbcConnector.GetDataTable("SELECT [ID], [AssetID], [BookDepr], 2 AS [CategoryID], 0 AS [GLAccountID], 0 AS [GLLocationID], [DeprDate] FROM [AMS_Depreciation]"))

            ' A literal 0 is passed for the journal ID, because no journal is expected. The run
            ' returns False.
            Assert.False(clsDistributions_Depreciation.GenerateDistributions(dtvDepreciation, 0, lPeriodID, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection))

            ' The preview journal header is rolled back, not left in a transaction still open.
            Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_JournalHeader]").Rows.Count)
            ' This failure logs no message, unlike the unbalanced cash receipt.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub StockIssueIsDistributedFromInventoryToItsDocumentTypesAccountAndItsValueRecorded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
        ' These two GL matrix parameters are mapped below to accounts in the ledger object:
        ' inventory value to 14 and other issue to 71.
        Dim lInventoryMatrixID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "INVENTORY_VALUE", 0)
        Dim lIssueMatrixID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "OTHER_ISSUE", 0)
        ' The shipped stock document type, keyed (NumField1) by the number the rows' DocumentType holds, takes the site's GL matrix of its account.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField2] = @MatrixID WHERE [Param] = 'STOCK_DISTRIBUTION_DOC_TYPE' AND [NumField1] = @Type", New Hashtable From {{"@MatrixID", lIssueMatrixID}, {"@Type", CInt(eStockDistributionType.OtherIssue)}}))
        ' Group 0's STORE_STOCK_VALUE_IN_GL preference is set to Yes, which is what makes the run
        ' record the distributed value checked at the end.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'STORE_STOCK_VALUE_IN_GL', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' The ledger object puts every line at location 3 and resolves each matrix ID to an
        ' account through MatrixAccounts.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger With {.WarehouseLocationID = 3,
            .MatrixAccounts = New Dictionary(Of Long, Long) From {{lInventoryMatrixID, 14}, {lIssueMatrixID, 71}}}}, typConnection)
        Try
            ' The stock screen's row: 10 of product 7 issued at 2.50 from warehouse 1, nothing distributed yet.
            Dim dtlRows As New DataTable
            ' Every numeric column is Decimal to match the screen's row, and the date is added
            ' separately.
            For Each sColumn As String In {"DistributionID", "ProductID", "DocumentID", "DocumentType", "Quantity", "ProductCost", "IsReversed", "DistributedAmount", "WarehouseID"}
                dtlRows.Columns.Add(sColumn, GetType(Decimal))
            Next
            dtlRows.Columns.Add("DocumentDate", GetType(Date))
            ' The values follow the column order: distribution 0, product 7, document 55, type
            ' OtherIssue, quantity 10, cost 2.50, not reversed, nothing distributed yet, warehouse
            ' 1, dated today.
            dtlRows.Rows.Add(0, 7, 55, eStockDistributionType.OtherIssue, 10, 2.5, 0, 0, 1, Today)
            Dim lstJournalIDs As New List(Of Long)

            Assert.True(New clsDistributions_Inventory().GenerateDistributions(dtlRows, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
            ' The journal's description comes from the stock document type.
            Assert.Equal("Other issue", typJournal.JournalDescription)
            Assert.Equal(lPeriodID, typJournal.GL_PeriodID)
            ' The amount is 10 × 2.50 = 25.
            Assert.Equal(25.0, typJournal.Amount)
            Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [GL_LocationID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [Amount]")
            ' Each line is formatted as account:location:amount. The issue account 71 is credited
            ' −25 and inventory 14 is debited +25, both at the ledger's location 3.
            Assert.Equal({"71:3:-25", "14:3:25"}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0)) & ":" & CLng(r(1)) & ":" & CDec(r(2)).ToString("0.##")).ToArray())
            ' The run writes exactly one stock distribution row for the product and document.
            Dim rowStock As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ProductID], [DocumentID], [DistributedAmount] FROM [WMS_StockDistribution]").Rows)
            ' The recorded value equals the journalled 25, so a later run finds nothing left to
            ' post for this issue.
            Assert.Equal(25D, CDec(rowStock("DistributedAmount")))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub ADebtorJournalAlreadyDistributedNeitherSetsTheNewJournalsPeriodNorLeavesAJournalToPreview()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = AddDistributionSetUp(typConnection)
        ' This is the first day of the previous month, which gives a second period, with no
        ' statuses set.
        Dim dteLastMonth As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = dteLastMonth.ToString("yyyyMM"), .PeriodStartDate = dteLastMonth,
            .PeriodEndDate = dteLastMonth.AddMonths(1).AddSeconds(-1), .PeriodName = "Last month", .PeriodShortName = "Last"}, typConnection))
        Dim lLastPeriodID As Long = typConnection.dbcConnector.Identity()
        Dim lFeesID As Long = LedgerTests.AddGLAccount(typConnection, "4900")
        Dim lDebtorsID As Long = LedgerTests.AddGLAccount(typConnection, "1200")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' This month's journal, still to post, and after it last month's, posted already.
        For Each lJournalPeriodID As Long In {lPeriodID, lLastPeriodID}
            Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = 7, .Amount = 15, .JournalDate = Today, .DueDate = Today.AddDays(30), .GLPeriodID = lJournalPeriodID,
                .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection), .ExchangeRate = 1}
            typJournal.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = lFeesID, .GL_LocationID = lLocationID, .Description = "Late fee", .Amount = -15},
                                               New cls_FMS_DebtorJournalDist With {.GL_AccountID = lDebtorsID, .GL_LocationID = lLocationID, .Description = "Debtors", .Amount = 15}}
            Assert.True(clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, typConnection))
        Next
        ' Only last month's journal is flagged as distributed.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_DebtorJournal] SET [IsDistributed] = @Yes WHERE [GLPeriodID] = @PeriodID", New Hashtable From {{"@Yes", CInt(DBConnector.YesNoType.Yes)}, {"@PeriodID", lLastPeriodID}}))
        ' Ordering by ID puts this month's journal first and last month's second.
        Dim dtlJournals As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorJournal] ORDER BY [ID]")
        Dim lstJournalIDs As New List(Of Long)

        Assert.True(New clsDistributions_DebtorJournal().GenerateDistributions(dtlJournals, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The one journal takes this month's period, not that of the already-distributed journal.
        Assert.Equal(lPeriodID, clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection).GL_PeriodID)
        ' Run again, both journals are posted already: no journal is made, so none is given to preview.
        lstJournalIDs.Clear()
        Assert.True(New clsDistributions_DebtorJournal().GenerateDistributions(dtlJournals, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Empty(lstJournalIDs)
        ' Only the header from the first run exists, so the second run left no empty header
        ' behind.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_JournalHeader]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockIssueWithNothingLeftToPostMakesNoJournalAndLeavesNothingForTheNextDocumentTypesJournal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the period is needed here, so the returned ID is not kept.
        AddDistributionSetUp(typConnection)
        Dim lInventoryMatrixID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "INVENTORY_VALUE", 0)
        Dim lIssueMatrixID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "OTHER_ISSUE", 0)
        Dim lReceiptMatrixID As Long = AddParam(typConnection, "GL_MATRIX_NAME", "OTHER_RECEIPT", 0)
        ' Each stock document type is pointed at its own GL matrix through NumField2.
        For Each kvpType As KeyValuePair(Of eStockDistributionType, Long) In {New KeyValuePair(Of eStockDistributionType, Long)(eStockDistributionType.OtherIssue, lIssueMatrixID),
                                                                            New KeyValuePair(Of eStockDistributionType, Long)(eStockDistributionType.OtherReceipt, lReceiptMatrixID)}
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField2] = @MatrixID WHERE [Param] = 'STOCK_DISTRIBUTION_DOC_TYPE' AND [NumField1] = @Type", New Hashtable From {{"@MatrixID", kvpType.Value}, {"@Type", CInt(kvpType.Key)}}))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'STORE_STOCK_VALUE_IN_GL', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' The receipt matrix resolves to account 72, alongside inventory 14 and issue 71.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New PayablesTests.ClientLedger With {.WarehouseLocationID = 3,
            .MatrixAccounts = New Dictionary(Of Long, Long) From {{lInventoryMatrixID, 14}, {lIssueMatrixID, 71}, {lReceiptMatrixID, 72}}}}, typConnection)
        Try
            ' An issue of 10 at 2.50 whose 25.00 is distributed already, then a receipt of 4 at 2.50 not yet distributed.
            Dim dtlRows As New DataTable
            For Each sColumn As String In {"DistributionID", "ProductID", "DocumentID", "DocumentType", "Quantity", "ProductCost", "IsReversed", "DistributedAmount", "WarehouseID"}
                dtlRows.Columns.Add(sColumn, GetType(Decimal))
            Next
            dtlRows.Columns.Add("DocumentDate", GetType(Date))
            ' DistributedAmount 25 equals 10 × 2.50, so nothing remains to post for this issue.
            dtlRows.Rows.Add(0, 7, 55, eStockDistributionType.OtherIssue, 10, 2.5, 0, 25, 1, Today)
            ' The receipt's 4 × 2.50 = 10 is wholly undistributed.
            dtlRows.Rows.Add(0, 7, 56, eStockDistributionType.OtherReceipt, 4, 2.5, 0, 0, 1, Today)
            Dim lstJournalIDs As New List(Of Long)

            Assert.True(New clsDistributions_Inventory().GenerateDistributions(dtlRows, lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' Single shows that the issue produced no journal of its own.
            Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
            Assert.Equal("Other receipt", typJournal.JournalDescription)
            Dim dtaDetails As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentRefID], [GL_AccountID], [JournalHeaderID] FROM [FMS_DistributionDetail] ORDER BY [GL_AccountID]")
            ' Every detail row belongs to document 56, on inventory 14 and receipt account 72, and
            ' all of them point at the receipt's journal; none are carried over from document 55.
            Assert.Equal({"56:14:" & typJournal.ID, "56:72:" & typJournal.ID}, dtaDetails.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0)) & ":" & CLng(r(1)) & ":" & CLng(r(2))).ToArray())
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

End Class
