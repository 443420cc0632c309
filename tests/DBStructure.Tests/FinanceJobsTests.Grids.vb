''' <summary>Finance, what the screens load, look up and keep: a creditor's open documents offered for payment with what the payment being edited already allocates; bank statements found, numbered, their status changed, their headers saved; a debtor's branches and fields; a GL account's month and its locations' movements; manual BAS and tax entries, BAS details, debtor and creditor GL account links; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    ''' <summary>
    ''' Builds one open invoice and one fully paid document for the same creditor, allocates 40 of
    ''' the invoice to a payment, then checks which rows the payment grid offers and how their
    ''' balances are worked out.
    ''' </summary>
    <Fact>
    Public Sub CreditorsOpenDocumentsAreOfferedForPaymentWithWhatThePaymentAlreadyAllocates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The invoice document type's ID comes from the DOCUMENT_REF_TYPE parameter. The same ID
        ' tags the posted invoice, the second document and the payment line, so all three share
        ' one document type.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lCreditorID As Long
        ' Nothing else assigns lCreditorID before it is used, so PostedInvoice fills it with the
        ' creditor of the posted invoice. Every later insert and grid load relies on that
        ' creditor.
        Dim typInvoice As cls_FMS_CreditorInvoice = PayablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, 3, lCreditorID)
        Dim hshCreditor As New Hashtable From {{"@Creditor", lCreditorID}, {"@DocType", lInvoiceDocTypeID}}
        ' This second document for the creditor has a closing balance of 0 and a fully-paid period
        ' set. Assert.Single below holds only because the grid leaves it out, so the test also
        ' guards against settled documents being offered.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorTransaction] ([DocumentTypeID], [DocumentReferenceID], [CreditorID], [RecordDate], [TransactionAmount], [OriginalAmount], [ClosingBalanceAmount], [GLPeriodID_FullyPaid_Allocated]) VALUES (@DocType, 99, @Creditor, '2026-03-02', 50, 50, 0, 3)", hshCreditor))
        ' AddPaymentHeader is used as a plain row insert that returns the new ID. Here it writes
        ' the creditor's payment header with an empty batch reference.
        Dim lPaymentID As Long = AddPaymentHeader(typConnection, "FMS_CreditorPaymentsHeader", "[FolioNo], [CreditorID], [BatchReferenceNo]", "'F3', " & lCreditorID & ", ''")
        ' Allocates 40 of the invoice to this payment, keyed by payment header, document type and
        ' document ID. The grid load reaches this line through the payment ID passed to it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@Payment, @DocType, @Invoice, 40)",
                                                       New Hashtable From {{"@Payment", lPaymentID}, {"@DocType", lInvoiceDocTypeID}, {"@Invoice", typInvoice.ID}}))
        Dim grdGrid As New ICSGrid.StdGrid

        ' Loads the creditor's documents recorded up to the given date, with what payment
        ' lPaymentID already allocates merged into each row.
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, lCreditorID, lPaymentID, #3/31/2026#, typConnection))
        Dim drvDocument As DataRowView = Assert.Single(CType(grdGrid.DataSource, DataView).Cast(Of DataRowView))
        Assert.Equal("Bolt Supplies", drvDocument("Creditor").ToString())
        Assert.Equal("Creditor invoice", drvDocument("DocType").ToString())
        Assert.Equal(typInvoice.ID, CLng(drvDocument("DocRefID")))
        ' Worked figures: 110 outstanding less the 40 this payment allocates gives a NewBalance of
        ' 70. Select is 1 because this payment already allocates part of the row; the other
        ' payment below gets 0.
        Assert.Equal(110D, CDec(drvDocument("BalanceOutstanding")))
        Assert.Equal(40D, CDec(drvDocument("AmountPaid_Allocated")))
        Assert.Equal(70D, CDec(drvDocument("NewBalance")))
        Assert.Equal(1, CInt(drvDocument("Select")))
        ' Another payment allocates nothing yet; documents recorded after the date, or no creditor, give none.
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, lCreditorID, lPaymentID + 1, #3/31/2026#, typConnection))
        ' Reading row 0 shows the invoice is still offered to the other payment, only unselected.
        Assert.Equal(0, CInt(CType(grdGrid.DataSource, DataView)(0)("Select")))
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, lCreditorID, lPaymentID, #3/4/2026#, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        ' Creditor 0 with payment 0 still returns True, just with an empty view.
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, 0, 0, #3/31/2026#, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        ' Even with no rows the view keeps its computed NewBalance column, so a screen bound to it
        ' finds the same columns whatever the result.
        Assert.True(CType(grdGrid.DataSource, DataView).Table.Columns.Contains("NewBalance"))
        ' An empty message history shows that none of the loads logged an error.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves one statement for a new bank account, then checks lookup by a WHERE clause, the
    ''' existence test, the next statement number and a status change that names the status expected
    ''' beforehand.
    ''' </summary>
    <Fact>
    Public Sub BankStatementIsFoundByItsAccountItsStatusChangedFromTheExpectedOneAndTheNextStatementNumberGiven()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The reconciliation variables are loaded once a process: the parameters come in the order the other statement tests add them.
        ReceivablesTests.AddBankRecParams(typConnection)
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        ' Runs after AddBankRecParams and AddBankAccount so the parameters the variables are
        ' loaded from already exist.
        clsBankRecVariables.Initialise(typConnection)
        Dim lBalancedID As Long = clsParamVar.GetID(typConnection, "BANK_RECONCILIATION_STATUS", eBankReconciliationStatus.Balanced, ManageParameters.ReturnTypes.NumField1)
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST0001", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1000, .BankAccountID = typAccount.ID}
        ' An empty Details array gives the insert SQL a header with no statement lines to write.
        typStatement.Details = {}
        ' GetSQL_InsertBankReconciliation only builds the SQL. CompleteTransaction runs it and
        ' returns True on success.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)))

        ' The criteria go in as a ready WHERE clause with its leading space, so callers can filter
        ' on any column of the statement table.
        Dim lStatementID As Long = clsBankReconciliation.GetBankReconciliationID(" WHERE [BankAccountID] = " & typAccount.ID, typConnection)
        Assert.NotEqual(0L, lStatementID)
        ' An account ID with no statement gives 0 rather than an error or a logged message.
        Assert.Equal(0L, clsBankReconciliation.GetBankReconciliationID(" WHERE [BankAccountID] = " & typAccount.ID + 1, typConnection))
        ' IsExistBankRecociliation answers with the three-valued TrueFalseErrorType, so a failed
        ' query can be told apart from a statement that is not there.
        Assert.Equal(DBConnector.TrueFalseErrorType.True, clsBankReconciliation.IsExistBankRecociliation(" WHERE [StatementNo] = 'ST0001'", typConnection))
        Assert.Equal(DBConnector.TrueFalseErrorType.False, clsBankReconciliation.IsExistBankRecociliation(" WHERE [StatementNo] = 'ST0002'", typConnection))
        ' With ST0001 saved for the account, the next number is ST0002: the numeric part is
        ' stepped by one and kept at four digits.
        Assert.Equal("ST0002", clsBankReconciliation.GetStatementNo_AutoNumber(typAccount.ID, typConnection))
        ' The current status is read back so it can be passed as the status the statement must
        ' have now. ChangeBankRecStatus takes the statement, the new status, then that expected
        ' old status.
        Dim lEnteredID As Long = clsBankReconciliation.GetBankReconciliation(lStatementID, False, typConnection).StatusID
        Assert.True(clsBankReconciliation.ChangeBankRecStatus(lStatementID, lBalancedID, lEnteredID, typConnection))
        Assert.Equal(lBalancedID, clsBankReconciliation.GetBankReconciliation(lStatementID, False, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Adds a parent debtor and two branches that point at it through ParentID, then checks the
    ''' child count, the child list and single-field reads.
    ''' </summary>
    <Fact>
    Public Sub DebtorsBranchesAreCountedAndListedAndItsFieldsRead()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddPaymentHeader serves as a generic insert here, writing straight into the Debtor table
        ' and returning the new ID.
        Dim lParentID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ABN], [IsParent]", "'D001', 'Acme Stores', '51 824 753 556', 1")
        Dim lNorthID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ABN], [ParentID]", "'D002', 'Acme North', '', " & lParentID)
        Dim lSouthID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ABN], [ParentID]", "'D003', 'Acme South', '', " & lParentID)

        ' Counts come back as Long: 2 for the parent, and 0 for a branch, since branches have no
        ' children of their own.
        Assert.Equal(2L, clsDebtor.GetTotalChildDebtor(lParentID, typConnection))
        Assert.Equal(0L, clsDebtor.GetTotalChildDebtor(lNorthID, typConnection))
        ' The test does not rely on the order of the child list, so it is sorted before comparing.
        Assert.Equal({lNorthID, lSouthID}, clsDebtor.GetDebtorChildList(lParentID, typConnection).OrderBy(Function(l) l).ToArray())
        Assert.Empty(clsDebtor.GetDebtorChildList(lSouthID, typConnection))
        Assert.Equal("51 824 753 556", clsDebtor.GetDebtorABN(lParentID, typConnection))
        Assert.Equal("Acme North", clsDebtor.GetDebtorField("DebtorName", lNorthID, typConnection))
        ' An ID with no debtor gives an empty string rather than Nothing, and logs no message.
        Assert.Equal("", clsDebtor.GetDebtorField("DebtorName", lSouthID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Writes one month's movement for a GL account at two locations, reads one back by criteria
    ''' and by ID, and sums both through the consolidated lookup.
    ''' </summary>
    <Fact>
    Public Sub GLAccountsMonthIsFoundAndItsLocationsMovementsSummed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim lAccountID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        Dim lHeadOfficeID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lBranchID As Long = LedgerTests.AddLocation(typConnection, "BR")
        ' Anonymous objects pair each location with its amount: 250 at head office and 40 at the
        ' branch.
        For Each objMovement In {New With {.Location = lHeadOfficeID, .Amount = 250D}, New With {.Location = lBranchID, .Amount = 40D}}
            ' GetSQL_Save_MonthlyMovement only builds the SQL for one account, location and
            ' period; ExecSQL runs it.
            Assert.True(typConnection.dbcConnector.ExecSQL(clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(New cls_FMS_GL_MonthlyMovement With {.GLLocationID = objMovement.Location, .GLAccountID = lAccountID, .GLPeriodID = lPeriodID, .MTDMovementAmount = objMovement.Amount}, typConnection)))
        Next

        ' Filtering on both account and branch picks out the single 40 row.
        Dim typMonth As cls_FMS_GL_MonthlyMovement = clsGLMonthlyMovement.GetFMS_GL_MonthlyMovement(" WHERE [GLAccountID] = " & lAccountID & " AND [GLLocationID] = " & lBranchID, typConnection)
        Assert.Equal(40D, CDec(typMonth.MTDMovementAmount))
        Assert.Equal(lPeriodID, clsGLMonthlyMovement.GetFMS_GL_MonthlyMovement(typMonth.ID, typConnection).GLPeriodID)
        ' The consolidated figure adds every matching location: 250 + 40 = 290, returned as a
        ' Double.
        Assert.Equal(290.0, clsGLMonthlyMovement.GetFMS_GL_MonthlyMovementConsol(" WHERE [GLAccountID] = " & lAccountID & " AND [GLPeriodID] = " & lPeriodID, typConnection))
        ' When no rows match, the sum is 0.0 rather than a failure.
        Assert.Equal(0.0, clsGLMonthlyMovement.GetFMS_GL_MonthlyMovementConsol(" WHERE [GLAccountID] = " & lAccountID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Inserts a manual BAS entry without a BAS number, finds it under the number the insert gives
    ''' it, changes its amounts and reads it back by ID.
    ''' </summary>
    <Fact>
    Public Sub ManualBASEntryIsSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsManualBAS.InsertFMS_BAS_ManualEntry(New cls_FMS_BAS_ManualEntry With {.BASPeriodID = 2, .DocNo = "R-17", .DocDate = #2/14/2026#, .RefName = "Cash sale", .GrossAmount = 110, .NetAmount = 100, .GSTAmount = 10}, typConnection))
        ' BASNo was never set on the entry, so MB0001 is the number the insert assigned to this
        ' first entry.
        Dim typEntry As cls_FMS_BAS_ManualEntry = clsManualBAS.GetFMS_BAS_ManualEntry(" WHERE [BASNo] = 'MB0001'", typConnection)

        ' The three amounts are changed together so gross still equals net plus GST: 200 + 20 =
        ' 220.
        typEntry.GrossAmount = 220
        typEntry.NetAmount = 200
        typEntry.GSTAmount = 20
        Assert.True(clsManualBAS.UpdateFMS_BAS_ManualEntry(typEntry, typConnection))
        ' CLng picks the ID overload of the lookup; the String overload takes a WHERE clause
        ' instead.
        Dim typRead As cls_FMS_BAS_ManualEntry = clsManualBAS.GetFMS_BAS_ManualEntry(CLng(typEntry.ID), typConnection)
        Assert.Equal(20.0, typRead.GSTAmount)
        ' DocNo and DocDate were not edited, so they show that the update leaves them as inserted.
        Assert.Equal("R-17", typRead.DocNo)
        Assert.Equal(#2/14/2026#, typRead.DocDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A BAS detail is found by its document type and document ID. The test saves one, finds it by
    ''' that pair, changes its GST and gross, and reads it back by its own ID.
    ''' </summary>
    <Fact>
    Public Sub BASDetailOfADocumentIsSavedChangedAndFoundByTheDocument()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsBASDetail.InsertFMS_BAS_Detail(New cls_FMS_BAS_Detail With {.BASPeriodID = 2, .DocTypeID = 5, .DocID = 31, .DocDate = #2/14/2026#, .TxnDate = #2/14/2026#, .RefCode = "C001", .RefName = "Bolt Supplies", .ABN = "51 824 753 556", .GrossAmount = 110, .NetAmount = 100, .GSTAmount = 10}, typConnection))
        ' Looks up document type 5 and document 31, the pair given at insert.
        Dim typDetail As cls_FMS_BAS_Detail = clsBASDetail.GetFMS_BAS_Detail(5L, 31L, typConnection)
        Assert.Equal("Bolt Supplies", typDetail.RefName)

        typDetail.GSTAmount = 11
        typDetail.GrossAmount = 111
        Assert.True(clsBASDetail.UpdateFMS_BAS_Detail(typDetail, typConnection))
        Dim typRead As cls_FMS_BAS_Detail = clsBASDetail.GetFMS_BAS_Detail(typDetail.ID, typConnection)
        Assert.Equal(11.0, typRead.GSTAmount)
        ' Net was left at 100 while GST and gross changed, so the update moves only the edited
        ' fields.
        Assert.Equal(100.0, typRead.NetAmount)
        ' A document with no detail gives an object with ID 0 rather than Nothing, so callers test
        ' the ID.
        Assert.Equal(0L, clsBASDetail.GetFMS_BAS_Detail(5L, 32L, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Unlike the BAS entry, the manual tax number is supplied by the caller and then used to find
    ''' the row.
    ''' </summary>
    <Fact>
    Public Sub ThaiManualTaxEntryIsSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsThaiTax_ManualEntry.InsertThaiTax_ManualEntry(New cls_ThaiTax_ManualEntry With {.ManualTaxNo = "MT0001", .GLPeriodID = 3, .DocNo = "TI-5", .DocDate = #3/9/2026#, .RefName = "Siam Traders", .GrossAmount = 107, .NetAmount = 100, .TaxAmount = 7, .Percentage = 7, .UserID = 1, .LastUpdated = #3/9/2026#}, typConnection))
        Dim typEntry As cls_ThaiTax_ManualEntry = clsThaiTax_ManualEntry.GetThaiTax_ManualEntry(" WHERE [ManualTaxNo] = 'MT0001'", typConnection)

        typEntry.RefName = "Siam Traders Co."
        typEntry.TaxAmount = 14
        Assert.True(clsThaiTax_ManualEntry.UpdateThaiTax_ManualEntry(typEntry, typConnection))
        Dim typRead As cls_ThaiTax_ManualEntry = clsThaiTax_ManualEntry.GetThaiTax_ManualEntry(typEntry.ID, typConnection)
        Assert.Equal("Siam Traders Co.", typRead.RefName)
        Assert.Equal(14.0, typRead.TaxAmount)
        ' Percentage was not edited, so it reads back as 7 after the update.
        Assert.Equal(7.0, typRead.Percentage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Links a debtor and a creditor to GL accounts at one location, then finds each link by its
    ''' owner's ID.
    ''' </summary>
    <Fact>
    Public Sub DebtorAndCreditorGLAccountLinksAreAddedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lSalesID As Long = LedgerTests.AddGLAccount(typConnection, "4000")
        Dim lExpenseID As Long = LedgerTests.AddGLAccount(typConnection, "6100")

        ' Debtor 4 and creditor 7 are only values in the link rows; the test creates no such
        ' records.
        Assert.True(clsDebtorGLAccount.InsertDebtorGLAccount(New cls_DebtorGLAccount With {.DebtorID = 4, .GLAccountID = lSalesID, .GLLocationID = lLocationID}, typConnection))
        Assert.True(clsCreditorGLAccount.InsertCreditorGLAccount(New cls_CreditorGLAccount With {.CreditorID = 7, .GLAccountID = lExpenseID, .GLLocationID = lLocationID}, typConnection))

        Dim typDebtorLink As cls_DebtorGLAccount = clsDebtorGLAccount.GetDebtorGLAccount(" WHERE [DebtorID] = 4", typConnection)
        Assert.Equal(lSalesID, typDebtorLink.GLAccountID)
        Assert.Equal(lLocationID, typDebtorLink.GLLocationID)
        Dim typCreditorLink As cls_CreditorGLAccount = clsCreditorGLAccount.GetCreditorGLAccount(" WHERE [CreditorID] = 7", typConnection)
        Assert.Equal(lExpenseID, typCreditorLink.GLAccountID)
        Assert.Equal(lLocationID, typCreditorLink.GLLocationID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves two statements for one account through the table class, then finds the account's
    ''' latest, edits its closing balance and reads it back by ID.
    ''' </summary>
    <Fact>
    Public Sub BankStatementHeaderIsSavedChangedAndTheAccountsLatestStatementFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The reconciliation variables are loaded once a process: the parameters come in the order the other statement tests add them.
        ReceivablesTests.AddBankRecParams(typConnection)
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        ' The ENTERED status is looked up by its code, so both statements are saved in that
        ' status.
        Dim lEnteredID As Long = clsParamVar.GetClass(typConnection, "BANK_RECONCILIATION_STATUS", ManageParameters.ReturnTypes.Code, "ENTERED").ID
        Assert.True(clsFMS_BankReconciliation.InsertFMS_BankReconciliation(New cls_FMS_BankReconciliation With {.StatementNo = "ST-2", .OpeningDate = #2/1/2026#, .StatementDate = #2/28/2026#, .OpeningBalance = 800, .ClosingBalance = 1000, .BankAccountID = typAccount.ID, .StatusID = lEnteredID}, typConnection))
        Assert.True(clsFMS_BankReconciliation.InsertFMS_BankReconciliation(New cls_FMS_BankReconciliation With {.StatementNo = "ST-3", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1200, .BankAccountID = typAccount.ID, .StatusID = lEnteredID}, typConnection))

        ' ST-3 was saved second and has the later statement date, and it is the one returned as
        ' the account's latest.
        Dim typMarch As cls_FMS_BankReconciliation = clsFMS_BankReconciliation.Get_FMS_BankReconciliationLastestForAccount(typAccount.ID, typConnection)
        Assert.Equal("ST-3", typMarch.StatementNo)
        ' ReconciliationNo was set on neither statement. The insert numbers them, and ST-3, as the
        ' second, gets BR0002.
        Assert.Equal("BR0002", typMarch.ReconciliationNo)
        typMarch.ClosingBalance = 1250
        Assert.True(clsFMS_BankReconciliation.UpdateFMS_BankReconciliation(typMarch, typConnection))
        Assert.Equal(1250.0, clsFMS_BankReconciliation.GetFMS_BankReconciliation(typMarch.ID, typConnection).ClosingBalance)
        ' An account with no statements gives an empty object with ID 0.
        Assert.Equal(0L, clsFMS_BankReconciliation.Get_FMS_BankReconciliationLastestForAccount(typAccount.ID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
