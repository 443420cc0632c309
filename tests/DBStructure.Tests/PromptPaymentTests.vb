''' <summary>Finance, prompt payments: payments made without a supplier invoice, with their lines, GL distribution and cheque; on the stand-in database.</summary>
Public Class PromptPaymentTests

    ''' <summary>A payment of 110.00 (10.00 of it tax) to a plumber, by cheque 000100 of a new bank account.</summary>
    Friend Shared Function NewPayment(ByVal typConnection As clsConnectionVars, ByRef lChequeID As Long) As cls_FMS_PromptPayment
        Dim lAvailableID As Long = clsParamVar.GetID(typConnection, "CHEQUE_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        Dim typCheque As New cls_ChequeRegister With {.ChequeNo = "000100", .BankAccountID = typAccount.ID, .StatusID = lAvailableID}
        Assert.True(clsCheque.InsertCheque(typCheque, typConnection))
        ' Takes the highest cheque ID to be the cheque InsertCheque just added. This holds only if
        ' no other cheque is inserted between the two calls. The ID goes back to the caller
        ' through the ByRef parameter and is also set on the payment.
        lChequeID = typConnection.dbcConnector.GetDataTable("SELECT MAX([ID]) FROM [FMS_ChequeRegister]").Rows(0)(0)
        ' The Amount of 110 equals the single line's Amount and the sum of the two distribution
        ' lines (100 + 10). PaymentRef repeats the cheque number.
        Dim typPayment As New cls_FMS_PromptPayment With {.PayeeName = "Quick Plumbing", .BankAccountID = typAccount.ID, .Amount = 110, .PaymentRef = "000100",
            .PaymentDate = #3/12/2026#, .ChequeID = lChequeID, .DateEntered = #3/12/2026#}
        typPayment.Address = New cls_Address With {.Address = "3 Pipe Lane", .Suburb = "Riverton", .Postcode = "3000"}
        typPayment.Lines = {New cls_FMS_PromptPaymentLine With {.Reference = "INV 55", .Description = "Leak repair", .Amount = 110, .GSTAmount = 10, .InvoiceDate = #3/10/2026#}}
        ' The distribution splits the 110.00 into 100 for account 61 and 10 for account 22. The 10
        ' equals the line's GSTAmount. The second test expects these two amounts as the journal's
        ' debit lines.
        typPayment.DistLines = {New cls_FMS_PromptPaymentDist With {.GL_AccountID = 61, .Description = "Repairs", .Amount = 100},
                                New cls_FMS_PromptPaymentDist With {.GL_AccountID = 22, .Description = "GST", .Amount = 10}}
        Return typPayment
    End Function

    <Fact>
    Public Sub PromptPaymentIsNumberedSavedWithItsLinesAndUsesItsCheque()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The inner AddParam result is passed as an argument to the outer call, so the TAX
        ' parameter must exist before the BAS_DEFAULT_TAX parameter that refers to it.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        ' Payment status IDs are looked up by the enum value held in NumField1. Entered goes on
        ' the new payment, and Cancelled is compared with the status after CancelPayment.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        Dim lChequeID As Long
        Dim typPayment As cls_FMS_PromptPayment = NewPayment(typConnection, lChequeID)
        typPayment.StatusID = lEnteredID

        ' Passes the handler's message history as the assertion message, so a failed insert shows
        ' what was logged.
        Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim typRead As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection, True)

        ' The first payment on an empty table is numbered PP0001.
        Assert.Equal("PP0001", typRead.PaymentNo)
        Assert.Equal("Quick Plumbing", typRead.PayeeName)
        Assert.Equal("3 Pipe Lane", typRead.Address.Address)
        Assert.Equal(10D, Assert.Single(typRead.Lines).GSTAmount)
        Assert.Equal(2, typRead.DistLines.Length)
        ' The cheque is used by the payment, for its amount.
        Dim typCheque As cls_ChequeRegister = clsCheque.GetCheque(lChequeID, typConnection)
        ' Saving the payment links the cheque to it, gives the cheque the payment's 110.00 and
        ' sets the cheque's status to Used.
        Assert.Equal(typPayment.ID, typCheque.PromptPaymentID)
        Assert.Equal(110.0, typCheque.Amount)
        Assert.Equal(CLng(clsChequeStatusVar.GetValue(eChequeStatus.Used, typConnection)), typCheque.StatusID)
        ' A payment never distributed is cancelled outright, and cannot be cancelled twice.
        Assert.True(clsPromptPayment.CancelPayment(typPayment.ID, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The second argument is Nothing here. The payment was never distributed, so the first
        ' cancel succeeds, sets Cancelled and logs no message.
        Assert.Equal(lCancelledID, clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A payment already cancelled is refused: CancelPayment returns False and logs the message
        ' keyed clsPromptPayment_1.
        Assert.False(clsPromptPayment.CancelPayment(typPayment.ID, Nothing, typConnection))
        Assert.Contains("clsPromptPayment_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PromptPaymentsAreDistributedAgainstTheBankAndReopenedWhenTheJournalIsCancelled()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The parameters in the order the test above adds them: the payment statuses are kept for the process.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        ' Only the Entered status is needed here. The distribution itself moves the payment on
        ' through DistributedFlag, not through StatusID.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lPeriodID As Long = DistributionTests.AddDistributionSetUp(typConnection)
        Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 16, ManageParameters.ReturnTypes.NumField1)
        Dim lChequeID As Long
        Dim typPayment As cls_FMS_PromptPayment = NewPayment(typConnection, lChequeID)
        typPayment.StatusID = lEnteredID
        typPayment.PaymentDate = Today
        typPayment.GLPeriodID = lPeriodID
        Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The bank account's GL account is the account the journal's credit line is expected to
        ' use.
        Dim lBankGLAccountID As Long = clsBankAccount.GetFMS_BankAccount(typPayment.BankAccountID, typConnection).GL_AccountID
        Dim lstJournalIDs As New List(Of Long)

        ' Every row of FMS_PromptPayment is passed as a payment to distribute, and there is only
        ' one here. The new journal IDs are added to lstJournalIDs. The progress bar and label are
        ' fresh controls that are never shown.
        Assert.True(New clsDistributions_PromptPayment().GenerateDistributions(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PromptPayment]"), lstJournalIDs, New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typJournal As cls_FMS_JournalHeader = clsJournalHeader.GetFMS_JournalHeader(Assert.Single(lstJournalIDs), typConnection)
        ' Assert.Single proves that one payment yields exactly one journal, whose Amount is the
        ' payment's 110.00.
        Assert.Equal(110.0, typJournal.Amount)
        Assert.Equal(lPeriodID, typJournal.GL_PeriodID)
        ' Repairs and GST debited from the payment's lines, the bank credited with the whole payment.
        Dim dtaLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount] FROM [FMS_JournalDetail] WHERE [JournalHeaderID] = " & typJournal.ID & " ORDER BY [Amount]")
        ' Ordering by Amount gives -110 (the bank credit), then 10 and 100. The accounts therefore
        ' come out as the bank's, 22 and 61. The debits of 10 + 100 balance the credit of 110.
        Assert.Equal({lBankGLAccountID, 22L, 61L}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("GL_AccountID"))).ToArray())
        Assert.Equal({-110D, 10D, 100D}, dtaLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray())
        Assert.Equal(lDocTypeID, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentTypeID] FROM [FMS_DistributionDetail]").Rows(0)(0)))
        ' Distribution sets the payment's DistributedFlag to 1.
        Assert.Equal(1, clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection).DistributedFlag)
        ' Cancelling the journal leaves the payment to be distributed again.
        Assert.True(clsDistributions_PromptPayment.CancelJournal(typJournal, typConnection))
        ' After the journal is cancelled the flag is back to 0, so the payment would be picked up
        ' by the next distribution run.
        Assert.Equal(0, clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection).DistributedFlag)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
