''' <summary>Payables: saving a creditor (supplier) invoice, updating it into the creditors' ledger and paying it; and posting a debtor journal; on the stand-in database.</summary>
Public Class PayablesTests

    ''' <summary>Adds a creditor and returns its ID.</summary>
    Private Shared Function AddCreditor(ByVal typConnection As clsConnectionVars) As Long
        ' Every creditor is inserted with the same code. The test that counts whole tables, with
        ' no filter, relies on each Connect starting without leftover rows.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>A supplier invoice of 100.00 plus 10.00 tax, distributed to two GL accounts.</summary>
    Private Shared Function NewInvoice(ByVal lCreditorID As Long) As cls_FMS_CreditorInvoice
        ' The amounts agree: gross 110 is nett 100 plus tax 10. _AutoInvoiceNo lets the insert
        ' number the invoice, which gives CI0001 for the first invoice in the table.
        Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceRef = "SUP-881", .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#,
            .GrossAmount = 110, .TaxAmount = 10, .NettAmount = 100, .ExchangeRate = 1, ._AutoInvoiceNo = True}
        ' The two lines, 100 and 10, add up to the gross of 110. MerchantInvoice and the posting
        ' tests replace them with lines that include a negative trade creditors line.
        typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Freight", .Amount = 100},
                                           New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 22, .Description = "GST", .Amount = 10}}
        Return typInvoice
    End Function

    <Fact>
    Public Sub NewCreditorInvoiceIsNumberedAndSavedWithItsDistributions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddCreditor(typConnection)
        Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(lCreditorID)

        ' Insert fills typInvoice.ID, which the read-back and the distribution count use.
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Dim typRead As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False, True)

        ' As the first auto-numbered invoice, it gets CI0001.
        Assert.Equal("CI0001", typRead.InvoiceNo)
        Assert.Equal("SUP-881", typRead.InvoiceRef)
        Assert.Equal(110D, CDec(typRead.GrossAmount))
        Assert.Equal(#4/4/2026#, typRead.DueDate)
        ' A newly inserted invoice is in Entered status, compared here through the status ID that
        ' clsInvoiceStatus looks up.
        Assert.Equal(clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection), typRead.StatusID)
        Assert.Equal("Bolt Supplies", typRead._Creditor.Name)
        Assert.Equal(2, typRead.InvoiceDistributions.Length)
        ' The distribution rows are counted straight from their table, keyed by CreditorInvoiceID,
        ' apart from what the read-back holds.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInvoiceDist] WHERE [CreditorInvoiceID] = " & typInvoice.ID).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Saves an invoice of 110.00 to a new creditor owed 110.00 and posts it to the creditor's ledger; returns the invoice.</summary>
    Friend Shared Function PostedInvoice(ByVal typConnection As clsConnectionVars, ByVal lInvoiceDocTypeID As Long, ByVal lPeriodID As Long, ByRef lCreditorID As Long) As cls_FMS_CreditorInvoice
        ' The creditor starts owing 110. The invoice's ledger row is written by SQL below, not by
        ' the update job, so the balance is set here to match it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name], [CurrentBalance]) VALUES ('C001', 'Bolt Supplies', 110)"))
        lCreditorID = typConnection.dbcConnector.Identity()
        Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(lCreditorID)
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        ' The IDs go in as named parameters that the SQL below refers to.
        Dim colParameters As New Hashtable From {{"@DocType", lInvoiceDocTypeID}, {"@InvoiceID", typInvoice.ID}, {"@CreditorID", lCreditorID}, {"@PeriodID", lPeriodID}}
        ' This ledger row opens the invoice at 110: the opening balance of 0 plus the amount of
        ' 110 gives the closing balance of 110. The payment test then expects -110 to close it at
        ' 0.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorTransaction] ([DocumentTypeID], [DocumentReferenceID], [CreditorID], [RecordDate], [TransactionAmount], [GLPeriodID], [OriginalAmount], [OpeningBalanceAmount], [ClosingBalanceAmount]) " &
                                                       "VALUES (@DocType, @InvoiceID, @CreditorID, '2026-03-05', 110, @PeriodID, 110, 0, 110)", colParameters))
        Return typInvoice
    End Function

    <Fact>
    Public Sub CommittedPaymentIsNumberedAndSettlesTheInvoiceInTheCreditorsLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        FinanceTaxAndPostingTests.ClearPaymentTypes()
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        ' Each ID is looked up in its named parameter list from the enum value, with
        ' ReturnTypes.NumField1 as the last argument. The ledger checks compare against these IDs.
        Dim lPaymentDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Payment, ManageParameters.ReturnTypes.NumField1)
        Dim lPaymentTxnTypeID As Long = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.Payment, ManageParameters.ReturnTypes.NumField1)
        ' Period 3 is not opened in this test. It is passed to the posting and to the payment,
        ' which store it on the records they write.
        Const lPeriodID As Long = 3
        Dim lCreditorID As Long
        ' lCreditorID is passed ByRef and comes back filled with the new creditor's ID.
        Dim typInvoice As cls_FMS_CreditorInvoice = PostedInvoice(typConnection, lInvoiceDocTypeID, lPeriodID, lCreditorID)

        Dim typPayment As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/20/2026#, .CreditorID = lCreditorID, .TotalAmount = 110, .PaymentReference = "EFT 7", .ExchangeRate = 1}
        ' The line pays the invoice's whole 110, taking its balance from 110 to 0 (110 − 110 = 0).
        typPayment.Details = {New cls_FMS_CreditorPaymentsLines With {.DocRefTypeID = lInvoiceDocTypeID, .DocRefID = typInvoice.ID, .AmountPaid = 110,
                              ._OpeningBalance = 110, ._ClosingBalance = 0, ._OriginalAmount = 110, ._OriginalDate = #3/5/2026#, ._DueDate = #4/4/2026#}}
        ' With True, the payment is committed: it gets a CP number and posts to the ledger. The
        ' not-committed test below passes False and gets a folio number and no postings. The
        ' returned value is the new header's ID.
        Dim lPaymentID As Long = clsCreditorPayment.InsertCreditorPayment(typPayment, True, lPeriodID, typConnection)

        Assert.True(lPaymentID > 0)
        Dim typRead As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        Assert.Equal("CP0001", typRead.PaymentNo)
        Assert.Equal(lPeriodID, typRead.GLPeriodID)
        Assert.Equal("EFT 7", typRead.PaymentReference)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocRefID], [AmountPaid] FROM [FMS_CreditorPaymentsLines] WHERE [CreditorPaymentsHeaderID] = " & lPaymentID)
        ' Assert.Single also fails if the payment wrote more than one line.
        Assert.Equal(typInvoice.ID, CLng(Assert.Single(dtaLines.Rows)("DocRefID")))
        ' The payment posts -110 against the invoice, closing it at 0; the invoice's postings, now summing to 0, are marked paid in the latest period.
        Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [ClosingBalanceAmount], [TransactionTypeID], [PaymentTypeID], [PaymentReferenceID], [GLPeriodID_FullyPaid_Allocated] FROM [FMS_CreditorTransaction] WHERE [DocumentReferenceID] = " & typInvoice.ID & " ORDER BY [ID]")
        ' Ordered by ID, row 0 is the invoice's own posting and row 1 is the payment's.
        Assert.Equal(2, dtaLedger.Rows.Count)
        Assert.Equal(-110D, CDec(dtaLedger.Rows(1)("TransactionAmount")))
        Assert.Equal(0D, CDec(dtaLedger.Rows(1)("ClosingBalanceAmount")))
        Assert.Equal(lPaymentTxnTypeID, CLng(dtaLedger.Rows(1)("TransactionTypeID")))
        Assert.Equal(lPaymentDocTypeID, CLng(dtaLedger.Rows(1)("PaymentTypeID")))
        Assert.Equal(lPaymentID, CLng(dtaLedger.Rows(1)("PaymentReferenceID")))
        Assert.Equal(lPeriodID, CLng(dtaLedger.Rows(0)("GLPeriodID_FullyPaid_Allocated")))
        ' The balance goes from 110 to 0 after the 110 payment; CurrentBalance is compared as a
        ' Double.
        Assert.Equal(0.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Opens GL year 2026 and its period 202603 for every ledger; returns the period's ID and the year's.</summary>
    Friend Shared Function OpenMarch2026(ByVal typConnection As clsConnectionVars, ByRef lYearID As Long) As Long
        ' The one Open status ID is used for every status column of the period, so every ledger's
        ' postings find the period open.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Year] ([Name], [StartDate], [EndDate], [NoOfPeriods], [LastUpdated]) VALUES ('2026', '2026-01-01', '2026-12-31', 12, '2026-01-01')"))
        lYearID = typConnection.dbcConnector.Identity()
        ' GLPeriod and the period names share one code, and the dates cover the whole month.
        Dim typPeriod As New cls_FMS_GL_Calendar With {.YearID = lYearID, .GLPeriod = "202603", .PeriodStartDate = #3/1/2026#, .PeriodEndDate = #3/31/2026#,
            .PeriodName = "202603", .PeriodShortName = "202603", .PeriodStatusID = lOpenID, .DebtorsReceiptsStatusID = lOpenID, .DebtorsInvoicingStatusID = lOpenID,
            .CreditorsInvoicesStatusID = lOpenID, .CreditorsPaymentsStatusID = lOpenID, .CreditorStatusID = lOpenID, .DebtorStatusID = lOpenID}
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
        ' InsertFMS_GL_Calendar only reports success, so the period's ID is read back by its
        ' GLPeriod code.
        Return CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_GL_Calendar] WHERE [GLPeriod] = '202603'").Rows(0)("ID"))
    End Function

    ''' <summary>Saves a 110.00 invoice of a new merchant creditor (no tax records are written for a merchant's invoices), its trade creditors line (GL account 22) of dTradeCreditors.</summary>
    Private Shared Function MerchantInvoice(ByVal typConnection As clsConnectionVars, ByVal dTradeCreditors As Decimal, ByRef lCreditorID As Long) As cls_FMS_CreditorInvoice
        ' The creditor is marked as a merchant and starts with a balance of 0.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name], [IsMerchant], [CurrentBalance]) VALUES ('C001', 'Bolt Supplies', 1, 0)"))
        lCreditorID = typConnection.dbcConnector.Identity()
        Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(lCreditorID)
        ' NettAmount is raised to equal the 110 gross.
        typInvoice.NettAmount = 110
        ' The freight line of 110 is balanced by the trade creditors line. With -110 the lines sum
        ' to 0 and the update goes through; with -100 they differ from the total by 10, and the
        ' update refuses the invoice.
        typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Freight", .Amount = 110},
                                           New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 22, .Description = "Trade creditors", .Amount = dTradeCreditors}}
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Return typInvoice
    End Function

    <Fact>
    Public Sub PostedDebtorJournalIsMarkedUpdatedAndEntersTheDebtorsLedgerAndMovements()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lYearID As Long
        ' The opened period's ID is returned, and lYearID is filled ByRef for the yearly movement
        ' check.
        Dim lPeriodID As Long = OpenMarch2026(typConnection, lYearID)
        Dim lJournalTxnTypeID As Long = clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", 6, ManageParameters.ReturnTypes.NumField1)
        ' The literal codes 6 and 12 are looked up the same way as the enum codes in the payment
        ' test.
        Dim lJournalDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 12, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES ('D001', 'Acme Stores', 0)"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        ' The journal starts in Entered status, the status from which it can be posted.
        Dim colParameters As New Hashtable From {{"@DebtorID", lDebtorID}, {"@StatusID", clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection)}}
        ' The journal is for 25, dated inside the opened period, and has no GL period of its own.
        ' The checks after the update show it is given the opened period.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorJournal] ([JournalNo], [DebtorID], [Amount], [JournalDate], [DueDate], [StatusID], [ExchangeRate]) VALUES ('DJ0001', @DebtorID, 25, '2026-03-12', '2026-04-11', @StatusID, 1)", colParameters))
        Dim lJournalID As Long = typConnection.dbcConnector.Identity()

        Dim objUpdate As New clsDebtorJournalUpdate(typConnection)
        ' UpdateJournal takes only the journal's ID and works on the connection given to the
        ' constructor.
        Assert.True(objUpdate.UpdateJournal(lJournalID))

        Dim typJournal As cls_FMS_DebtorJournal = clsDebtorJournal.GetFMS_DebtorJournal(lJournalID, typConnection)
        Assert.Equal(clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection), typJournal.StatusID)
        Assert.Equal(lPeriodID, typJournal.GLPeriodID)
        Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [TransactionTypeID], [TransactionAmount], [ClosingBalanceAmount], [GLPeriodID] FROM [FMS_DebtorTransaction] WHERE [DocumentReferenceID] = " & lJournalID)
        Dim rowLedger As DataRow = Assert.Single(dtaLedger.Rows)
        Assert.Equal(lJournalDocTypeID, CLng(rowLedger("DocumentTypeID")))
        Assert.Equal(lJournalTxnTypeID, CLng(rowLedger("TransactionTypeID")))
        ' The closing balance is the debtor's opening 0 plus the journal's 25.
        Assert.Equal(25D, CDec(rowLedger("ClosingBalanceAmount")))
        Assert.Equal(lPeriodID, CLng(rowLedger("GLPeriodID")))
        ' The monthly movement is found by debtor and the yearly one by GL year, and each holds
        ' the 25.
        Assert.Equal(25D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [MTDJournals] FROM [FMS_DebtorMonthlyMovement] WHERE [DebtorID] = " & lDebtorID).Rows(0)(0)))
        Assert.Equal(25D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [YTDJournals] FROM [FMS_DebtorYearlyMovement] WHERE [GLYearID] = " & lYearID).Rows(0)(0)))
        ' The debtor's balance goes from 0 to 25.
        Assert.Equal(25.0, clsDebtor.GetDebtor(lDebtorID, typConnection, True).CurrentBalance)
        ' A journal already posted is not posted twice.
        Assert.False(New clsDebtorJournalUpdate(typConnection).UpdateJournal(lJournalID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EditingAnInvoiceNotYetUpdatedRewritesItsDistributions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(AddCreditor(typConnection))
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))

        ' The edit is made on a copy read back from the database.
        Dim typEdit As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False, True)
        typEdit.GrossAmount = 220
        typEdit.Notes = "Two pallets"
        ' The two distribution lines are replaced by a single line of 220. Single on the read-back
        ' shows that the old lines are gone, not kept alongside the new one.
        typEdit.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Freight", .Amount = 220}}
        Assert.True(clsCreditorInvoice.UpdateFMS_CreditorInvoice(typEdit, typConnection))

        Dim typRead As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False, True)
        ' Updating keeps the invoice's number and leaves it in Entered status.
        Assert.Equal("CI0001", typRead.InvoiceNo)
        Assert.Equal(220D, CDec(typRead.GrossAmount))
        Assert.Equal("Two pallets", typRead.Notes)
        Assert.Equal(clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection), typRead.StatusID)
        Assert.Equal(220D, CDec(Assert.Single(typRead.InvoiceDistributions).Amount))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PaymentNotCommittedTakesAFolioNumberAndPostsNothingToTheLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddCreditor(typConnection)
        Dim typPayment As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/20/2026#, .CreditorID = lCreditorID, .TotalAmount = 40, .ExchangeRate = 1}
        ' No invoice with ID 9 exists. The line is stored, but nothing is posted for it.
        typPayment.Details = {New cls_FMS_CreditorPaymentsLines With {.DocRefTypeID = 5, .DocRefID = 9, .AmountPaid = 40, ._OpeningBalance = 40}}

        ' False saves the payment as a draft. Period 3 is passed, but it is not kept: GLPeriodID
        ' reads back as 0.
        Dim lPaymentID As Long = clsCreditorPayment.InsertCreditorPayment(typPayment, False, 3, typConnection)

        Assert.True(lPaymentID > 0)
        Dim typRead As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        ' A draft gets a folio number in place of a payment number, and F0001 is the first.
        Assert.Equal("F0001", typRead.FolioNo)
        Assert.Equal("", typRead.PaymentNo)
        Assert.Equal(0L, typRead.GLPeriodID)
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorPaymentsLines] WHERE [CreditorPaymentsHeaderID] = " & lPaymentID).Rows)
        ' The count is over the whole ledger table, so the draft wrote no posting anywhere.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorTransaction]").Rows.Count)
        Assert.Equal(0.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DraftPaymentIsRolledBackWithItsLinesButACommittedOneIsNot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddCreditor(typConnection)
        Dim typPayment As New cls_FMS_CreditorPaymentsHeader With {.PaymentDate = #3/20/2026#, .CreditorID = lCreditorID, .TotalAmount = 40, .ExchangeRate = 1}
        typPayment.Details = {New cls_FMS_CreditorPaymentsLines With {.DocRefTypeID = 5, .DocRefID = 9, .AmountPaid = 40, ._OpeningBalance = 40}}
        ' This is the same draft as in the test above, with folio number F0001 and one line.
        Dim lPaymentID As Long = clsCreditorPayment.InsertCreditorPayment(typPayment, False, 3, typConnection)

        ' The message history is the assertion's message, so a failure shows what was reported.
        Assert.True(clsCreditorPayment.RollbackPrePayment(lPaymentID, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The header and its lines are both removed.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorPaymentsHeader]").Rows.Count)
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorPaymentsLines]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A committed payment (no folio number) is refused.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [FolioNo], [CreditorID], [TotalAmount]) VALUES ('CP0001', '', @CreditorID, 40)", New Hashtable From {{"@CreditorID", lCreditorID}}))
        ' Identity here is the ID of the header just inserted.
        Assert.False(clsCreditorPayment.RollbackPrePayment(typConnection.dbcConnector.Identity(), typConnection))
        Assert.Contains("clsCreditorPayment_1", typConnection.chlHandler.GetMessageHistory())
        ' The refused header is still there.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorPaymentsHeader]").Rows)
    End Sub

    ''' <summary>The client's general ledger as a calling program supplies it: its trade creditors account is GL account 22, its trade debtors account GL account 12, its bank GL account 10; receipts and payments post their lines against the bank, depreciation against accumulated depreciation (GL account 15); it sets up nothing else.</summary>
    Friend Class ClientLedger
        Implements ClientSpecificInterface.iGeneralLedger
        ''' <summary>The GL location of the trade creditors account (none unless a test sets one).</summary>
        Public TradeCreditorsLocationID As Long
        ''' <summary>Whether the ledger has service tax and tax accounts (23 and 24, location 1).</summary>
        Public ServiceTax As Boolean
        ''' <summary>The GL location of every warehouse, and the GL account of each GL matrix (by its GL_MATRIX_NAME ID); none unless a test sets them.</summary>
        Public WarehouseLocationID As Long
        ''' <summary>
        ''' GetGLMatrixAccount reads from this dictionary and returns 0 for any matrix ID missing
        ''' from it.
        ''' </summary>
        Public MatrixAccounts As New Dictionary(Of Long, Long)
        ''' <summary>
        ''' Always reports account 22, at the location held in TradeCreditorsLocationID (0 unless a
        ''' test sets it), and returns True.
        ''' </summary>
        Public Function SetTradeCreditor_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetTradeCreditor_GLDetails
            lGLAccountID = 22
            lGLLocationID = TradeCreditorsLocationID
            Return True
        End Function
        ''' <summary>
        ''' This and the other False-returning Set methods report that no account is set up for the
        ''' case, and they leave the ByRef arguments as they were passed in.
        ''' </summary>
        Public Function SetTradeCreditors_ByCreditorGroup(lCreditorGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetTradeCreditors_ByCreditorGroup
            Return False
        End Function
        Public Function SetForeignTradeCreditor_GLAccountID_GLLocationID(lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID
            Return False
        End Function
        Public Function SetCreditorTax_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetCreditorTax_GLDetails
            ' The tax account 24 at location 1 when a test sets ServiceTax (none otherwise).
            If Not ServiceTax Then Return False
            lGLAccountID = 24 : lGLLocationID = 1
            Return True
        End Function
        Public Function SetCreditorDisc_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetCreditorDisc_GLDetails
            Return False
        End Function
        Public Function SetCreditorService_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetCreditorService_GLDetails
            ' The service tax account 23 at location 1 when a test sets ServiceTax (none otherwise).
            If Not ServiceTax Then Return False
            lGLAccountID = 23 : lGLLocationID = 1
            Return True
        End Function
        Public Function SetCredPayment_WTax_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetCredPayment_WTax_GLAccountID_GLLocationID
            Return False
        End Function
        Public Function SetCredPayment_AdjParam_GLAccountID_GLLocationID(lAdjustmentTypeID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetCredPayment_AdjParam_GLAccountID_GLLocationID
            Return False
        End Function
        Public Function SetForeignCurrencyRounding_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID
            Return False
        End Function
        ''' <summary>
        ''' Sets only the account, 12, and leaves the location as it was passed in.
        ''' </summary>
        Public Function SetTradeDebtors_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetTradeDebtors_GLAccountID_GLLocationID
            lGLAccountID = 12
            Return True
        End Function
        Public Function SetTradeDebtors_ByCustGroup(lCustomerGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetTradeDebtors_ByCustGroup
            Return False
        End Function
        Public Function SetForeignTradeDebtors_GLAccountID_GLLocationID(lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetForeignTradeDebtors_GLAccountID_GLLocationID
            Return False
        End Function
        Public Function SetTax_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean Implements ClientSpecificInterface.iGeneralLedger.SetTax_GLAccountID_GLLocationID
            Return False
        End Function
        ''' <summary>
        ''' Every warehouse ID gets the same location.
        ''' </summary>
        Public Function GetWarehouseLocationID(lWarehouseID As Long) As Long Implements ClientSpecificInterface.iGeneralLedger.GetWarehouseLocationID
            Return WarehouseLocationID
        End Function
        Public Function GetSalesLocationID(lOperatingDepotID As Long) As Long Implements ClientSpecificInterface.iGeneralLedger.GetSalesLocationID
            Return 0
        End Function
        Public Function GetGLMatrixAccount(lGLMatrixAccountID As Long) As Long Implements ClientSpecificInterface.iGeneralLedger.GetGLMatrixAccount
            ' A matrix with no entry gives account 0.
            Return If(MatrixAccounts.ContainsKey(lGLMatrixAccountID), MatrixAccounts(lGLMatrixAccountID), 0)
        End Function
        Public Function GetDistributionDetail_CashReceipt(lDocTypeID As Long, lJournalHeaderID As Long, lGLPeriodID As Long, typCashReceipt As cls_FMS_CashReceiptsHeader) As cls_FMS_DistributionDetail() Implements ClientSpecificInterface.iGeneralLedger.GetDistributionDetail_CashReceipt
            ' Each line paid off trade debtors, the whole receipt into the bank.
            Dim lstLines As New List(Of cls_FMS_DistributionDetail)
            ' For example, a receipt of 50 with lines of 30 and 20 gives -30 and -20 on account 12
            ' and +50 on account 10. The lines sum to 0 only when the receipt's total equals the
            ' sum of its lines.
            For Each typLine As cls_FMS_CashReceiptsLines In typCashReceipt.Details
                lstLines.Add(New cls_FMS_DistributionDetail With {.GL_AccountID = 12, .Amount = -typLine.AmountPaid})
            Next
            lstLines.Add(New cls_FMS_DistributionDetail With {.GL_AccountID = 10, .Amount = typCashReceipt.TotalAmount})
            ' Every line, the bank line included, is stamped with the document type, the receipt's
            ' ID and date, the journal header and the period.
            For Each typDetail As cls_FMS_DistributionDetail In lstLines
                typDetail.DocumentTypeID = lDocTypeID : typDetail.DocumentRefID = typCashReceipt.ID : typDetail.DocumentDate = typCashReceipt.ReceiptDate
                typDetail.JournalHeaderID = lJournalHeaderID : typDetail.GL_PeriodID = lGLPeriodID
            Next
            Return lstLines.ToArray()
        End Function
        Public Function GetDistributionDetail_CreditorPayments(lDocTypeID As Long, lJournalHeaderID As Long, lGLPeriodID As Long, typPayment As cls_FMS_CreditorPaymentsHeader) As cls_FMS_DistributionDetail() Implements ClientSpecificInterface.iGeneralLedger.GetDistributionDetail_CreditorPayments
            ' Each line paid off trade creditors, the whole payment out of the bank.
            Dim lstLines As New List(Of cls_FMS_DistributionDetail)
            For Each typLine As cls_FMS_CreditorPaymentsLines In typPayment.Details
                ' For a 110 payment with one 110 line, this gives +110 on account 22 and -110 on
                ' account 10, which sum to 0.
                lstLines.Add(New cls_FMS_DistributionDetail With {.GL_AccountID = 22, .Amount = typLine.AmountPaid})
            Next
            lstLines.Add(New cls_FMS_DistributionDetail With {.GL_AccountID = 10, .Amount = -typPayment.TotalAmount})
            For Each typDetail As cls_FMS_DistributionDetail In lstLines
                typDetail.DocumentTypeID = lDocTypeID : typDetail.DocumentRefID = typPayment.ID : typDetail.DocumentDate = typPayment.PaymentDate
                typDetail.JournalHeaderID = lJournalHeaderID : typDetail.GL_PeriodID = lGLPeriodID
            Next
            Return lstLines.ToArray()
        End Function
        ''' <summary>
        ''' None of the three invoice kinds has distribution lines in this ledger; each returns
        ''' Nothing.
        ''' </summary>
        Public Function GetDistributionDetail_ConsInvoice(lDocTypeID As Long, lJournalHeaderID As Long, lGLPeriodID As Long, typInvoice As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail() Implements ClientSpecificInterface.iGeneralLedger.GetDistributionDetail_ConsInvoice
            Return Nothing
        End Function
        Public Function GetDistributionDetail_WMSInvoice(lDocTypeID As Long, lJournalHeaderID As Long, lGLPeriodID As Long, typInvoice As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail() Implements ClientSpecificInterface.iGeneralLedger.GetDistributionDetail_WMSInvoice
            Return Nothing
        End Function
        Public Function GetDistributionDetail_SalesOrderInvoice(lDocTypeID As Long, lJournalHeaderID As Long, lGLPeriodID As Long, typInvoice As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail() Implements ClientSpecificInterface.iGeneralLedger.GetDistributionDetail_SalesOrderInvoice
            Return Nothing
        End Function
        Public Function GetDistributionDetail_Depreciation(lDocTypeID As Long, lJournalHeaderID As Long, lGLPeriodID As Long, dtMaxDate As Date, typAMSDistribution As cls_AMSDistribution) As List(Of cls_FMS_DistributionDetail) Implements ClientSpecificInterface.iGeneralLedger.GetDistributionDetail_Depreciation
            ' The asset's depreciation expense against its accumulated depreciation, GL account 15;
            ' no lines for a row without an expense account.
            If typAMSDistribution.GLAccountID < 1 Then Return Nothing
            ' For example, an amount of 40 gives +40 on the asset's expense account and -40 on
            ' account 15, both at the asset's location.
            Dim lstLines As New List(Of cls_FMS_DistributionDetail) From {New cls_FMS_DistributionDetail With {.GL_AccountID = typAMSDistribution.GLAccountID, .GL_LocationID = typAMSDistribution.GLLocationID, .Amount = CDec(typAMSDistribution.Amount)},
                                                                        New cls_FMS_DistributionDetail With {.GL_AccountID = 15, .GL_LocationID = typAMSDistribution.GLLocationID, .Amount = -CDec(typAMSDistribution.Amount)}}
            For Each typDetail As cls_FMS_DistributionDetail In lstLines
                ' The lines refer to the asset's depreciation ID and are dated dtMaxDate.
                typDetail.DocumentTypeID = lDocTypeID : typDetail.DocumentRefID = typAMSDistribution.AssetDeprID : typDetail.DocumentDate = dtMaxDate
                typDetail.JournalHeaderID = lJournalHeaderID : typDetail.GL_PeriodID = lGLPeriodID
            Next
            Return lstLines
        End Function
    End Class

    <Fact>
    Public Sub UpdatingAnInvoiceOpensItInTheCreditorsLedgerAndRaisesTheBalanceOwed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Initialise installs this ledger in the library's global variables, which every later
        ' call shares. The Finally block resets it with Nothing, so other tests do not run against
        ' it.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New ClientLedger}, typConnection)
        Try
            Dim lYearID As Long
            Dim lPeriodID As Long = OpenMarch2026(typConnection, lYearID)
            Dim lInvoiceTxnTypeID As Long = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
            Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
            Dim lCreditorID As Long
            ' The trade creditors line of -110 balances the 110 freight line, so the update can go
            ' through.
            Dim typInvoice As cls_FMS_CreditorInvoice = MerchantInvoice(typConnection, -110, lCreditorID)

            Dim typVariables As clsCreditorInvoiceUpdate_Variables = Nothing
            ' typVariables is passed in as Nothing, and False is the third argument.
            Assert.True(New clsCreditorInvoiceUpdate(typConnection).UpdateInvoice(typVariables, typInvoice.ID, False, typConnection))

            Dim typRead As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False)
            Assert.Equal(DBConnector.YesNoType.Yes, typRead.InvoiceUpdated)
            Assert.Equal(clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection), typRead.StatusID)
            ' The invoice, saved without a period, is given the opened one.
            Assert.Equal(lPeriodID, typRead.GLPeriodID)
            Dim rowLedger As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID], [TransactionTypeID], [TransactionAmount], [ClosingBalanceAmount], [DueDate] FROM [FMS_CreditorTransaction] WHERE [DocumentReferenceID] = " & typInvoice.ID).Rows)
            Assert.Equal(lInvoiceDocTypeID, CLng(rowLedger("DocumentTypeID")))
            Assert.Equal(lInvoiceTxnTypeID, CLng(rowLedger("TransactionTypeID")))
            ' The closing balance is the opening 0 plus 110, and the due date is carried over from
            ' the invoice.
            Assert.Equal(110D, CDec(rowLedger("ClosingBalanceAmount")))
            Assert.Equal(#4/4/2026#, CDate(rowLedger("DueDate")))
            Assert.Equal(110D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [MTDInvoices] FROM [FMS_CreditorMonthlyMovement] WHERE [CreditorID] = " & lCreditorID).Rows(0)(0)))
            Assert.Equal(110D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [YTDInvoices] FROM [FMS_CreditorYearlyMovement] WHERE [GLYearID] = " & lYearID).Rows(0)(0)))
            ' The creditor's balance goes from 0 to 110.
            Assert.Equal(110.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Resetting the global ledger keeps it from reaching tests that run later on the same
            ' global state.
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub ReversedInvoiceUpdateTakesTheInvoiceBackOutOfTheCreditorsLedger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New ClientLedger}, typConnection)
        Try
            Dim lYearID As Long
            ' Only the year is needed here; the period's ID is not used.
            OpenMarch2026(typConnection, lYearID)
            ' The reversal's update variables read the default tax.
            AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
            Dim lCreditorID As Long
            Dim typInvoice As cls_FMS_CreditorInvoice = MerchantInvoice(typConnection, -110, lCreditorID)
            Dim typVariables As clsCreditorInvoiceUpdate_Variables = Nothing
            Assert.True(New clsCreditorInvoiceUpdate(typConnection).UpdateInvoice(typVariables, typInvoice.ID, False, typConnection))

            ' The reversal takes a list of invoice IDs, here a list of one.
            Assert.True(clsCreditorInvoiceUpdate.ReverseInvoiceUpdate(New List(Of Long) From {typInvoice.ID}, typConnection), typConnection.chlHandler.GetMessageHistory())

            Assert.Equal(DBConnector.YesNoType.No, clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False).InvoiceUpdated)
            ' The reversal posts -110 against the invoice, closing it at 0, and the creditor owes nothing again.
            Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [ClosingBalanceAmount] FROM [FMS_CreditorTransaction] WHERE [DocumentReferenceID] = " & typInvoice.ID & " ORDER BY [ID]")
            Assert.Equal({110D, -110D}, dtaLedger.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TransactionAmount"))).ToArray())
            Assert.Equal(0D, CDec(dtaLedger.Rows(1)("ClosingBalanceAmount")))
            ' The month's invoice movement is back to 0, because 110 − 110 = 0.
            Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataTable("SELECT [MTDInvoices] FROM [FMS_CreditorMonthlyMovement] WHERE [CreditorID] = " & lCreditorID).Rows(0)(0)))
            Assert.Equal(0.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceWhoseTradeCreditorsLineDiffersFromItsTotalIsNotUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New ClientLedger}, typConnection)
        Try
            ' A literal 0 is passed for the ByRef year ID, so the year's ID is thrown away.
            OpenMarch2026(typConnection, 0)
            Dim lCreditorID As Long
            ' The trade creditors line of -100 leaves a 10 difference against the 110 freight
            ' line.
            Dim typInvoice As cls_FMS_CreditorInvoice = MerchantInvoice(typConnection, -100, lCreditorID)

            Dim typVariables As clsCreditorInvoiceUpdate_Variables = Nothing
            Assert.False(New clsCreditorInvoiceUpdate(typConnection).UpdateInvoice(typVariables, typInvoice.ID, False, typConnection))

            ' The refusal writes nothing: the invoice is not marked updated, the ledger stays
            ' empty and the balance stays 0.
            Assert.Equal(DBConnector.YesNoType.No, clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False).InvoiceUpdated)
            Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorTransaction]").Rows.Count)
            Assert.Equal(0.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
            Assert.Contains("clsCreditorInvoiceUpdate_9", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub CancelledInvoiceFreesItsPurchaseOrderAndFlagsItsStockCostsForRedistribution()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(AddCreditor(typConnection))
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        ' The purchase order starts in Invoiced status and is linked to the invoice through
        ' InvoiceID.
        Dim colParameters As New Hashtable From {{"@InvoiceID", typInvoice.ID}, {"@StatusID", clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Invoiced, typConnection)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [InvoiceID], [FinancialStatusID]) VALUES ('PO-7', @InvoiceID, @StatusID)", colParameters))
        ' The same table of parameters is reused, with the new order's ID added for the next
        ' insert.
        colParameters.Add("@OrderID", typConnection.dbcConnector.Identity())
        ' The stock distribution row points at the purchase order through DocumentID and starts
        ' with a distributed amount of 100.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_StockDistribution] ([ProductID], [DocumentType], [DocumentID], [DistributedAmount]) VALUES (3, 10, @OrderID, 100)", colParameters))
        Dim lEnteredID As Long = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)

        ' The second argument is the status the invoice must be in; the invoice is Entered, so the
        ' cancel goes ahead.
        Assert.True(clsCreditorInvoice.CancelInvoice(typInvoice.ID, lEnteredID, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal(clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection), clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection).StatusID)
        Dim rowOrder As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [InvoiceID], [FinancialStatusID] FROM [PurchaseOrder]").Rows(0)
        Assert.Equal(0L, CLng(rowOrder("InvoiceID")))
        ' The order is unlinked and goes back to Priced status.
        Assert.Equal(CLng(clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Priced, typConnection)), CLng(rowOrder("FinancialStatusID")))
        ' The order's stock distribution is flagged for redistribution.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [NeedsRedistributionFlag] FROM [WMS_StockDistribution]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' An invoice no longer in the expected status is left alone.
        Assert.False(clsCreditorInvoice.CancelInvoice(typInvoice.ID, lEnteredID, typConnection))
        Assert.Contains("clsCreditorInvoice_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupplierInvoiceIsReadForPostingWithoutItsTradeCreditorsLineAndKeepsItsContainers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' The ledger reports account 22, at the new location, as the trade creditors account.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New ClientLedger With {.TradeCreditorsLocationID = lLocationID}}, typConnection)
        Try
            Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(AddCreditor(typConnection))
            ' All three lines are at the same location, and they balance: +100 on account 61, +10
            ' on account 23 and -110 on account 22.
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .GL_LocationID = lLocationID, .Description = "Freight", .Amount = 100},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 23, .GL_LocationID = lLocationID, .Description = "GST", .Amount = 10},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 22, .GL_LocationID = lLocationID, .Description = "Trade creditors", .Amount = -110}}
            typInvoice.InvoiceContainers = New List(Of cls_FMS_CreditorInvoiceContainer) From {New cls_FMS_CreditorInvoiceContainer With {.ManifestID = 5, .ContainerNo = "MSCU1234567"}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))

            Dim typRead As New cls_FMS_CreditorInvoice
            ' The lines read with True as the second argument are handed to PopulateDistributions.
            ' The read-back holds Freight and GST, without the trade creditors line at the
            ' ledger's location.
            clsCreditorInvoiceDistribution.PopulateDistributions(typRead, clsCreditorInvoiceDistribution.GetGLDistributions(typInvoice.ID, True, typConnection), typConnection)

            Assert.Equal({"Freight", "GST"}, typRead.InvoiceDistributions.Select(Function(d) d.Description).OrderBy(Function(d) d).ToArray())
            ' All three lines are still stored; only the lines read for posting leave out the
            ' trade creditors line.
            Assert.Equal(3, clsCreditorInvoiceDistribution.GetCreditorInvoiceDistributions(typInvoice.ID, typConnection).Length)
            Assert.Equal("MSCU1234567", Assert.Single(clsCreditorInvoiceContainer.GetCreditorInvoiceContainers_GenericList(typInvoice.ID, typConnection)).ContainerNo)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

    <Fact>
    Public Sub PostedServiceInvoiceIsConvertedToATaxInvoiceWithItsTaxOnTheTaxAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' With ServiceTax set, the ledger reports account 23 for service tax and account 24 for
        ' tax, both at location 1.
        Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library With {.GeneralLedger = New ClientLedger With {.ServiceTax = True}}, typConnection)
        Try
            Dim lYearID As Long
            Dim lPeriodID As Long = OpenMarch2026(typConnection, lYearID)
            AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name], [IsMerchant], [CurrentBalance]) VALUES ('C001', 'Bolt Supplies', 1, 0)"))
            Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
            ' A service invoice: 100.00 freight and 10.00 tax held on the service tax account until the tax invoice comes.
            Dim typInvoice As cls_FMS_CreditorInvoice = NewInvoice(lCreditorID)
            ' AdjustNoteFlag marks the invoice as a service invoice.
            typInvoice.AdjustNoteFlag = eCreditorInvoiceRecType.ServiceInvoice
            typInvoice.NettAmount = 110
            ' The lines balance: +100 on account 61 and +10 on account 23 against -110 on account
            ' 22.
            typInvoice.InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Freight", .Amount = 100},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 23, .GL_LocationID = 1, .Description = "Service tax", .Amount = 10},
                                               New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 22, .Description = "Trade creditors", .Amount = -110}}
            Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
            ' The service invoice must be updated before it can be converted; Nothing goes in for
            ' the update variables.
            Assert.True(New clsCreditorInvoiceUpdate(typConnection).UpdateInvoice(Nothing, typInvoice.ID, False, typConnection), typConnection.chlHandler.GetMessageHistory())
            Dim lTaxInvoiceID As Long

            ' The given date becomes the tax invoice's date, and the new tax invoice's ID comes
            ' back in lTaxInvoiceID.
            Assert.True(clsCreditor_ServiceInvoiceConversion.ConvertServiceInvoiceToTaxInvoice(typInvoice.ID, #3/20/2026#, lTaxInvoiceID, False, typConnection), typConnection.chlHandler.GetMessageHistory())

            Dim typTaxInvoice As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lTaxInvoiceID, typConnection, False, True)
            Assert.Equal(DBConnector.YesNoType.Yes, typTaxInvoice.InvoiceUpdated)
            ' The tax invoice's type is the CREDITOR_INVOICE_TYPE parameter whose code is "MAN".
            Assert.Equal(typConnection.prmParameters.GetParamID("CREDITOR_INVOICE_TYPE", ManageParameters.SearchParam_Types.Code, "MAN", ManageParameters.SearchParam_SortByTypes.ID), typTaxInvoice.DocReferenceTypeID)
            Assert.Equal(#3/20/2026#, typTaxInvoice.InvoiceDate)
            Assert.Equal(1, typTaxInvoice.InvoiceDistributions.Where(Function(d) d.GL_AccountID = 24 AndAlso d.Amount = 10).Count)
            ' The 10 of tax has moved from account 23 to account 24: one 10 line on account 24 and
            ' none on account 23.
            Assert.Equal(0, typTaxInvoice.InvoiceDistributions.Where(Function(d) d.GL_AccountID = 23).Count)
            ' The service invoice is reversed by a posted credit note and marked converted.
            Dim typService As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, typConnection, False)
            Assert.Equal(DBConnector.YesNoType.Yes, typService.FlagField3)
            ' The credit note is found through AdjustNoteInvoiceID and carries the service
            ' invoice's gross amount negated, -110.
            Dim rowCredit As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [GrossAmount], [InvoiceUpdated] FROM [FMS_CreditorInvoice] WHERE [AdjustNoteInvoiceID] = " & typInvoice.ID).Rows)
            Assert.Equal(-110D, CDec(rowCredit("GrossAmount")))
            ' The balance is 110: the service invoice adds 110, the credit note takes off 110, and
            ' the tax invoice adds 110 (0 + 110 − 110 + 110 = 110).
            Assert.Equal(110.0, clsCreditor.GetCreditor(lCreditorID, typConnection).CurrentBalance)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Mod_GlobalVariables.Initialise(Nothing, typConnection)
        End Try
    End Sub

End Class
