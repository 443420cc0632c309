''' <summary>Finance, banking: bank accounts, the cheque register, bank statements; on the stand-in database.</summary>
Public Class BankingTests

    ''' <summary>Saves a bank account on GL account 1000 at the given location and returns it.</summary>
    Friend Shared Function AddBankAccount(ByVal typConnection As clsConnectionVars, ByVal sCode As String, Optional ByVal lGLLocationID As Long = 0) As cls_FMS_BankAccount
        ' The GL account code takes the bank account's code after "1000-", so each bank account
        ' added in one test gets its own GL account.
        Dim lGLAccountID As Long = LedgerTests.AddGLAccount(typConnection, "1000-" & sCode)
        Dim typAccount As New cls_FMS_BankAccount With {.Code = sCode, .Description = "Operating account", .BSBNo = "062-000", .AccountNo = "10001000",
            .AccountName = "Acme Trading", .GL_AccountID = lGLAccountID, .GL_LocationID = lGLLocationID, .ChequeNumber = 100, .ChequeNoLength = 6}
        ' The message history is the failure text, so a failed insert shows what was reported.
        Assert.True(clsBankAccount.InsertFMS_BankAccount(typAccount, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The newest ID in FMS_BankAccount is taken as this account's, which holds only while no
        ' other account is inserted between the insert and this read.
        typAccount.ID = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_BankAccount]").Rows(0)(0)
        Return typAccount
    End Function

    ''' <summary>
    ''' A saved account reads back with its fields, an update of its description is kept, and its
    ''' code counts as taken only for other accounts.
    ''' </summary>
    <Fact>
    Public Sub SavedBankAccountIsFoundByIDAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "OPS")

        Dim typRead As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(typAccount.ID, typConnection)
        Assert.Equal("Operating account", typRead.Description)
        Assert.Equal("10001000", typRead.AccountNo)
        Assert.Equal(typAccount.GL_AccountID, typRead.GL_AccountID)
        ' Active is never set above, so the read shows the value the account is saved with by
        ' default.
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Active)
        typRead.Description = "Operating account (main)"
        ' The update is given the account as read, so its ID selects the row to change.
        Assert.True(clsBankAccount.UpdateFMS_BankAccount(typRead, typConnection))
        Assert.Equal("Operating account (main)", clsBankAccount.GetFMS_BankAccount(typAccount.ID, typConnection).Description)
        ' The code is taken by another account, but not by the account itself.
        Assert.True(clsBankAccount.IsExist_FMS_BankAccount("OPS", 0, typConnection))
        ' Passing the account's own ID leaves it out, so saving an account never finds its own
        ' code as a duplicate.
        Assert.False(clsBankAccount.IsExist_FMS_BankAccount("OPS", typAccount.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Three cheques of one run are saved in one call; reserving one of them for a creditor records
    ''' the amount, creditor and date, and its status follows.
    ''' </summary>
    <Fact>
    Public Sub ChequesOfARunAreRegisteredAndAReservedOneReportsItsStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' CHEQUE_STATUS IDs are found by NumField1 value 1 and 2; the assert further on shows
        ' value 1 has the description Available.
        Dim lAvailableID As Long = clsParamVar.GetID(typConnection, "CHEQUE_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lReservedID As Long = clsParamVar.GetID(typConnection, "CHEQUE_STATUS", 2, ManageParameters.ReturnTypes.NumField1)
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "CHQ")
        Dim typCheques(2) As cls_ChequeRegister
        For iCtr As Integer = 0 To 2
            ' "00010" joined with the counter gives the cheque numbers 000100, 000101 and 000102.
            typCheques(iCtr) = New cls_ChequeRegister With {.ChequeNo = "00010" & iCtr, .BankAccountID = typAccount.ID, .StatusID = lAvailableID, .ChequeRunID = 7}
        Next

        Assert.True(clsCheque.InsertCheques(typCheques, typConnection))
        ' GetCheque takes a WHERE clause here and an ID further on; this picks the middle cheque.
        Dim typCheque As cls_ChequeRegister = clsCheque.GetCheque(" WHERE [ChequeNo] = '000101'", typConnection)
        Assert.Equal(typAccount.ID, typCheque.BankAccountID)
        Assert.Equal(lAvailableID, typCheque.StatusID)
        ' The status is looked up by cheque number and bank account, not by cheque ID.
        Assert.Equal("Available", clsChequeStatus.GetChequeStatus("000101", typAccount.ID, typConnection).Description)
        ' Reserving it for a creditor's payment of 75.50.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsCheque.GetSQL_ReserveCheque(typCheque.ID, lReservedID, 5, #3/20/2026#, 75.5D, typConnection)))
        Dim typReserved As cls_ChequeRegister = clsCheque.GetCheque(typCheque.ID, typConnection)
        Assert.Equal(75.5, typReserved.Amount)
        Assert.Equal(5L, typReserved.CreditorID)
        Assert.Equal(#3/20/2026#, typReserved.ChequeDate)
        ' After reserving, the status lookup by number finds the reserved status ID.
        Assert.Equal(lReservedID, clsChequeStatus.GetChequeStatus("000101", typAccount.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Cancelling a statement sets its status to the CANCELLED parameter and clears the reconciled
    ''' flag on the deposit and the receipt it had reconciled.
    ''' </summary>
    <Fact>
    Public Sub CancelledStatementReleasesTheDepositsAndReceiptsItReconciled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddBankRecParams returns the reference-type parameter IDs keyed by document type, used
        ' for the details' ReferenceTypeID.
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "OPS")
        Dim colParameters As New Hashtable From {{"@AccountID", typAccount.ID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BankDeposit] ([DepositNo], [BankAccountID]) VALUES ('DEP0001', @AccountID)", colParameters))
        ' Identity is read straight after each insert, before the next insert replaces it.
        Dim lDepositID As Long = typConnection.dbcConnector.Identity()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [BankAccountID], [TotalAmount]) VALUES ('R0009', @AccountID, 75)", colParameters))
        Dim lReceiptID As Long = typConnection.dbcConnector.Identity()
        ' Initialise is called after the parameters exist, so the bank reconciliation IDs it loads
        ' come from this database.
        clsBankRecVariables.Initialise(typConnection)
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-4", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1075, .BankAccountID = typAccount.ID}
        ' Each detail points at a document by its reference type and ID: the deposit and the
        ' receipt inserted above.
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.BankDeposit), .ReferenceID = lDepositID, .StatementDate = #3/22/2026#},
                                New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.Debtor_Receipt), .ReferenceID = lReceiptID, .StatementDate = #3/23/2026#}}
        ' The insert SQL is built first and then run by CompleteTransaction.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)))
        ' The statement is the only row in FMS_BankReconciliation, so the first row's ID is its
        ' own.
        typStatement.ID = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankReconciliation]").Rows(0)("ID"))

        Assert.True(clsBankReconciliation.CancelBankReconciliation(typStatement, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim lCancelledID As Long = clsParamVar.GetClass(typConnection, "BANK_RECONCILIATION_STATUS", ManageParameters.ReturnTypes.Code, "CANCELLED").ID
        Assert.Equal(lCancelledID, clsBankReconciliation.GetBankReconciliation(typStatement.ID, False, typConnection).StatusID)
        ' The deposit's IsReconciled is back to 0, so it can go on a later statement.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [IsReconciled] FROM [FMS_BankDeposit] WHERE [ID] = " & lDepositID).Rows(0)(0)))
        ' The receipt's ReconciliatedFlag is back to 0 the same way.
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [ReconciliatedFlag] FROM [FMS_CashReceiptsHeader] WHERE [ID] = " & lReceiptID).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A statement whose extra item has a BAS row in a closed BAS period cannot be cancelled; it
    ''' keeps its status and the BAS row, and one message is reported.
    ''' </summary>
    <Fact>
    Public Sub StatementWhoseExtraIsInAClosedBASPeriodIsNotCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' First, as the other BAS tests add it: clsBAS_Calendar keeps the open status for the process.
        Dim typYear As cls_FMS_BAS_Year = TaxTests.AddBASQuarter(typConnection)
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim lIncomeID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_TYPE", ManageParameters.ReturnTypes.Code, "INCOME").ID
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        ' The extra carries 1.00 of tax on 11.00 with a BAS category, which gives it the single
        ' BAS detail row checked below.
        Dim typExtra As New cls_FMS_ReconciliationExtra With {.BankAccountID = typAccount.ID, .TypeID = lIncomeID, .TranDate = #3/30/2026#, .GLAccountID = 45, .Amount = 11, .TaxAmount = 1,
            .BAS_CategoryID = clsBASCategory.GetBASCategoryID(eBASCategories.G11, typConnection), .Description = "Interest"}
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-9", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1011, .BankAccountID = typAccount.ID}
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.ReconciliationExtra), .StatementDate = #3/30/2026#, ._ReconciliationExtra = typExtra}}
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)), typConnection.chlHandler.GetMessageHistory())
        typStatement.ID = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankReconciliation]").Rows(0)("ID"))
        Dim lClosedID As Long = clsParamVar.GetClass(typConnection, "BAS_PERIOD_STATUS", ManageParameters.ReturnTypes.Code, "CLOSED").ID
        ' The third calendar entry of the year is set to CLOSED; the statement's 30 March extra
        ' falls in that period.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsBAS_Calendar.GetSQL_UpdateStatus(typYear.BAS_Calendar(2).ID, lClosedID, typConnection)))

        ' March's BAS is closed, so the extra's BAS row stays and the statement with it.
        Assert.False(clsBankReconciliation.CancelBankReconciliation(typStatement, typConnection))
        ' The extra's BAS row is still there.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BAS_Detail]").Rows)
        ' The statement's status is not the cancelled one that clsBankRecVariables holds.
        Assert.NotEqual(clsBankRecVariables.BankRecStatusID_Cancelled, clsBankReconciliation.GetBankReconciliation(typStatement.ID, False, typConnection).StatusID)
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory().Trim()
        ' The message history holds exactly one non-empty line.
        Assert.Single(sHistory.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' That message ends with the identifier clsBankReconciliation_3.
        Assert.EndsWith("clsBankReconciliation_3", sHistory)
    End Sub

    ''' <summary>
    ''' CreateDeposits gathers undeposited takings into one numbered deposit per bank account, day,
    ''' payment type and store, links the receipts and cash payouts to it, and leaves receipts with
    ''' no store alone.
    ''' </summary>
    <Fact>
    Public Sub POSTakingsAreGatheredIntoNumberedDepositsByAccountDayPaymentTypeAndStore()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' PAYMENT_TYPE IDs are found by the NumField1 value of each payment type.
        Dim lCashID As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.Cash, ManageParameters.ReturnTypes.NumField1)
        Dim lCardID As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.CreditCard, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptIDs As New List(Of Long)
        ' Three takings of store 4 on 20 March (two in cash, one by card), and one receipt that no store took.
        For Each objReceipt In {New With {.Method = lCashID, .Store = 4, .Amount = 50D}, New With {.Method = lCashID, .Store = 4, .Amount = 30D},
                                New With {.Method = lCardID, .Store = 4, .Amount = 20D}, New With {.Method = lCashID, .Store = 0, .Amount = 90D}}
            ' All four receipts are on bank account 5 on 20 March at 10:30; store 0 marks the one
            ' that no store took.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [ReceiptDate], [BankAccountID], [PaymentMethodID], [WarehouseID], [TotalAmount]) VALUES ('R', '', '2026-03-20 10:30:00', 5, @Method, @Store, @Amount)",
                                                           New Hashtable From {{"@Method", objReceipt.Method}, {"@Store", objReceipt.Store}, {"@Amount", objReceipt.Amount}}))
            lReceiptIDs.Add(typConnection.dbcConnector.Identity())
        Next
        ' A float of 10.00 paid out of the store's cash that day.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_PromptPayment] ([PaymentNo], [PaymentDate], [BankAccountID], [PaymentMethodID], [WarehouseID], [Amount]) VALUES ('PP1', '2026-03-20 16:00:00', 5, @Method, 4, 10)",
                                                       New Hashtable From {{"@Method", lCashID}}))

        ' From the rows above, the two cash receipts of store 4 (50 + 30) make one deposit and the
        ' card receipt (20) another, so two deposits are made.
        Assert.True(clsBankReconciliation.CreateDeposits(typConnection))

        Dim typCash As cls_FMS_BankDeposit = clsBankDeposit.GetFMS_BankDeposit(" WHERE [PaymentTypeID] = " & lCashID, typConnection)
        Dim typCard As cls_FMS_BankDeposit = clsBankDeposit.GetFMS_BankDeposit(" WHERE [PaymentTypeID] = " & lCardID, typConnection)
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankDeposit]").Rows.Count)
        ' Which deposit gets which number is not checked, so the numbers are sorted before
        ' comparing.
        Assert.Equal({"DEP0001", "DEP0002"}, {typCash.DepositNo, typCard.DepositNo}.OrderBy(Function(s) s).ToArray())
        Assert.Equal(5L, typCash.BankAccountID)
        Assert.Equal(4L, typCash.WarehouseID)
        ' The deposit's date is the day of the takings, without their 10:30 time.
        Assert.Equal(#3/20/2026#, typCash.ReceiptDate)
        Dim dtaReceipts As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [BankDepositID] FROM [FMS_CashReceiptsHeader] ORDER BY [ID]")
        ' In ID order: both cash receipts point at the cash deposit, the card receipt at the card
        ' deposit, and the receipt with no store at none (0).
        Assert.Equal({typCash.ID, typCash.ID, typCard.ID, 0L}, dtaReceipts.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("BankDepositID"))).ToArray())
        ' The payout is linked to the cash deposit through DepositID.
        Assert.Equal(typCash.ID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DepositID] FROM [FMS_PromptPayment]").Rows(0)(0)))
        ' Takings already deposited are not gathered again.
        Assert.True(clsBankReconciliation.CreateDeposits(typConnection))
        ' Still two deposits: the second run finds nothing left to gather.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankDeposit]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A statement detail that carries a new extra item saves the extra and links both ways; the
    ''' extra's status can then be set to cancelled.
    ''' </summary>
    <Fact>
    Public Sub StatementKeepsTheExtraItemItRecordsAndAnExtraIsCancelledByItsStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim lIncomeID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_TYPE", ManageParameters.ReturnTypes.Code, "INCOME").ID
        ' The cancelled extra status ID is found by the NumField1 value of the enum.
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "RECONCILIATION_EXTRA_STATUS", eReconciliationExtraStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        ' Interest of 12.50 that the bank paid and the ledger has not yet recorded.
        Dim typExtra As New cls_FMS_ReconciliationExtra With {.BankAccountID = typAccount.ID, .TypeID = lIncomeID, .TranDate = #3/30/2026#, .GLAccountID = 45, .Amount = 12.5, .Description = "Interest"}
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-5", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1012.5, .BankAccountID = typAccount.ID}
        ' The detail carries the extra object itself and no ReferenceID; saving the statement is
        ' what gives the extra an ID for the detail to point at.
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.ReconciliationExtra), .StatementDate = #3/30/2026#, ._ReconciliationExtra = typExtra}}

        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)), typConnection.chlHandler.GetMessageHistory())

        Dim lStatementID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_BankReconciliation]").Rows(0)("ID"))
        ' Reading with True returns the statement's details, and exactly one is expected.
        Dim typDetail As cls_FMS_BankReconciliation_Detail = Assert.Single(clsBankReconciliation.GetBankReconciliation(lStatementID, True, typConnection).Details)
        ' The detail's ReferenceID is the saved extra's ID.
        Dim typRead As cls_FMS_ReconciliationExtra = clsReconciliationExtra.GetFMS_ReconciliationExtra(typDetail.ReferenceID, typConnection)
        Assert.Equal("Interest", typRead.Description)
        Assert.Equal(12.5, typRead.Amount)
        ' The extra records the statement it was saved with.
        Assert.Equal(lStatementID, typRead.BankReconciliationID)
        ' GetSQL_UpdateStatus only builds the SQL, which CompleteTransaction then runs.
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsReconciliationExtra.GetSQL_UpdateStatus(typRead.ID, lCancelledID, typConnection)))
        Assert.Equal(lCancelledID, clsReconciliationExtra.GetFMS_ReconciliationExtra(typRead.ID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Distributing an extra item posts a journal against the bank's GL account with its tax split
    ''' to the GST account, marks the extra distributed, and cancelling the journal sets it back to
    ''' entered.
    ''' </summary>
    <Fact>
    Public Sub ExtraItemsAreDistributedAgainstTheBankWithTheirTaxAndReopenedWhenTheJournalIsCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In the order the tests above add them: clsBankRecVariables keeps the IDs for the process.
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim lIncomeID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_TYPE", ManageParameters.ReturnTypes.Code, "INCOME").ID
        Dim lEnteredID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_STATUS", ManageParameters.ReturnTypes.Code, "ENTERED").ID
        Dim lDistributedID As Long = clsParamVar.GetClass(typConnection, "RECONCILIATION_EXTRA_STATUS", ManageParameters.ReturnTypes.Code, "DISTRIBUTED").ID
        ' AddDistributionSetUp returns the GL period ID given to the extra.
        Dim lPeriodID As Long = DistributionTests.AddDistributionSetUp(typConnection)
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lGSTID As Long = LedgerTests.AddGLAccount(typConnection, "2200")
        Dim lInterestID As Long = LedgerTests.AddGLAccount(typConnection, "4500")
        ' The GST account of extra income and of extra expenses, from their GL matrices.
        For Each sMatrix As String In {"BANK_REC_TAX_INCOME", "BANK_REC_TAX_EXPENSE"}
            ' Each matrix points at the GST account at the HO location.
            Dim typMatrix As New cls_GLMatrix
            typMatrix.GLMatrix.GLMatrixCodeID = clsParamVar.GetClass(typConnection, "GL_MATRIX_NAME", ManageParameters.ReturnTypes.Code, sMatrix).ID
            typMatrix.GLMatrix.GLMatrixDetail = New cls_GLMatrixDetail With {.AccountID = lGSTID, .LocationID = lLocationID}
            Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsGLMatrix.InsertGLMatrix(typMatrix, typConnection)))
        Next
        ' The bank account's GL location is HO, the same location as the other lines.
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "OPS", lLocationID)
        ' The tax matrices' names are read from this database, whichever test loaded the lookups first.
        FinanceTaxAndPostingTests.ForgetBankRecLookups()
        clsBankRecVariables.Initialise(typConnection)
        ' Interest of 11.00, 1.00 of it GST, that the bank paid this month.
        Dim typExtra As New cls_FMS_ReconciliationExtra With {.BankAccountID = typAccount.ID, .TypeID = lIncomeID, .TranDate = Today, .GLAccountID = lInterestID, .GLLocationID = lLocationID,
            .Amount = 11, .TaxAmount = 1, .Description = "Interest", .StatusID = lEnteredID, .GLPeriodID = lPeriodID}
        ' The opening date is the first day of this month: on the 17th, Today.AddDays(-17 + 1)
        ' goes back 16 days to the 1st.
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST-6", .OpeningDate = Today.AddDays(-Today.Day + 1), .StatementDate = Today, .OpeningBalance = 1000, .ClosingBalance = 1011, .BankAccountID = typAccount.ID}
        typStatement.Details = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = dicTypes(eDocumentReferenceType.ReconciliationExtra), .StatementDate = Today, ._ReconciliationExtra = typExtra}}
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)), typConnection.chlHandler.GetMessageHistory())
        Dim lExtraID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ReconciliationExtra]").Rows(0)("ID"))
        Dim lstJournalIDs As New List(Of Long)

        ' GenerateDistributions takes a table of extra IDs and fills lstJournalIDs; the progress
        ' bar and label are new controls that nothing displays.
        Assert.True(New clsDistributions_BankReconciliation(typConnection).GenerateDistributions(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ReconciliationExtra]"), lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
        ' The journal total is the full 11.00 received.
        Assert.Equal(11.0, typJournal.Amount)
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [Amount]")
        ' Ordered by amount: interest -10 first, GST -1, then the bank +11.
        Assert.Equal({lInterestID, lGSTID, typAccount.GL_AccountID}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
        ' The credits, -10 and -1, balance the bank's debit of 11.
        Assert.Equal({-10D, -1D, 11D}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
        ' Distribution moves the extra from entered to distributed.
        Assert.Equal(lDistributedID, clsReconciliationExtra.GetFMS_ReconciliationExtra(lExtraID, typConnection).StatusID)
        ' Cancelling the journal leaves the extra item to be distributed again.
        Assert.True(clsDistributions_BankReconciliation.CancelJournal(typJournal, typConnection))
        Assert.Equal(lEnteredID, clsReconciliationExtra.GetFMS_ReconciliationExtra(lExtraID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The listing for a statement date shows the account's receipts and creditor payments that are
    ''' dated on or before it, not yet reconciled and already numbered, each with its party, amount
    ''' column and reference type.
    ''' </summary>
    <Fact>
    Public Sub StatementListsTheAccountsUnreconciledReceiptsAndPaymentsUpToItsDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In the order the tests above add them: clsBankRecVariables keeps the IDs for the process.
        Dim dicTypes As Dictionary(Of eDocumentReferenceType, Long) = ReceivablesTests.AddBankRecParams(typConnection)
        Dim typAccount As cls_FMS_BankAccount = AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        ' R0001 is listed; R0002 is after the statement date, R0003 already reconciled, R0004 paid into another account, the draft not yet committed.
        For Each objReceipt In {New With {.No = "R0001", .Folio = "", .Date = #3/10/2026#, .Reconciled = 0, .AccountID = typAccount.ID},
                                New With {.No = "R0002", .Folio = "", .Date = #3/20/2026#, .Reconciled = 0, .AccountID = typAccount.ID},
                                New With {.No = "R0003", .Folio = "", .Date = #3/11/2026#, .Reconciled = 1, .AccountID = typAccount.ID},
                                New With {.No = "R0004", .Folio = "", .Date = #3/11/2026#, .Reconciled = 0, .AccountID = typAccount.ID + 1},
                                New With {.No = "", .Folio = "PR0001", .Date = #3/11/2026#, .Reconciled = 0, .AccountID = typAccount.ID}}
            ' Every receipt is 75.00 from the same debtor; only the number, folio, date,
            ' reconciled flag and account differ.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [BankAccountID], [TotalAmount], [ReconciliatedFlag]) VALUES (@No, @Folio, '', @Date, @DebtorID, @AccountID, 75, @Reconciled)",
                                                           New Hashtable From {{"@No", objReceipt.No}, {"@Folio", objReceipt.Folio}, {"@Date", objReceipt.Date}, {"@DebtorID", lDebtorID}, {"@AccountID", objReceipt.AccountID}, {"@Reconciled", objReceipt.Reconciled}}))
        Next
        ' The creditor payment of 40.00 on 12 March is before the 15 March statement date, so it
        ' is listed.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [FolioNo], [PaymentDate], [CreditorID], [BankAccountID], [TotalAmount]) VALUES ('CP0001', '', '2026-03-12', @CreditorID, @AccountID, 40)",
                                                       New Hashtable From {{"@CreditorID", lCreditorID}, {"@AccountID", typAccount.ID}}))

        ' The listing is for 15 March, which leaves out R0002 dated 20 March.
        Dim dtvLines As DataView = clsBankReconciliation.GetBankReconciliationDataview(#3/15/2026#, typAccount.ID, typConnection)

        ' Only R0001 and CP0001 are listed, receipt first.
        Assert.Equal({"R0001", "CP0001"}, dtvLines.Cast(Of DataRowView).Select(Function(r) CStr(r("Reference"))).ToArray())
        Assert.Equal({"Acme Stores", "Bolt Supplies"}, dtvLines.Cast(Of DataRowView).Select(Function(r) CStr(r("CreditorDebtor"))).ToArray())
        ' A receipt's amount shows under Deposit and a payment's as 0 there.
        Assert.Equal({75D, 0D}, dtvLines.Cast(Of DataRowView).Select(Function(r) CDec(r("Deposit"))).ToArray())
        ' A payment's amount shows under Withdrawal and a receipt's as 0 there.
        Assert.Equal({0D, 40D}, dtvLines.Cast(Of DataRowView).Select(Function(r) CDec(r("Withdrawal"))).ToArray())
        ' Each line carries the reference type of its document, as returned by AddBankRecParams.
        Assert.Equal({dicTypes(eDocumentReferenceType.Debtor_Receipt), dicTypes(eDocumentReferenceType.Creditor_Payment)}, dtvLines.Cast(Of DataRowView).Select(Function(r) CLng(r("ReferenceTypeID"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A new statement opens at the closing balance of the account's latest committed, uncancelled
    ''' statement on or before its date, and the opening date is the day after that statement.
    ''' </summary>
    <Fact>
    Public Sub NewStatementOpensAtTheClosingBalanceOfTheAccountsLastCommittedStatement()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' In the order the tests above add them: clsBankRecVariables keeps the IDs for the process.
        ReceivablesTests.AddBankRecParams(typConnection)
        clsBankRecVariables.Initialise(typConnection)
        Dim lEnteredID As Long = clsParamVar.GetClass(typConnection, "BANK_RECONCILIATION_STATUS", ManageParameters.ReturnTypes.Code, "ENTERED").ID
        Dim lCancelledID As Long = clsParamVar.GetClass(typConnection, "BANK_RECONCILIATION_STATUS", ManageParameters.ReturnTypes.Code, "CANCELLED").ID
        ' February's statement closed at 1,000.00; March's was cancelled, a later one is still a draft, another is of account 2.
        For Each objStatement In {New With {.Folio = "", .Date = #2/28/2026#, .Closing = 1000D, .StatusID = lEnteredID, .AccountID = 1L},
                                  New With {.Folio = "", .Date = #3/15/2026#, .Closing = 1500D, .StatusID = lCancelledID, .AccountID = 1L},
                                  New With {.Folio = "PBR0001", .Date = #3/20/2026#, .Closing = 1600D, .StatusID = lEnteredID, .AccountID = 1L},
                                  New With {.Folio = "", .Date = #3/10/2026#, .Closing = 700D, .StatusID = lEnteredID, .AccountID = 2L}}
            ' Statements are inserted directly with their folio, date, closing balance, account
            ' and status; a non-empty folio marks the draft.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BankReconciliation] ([FolioNo], [ReconciliationNo], [StatementNo], [StatementDate], [ClosingBalance], [BankAccountID], [StatusID]) VALUES (@Folio, '', 'ST', @Date, @Closing, @AccountID, @StatusID)",
                                                           New Hashtable From {{"@Folio", objStatement.Folio}, {"@Date", objStatement.Date}, {"@Closing", objStatement.Closing}, {"@AccountID", objStatement.AccountID}, {"@StatusID", objStatement.StatusID}}))
        Next
        Dim bFound As Boolean
        ' bFound and dteOpening are filled by the call below.
        Dim dteOpening As Date

        ' For account 1 up to 31 March: the cancelled 15 March statement, the 20 March draft and
        ' account 2's statement are passed over, leaving February's 1,000.00.
        Assert.Equal(1000D, clsBankReconciliation.GetLastStatementClosingBalance(bFound, 1, #3/31/2026#, dteOpening, typConnection))

        Assert.True(bFound)
        ' The opening date is the day after February's 28 February statement, 1 March.
        Assert.Equal(#3/1/2026#, dteOpening)
        ' Before February's statement, the account has none.
        Assert.Equal(0D, clsBankReconciliation.GetLastStatementClosingBalance(bFound, 1, #2/1/2026#, dteOpening, typConnection))
        Assert.False(bFound)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
