''' <summary>Finance, what the screens load and look up: a creditor's open documents offered for payment with what the payment being edited already allocates; bank statements found, numbered and their status changed; a debtor's branches and fields; a GL account's month and its locations' movements; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    <Fact>
    Public Sub CreditorsOpenDocumentsAreOfferedForPaymentWithWhatThePaymentAlreadyAllocates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddAutoNumber(typConnection, "CREDITOR_INVOICE", "FMS_CreditorInvoice", "InvoiceNo", "CI")
        Dim lInvoiceDocTypeID As Long = AddParam(typConnection, "DOCUMENT_REF_TYPE", "CINV", eDocumentReferenceType.Creditor_Invoice)
        Dim lCreditorID As Long
        Dim typInvoice As cls_FMS_CreditorInvoice = PayablesTests.PostedInvoice(typConnection, lInvoiceDocTypeID, 3, lCreditorID)
        Dim hshCreditor As New Hashtable From {{"@Creditor", lCreditorID}, {"@DocType", lInvoiceDocTypeID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorTransaction] ([DocumentTypeID], [DocumentReferenceID], [CreditorID], [RecordDate], [TransactionAmount], [OriginalAmount], [ClosingBalanceAmount], [GLPeriodID_FullyPaid_Allocated]) VALUES (@DocType, 99, @Creditor, '2026-03-02', 50, 50, 0, 3)", hshCreditor))
        Dim lPaymentID As Long = AddPaymentHeader(typConnection, "FMS_CreditorPaymentsHeader", "[FolioNo], [CreditorID], [BatchReferenceNo]", "'F3', " & lCreditorID & ", ''")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@Payment, @DocType, @Invoice, 40)",
                                                       New Hashtable From {{"@Payment", lPaymentID}, {"@DocType", lInvoiceDocTypeID}, {"@Invoice", typInvoice.ID}}))
        Dim grdGrid As New ICSGrid.StdGrid

        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, lCreditorID, lPaymentID, #3/31/2026#, typConnection))
        Dim drvDocument As DataRowView = Assert.Single(CType(grdGrid.DataSource, DataView).Cast(Of DataRowView))
        Assert.Equal("Bolt Supplies", drvDocument("Creditor").ToString())
        Assert.Equal("CINV", drvDocument("DocType").ToString())
        Assert.Equal(typInvoice.ID, CLng(drvDocument("DocRefID")))
        Assert.Equal(110D, CDec(drvDocument("BalanceOutstanding")))
        Assert.Equal(40D, CDec(drvDocument("AmountPaid_Allocated")))
        Assert.Equal(70D, CDec(drvDocument("NewBalance")))
        Assert.Equal(1, CInt(drvDocument("Select")))
        ' Another payment allocates nothing yet; documents recorded after the date, or no creditor, give none.
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, lCreditorID, lPaymentID + 1, #3/31/2026#, typConnection))
        Assert.Equal(0, CInt(CType(grdGrid.DataSource, DataView)(0)("Select")))
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, lCreditorID, lPaymentID, #3/4/2026#, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.True(clsCreditorPayment.LoadCreditorTxnToGrid(grdGrid, 0, 0, #3/31/2026#, typConnection))
        Assert.Equal(0, CType(grdGrid.DataSource, DataView).Count)
        Assert.True(CType(grdGrid.DataSource, DataView).Table.Columns.Contains("NewBalance"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BankStatementIsFoundByItsAccountItsStatusChangedFromTheExpectedOneAndTheNextStatementNumberGiven()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The reconciliation variables are loaded once a process: the parameters come in the order the other statement tests add them.
        AddAutoNumber(typConnection, "BANK_RECONCILIATION", "FMS_BankReconciliation", "ReconciliationNo", "BR")
        ReceivablesTests.AddBankRecParams(typConnection)
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        clsBankRecVariables.Initialise(typConnection)
        AddAutoNumber(typConnection, "BANK_RECONCILIATION_STATEMENTNO", "FMS_BankReconciliation", "StatementNo", "ST")
        Dim lBalancedID As Long = AddParam(typConnection, "BANK_RECONCILIATION_STATUS", "BALANCED", eBankReconciliationStatus.Balanced)
        Dim typStatement As New cls_FMS_BankReconciliation With {.StatementNo = "ST0001", .OpeningDate = #3/1/2026#, .StatementDate = #3/31/2026#, .OpeningBalance = 1000, .ClosingBalance = 1000, .BankAccountID = typAccount.ID}
        typStatement.Details = {}
        Assert.True(clsCommonFunctions.CompleteTransaction(typConnection, clsBankReconciliation.GetSQL_InsertBankReconciliation(typStatement, typConnection)))

        Dim lStatementID As Long = clsBankReconciliation.GetBankReconciliationID(" WHERE [BankAccountID] = " & typAccount.ID, typConnection)
        Assert.NotEqual(0L, lStatementID)
        Assert.Equal(0L, clsBankReconciliation.GetBankReconciliationID(" WHERE [BankAccountID] = " & typAccount.ID + 1, typConnection))
        Assert.Equal(DBConnector.TrueFalseErrorType.True, clsBankReconciliation.IsExistBankRecociliation(" WHERE [StatementNo] = 'ST0001'", typConnection))
        Assert.Equal(DBConnector.TrueFalseErrorType.False, clsBankReconciliation.IsExistBankRecociliation(" WHERE [StatementNo] = 'ST0002'", typConnection))
        Assert.Equal("ST0002", clsBankReconciliation.GetStatementNo_AutoNumber(typAccount.ID, typConnection))
        Dim lEnteredID As Long = clsBankReconciliation.GetBankReconciliation(lStatementID, False, typConnection).StatusID
        Assert.True(clsBankReconciliation.ChangeBankRecStatus(lStatementID, lBalancedID, lEnteredID, typConnection))
        Assert.Equal(lBalancedID, clsBankReconciliation.GetBankReconciliation(lStatementID, False, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorsBranchesAreCountedAndListedAndItsFieldsRead()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lParentID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ABN], [IsParent]", "'D001', 'Acme Stores', '51 824 753 556', 1")
        Dim lNorthID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ABN], [ParentID]", "'D002', 'Acme North', '', " & lParentID)
        Dim lSouthID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName], [ABN], [ParentID]", "'D003', 'Acme South', '', " & lParentID)

        Assert.Equal(2L, clsDebtor.GetTotalChildDebtor(lParentID, typConnection))
        Assert.Equal(0L, clsDebtor.GetTotalChildDebtor(lNorthID, typConnection))
        Assert.Equal({lNorthID, lSouthID}, clsDebtor.GetDebtorChildList(lParentID, typConnection).OrderBy(Function(l) l).ToArray())
        Assert.Empty(clsDebtor.GetDebtorChildList(lSouthID, typConnection))
        Assert.Equal("51 824 753 556", clsDebtor.GetDebtorABN(lParentID, typConnection))
        Assert.Equal("Acme North", clsDebtor.GetDebtorField("DebtorName", lNorthID, typConnection))
        Assert.Equal("", clsDebtor.GetDebtorField("DebtorName", lSouthID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLAccountsMonthIsFoundAndItsLocationsMovementsSummed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim lAccountID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        Dim lHeadOfficeID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lBranchID As Long = LedgerTests.AddLocation(typConnection, "BR")
        For Each objMovement In {New With {.Location = lHeadOfficeID, .Amount = 250D}, New With {.Location = lBranchID, .Amount = 40D}}
            Assert.True(typConnection.dbcConnector.ExecSQL(clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(New cls_FMS_GL_MonthlyMovement With {.GLLocationID = objMovement.Location, .GLAccountID = lAccountID, .GLPeriodID = lPeriodID, .MTDMovementAmount = objMovement.Amount}, typConnection)))
        Next

        Dim typMonth As cls_FMS_GL_MonthlyMovement = clsGLMonthlyMovement.GetFMS_GL_MonthlyMovement(" WHERE [GLAccountID] = " & lAccountID & " AND [GLLocationID] = " & lBranchID, typConnection)
        Assert.Equal(40D, CDec(typMonth.MTDMovementAmount))
        Assert.Equal(lPeriodID, clsGLMonthlyMovement.GetFMS_GL_MonthlyMovement(typMonth.ID, typConnection).GLPeriodID)
        Assert.Equal(290.0, clsGLMonthlyMovement.GetFMS_GL_MonthlyMovementConsol(" WHERE [GLAccountID] = " & lAccountID & " AND [GLPeriodID] = " & lPeriodID, typConnection))
        Assert.Equal(0.0, clsGLMonthlyMovement.GetFMS_GL_MonthlyMovementConsol(" WHERE [GLAccountID] = " & lAccountID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
