''' <summary>Finance, records saved, changed and found one at a time through their classes' own calls: opening balance lines, GL mapping lines, payment adjustments, receipt lines, invoice finance lines, accounts, withholding tax forms; the outside warehouse's advices, orders and requests; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    <Fact>
    Public Sub OpeningBalanceLinesOfADebtorAndACreditorAreSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDebtorInitialLoad.InsertFMS_DebtorInitialLoad(New cls_FMS_DebtorInitialLoad With {.DebtorID = 4, .Reference = "INV 88", .Description = "Opening", .TranDate = #2/20/2026#, .DueDate = #3/20/2026#, .Amount = 150}, typConnection))
        Dim typDebtorLine As cls_FMS_DebtorInitialLoad = clsDebtorInitialLoad.GetFMS_DebtorInitialLoad(typConnection.dbcConnector.Identity(), typConnection)
        Assert.True(clsCreditorInitialLoad.InsertFMS_CreditorInitialLoad(New cls_FMS_CreditorInitialLoad With {.CreditorID = 7, .Reference = "BILL 9", .Description = "Opening", .TranDate = #2/21/2026#, .DueDate = #3/21/2026#, .Amount = 80}, typConnection))
        Dim typCreditorLine As cls_FMS_CreditorInitialLoad = clsCreditorInitialLoad.GetFMS_CreditorInitialLoad(typConnection.dbcConnector.Identity(), typConnection)

        Assert.Equal("INV 88", typDebtorLine.Reference)
        Assert.Equal(#3/20/2026#, typDebtorLine.DueDate)
        Assert.Equal(7L, typCreditorLine.CreditorID)
        typDebtorLine.Amount = 175
        typCreditorLine.Amount = 85
        typCreditorLine.Reference = "BILL 9A"
        Assert.True(clsDebtorInitialLoad.UpdateFMS_DebtorInitialLoad(typDebtorLine, typConnection))
        Assert.True(clsCreditorInitialLoad.UpdateFMS_CreditorInitialLoad(typCreditorLine, typConnection))
        Assert.Equal(175.0, clsDebtorInitialLoad.GetFMS_DebtorInitialLoad(typDebtorLine.ID, typConnection).Amount)
        Dim typCreditorRead As cls_FMS_CreditorInitialLoad = clsCreditorInitialLoad.GetFMS_CreditorInitialLoad(typCreditorLine.ID, typConnection)
        Assert.Equal(85.0, typCreditorRead.Amount)
        Assert.Equal("BILL 9A", typCreditorRead.Reference)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GLMappingLineIsSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsGLMappingDetail.InsertFMS_GL_MappingDetail(New cls_FMS_GLMappingDetail With {.GL_MappingHeaderID = 2, .GL_LocationID = 3, .GL_AccountID = 11, .Extrend_GL_Loc = "01", .Extrend_GL_Acct = "4-1000", .GLMappingLinesNotes = "Sales"}, typConnection))
        Dim typLine As cls_FMS_GLMappingDetail = clsGLMappingDetail.GetFMS_GL_MappingDetail(typConnection.dbcConnector.Identity(), typConnection)

        Assert.Equal("4-1000", typLine.Extrend_GL_Acct)
        Assert.Equal(11L, typLine.GL_AccountID)
        typLine.Extrend_GL_Acct = "4-1100"
        typLine.GL_AccountID = 12
        Assert.True(clsGLMappingDetail.UpdateFMS_GL_MappingDetail(typLine, typConnection))
        Dim typRead As cls_FMS_GLMappingDetail = clsGLMappingDetail.GetFMS_GL_MappingDetail(typLine.ID, typConnection)
        Assert.Equal("4-1100", typRead.Extrend_GL_Acct)
        Assert.Equal(12L, typRead.GL_AccountID)
        Assert.Equal("Sales", typRead.GLMappingLinesNotes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PaymentAdjustmentIsSavedForItsPaymentChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBankFeeID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "FEE", 1)
        Assert.True(clsPaymentAdjustments.InsertPaymentAdjustments(New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Creditor_Payment, .ReferenceID = 6, .AdjustmentTypeID = lBankFeeID, .Amount = 2.5}, typConnection))
        Assert.True(clsPaymentAdjustments.InsertPaymentAdjustments(New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Debtor_CashReceipt, .ReferenceID = 6, .AdjustmentTypeID = lBankFeeID, .Amount = 9}, typConnection))

        Dim typAdjustment As cls_PaymentAdjustments = Assert.Single(clsPaymentAdjustments.GetPaymentAdjustments(6, ePaymentAdjustmentRefType.Creditor_Payment, typConnection))
        Assert.Equal(2.5, typAdjustment.Amount)
        typAdjustment.Amount = 3
        Assert.True(clsPaymentAdjustments.UpdatePaymentAdjustments(typAdjustment, typConnection))
        Dim typRead As cls_PaymentAdjustments = clsPaymentAdjustments.GetPaymentAdjustments(typAdjustment.ID, typConnection)
        Assert.Equal(3.0, typRead.Amount)
        Assert.Equal(lBankFeeID, typRead.AdjustmentTypeID)
        Assert.Equal(9.0, Assert.Single(clsPaymentAdjustments.GetPaymentAdjustments(6, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection)).Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReceiptLineIsSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsCashReceiptsLines.InsertFMS_CashReceiptsLines(New cls_FMS_CashReceiptsLines With {.CashReceiptsHeaderID = 3, .DocRefTypeID = 1, .DocRefID = 71, .AmountPaid = 100, .DiscountAllowed = 2}, typConnection))
        Dim typLine As cls_FMS_CashReceiptsLines = clsCashReceiptsLines.GetFMS_CashReceiptsLines(typConnection.dbcConnector.Identity(), typConnection)

        Assert.Equal(71, CInt(typLine.DocRefID))
        Assert.Equal(100D, typLine.AmountPaid)
        typLine.AmountPaid = 98
        typLine.Adjustments = 1.5D
        Assert.True(clsCashReceiptsLines.UpdateFMS_CashReceiptsLines(typLine, typConnection))
        Dim typRead As cls_FMS_CashReceiptsLines = clsCashReceiptsLines.GetFMS_CashReceiptsLines(typLine.ID, typConnection)
        Assert.Equal(98D, typRead.AmountPaid)
        Assert.Equal(1.5D, typRead.Adjustments)
        Assert.Equal(2D, typRead.DiscountAllowed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoiceFinanceLineIsSavedChangedAndFoundByItsHeader()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsInvoiceFinanceLine.InsertFMS_InvoiceFinanceLine(New cls_FMS_InvoiceFinanceLine With {.HeaderID = 4, .InvoiceHeaderID = 31, .ReleaseNo = "R-1", .FloorPlanID = 2, .PaymentDate = #4/15/2026#}, typConnection))
        Dim typLine As cls_FMS_InvoiceFinanceLine = clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLine(typConnection.dbcConnector.Identity(), typConnection)

        Assert.Equal("R-1", typLine.ReleaseNo)
        typLine.ReleaseNo = "R-1A"
        typLine.PaymentDate = #4/30/2026#
        Assert.True(clsInvoiceFinanceLine.UpdateFMS_InvoiceFinanceLine(typLine, typConnection))
        Dim typRead As cls_FMS_InvoiceFinanceLine = Assert.Single(clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLines(4, typConnection))
        Assert.Equal("R-1A", typRead.ReleaseNo)
        Assert.Equal(#4/30/2026#, typRead.PaymentDate)
        Assert.Equal(31L, typRead.InvoiceHeaderID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OutsideWarehouseIsAdvisedOfRegradesAdjustmentsAndCancellationsAndAnAdviceMarkedDownloaded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ML_Messages] ([Code], [LanguageID], [Message]) VALUES ('GMAdviceRepair', @Language, 'Sent for repair'), ('GMAdviceDamaged', @Language, 'Damaged')",
                                                       New Hashtable From {{"@Language", typConnection.chlHandler.Language.CurrentLanguageID}}))
        Dim typRequest As New cls_GM_StockTransactionRequest With {.BatchNo = "B12", .LineNumber = 3, .MessageType = "O", .CustomerOrderNo = "CO-9", .ProductCode = "BOLT10", .DocumentDate = #3/16/2026#, .TransactionQty = 5}
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(typRequest, typConnection))
        Dim lRequestID As Long = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(" WHERE [BatchNo] = 'B12'", typConnection).ID

        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsGMStockTransactionAdvice.AddRegradeAdvice(True, 2, "SM-4", "BOLT10", typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddStockAdjustAdvice(#3/17/2026#, -3, "Stock count correction", "BOLT10", "ADJ-000123456", typConnection))
        Assert.True(clsGMStockTransactionAdvice.AddCancelAdvice(lRequestID, True, "Customer cancelled", True, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Dim typRegrade As cls_GM_StockTransactionAdvice = clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(" WHERE [MessageType] = 'B'", typConnection)
        Assert.Equal("Sent for repair", typRegrade.Comments)
        Assert.Equal(2.0, typRegrade.TransactionQty)
        Dim typAdjust As cls_GM_StockTransactionAdvice = clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(" WHERE [MessageType] = 'C'", typConnection)
        Assert.Equal("Stock count correcti", typAdjust.Comments)
        Assert.Equal("ADJ-000123", typAdjust.Reference)
        Dim typCancel As cls_GM_StockTransactionAdvice = clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(" WHERE [MessageType] = 'X'", typConnection)
        Assert.Equal("CO-9", typCancel.CustOrderNo)
        Assert.Equal(5.0, typCancel.TransactionQty)
        Assert.Equal(eGMCancelType.Pickup, typCancel.CancelType)
        Assert.Equal(DBConnector.YesNoType.Yes, typCancel.CancelSuccessFlag)
        Assert.True(clsGMStockTransactionAdvice.SetDownloaded(typCancel.ID, typConnection))
        Dim typDownloaded As cls_GM_StockTransactionAdvice = clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(typCancel.ID, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typDownloaded.DownloadFlag)
        typDownloaded.Comments = "Cancelled by phone"
        Assert.True(clsGMStockTransactionAdvice.UpdateGM_StockTransactionAdvice(typDownloaded, typConnection))
        Assert.Equal("Cancelled by phone", clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(typCancel.ID, typConnection).Comments)
        Assert.Equal(DBConnector.YesNoType.No, clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(typRegrade.ID, typConnection).DownloadFlag)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OutsideWarehousePurchaseOrderAndRequestAreChangedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsGMPurchaseOrder.InsertGM_PurchaseOrder(New cls_GM_PurchaseOrder With {.PurchaseOrderNo = "GM-77", .SupplierCode = "S01", .SupplierName = "Bolt Supplies", .ProductCode = "BOLT10", .ProductDescription = "Bolts", .QtyOrdered = 100}, typConnection))
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(New cls_GM_StockTransactionRequest With {.BatchNo = "B12", .LineNumber = 3, .MessageType = "O", .ProductCode = "BOLT10", .DocumentDate = #3/16/2026#, .TransactionQty = 5}, typConnection))

        Dim typOrder As cls_GM_PurchaseOrder = clsGMPurchaseOrder.GetGM_PurchaseOrder("GM-77", "BOLT10", typConnection)
        typOrder.QtyOrdered = 120
        Assert.True(clsGMPurchaseOrder.UpdateGM_PurchaseOrder(typOrder, typConnection))
        Dim typRequest As cls_GM_StockTransactionRequest = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(" WHERE [BatchNo] = 'B12'", typConnection)
        typRequest.TransactionQty = 6
        Assert.True(clsGMStockTransactionRequest.UpdateGM_StockTransactionRequest(typRequest, typConnection))

        Dim typOrderRead As cls_GM_PurchaseOrder = clsGMPurchaseOrder.GetGM_PurchaseOrder(typOrder.ID, typConnection)
        Assert.Equal(120.0, CDbl(typOrderRead.QtyOrdered))
        Assert.Equal("Bolt Supplies", typOrderRead.SupplierName)
        Assert.Equal(6.0, CDbl(clsGMStockTransactionRequest.GetGM_StockTransactionRequest(typRequest.ID, typConnection).TransactionQty))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WithholdingTaxFormIsNumberedWhenCommittedRenumberedByHandAndReversedWithItsPayment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddAutoNumber(typConnection, "WITHHOLDINGTAXFORM", "FMS_WithholdingTaxForm", "WTFormNumber", "WT")
        Assert.True(clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(New cls_FMS_WithholdingTaxForm With {.RefType = eWTReferenceType.Creditor_Payment, .RefID = 41, .TaxID = "0105551234567", .CompBranch = "00000"}, typConnection))
        Dim typForm As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Creditor_Payment, 41, typConnection)
        Assert.Equal("", typForm.WTFormNumber)

        typForm._AutoWTFormNumber = DBConnector.YesNoType.Yes
        typForm._IsCommit = DBConnector.YesNoType.Yes
        typForm.CompBranch = "00001"
        Assert.True(clsWithholdingTaxForm.UpdateFMS_WithholdingTaxForm(typForm, typConnection))
        Dim typRead As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(typForm.ID, typConnection)
        Assert.Equal("WT0001", typRead.WTFormNumber)
        Assert.Equal("00001", typRead.CompBranch)
        Assert.True(clsWithholdingTaxForm.UpdateWithholdingTaxFormNo(typForm.ID, "WT-M7", typConnection))
        Assert.True(clsWithholdingTaxForm.ReverseWithholdingTaxForm(41, eWTReferenceType.Creditor_Payment, typConnection))
        typRead = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(typForm.ID, typConnection)
        Assert.Equal("WT-M7", typRead.WTFormNumber)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Reversal)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AccountIsSavedChangedAndItsTypeFoundThroughItsGLAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBalanceID As Long = AddParam(typConnection, "GL_ACCOUNT_TYPE", "BAL", 1)
        Assert.True(clsAccount.InsertFMS_Account(New cls_FMS_Account With {.AccountNo = "1000", .AccountName = "Bank", .AccountTypeID = lBalanceID, .Position = 1, .IsDetailAccount = DBConnector.YesNoType.Yes}, typConnection))
        Dim typAccount As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '1000'", typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo], [AccountID], [Active]) VALUES ('1000', @ID, 1)", New Hashtable From {{"@ID", typAccount.ID}}))
        Dim lGLAccountID As Long = typConnection.dbcConnector.Identity()

        typAccount.AccountName = "Bank, cheque account"
        Assert.True(clsAccount.UpdateFMS_Account(typAccount, typConnection))
        Dim typRead As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [ID] = " & typAccount.ID, typConnection)
        Assert.Equal("Bank, cheque account", typRead.AccountName)
        Assert.Equal(lBalanceID, typRead.AccountTypeID)
        Assert.Equal(lBalanceID, clsAccount.GetAccountTypeID(lGLAccountID, typConnection))
        Assert.Equal(0L, clsAccount.GetAccountTypeID(lGLAccountID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
