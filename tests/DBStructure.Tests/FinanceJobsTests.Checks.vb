''' <summary>Finance, the checks and flags the screens call on their own: supplier invoices found as duplicates, approved, released and marked printed; supplier payments' numbers, cheques, flags and prepayments; customer receipts' prepayments and pro-forma deposits; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    ''' <summary>Saves a supplier invoice of the creditor under the given number and reference; returns its ID.</summary>
    Private Shared Function SavedSupplierInvoice(ByVal typConnection As clsConnectionVars, ByVal lCreditorID As Long, ByVal sInvoiceNo As String, ByVal sInvoiceRef As String, Optional ByVal sReference As String = "") As Long
        Dim typInvoice As New cls_FMS_CreditorInvoice With {.CreditorID = lCreditorID, .InvoiceNo = sInvoiceNo, .InvoiceRef = sInvoiceRef, .Reference = sReference,
            .InvoiceDate = #3/5/2026#, .DueDate = #4/4/2026#, .GrossAmount = 110, .TaxAmount = 10, .NettAmount = 100, .ExchangeRate = 1,
            .InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 61, .Description = "Freight", .Amount = 100}}}
        Assert.True(clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection))
        Return typInvoice.ID
    End Function

    <Fact>
    Public Sub SupplierInvoiceIsFoundAsADuplicateByItsNumberOrReferenceUnlessCancelledOrItself()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lID As Long = SavedSupplierInvoice(typConnection, 4, "CI0001", "SUP-881", "PO 12")
        Dim lCancelledID As Long = SavedSupplierInvoice(typConnection, 4, "CI0002", "SUP-882")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorInvoice] SET [StatusID] = @Status WHERE [ID] = @ID",
                                                       New Hashtable From {{"@Status", clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)}, {"@ID", lCancelledID}}))

        Assert.True(clsCreditorInvoice.IsExistInvoice("CI0001", 0, 4, typConnection))
        Assert.False(clsCreditorInvoice.IsExistInvoice("CI0001", lID, 4, typConnection))
        Assert.False(clsCreditorInvoice.IsExistInvoice("CI0001", 0, 5, typConnection))
        Assert.True(clsCreditorInvoice.IsExistInvoice("SUP-881", 0, 4, typConnection, True))
        Assert.False(clsCreditorInvoice.IsExistInvoice("CI0002", 0, 4, typConnection))
        Assert.True(clsCreditorInvoice.CheckInvoiceRefExists("SUP-881", 4, 0, typConnection))
        Assert.False(clsCreditorInvoice.CheckInvoiceRefExists("SUP-881", 4, lID, typConnection))
        Assert.False(clsCreditorInvoice.CheckInvoiceRefExists("SUP-882", 4, 0, typConnection))
        Assert.Equal(lID, clsCreditorInvoice.GetInvoiceID("CI0001", 4, typConnection))
        Assert.Equal(0L, clsCreditorInvoice.GetInvoiceID("CI0002", 4, typConnection))
        ' The order reference counts every invoice, and only filters by creditor and the invoice left out when they are given.
        Assert.True(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection))
        Assert.True(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection, 4))
        Assert.False(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection, 5))
        Assert.False(clsCreditorInvoice.IsExist_CreditorReference("PO 12", typConnection, 4, lID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UpdatedSupplierInvoicesAreApprovedReleasedFromHoldAndMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddParam(typConnection, "RECORD_LOCK_TYPE", "CRED_INV", eRecordLockType.CreditorInvoice)
        Dim lUpdatedID As Long = SavedSupplierInvoice(typConnection, 4, "CI0001", "SUP-881")
        Dim lEnteredID As Long = SavedSupplierInvoice(typConnection, 4, "CI0002", "SUP-882")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorInvoice] SET [InvoiceUpdated] = 1, [PaymentHoldID] = 7 WHERE [ID] = @ID", New Hashtable From {{"@ID", lUpdatedID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_CreditorInvoice] SET [PaymentHoldID] = 7 WHERE [ID] = @ID", New Hashtable From {{"@ID", lEnteredID}}))
        Dim lstIDs As New List(Of Long) From {lUpdatedID, lEnteredID}

        Assert.True(clsCreditorInvoice.ApproveInvoicesForPayment(lstIDs, typConnection))
        Assert.True(clsCreditorInvoice.RemovePaymentHoldForInvoices(lstIDs, typConnection))
        Assert.True(clsCreditorInvoice.SetInvoicePrinted(lstIDs, typConnection))
        Assert.True(clsCreditorInvoice.SetInvoicePrinted(lEnteredID, typConnection, False))

        Dim typUpdated As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lUpdatedID, typConnection, False)
        Dim typEntered As cls_FMS_CreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lEnteredID, typConnection, False)
        Assert.Equal(DBConnector.YesNoType.Yes, typUpdated.PaymentApprovedFlag)
        Assert.Equal(typConnection.chlHandler.UserID, typUpdated.ApprovedbyID)
        Assert.Equal(DBConnector.YesNoType.No, typEntered.PaymentApprovedFlag)
        Assert.Equal(0L, typUpdated.PaymentHoldID)
        Assert.Equal(0L, typEntered.PaymentHoldID)
        Assert.Equal(1L, typUpdated.InvoicePrinted)
        Assert.Equal(0L, typEntered.InvoicePrinted)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupplierPaymentGivesItsNumbersChequeUseFlagsAndTheDocumentsItPrepaysOrPaid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaymentID As Long = AddPaymentHeader(typConnection, "FMS_CreditorPaymentsHeader", "[PaymentNo], [FolioNo], [ChequeID], [BatchReferenceNo]", "'CP0001', 'F12', 31, ''")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsLines] ([CreditorPaymentsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ID, 2, 61, 110)", New Hashtable From {{"@ID", lPaymentID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorTransaction] ([DocumentTypeID], [DocumentReferenceID], [TransactionAmount], [GLPeriodID_FullyPaid_Allocated]) VALUES (2, 61, 110, 3), (2, 62, 50, 0)"))

        Assert.Equal("CP0001", clsCreditorPaymentsHeader.GetPaymentNo(lPaymentID, typConnection))
        Assert.Equal("F12", clsCreditorPaymentsHeader.GetFolioNo(lPaymentID, typConnection))
        Assert.True(clsCreditorPaymentsHeader.IsChequeUsed(31, 0, typConnection))
        Assert.False(clsCreditorPaymentsHeader.IsChequeUsed(31, lPaymentID, typConnection))
        Assert.True(clsCreditorPayment.IsExistPrePaymentLine(2, 61, 0, typConnection))
        Assert.False(clsCreditorPayment.IsExistPrePaymentLine(2, 61, lPaymentID, typConnection))
        Assert.False(clsCreditorPayment.IsExistPrePaymentLine(2, 62, 0, typConnection))
        Assert.True(clsCreditorPayment.IsTransactionFullyPaid(61, 2, typConnection))
        Assert.False(clsCreditorPayment.IsTransactionFullyPaid(62, 2, typConnection))
        clsCreditorPayment.UpdateRemittanceFlag(lPaymentID, typConnection)
        clsCreditorPayment.UpdateVoucherFlag(lPaymentID, typConnection)
        Dim typRead As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lPaymentID, typConnection)
        Assert.Equal(1, CInt(typRead.RemittancePrinted))
        Assert.Equal(1, CInt(typRead.VoucherPrinted))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Adds a payment or receipt header with the given columns; returns its ID.</summary>
    Private Shared Function AddPaymentHeader(ByVal typConnection As clsConnectionVars, ByVal sTable As String, ByVal sColumns As String, ByVal sValues As String) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [" & sTable & "] (" & sColumns & ") VALUES (" & sValues & ")"))
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub CustomerReceiptGivesTheDocumentsItPrepaysOrPaidAndAProFormaInvoicesEnteredDeposits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
        Dim lCorrectedID As Long = clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lReceiptID As Long = AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0001', 'F7', '2026-03-10', 40, 9, " & lEnteredID)
        AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0002', '', '2026-03-10', 60, 9, " & lEnteredID)
        AddPaymentHeader(typConnection, "FMS_CashReceiptsHeader", "[ReceiptNo], [FolioNo], [ReceiptDate], [TotalAmount], [ProFormaInvoiceID], [StatusID]", "'CR0003', 'F8', '2026-03-01', 500, 9, " & lCorrectedID)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ID, 1, 71, 40)", New Hashtable From {{"@ID", lReceiptID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_DebtorTransaction] ([DocumentTypeID], [DocumentReferenceID], [TransactionAmount], [GLPeriodID_FullyPaid_Allocated]) VALUES (1, 71, 40, 3), (1, 72, 50, 0)"))

        Assert.True(clsCashReceipt.IsExistPreReceiptLine(1, 71, 0, typConnection))
        Assert.False(clsCashReceipt.IsExistPreReceiptLine(1, 71, lReceiptID, typConnection))
        Assert.True(clsCashReceipt.IsTransactionFullyPaid(71, 1, typConnection))
        Assert.False(clsCashReceipt.IsTransactionFullyPaid(72, 1, typConnection))
        Assert.Equal(100D, clsCashReceipt.GetTotalDepositForProFormaInvoice(9, typConnection))
        Assert.Equal(0D, clsCashReceipt.GetTotalDepositForProFormaInvoice(10, typConnection))
        Assert.Equal(#3/10/2026#, clsCashReceipt.GetLastProFormaDepositDate(9, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditorTiedToACreditCardAccountIsInUseForAnyOtherAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCardID As Long = AddPaymentHeader(typConnection, "FMS_BankAccount", "[Code], [CreditorID]", "'VISA', 8")

        Assert.True(clsBankAccount.IsCreditorUsed(8, 0, typConnection))
        Assert.False(clsBankAccount.IsCreditorUsed(8, lCardID, typConnection))
        Assert.False(clsBankAccount.IsCreditorUsed(9, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
