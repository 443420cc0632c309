''' <summary>Finance, records saved, changed and found one at a time through their classes' own calls: opening balance lines, GL mapping lines, payment adjustments, receipt lines, invoice finance lines, accounts, withholding tax forms, invoice runs and their invoices, debtor and creditor journals, cheques, pre-invoices, bank deposits, invoice replacements; the outside warehouse's advices, orders and requests; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    ''' <summary>
    ''' Saves an opening line for a debtor and one for a creditor, reads each back through the
    ''' identity of its own insert, changes them and reads them again. Each Get runs straight after
    ''' its Insert and before the next one, because it takes its ID from the connection's Identity
    ''' and not from the object that was saved.
    ''' </summary>
    <Fact>
    Public Sub OpeningBalanceLinesOfADebtorAndACreditorAreSavedChangedAndFound()
        ' Every test opens its own connection. Checks of first numbers in this class, such as
        ' WT0001 or DJ0001, only hold when the numbered tables start with no rows.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDebtorInitialLoad.InsertFMS_DebtorInitialLoad(New cls_FMS_DebtorInitialLoad With {.DebtorID = 4, .Reference = "INV 88", .Description = "Opening", .TranDate = #2/20/2026#, .DueDate = #3/20/2026#, .Amount = 150}, typConnection))
        Dim typDebtorLine As cls_FMS_DebtorInitialLoad = clsDebtorInitialLoad.GetFMS_DebtorInitialLoad(typConnection.dbcConnector.Identity(), typConnection)
        Assert.True(clsCreditorInitialLoad.InsertFMS_CreditorInitialLoad(New cls_FMS_CreditorInitialLoad With {.CreditorID = 7, .Reference = "BILL 9", .Description = "Opening", .TranDate = #2/21/2026#, .DueDate = #3/21/2026#, .Amount = 80}, typConnection))
        Dim typCreditorLine As cls_FMS_CreditorInitialLoad = clsCreditorInitialLoad.GetFMS_CreditorInitialLoad(typConnection.dbcConnector.Identity(), typConnection)

        ' The reference and due date come back as they were saved, so the insert writes both
        ' fields.
        Assert.Equal("INV 88", typDebtorLine.Reference)
        Assert.Equal(#3/20/2026#, typDebtorLine.DueDate)
        Assert.Equal(7L, typCreditorLine.CreditorID)
        ' The debtor line changes only its amount, while the creditor line also gets a new
        ' reference. The second read therefore shows that Update writes more than one field.
        typDebtorLine.Amount = 175
        typCreditorLine.Amount = 85
        typCreditorLine.Reference = "BILL 9A"
        ' Both updates find their rows by the ID that each object got from its Get, so no new
        ' identity is needed here.
        Assert.True(clsDebtorInitialLoad.UpdateFMS_DebtorInitialLoad(typDebtorLine, typConnection))
        Assert.True(clsCreditorInitialLoad.UpdateFMS_CreditorInitialLoad(typCreditorLine, typConnection))
        ' The debtor line is read again by its own ID. It was saved as 150 and set to 175, so
        ' reading 175 shows the Update reached the table and not just the object.
        Assert.Equal(175.0, clsDebtorInitialLoad.GetFMS_DebtorInitialLoad(typDebtorLine.ID, typConnection).Amount)
        Dim typCreditorRead As cls_FMS_CreditorInitialLoad = clsCreditorInitialLoad.GetFMS_CreditorInitialLoad(typCreditorLine.ID, typConnection)
        Assert.Equal(85.0, typCreditorRead.Amount)
        Assert.Equal("BILL 9A", typCreditorRead.Reference)
        ' An empty message history means that none of the Insert, Get or Update calls logged a
        ' message to the connection's handler, including those whose result is not asserted. Every
        ' test here ends with the same check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves one GL mapping line, changes its outside account text and its linked account ID, and
    ''' reads it back by ID.
    ''' </summary>
    <Fact>
    Public Sub GLMappingLineIsSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsGLMappingDetail.InsertFMS_GL_MappingDetail(New cls_FMS_GLMappingDetail With {.GL_MappingHeaderID = 2, .GL_LocationID = 3, .GL_AccountID = 11, .Extrend_GL_Loc = "01", .Extrend_GL_Acct = "4-1000", .GLMappingLinesNotes = "Sales"}, typConnection))
        Dim typLine As cls_FMS_GLMappingDetail = clsGLMappingDetail.GetFMS_GL_MappingDetail(typConnection.dbcConnector.Identity(), typConnection)

        Assert.Equal("4-1000", typLine.Extrend_GL_Acct)
        Assert.Equal(11L, typLine.GL_AccountID)
        typLine.Extrend_GL_Acct = "4-1100"
        typLine.GL_AccountID = 12
        ' Update is given the whole object as it was read, so the notes, which were not changed,
        ' are written back as saved.
        Assert.True(clsGLMappingDetail.UpdateFMS_GL_MappingDetail(typLine, typConnection))
        Dim typRead As cls_FMS_GLMappingDetail = clsGLMappingDetail.GetFMS_GL_MappingDetail(typLine.ID, typConnection)
        Assert.Equal("4-1100", typRead.Extrend_GL_Acct)
        Assert.Equal(12L, typRead.GL_AccountID)
        ' The notes still read "Sales", so the update kept the field it was not asked to change.
        Assert.Equal("Sales", typRead.GLMappingLinesNotes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two adjustments are saved under the same reference ID 6 but with different reference types,
    ''' which shows that the list call filters on both.
    ''' </summary>
    <Fact>
    Public Sub PaymentAdjustmentIsSavedForItsPaymentChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam adds a PAYMENT_ADJUSTMENT_TYPE row with code FEE and returns its ID. Both
        ' adjustments use that ID as their type.
        Dim lBankFeeID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "FEE", 1)
        Assert.True(clsPaymentAdjustments.InsertPaymentAdjustments(New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Creditor_Payment, .ReferenceID = 6, .AdjustmentTypeID = lBankFeeID, .Amount = 2.5}, typConnection))
        Assert.True(clsPaymentAdjustments.InsertPaymentAdjustments(New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Debtor_CashReceipt, .ReferenceID = 6, .AdjustmentTypeID = lBankFeeID, .Amount = 9}, typConnection))

        ' Asking for reference 6 as a creditor payment must give only the 2.5 adjustment.
        ' Assert.Single fails if the debtor receipt's 9, saved under the same ID, is returned as
        ' well.
        Dim typAdjustment As cls_PaymentAdjustments = Assert.Single(clsPaymentAdjustments.GetPaymentAdjustments(6, ePaymentAdjustmentRefType.Creditor_Payment, typConnection))
        Assert.Equal(2.5, typAdjustment.Amount)
        typAdjustment.Amount = 3
        Assert.True(clsPaymentAdjustments.UpdatePaymentAdjustments(typAdjustment, typConnection))
        ' This overload takes a single adjustment ID instead of a reference ID and type, and gives
        ' one record instead of a list.
        Dim typRead As cls_PaymentAdjustments = clsPaymentAdjustments.GetPaymentAdjustments(typAdjustment.ID, typConnection)
        Assert.Equal(3.0, typRead.Amount)
        Assert.Equal(lBankFeeID, typRead.AdjustmentTypeID)
        ' The debtor receipt adjustment still reads 9, so updating the creditor one changed only
        ' its own row.
        Assert.Equal(9.0, Assert.Single(clsPaymentAdjustments.GetPaymentAdjustments(6, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection)).Amount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a receipt line, changes its paid amount and its adjustments, and reads it back by ID.
    ''' </summary>
    <Fact>
    Public Sub ReceiptLineIsSavedChangedAndFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsCashReceiptsLines.InsertFMS_CashReceiptsLines(New cls_FMS_CashReceiptsLines With {.CashReceiptsHeaderID = 3, .DocRefTypeID = 1, .DocRefID = 71, .AmountPaid = 100, .DiscountAllowed = 2}, typConnection))
        Dim typLine As cls_FMS_CashReceiptsLines = clsCashReceiptsLines.GetFMS_CashReceiptsLines(typConnection.dbcConnector.Identity(), typConnection)

        ' DocRefID is compared after CInt, so the check holds whatever numeric type the property
        ' has.
        Assert.Equal(71, CInt(typLine.DocRefID))
        Assert.Equal(100D, typLine.AmountPaid)
        typLine.AmountPaid = 98
        ' Adjustments is not given on insert and is only set here, so reading 1.5 back shows that
        ' the update writes it.
        typLine.Adjustments = 1.5D
        Assert.True(clsCashReceiptsLines.UpdateFMS_CashReceiptsLines(typLine, typConnection))
        Dim typRead As cls_FMS_CashReceiptsLines = clsCashReceiptsLines.GetFMS_CashReceiptsLines(typLine.ID, typConnection)
        Assert.Equal(98D, typRead.AmountPaid)
        Assert.Equal(1.5D, typRead.Adjustments)
        ' The discount of 2 came from the insert and was not touched, so it must come through the
        ' update unchanged.
        Assert.Equal(2D, typRead.DiscountAllowed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a finance line under header 4 for invoice 31, changes its release number and payment
    ''' date, and finds it again through the header.
    ''' </summary>
    <Fact>
    Public Sub InvoiceFinanceLineIsSavedChangedAndFoundByItsHeader()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' HeaderID 4 and InvoiceHeaderID 31 differ. The list call below is given 4, which shows
        ' that it filters on HeaderID.
        Assert.True(clsInvoiceFinanceLine.InsertFMS_InvoiceFinanceLine(New cls_FMS_InvoiceFinanceLine With {.HeaderID = 4, .InvoiceHeaderID = 31, .ReleaseNo = "R-1", .FloorPlanID = 2, .PaymentDate = #4/15/2026#}, typConnection))
        Dim typLine As cls_FMS_InvoiceFinanceLine = clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLine(typConnection.dbcConnector.Identity(), typConnection)

        Assert.Equal("R-1", typLine.ReleaseNo)
        typLine.ReleaseNo = "R-1A"
        typLine.PaymentDate = #4/30/2026#
        Assert.True(clsInvoiceFinanceLine.UpdateFMS_InvoiceFinanceLine(typLine, typConnection))
        ' GetFMS_InvoiceFinanceLines takes the header ID and returns a list. Single shows that
        ' exactly one line belongs to header 4.
        Dim typRead As cls_FMS_InvoiceFinanceLine = Assert.Single(clsInvoiceFinanceLine.GetFMS_InvoiceFinanceLines(4, typConnection))
        Assert.Equal("R-1A", typRead.ReleaseNo)
        Assert.Equal(#4/30/2026#, typRead.PaymentDate)
        ' The invoice reference of 31 is left as it was by the update.
        Assert.Equal(31L, typRead.InvoiceHeaderID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Writes three advices for the outside warehouse in one transaction: a regrade, a stock
    ''' adjustment and a cancellation of a saved request. It then reads each advice by its message
    ''' type and marks only the cancellation as downloaded.
    ''' </summary>
    <Fact>
    Public Sub OutsideWarehouseIsAdvisedOfRegradesAdjustmentsAndCancellationsAndAnAdviceMarkedDownloaded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddRegradeAdvice takes its comment text from these messages in the handler's current
        ' language. Without these rows the regrade comment could not read "Sent for repair".
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ML_Messages] ([Code], [LanguageID], [Message]) VALUES ('GMAdviceRepair', @Language, 'Sent for repair'), ('GMAdviceDamaged', @Language, 'Damaged')",
                                                       New Hashtable From {{"@Language", typConnection.chlHandler.Language.CurrentLanguageID}}))
        ' The request holds the customer order and quantity that the cancel advice copies, so it
        ' must be saved before AddCancelAdvice is called.
        Dim typRequest As New cls_GM_StockTransactionRequest With {.BatchNo = "B12", .LineNumber = 3, .MessageType = "O", .CustomerOrderNo = "CO-9", .ProductCode = "BOLT10", .DocumentDate = #3/16/2026#, .TransactionQty = 5}
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(typRequest, typConnection))
        ' The request is found by its batch number, and only its ID is passed on to the cancel
        ' advice.
        Dim lRequestID As Long = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(" WHERE [BatchNo] = 'B12'", typConnection).ID

        ' The three Add calls run between BeginTransaction and CommitTransaction on the same
        ' connector, so their rows are committed together.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        ' With True and a quantity of 2, the regrade advice is written with message type B and the
        ' repair message as its comment, as the reads below show.
        Assert.True(clsGMStockTransactionAdvice.AddRegradeAdvice(True, 2, "SM-4", "BOLT10", typConnection))
        ' The stock adjustment advice is written with message type C. Its comment is cut to its
        ' first 20 characters and its reference to its first 10, so "ADJ-000123456" is stored as
        ' "ADJ-000123".
        Assert.True(clsGMStockTransactionAdvice.AddStockAdjustAdvice(#3/17/2026#, -3, "Stock count correction", "BOLT10", "ADJ-000123456", typConnection))
        ' The cancel advice gets message type X and takes the customer order CO-9 and the quantity
        ' 5 from the request with that ID. With both flags True, it reads as a pickup cancellation
        ' with its success flag set to Yes.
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
        ' SetDownloaded marks only the advice whose ID it is given.
        Assert.True(clsGMStockTransactionAdvice.SetDownloaded(typCancel.ID, typConnection))
        Dim typDownloaded As cls_GM_StockTransactionAdvice = clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(typCancel.ID, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typDownloaded.DownloadFlag)
        ' The advice is changed after it has been flagged as downloaded, and the update still
        ' saves the new comment.
        typDownloaded.Comments = "Cancelled by phone"
        Assert.True(clsGMStockTransactionAdvice.UpdateGM_StockTransactionAdvice(typDownloaded, typConnection))
        Assert.Equal("Cancelled by phone", clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(typCancel.ID, typConnection).Comments)
        ' The regrade advice was never passed to SetDownloaded, so its flag is still No.
        Assert.Equal(DBConnector.YesNoType.No, clsGMStockTransactionAdvice.GetGM_StockTransactionAdvice(typRegrade.ID, typConnection).DownloadFlag)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an outside warehouse purchase order and a stock request, changes the quantity of each,
    ''' and reads both back by ID.
    ''' </summary>
    <Fact>
    Public Sub OutsideWarehousePurchaseOrderAndRequestAreChangedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsGMPurchaseOrder.InsertGM_PurchaseOrder(New cls_GM_PurchaseOrder With {.PurchaseOrderNo = "GM-77", .SupplierCode = "S01", .SupplierName = "Bolt Supplies", .ProductCode = "BOLT10", .ProductDescription = "Bolts", .QtyOrdered = 100}, typConnection))
        Assert.True(clsGMStockTransactionRequest.InsertGM_StockTransactionRequest(New cls_GM_StockTransactionRequest With {.BatchNo = "B12", .LineNumber = 3, .MessageType = "O", .ProductCode = "BOLT10", .DocumentDate = #3/16/2026#, .TransactionQty = 5}, typConnection))

        ' The order is found by its order number and product code together. The ID it carries is
        ' then used for the update and for the read by ID.
        Dim typOrder As cls_GM_PurchaseOrder = clsGMPurchaseOrder.GetGM_PurchaseOrder("GM-77", "BOLT10", typConnection)
        typOrder.QtyOrdered = 120
        Assert.True(clsGMPurchaseOrder.UpdateGM_PurchaseOrder(typOrder, typConnection))
        Dim typRequest As cls_GM_StockTransactionRequest = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(" WHERE [BatchNo] = 'B12'", typConnection)
        typRequest.TransactionQty = 6
        Assert.True(clsGMStockTransactionRequest.UpdateGM_StockTransactionRequest(typRequest, typConnection))

        Dim typOrderRead As cls_GM_PurchaseOrder = clsGMPurchaseOrder.GetGM_PurchaseOrder(typOrder.ID, typConnection)
        ' The quantities go through CDbl before they are compared, so the checks hold whatever
        ' numeric type the properties use.
        Assert.Equal(120.0, CDbl(typOrderRead.QtyOrdered))
        ' The supplier name set on insert survives an update that changed only the quantity.
        Assert.Equal("Bolt Supplies", typOrderRead.SupplierName)
        Assert.Equal(6.0, CDbl(clsGMStockTransactionRequest.GetGM_StockTransactionRequest(typRequest.ID, typConnection).TransactionQty))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A withholding tax form is saved with no number and is given WT0001 when it is updated as
    ''' committed with automatic numbering. It is then renumbered by hand and reversed through its
    ''' payment.
    ''' </summary>
    <Fact>
    Public Sub WithholdingTaxFormIsNumberedWhenCommittedRenumberedByHandAndReversedWithItsPayment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(New cls_FMS_WithholdingTaxForm With {.RefType = eWTReferenceType.Creditor_Payment, .RefID = 41, .TaxID = "0105551234567", .CompBranch = "00000"}, typConnection))
        ' The form is found by its reference type and payment ID 41, not by its own ID.
        Dim typForm As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Creditor_Payment, 41, typConnection)
        ' Saving alone gives the form no number. The number comes only when the form is committed
        ' below.
        Assert.Equal("", typForm.WTFormNumber)

        ' Automatic numbering and commit are both set on the object before the update. With both
        ' set, the update gives the first number, WT0001, as the check shows.
        typForm._AutoWTFormNumber = DBConnector.YesNoType.Yes
        typForm._IsCommit = DBConnector.YesNoType.Yes
        typForm.CompBranch = "00001"
        Assert.True(clsWithholdingTaxForm.UpdateFMS_WithholdingTaxForm(typForm, typConnection))
        Dim typRead As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(typForm.ID, typConnection)
        Assert.Equal("WT0001", typRead.WTFormNumber)
        Assert.Equal("00001", typRead.CompBranch)
        ' UpdateWithholdingTaxFormNo replaces the number, finding the form by its own ID.
        Assert.True(clsWithholdingTaxForm.UpdateWithholdingTaxFormNo(typForm.ID, "WT-M7", typConnection))
        ' The reversal finds the form by payment ID 41 and reference type, the same pair that was
        ' used to read the form.
        Assert.True(clsWithholdingTaxForm.ReverseWithholdingTaxForm(41, eWTReferenceType.Creditor_Payment, typConnection))
        typRead = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(typForm.ID, typConnection)
        ' The hand-given number WT-M7 survives the reversal, and Reversal reads Yes, so the
        ' reversal marks the existing form.
        Assert.Equal("WT-M7", typRead.WTFormNumber)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Reversal)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an account with a type, links a GL account to it through SQL, renames the account, and
    ''' finds its type through the GL account's ID.
    ''' </summary>
    <Fact>
    Public Sub AccountIsSavedChangedAndItsTypeFoundThroughItsGLAccount()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' GetID finds the GL_ACCOUNT_TYPE row whose NumField1 is 1 and returns that row's ID,
        ' which becomes the account's type.
        Dim lBalanceID As Long = clsParamVar.GetID(typConnection, "GL_ACCOUNT_TYPE", 1, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsAccount.InsertFMS_Account(New cls_FMS_Account With {.AccountNo = "1000", .AccountName = "Bank", .AccountTypeID = lBalanceID, .Position = 1, .IsDetailAccount = DBConnector.YesNoType.Yes}, typConnection))
        Dim typAccount As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [AccountNo] = '1000'", typConnection)
        ' The GL account row points at the account through AccountID. GetAccountTypeID below needs
        ' this link to reach the account's type.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo], [AccountID], [Active]) VALUES ('1000', @ID, 1)", New Hashtable From {{"@ID", typAccount.ID}}))
        Dim lGLAccountID As Long = typConnection.dbcConnector.Identity()

        typAccount.AccountName = "Bank, cheque account"
        Assert.True(clsAccount.UpdateFMS_Account(typAccount, typConnection))
        ' GetFMS_Account takes a WHERE clause as text, built here from the account ID.
        Dim typRead As cls_FMS_Account = clsAccount.GetFMS_Account(" WHERE [ID] = " & typAccount.ID, typConnection)
        Assert.Equal("Bank, cheque account", typRead.AccountName)
        Assert.Equal(lBalanceID, typRead.AccountTypeID)
        ' Given the GL account's ID, GetAccountTypeID goes through its AccountID to the account
        ' and returns the account's type ID.
        Assert.Equal(lBalanceID, clsAccount.GetAccountTypeID(lGLAccountID, typConnection))
        ' The ID one past the GL account just inserted has no row, and the call gives 0 instead of
        ' failing.
        Assert.Equal(0L, clsAccount.GetAccountTypeID(lGLAccountID + 1, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an invoice run of the purchase credit type, with one invoice in the run and one
    ''' outside it. It then changes both and checks the run's type and the invoices listed for the
    ''' run.
    ''' </summary>
    <Fact>
    Public Sub InvoiceRunIsChangedItsTypeToldAndItsInvoicesListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' GetClass looks up the INVOICE_RUN_TYPE row by its code PCR, and the run keeps that row's
        ' ID.
        Dim lPurchaseCreditRunID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "PCR").ID
        Assert.True(clsInvoiceRun.InsertFMS_InvoiceRun(New cls_FMS_InvoiceRun With {.RunNo = "RUN-3", .RunDate = #3/31/2026#, .FromDate = #3/1/2026#, .UpToDate = #3/30/2026#, .RunTypeID = lPurchaseCreditRunID}, typConnection))
        Dim typRun As cls_FMS_InvoiceRun = clsInvoiceRun.GetFMS_InvoiceRun(" WHERE [RunNo] = 'RUN-3'", typConnection)
        Assert.True(clsInvoiceHeader.InsertFMS_InvoiceHeader(New cls_FMS_InvoiceHeader With {.InvoiceNo = "INV0001", .InvoiceRunID = typRun.ID, .TotalAmount = 22}, typConnection))
        ' The second invoice has no run ID, so it must stay out of the run's list.
        Assert.True(clsInvoiceHeader.InsertFMS_InvoiceHeader(New cls_FMS_InvoiceHeader With {.InvoiceNo = "INV0002", .TotalAmount = 5}, typConnection))

        typRun.UpToDate = #3/31/2026#
        Assert.True(clsInvoiceRun.UpdateFMS_InvoiceRun(typRun, typConnection))
        ' Only the invoice saved with the run's ID is listed. Single fails if the invoice with no
        ' run is included.
        Dim typInvoice As cls_FMS_InvoiceHeader = Assert.Single(clsInvoiceHeader.GetFMS_InvoiceHeaderByInvoiceRun(typRun.ID, typConnection))
        Assert.Equal("INV0001", typInvoice.InvoiceNo)
        typInvoice.TotalAmount = 24
        typInvoice.InvoiceRunID = typRun.ID
        Assert.True(clsInvoiceHeader.UpdateFMS_InvoiceHeader(typInvoice, typConnection))

        Assert.Equal(#3/31/2026#, clsInvoiceRun.GetFMS_InvoiceRun(typRun.ID, typConnection).UpToDate)
        ' GetInvoiceRunType turns the run's type row, whose code is PCR, back into the
        ' PurchaseCredit member of the enum.
        Assert.Equal(eInvoiceRunType.PurchaseCredit, clsInvoiceRun.GetInvoiceRunType(typRun.ID, typConnection))
        ' The listed invoice now reads 24, so the update changed its total and kept it in the run.
        Assert.Equal(24D, CDec(Assert.Single(clsInvoiceHeader.GetFMS_InvoiceHeaderByInvoiceRun(typRun.ID, typConnection)).TotalAmount))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an entered debtor journal with one distribution line, then updates it with a new
    ''' amount and a new line array. It checks that the saved lines were replaced.
    ''' </summary>
    <Fact>
    Public Sub EnteredDebtorJournalIsChangedWithItsDistributionReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddPaymentHeader adds a Debtor row with the given columns and values and returns its ID.
        Dim lDebtorID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "'D001', 'Acme Stores'")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lFeesID As Long = LedgerTests.AddGLAccount(typConnection, "4900")
        ' The journal gets the status ID of Entered, looked up from its enum member.
        Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = lDebtorID, .Amount = 15, .JournalDate = #3/18/2026#, .DueDate = #4/17/2026#, .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection), .ExchangeRate = 1}
        ' The line carries the opposite sign to the journal amount: 15 on the journal and -15 on
        ' the line.
        typJournal.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = lFeesID, .GL_LocationID = lLocationID, .Description = "Late fee", .Amount = -15}}
        ' The insert stores the distribution lines with the journal and puts the new ID into
        ' typJournal, which the reads below use.
        Assert.True(clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, typConnection))

        Dim typRead As cls_FMS_DebtorJournal = clsDebtorJournal.GetFMS_DebtorJournal(typJournal.ID, typConnection)
        typRead.Amount = 20
        ' The read-back journal gets a new array with one line. The -15 line saved first is not in
        ' it.
        typRead.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = lFeesID, .GL_LocationID = lLocationID, .Description = "Late fee and interest", .Amount = -20}}
        Assert.True(clsDebtorJournal.UpdateFMS_DebtorJournal(typRead, typConnection))

        Dim typChanged As cls_FMS_DebtorJournal = clsDebtorJournal.GetFMS_DebtorJournal(typJournal.ID, typConnection)
        Assert.Equal(20.0, typChanged.Amount)
        ' The number DJ0001 given on insert is kept by the update.
        Assert.Equal("DJ0001", typChanged.JournalNo)
        ' The table is queried directly. A single row, the -20 one, shows that the update removed
        ' the old -15 line and did not add the new line beside it.
        Dim rowDistribution As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [Amount], [Description] FROM [FMS_DebtorJournalDist] WHERE [DebtorJournalID] = " & typJournal.ID).Rows)
        Assert.Equal("Late fee and interest", rowDistribution("Description"))
        Assert.Equal(-20D, CDec(rowDistribution("Amount")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a journal with two lines and deletes one of them from the grid view that the screen
    ''' shows. It then rebuilds the lines from that view and updates, which leaves only the other
    ''' line.
    ''' </summary>
    <Fact>
    Public Sub EnteredDebtorJournalIsSavedWithoutTheLineDeletedFromItsGrid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDebtorID As Long = AddPaymentHeader(typConnection, "Debtor", "[DebtorNo], [DebtorName]", "'D001', 'Acme Stores'")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lFeesID As Long = LedgerTests.AddGLAccount(typConnection, "4900")
        Dim lInterestID As Long = LedgerTests.AddGLAccount(typConnection, "4910")
        Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = lDebtorID, .Amount = 15, .JournalDate = #3/18/2026#, .DueDate = #4/17/2026#, .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection), .ExchangeRate = 1}
        ' The two lines of -10 and -5 make up the journal's 15.
        typJournal.JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = lFeesID, .GL_LocationID = lLocationID, .Description = "Late fee", .Amount = -10},
                                           New cls_FMS_DebtorJournalDist With {.GL_AccountID = lInterestID, .GL_LocationID = lLocationID, .Description = "Interest", .Amount = -5}}
        Assert.True(clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, typConnection))

        ' The screen's grid of the lines, from which the user deletes the late fee before saving.
        Dim dtvLines As DataView = clsDebtorJournalDistribution.GetGLDistributions(typJournal, False, Nothing, typConnection)
        ' Delete on the row view marks the late fee row as deleted in the view.
        dtvLines.Cast(Of DataRowView).First(Function(r) CLng(r("GL_AccountID")) = lFeesID).Delete()
        ' PopulateDistributions rebuilds the journal's lines from the view. The row marked as
        ' deleted is not among them, as the single row read below shows.
        clsDebtorJournalDistribution.PopulateDistributions(typJournal, dtvLines, typConnection)
        Assert.True(clsDebtorJournal.UpdateFMS_DebtorJournal(typJournal, typConnection))

        Dim rowDistribution As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [GL_AccountID], [Amount], [Description] FROM [FMS_DebtorJournalDist] WHERE [DebtorJournalID] = " & typJournal.ID).Rows)
        ' The row that is left is the interest line with its -5.
        Assert.Equal(lInterestID, CLng(rowDistribution("GL_AccountID")))
        Assert.Equal(-5D, CDec(rowDistribution("Amount")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Does the same as the debtor journal test for a creditor: the line array is replaced and the
    ''' saved lines follow it.
    ''' </summary>
    <Fact>
    Public Sub EnteredCreditorJournalIsChangedWithItsDistributionReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCreditorID As Long = AddPaymentHeader(typConnection, "Creditor", "[Code], [Name]", "'C001', 'Bolt Supplies'")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        Dim lFreightID As Long = LedgerTests.AddGLAccount(typConnection, "6100")
        ' Unlike the debtor journal above, the creditor journal's amount and its line have the
        ' same sign, both -40.
        Dim typJournal As New cls_FMS_CreditorJournal With {.CreditorID = lCreditorID, .Amount = -40, .JournalDate = #3/18/2026#, .DueDate = #4/17/2026#, .StatusID = clsJournalStatus.JournalStatusID(eJournalStatus.Entered, typConnection), .ExchangeRate = 1}
        typJournal.JournalDistributions = {New cls_FMS_CreditorJournalDist With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Description = "Short delivery", .Amount = -40}}
        Assert.True(clsCreditorJournal.InsertFMS_CreditorJournal(typJournal, typConnection))

        Dim typRead As cls_FMS_CreditorJournal = clsCreditorJournal.GetFMS_CreditorJournal(typJournal.ID, typConnection)
        typRead.Amount = -45
        typRead.JournalDistributions = {New cls_FMS_CreditorJournalDist With {.GL_AccountID = lFreightID, .GL_LocationID = lLocationID, .Description = "Short delivery and freight", .Amount = -45}}
        Assert.True(clsCreditorJournal.UpdateFMS_CreditorJournal(typRead, typConnection))

        Assert.Equal(-45.0, clsCreditorJournal.GetFMS_CreditorJournal(typJournal.ID, typConnection).Amount)
        ' GetGLDistributions, given the journal ID and False, returns a view of the saved lines.
        ' Single shows that the old -40 line is gone.
        Dim drvDistribution As DataRowView = Assert.Single(clsCreditorJournalDistribution.GetGLDistributions(typJournal.ID, False, typConnection).Cast(Of DataRowView)())
        Assert.Equal(-45D, CDec(drvDistribution("Amount")))
        Assert.Equal("Short delivery and freight", drvDistribution("Description").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a cheque for a bank account, changes its status, date and amount, and reads it back by
    ''' ID.
    ''' </summary>
    <Fact>
    Public Sub ChequeIsChangedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The two cheque statuses are found by NumField1 values 1 and 4. The cheque is saved with
        ' the first status and changed to the second.
        Dim lAvailableID As Long = clsParamVar.GetID(typConnection, "CHEQUE_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lVoidID As Long = clsParamVar.GetID(typConnection, "CHEQUE_STATUS", 4, ManageParameters.ReturnTypes.NumField1)
        Dim typAccount As cls_FMS_BankAccount = BankingTests.AddBankAccount(typConnection, "OPS")
        Assert.True(clsCheque.InsertCheque(New cls_ChequeRegister With {.ChequeNo = "000100", .BankAccountID = typAccount.ID, .StatusID = lAvailableID}, typConnection))
        ' GetCheque takes a WHERE clause here and an ID below.
        Dim typCheque As cls_ChequeRegister = clsCheque.GetCheque(" WHERE [ChequeNo] = '000100'", typConnection)

        typCheque.StatusID = lVoidID
        typCheque.Amount = 0
        typCheque.ChequeDate = #3/20/2026#
        Assert.True(clsCheque.UpdateCheque(typCheque, typConnection))

        Dim typRead As cls_ChequeRegister = clsCheque.GetCheque(typCheque.ID, typConnection)
        Assert.Equal(lVoidID, typRead.StatusID)
        Assert.Equal(#3/20/2026#, typRead.ChequeDate)
        ' The bank account ID is not changed by the update and reads back as it was set at insert.
        Assert.Equal(typAccount.ID, typRead.BankAccountID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a pre-invoice header, a line under it and a subline under the line, changes one field
    ''' of each, and reads each back.
    ''' </summary>
    <Fact>
    Public Sub PreInvoiceHeaderLineAndSublineAreChangedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsPreInvoiceHeader.InsertFMS_PreInvoiceHeader(New cls_FMS_PreInvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/31/2026#, .Notes = "March storage"}, typConnection))
        ' The header's ID is read from the table's only row instead of from Identity.
        Dim lPreInvoiceID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Rows(0)(0))
        Assert.True(clsPreInvoiceLines.InsertFMS_PreInvoiceLines(New cls_FMS_PreInvoiceLines With {.PreInvoiceHeaderID = lPreInvoiceID, .LineID = 1, .Qty = 1, .Amount = 110, .TextField1 = "SC0001"}, typConnection))
        ' The line is found through its header ID. The object it returns supplies the line ID for
        ' the subline and for the later update.
        Dim typLine As cls_FMS_PreInvoiceLines = Assert.Single(clsPreInvoiceLines.GetPreInvoiceLines(lPreInvoiceID, typConnection))
        Assert.True(clsPreInvoiceSubline.InsertFMS_PreInvoiceSublines(New cls_FMS_PreInvoiceSublines With {.PreInvoiceLineID = typLine.ID, .LineID = 1, .TextField1 = "Storage", .NumField1 = 100}, typConnection))

        Dim typHeader As cls_FMS_PreInvoiceHeader = clsPreInvoiceHeader.GetFMS_PreInvoiceHeader(lPreInvoiceID, typConnection)
        typHeader.Notes = "March storage and handling"
        Assert.True(clsPreInvoiceHeader.UpdateFMS_PreInvoiceHeader(typHeader, typConnection))
        typLine.Amount = 120
        Assert.True(clsPreInvoiceLines.UpdateFMS_PreInvoiceLines(typLine, typConnection))
        ' The subline is found through its line's ID.
        Dim typSubline As cls_FMS_PreInvoiceSublines = Assert.Single(clsPreInvoiceSubline.GetPreInvoiceSubLines(typLine.ID, typConnection))
        typSubline.NumField1 = 110
        Assert.True(clsPreInvoiceSubline.UpdateFMS_PreInvoiceSublines(typSubline, typConnection))

        Assert.Equal("March storage and handling", clsPreInvoiceHeader.GetFMS_PreInvoiceHeader(lPreInvoiceID, typConnection).Notes)
        Dim typLineRead As cls_FMS_PreInvoiceLines = clsPreInvoiceLines.GetFMS_PreInvoiceLines(typLine.ID, typConnection)
        Assert.Equal(120.0, typLineRead.Amount)
        ' The line's text field set on insert is unchanged after the amount update.
        Assert.Equal("SC0001", typLineRead.TextField1)
        Dim typSublineRead As cls_FMS_PreInvoiceSublines = clsPreInvoiceSubline.GetFMS_PreInvoiceSublines(typSubline.ID, typConnection)
        Assert.Equal(110.0, CDbl(typSublineRead.NumField1))
        Assert.Equal("Storage", typSublineRead.TextField1)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a bank deposit with no cash receipts, changes its date and its reconciled flag, and
    ''' reads it back.
    ''' </summary>
    <Fact>
    Public Sub BankDepositIsChangedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' _CashReceiptIDs is an empty array, so the deposit is saved with no receipts.
        Dim typDeposit As New cls_FMS_BankDeposit With {.BankAccountID = 5, .UserID = 1, .ReceiptDate = #3/21/2026#, ._CashReceiptIDs = New Long() {}}
        ' The insert puts the new ID into typDeposit, which the reads below use.
        Assert.True(clsBankDeposit.InsertFMS_BankDeposit(typDeposit, typConnection))

        Dim typRead As cls_FMS_BankDeposit = clsBankDeposit.GetFMS_BankDeposit(typDeposit.ID, typConnection)
        typRead.ReceiptDate = #3/22/2026#
        typRead.IsReconciled = DBConnector.YesNoType.Yes
        Assert.True(clsBankDeposit.UpdateFMS_BankDeposit(typRead, typConnection))
        Dim typChanged As cls_FMS_BankDeposit = clsBankDeposit.GetFMS_BankDeposit(typDeposit.ID, typConnection)
        Assert.Equal(#3/22/2026#, typChanged.ReceiptDate)
        Assert.Equal(DBConnector.YesNoType.Yes, typChanged.IsReconciled)
        ' The deposit was numbered DEP0001 on insert, and the update kept that number.
        Assert.Equal("DEP0001", typChanged.DepositNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a replacement of invoice 4 by invoice 5 for one reason, then changes the reason and
    ''' flags the original invoice as updated.
    ''' </summary>
    <Fact>
    Public Sub ReplacementOfAnInvoiceIsGivenAnotherReason()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two REPLACEMENT_REASON rows are added and their IDs kept. The second reason replaces the
        ' first.
        Dim lPriceID As Long = AddParam(typConnection, "REPLACEMENT_REASON", "PRICE", 1)
        Dim lAddressID As Long = AddParam(typConnection, "REPLACEMENT_REASON", "ADDRESS", 2)
        Dim typDetail As New cls_FMS_ReplacementDetail With {.InvoiceID = 5, .OrigInvoiceID = 4, .ReasonID = lPriceID}
        Assert.True(clsFMS_ReplacementDetail.InsertFMS_ReplacementDetail(typDetail, typConnection))

        Dim typRead As cls_FMS_ReplacementDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(typDetail.ID, typConnection)
        typRead.ReasonID = lAddressID
        typRead.OrigUpdated = DBConnector.YesNoType.Yes
        Assert.True(clsFMS_ReplacementDetail.UpdateFMS_ReplacementDetail(typRead, typConnection))
        Dim typChanged As cls_FMS_ReplacementDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(typDetail.ID, typConnection)
        Assert.Equal(lAddressID, typChanged.ReasonID)
        Assert.Equal(DBConnector.YesNoType.Yes, typChanged.OrigUpdated)
        ' The original invoice ID is left untouched by the update.
        Assert.Equal(4L, typChanged.OrigInvoiceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
