''' <summary>Finance, opening balances: a debtor's or creditor's documents loaded at go-live and posted into their ledger; on the stand-in database.</summary>
Public Class OpeningBalanceTests

    <Fact>
    Public Sub CreditorsOpeningDocumentsArePostedToItsLedgerOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' March is the only open period, and every posted row is expected to carry its ID.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        ' The expected transaction and document type IDs are the Param rows whose NumField1 holds
        ' the initial-loading enum values.
        Dim lTxnTypeID As Long = clsParamVar.GetID(typConnection, "CREDITOR_TXN_RECORD_TYPE", eCreditorTransactionRecordType.InitialLoading, ManageParameters.ReturnTypes.NumField1)
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Creditor_InitialLoading, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        ' Identity is read straight after the insert, so it returns the new creditor's ID.
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        Dim typLoads() As cls_FMS_CreditorInitialLoad = {
            New cls_FMS_CreditorInitialLoad With {.CreditorID = lCreditorID, .Reference = "INV-1", .Description = "Old invoice", .TranDate = #3/2/2026#, .DueDate = #4/1/2026#, .Amount = 300},
            New cls_FMS_CreditorInitialLoad With {.CreditorID = lCreditorID, .Reference = "INV-2", .Description = "Old invoice", .TranDate = #3/3/2026#, .DueDate = #4/2/2026#, .Amount = 200}}

        Assert.True(clsCreditorInitialLoad.SaveCreditorInitialLoad(lCreditorID, typLoads, typConnection))
        Dim dtlLoads As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInitialLoad] ORDER BY [ID]")
        Assert.Equal(2, dtlLoads.Rows.Count)
        Dim dtvPeriods As DataView = Nothing
        ' The same period view variable is handed to both posting runs; the message history is
        ' passed as the assertion's message, so a failure shows what was reported.
        Assert.True(clsCreditorInitialLoad.UpdateLoading(dtlLoads, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TransactionTypeID], [DocumentTypeID], [TransactionAmount], [GLPeriodID] FROM [FMS_CreditorTransaction] ORDER BY [ID]")
        Assert.Equal(2, dtaLedger.Rows.Count)
        ' Rows are ordered by ID, so row 0 is INV-1, which carries 300 and the initial-loading
        ' types.
        Assert.Equal(lTxnTypeID, CLng(dtaLedger.Rows(0)("TransactionTypeID")))
        Assert.Equal(lDocTypeID, CLng(dtaLedger.Rows(0)("DocumentTypeID")))
        Assert.Equal(300D, CDec(dtaLedger.Rows(0)("TransactionAmount")))
        Assert.Equal(lPeriodID, CLng(dtaLedger.Rows(1)("GLPeriodID")))
        ' The balance is the sum of the two documents: 300 + 200 = 500.
        Assert.Equal(500.0, clsCreditor.GetCreditor(lCreditorID, typConnection, False).CurrentBalance)
        ' The load row is flagged as updated once posted, and that flag is what lets the second
        ' run pass over it.
        Assert.Equal(DBConnector.YesNoType.Yes, CType(clsCreditorInitialLoad.GetFMS_CreditorInitialLoad(CLng(dtlLoads.Rows(0)("ID")), typConnection).IsUpdated, DBConnector.YesNoType))
        ' Two audit rows exist after the first run; the second run below must leave the count at
        ' 2.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [AuditLog]").Rows.Count)
        ' Posted documents are not posted again, nor logged as edited.
        Assert.True(clsCreditorInitialLoad.UpdateLoading(dtlLoads, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection))
        ' Still two ledger rows, so neither document was posted twice.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorTransaction]").Rows.Count)
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [AuditLog]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorsOpeningDocumentsOfADayWithoutAnOpenPeriodAreNotPosted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        LedgerTests.AddOpenMarch(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C001', 'Bolt Supplies')"))
        Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
        ' Both documents are dated after March, the only open period.
        Dim typLoads() As cls_FMS_CreditorInitialLoad = {
            New cls_FMS_CreditorInitialLoad With {.CreditorID = lCreditorID, .Reference = "INV-1", .Description = "Old invoice", .TranDate = #4/2/2026#, .DueDate = #5/1/2026#, .Amount = 300},
            New cls_FMS_CreditorInitialLoad With {.CreditorID = lCreditorID, .Reference = "INV-2", .Description = "Old invoice", .TranDate = #4/2/2026#, .DueDate = #5/1/2026#, .Amount = 200}}
        Assert.True(clsCreditorInitialLoad.SaveCreditorInitialLoad(lCreditorID, typLoads, typConnection))
        Dim dtvPeriods As DataView = Nothing

        ' The result is not checked, because this run is expected to report a problem; the test
        ' checks what was posted and the message recorded.
        clsCreditorInitialLoad.UpdateLoading(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInitialLoad] ORDER BY [ID]"), New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection)

        ' With no open period for the document date, nothing reaches the ledger and the balance
        ' stays at 0.
        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorTransaction]").Rows.Count)
        Assert.Equal(0.0, clsCreditor.GetCreditor(lCreditorID, typConnection, False).CurrentBalance)
        ' The message history records the key frmCreditorInitialLoadUpdate_1 when a document has
        ' no open period.
        Assert.Contains("frmCreditorInitialLoadUpdate_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorsOpeningDocumentsArePostedToItsLedger()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores"}
        ' InsertDebtor fills typDebtor.ID, which the load rows and the later reads use.
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        Dim typLoads() As cls_FMS_DebtorInitialLoad = {New cls_FMS_DebtorInitialLoad With {.DebtorID = typDebtor.ID, .Reference = "S-900", .Description = "Old invoice", .TranDate = #3/4/2026#, .DueDate = #4/3/2026#, .Amount = 440}}

        Assert.True(clsDebtorInitialLoad.SaveDebtorInitialLoad(typDebtor.ID, typLoads, typConnection))
        ' Only one load row exists, so no ORDER BY is needed.
        Dim dtlLoads As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorInitialLoad]")
        Dim dtvPeriods As DataView = Nothing
        Assert.True(clsDebtorInitialLoad.UpdateLoading(dtlLoads, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim dtaLedger As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TransactionAmount], [GLPeriodID], [ClosingBalanceAmount] FROM [FMS_DebtorTransaction]")
        ' Assert.Single also requires exactly one ledger row, carrying the 440.
        Assert.Equal(440D, CDec(Assert.Single(dtaLedger.Rows)("TransactionAmount")))
        Assert.Equal(lPeriodID, CLng(dtaLedger.Rows(0)("GLPeriodID")))
        ' The debtor's balance equals the one document's 440.
        Assert.Equal(440.0, clsDebtor.GetDebtor(typDebtor.ID, typConnection, True).CurrentBalance)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A posted document run again is skipped, and no edit is logged for it.
        Assert.True(clsDebtorInitialLoad.UpdateLoading(dtlLoads, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection))
        ' The whole audit log holds a single row after both runs.
        Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [AuditLog]").Rows)
    End Sub

    <Fact>
    Public Sub DebtorsOpeningDocumentsOfADayWithoutAnOpenPeriodAreNotPosted()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        LedgerTests.AddOpenMarch(typConnection)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores"}
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        ' Both documents are dated after March, the only open period.
        Dim typLoads() As cls_FMS_DebtorInitialLoad = {
            New cls_FMS_DebtorInitialLoad With {.DebtorID = typDebtor.ID, .Reference = "S-900", .Description = "Old invoice", .TranDate = #4/2/2026#, .DueDate = #5/1/2026#, .Amount = 440},
            New cls_FMS_DebtorInitialLoad With {.DebtorID = typDebtor.ID, .Reference = "S-901", .Description = "Old invoice", .TranDate = #4/2/2026#, .DueDate = #5/1/2026#, .Amount = 60}}
        Assert.True(clsDebtorInitialLoad.SaveDebtorInitialLoad(typDebtor.ID, typLoads, typConnection))
        Dim dtvPeriods As DataView = Nothing

        ' As in the creditor case, the result is not checked; what was posted and the message
        ' recorded are checked instead.
        clsDebtorInitialLoad.UpdateLoading(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorInitialLoad] ORDER BY [ID]"), New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection)

        Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_DebtorTransaction]").Rows.Count)
        ' Neither 440 nor 60 is posted, so the balance stays at 0.
        Assert.Equal(0.0, clsDebtor.GetDebtor(typDebtor.ID, typConnection, True).CurrentBalance)
        Assert.Contains("frmDebtorInitialLoadUpdate_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
