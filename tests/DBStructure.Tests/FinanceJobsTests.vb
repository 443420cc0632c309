''' <summary>Finance, jobs of the area's classes: invoice sub-lines and distributions, supplier payment lines, the finance parameter lists, prompt payments reversed, purchase credits and sales orders invoiced, bin receipts, receipt labels; on the stand-in database.</summary>
Partial Public Class FinanceJobsTests

    <Fact>
    Public Sub InvoiceSublineIsSavedFoundByItsLineAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the first subline carries the second text and number fields and a document line ID.
        Dim typSubline As New cls_FMS_InvoiceSublines With {.InvoiceLineID = 41, .LineID = 1, .TextField1 = "BATCH-7", .TextField2 = "A", .NumField1 = 12, .NumField2 = 10, .DocumentLineID = 5}

        Assert.True(InvoiceSubline.InsertFMS_InvoiceSublines(typSubline, typConnection))
        Assert.True(InvoiceSubline.InsertFMS_InvoiceSublines(New cls_FMS_InvoiceSublines With {.InvoiceLineID = 42, .LineID = 1, .TextField1 = "BATCH-8"}, typConnection))

        Dim typRead As cls_FMS_InvoiceSublines = Assert.Single(InvoiceSubline.GetInvoiceSubLines(41, typConnection))
        Assert.Equal("BATCH-7", typRead.TextField1)
        Assert.Equal(10.0, typRead.NumField2)
        ' DocumentLineID is compared with 5.0, so it reads back as a number equal to 5.
        Assert.Equal(5.0, typRead.DocumentLineID)
        typRead.NumField2 = 12
        typRead.TextField2 = "B"
        ' The update is given the record as it was read, with only its second number and text
        ' fields changed.
        Assert.True(InvoiceSubline.UpdateFMS_InvoiceSublines(typRead, typConnection))
        Dim typChanged As cls_FMS_InvoiceSublines = InvoiceSubline.GetFMS_InvoiceSublines(typRead.ID, typConnection)
        Assert.Equal(12.0, typChanged.NumField2)
        Assert.Equal("B", typChanged.TextField2)
        Assert.Equal("BATCH-8", Assert.Single(InvoiceSubline.GetInvoiceSubLines(42, typConnection)).TextField1)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Does the same jobs through clsInvoiceSubLines, reading the new row back by the identity of
    ''' its insert.
    ''' </summary>
    <Fact>
    Public Sub InvoiceSublineOfTheSecondClassIsSavedFoundAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsInvoiceSubLines.InsertFMS_InvoiceSublines(New cls_FMS_InvoiceSublines With {.InvoiceLineID = 9, .LineID = 2, .TextField1 = "Admin fee", .NumField1 = 50}, typConnection))
        Dim lID As Long = typConnection.dbcConnector.Identity()

        Dim typRead As cls_FMS_InvoiceSublines = clsInvoiceSubLines.GetFMS_InvoiceSublines(lID, typConnection)
        Assert.Equal(9L, typRead.InvoiceLineID)
        Assert.Equal("Admin fee", typRead.TextField1)
        typRead.NumField1 = 55
        Assert.True(clsInvoiceSubLines.UpdateFMS_InvoiceSublines(typRead, typConnection))
        Assert.Equal(55.0, clsInvoiceSubLines.GetFMS_InvoiceSublines(lID, typConnection).NumField1)
        ' An ID with no row gives a record whose ID is 0, not Nothing. If it gave Nothing, the .ID
        ' call would fail.
        Assert.Equal(0L, clsInvoiceSubLines.GetFMS_InvoiceSublines(lID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an invoice distribution on GL account and location rows added for the test, changes
    ''' its amount and description, and lists it by invoice header.
    ''' </summary>
    <Fact>
    Public Sub InvoiceDistributionIsSavedFoundAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddGLAccount and AddLocation add their rows and return the new IDs.
        Dim lSalesID As Long = LedgerTests.AddGLAccount(typConnection, "4000")
        Dim lLocationID As Long = LedgerTests.AddLocation(typConnection, "HO")
        ' The sales line is a credit, so its amount and foreign amount are both -100.
        Assert.True(clsInvoiceDistribution.InsertFMS_InvoiceDistribution(New cls_FMS_InvoiceDistribution With {.InvoiceHeaderID = 3, .GL_AccountID = lSalesID, .GL_LocationID = lLocationID, .Description = "Sales", .Amount = -100, .ForeignAmount = -100}, typConnection))
        Dim lID As Long = typConnection.dbcConnector.Identity()

        Dim typRead As cls_FMS_InvoiceDistribution = clsInvoiceDistribution.GetFMS_InvoiceDistribution(lID, typConnection)
        Assert.Equal(3L, typRead.InvoiceHeaderID)
        Assert.Equal(lSalesID, typRead.GL_AccountID)
        Assert.Equal(-100.0, typRead.Amount)
        typRead.Amount = -90
        typRead.Description = "Sales less discount"
        Assert.True(clsInvoiceDistribution.UpdateFMS_InvoiceDistribution(typRead, typConnection))
        ' GetInvoiceDistributions takes the invoice header ID 3 and returns the changed line as
        ' the only one.
        Dim typChanged As cls_FMS_InvoiceDistribution = Assert.Single(clsInvoiceDistribution.GetInvoiceDistributions(3, typConnection))
        Assert.Equal(-90.0, typChanged.Amount)
        Assert.Equal("Sales less discount", typChanged.Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves two lines under payment 6, lists them and changes the second. It then shows that
    ''' another payment has no lines.
    ''' </summary>
    <Fact>
    Public Sub SupplierPaymentLineIsSavedFoundByItsPaymentAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the first line carries a payment reference, and only the second carries adjustments
        ' of 1.5.
        Assert.True(clsCreditorPaymentsLines.InsertFMS_CreditorPaymentsLines(New cls_FMS_CreditorPaymentsLines With {.CreditorPaymentsHeaderID = 6, .DocRefTypeID = 2, .DocRefID = 31, .AmountPaid = 80, .PaymentReference = "CHQ 101"}, typConnection))
        Assert.True(clsCreditorPaymentsLines.InsertFMS_CreditorPaymentsLines(New cls_FMS_CreditorPaymentsLines With {.CreditorPaymentsHeaderID = 6, .DocRefTypeID = 2, .DocRefID = 32, .AmountPaid = 20, .Adjustments = 1.5D}, typConnection))

        Dim typLines() As cls_FMS_CreditorPaymentsLines = clsCreditorPaymentsLines.GetCreditorPaymentsLines(6, typConnection)
        ' The lines come back in the order they were saved: document 31, then document 32.
        Assert.Equal({31L, 32L}, typLines.Select(Function(l) l.DocRefID).ToArray())
        Assert.Equal("CHQ 101", typLines(0).PaymentReference)
        typLines(1).AmountPaid = 25
        ' The second line is updated from the list's object, which carries its ID.
        Assert.True(clsCreditorPaymentsLines.UpdateFMS_CreditorPaymentsLines(typLines(1), typConnection))
        Dim typRead As cls_FMS_CreditorPaymentsLines = clsCreditorPaymentsLines.GetFMS_CreditorPaymentsLines(typLines(1).ID, typConnection)
        Assert.Equal(25D, typRead.AmountPaid)
        ' The adjustments set at insert survive an update that changed only the amount paid.
        Assert.Equal(1.5D, typRead.Adjustments)
        ' For a payment with no lines the call gives an empty array, since Assert.Empty would fail
        ' on Nothing.
        Assert.Empty(clsCreditorPaymentsLines.GetCreditorPaymentsLines(7, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Checks each parameter list both ways: from an enum member to its row's ID, code or
    ''' description, and from a row ID back to the enum member.
    ''' </summary>
    <Fact>
    Public Sub FinanceParameterListsGiveTheRowOfEachKindAndTheKindOfEachRow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' clsParamVar.GetID finds the row whose NumField1 equals the enum value and returns that
        ' row's ID. These IDs are what the list classes must match.
        Dim lOnHoldID As Long = clsParamVar.GetID(typConnection, "DEBTOR_ACCOUNT_STATUS", EnumDebtorAccountStatus.OnHold, ManageParameters.ReturnTypes.NumField1)
        Dim lEmailID As Long = clsParamVar.GetID(typConnection, "INVOICE_METHOD", eInvoiceMethod.Email, ManageParameters.ReturnTypes.NumField1)
        Dim lCardID As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.CreditCard, ManageParameters.ReturnTypes.NumField1)
        Dim lPaidID As Long = clsParamVar.GetID(typConnection, "PAYMENT_STATUS", clsPaymentStatusVar.ePaymentStatus.Paid, ManageParameters.ReturnTypes.NumField1)
        ' The manual invoice run type is found by its code, MINV, instead.
        Dim lManualRunID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "MINV").ID

        ' GetValue with ReturnTypes.Code gives the row's code for the enum member.
        Assert.Equal("ONHOLD", New clsDebtorAccountStatusVar(typConnection).GetValue(EnumDebtorAccountStatus.OnHold, ManageParameters.ReturnTypes.Code, typConnection))
        Assert.Equal("EMAIL", clsInvoiceMethodVar.GetValue(eInvoiceMethod.Email, typConnection, ManageParameters.ReturnTypes.Code))
        ' GetEnumValue goes the other way, from the row ID back to the enum member.
        Assert.Equal(eInvoiceMethod.Email, clsInvoiceMethodVar.GetEnumValue(lEmailID, typConnection))
        Dim typPaymentTypes As New clsPaymentTypeVar(typConnection)
        ' The constructor fills lPaymentTypeID_CreditCard with the credit card row's ID.
        Assert.Equal(lCardID, typPaymentTypes.lPaymentTypeID_CreditCard)
        Assert.Equal("CREDITCARD", clsPaymentTypeVar.GetPaymentType(ePaymentType.CreditCard, ManageParameters.ReturnTypes.Code, typConnection))
        Assert.Equal(ePaymentType.CreditCard, clsPaymentTypeVar.GetEnumValue(lCardID, typConnection))
        ' With ReturnTypes.ID the value is the row ID as a string, so the expected ID is turned
        ' into text first.
        Assert.Equal(CStr(lPaidID), New clsPaymentStatusVar(typConnection).GetValue(clsPaymentStatusVar.ePaymentStatus.Paid, ManageParameters.ReturnTypes.ID))
        ' For invoice run types, GetValue gives the row ID as a Long.
        Assert.Equal(lManualRunID, clsInvoiceRunTypeVar.GetValue(eInvoiceRunType.Manual_Invoice, typConnection))
        Assert.Equal(eInvoiceRunType.Manual_Invoice, clsInvoiceRunTypeVar.GetEnumValue(lManualRunID, typConnection))
        Dim typInvoiceTypes As New clsCreditorInvoiceTypeVar(typConnection)
        ' ReturnTypes.Description gives the row's description.
        Assert.Equal("Manual invoice", clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.ManualInvoice, ManageParameters.ReturnTypes.Description, typConnection))
        ' A kind with no row gives nothing.
        Assert.Equal("", New clsDebtorAccountStatusVar(typConnection).GetValue(CType(99, EnumDebtorAccountStatus), ManageParameters.ReturnTypes.Code, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DistributedPromptPaymentIsCancelledByAReversingPaymentWithContraLines()
        ' The prompt payment tests connect through FinanceTests.ConnectWithoutGeocoding.
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The parameters in the order PromptPaymentTests adds them: the payment statuses are kept for the process.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lCorrectedID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Corrected, ManageParameters.ReturnTypes.NumField1)
        Dim lCorrectingID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Correcting, ManageParameters.ReturnTypes.NumField1)
        ' AddDistributionSetUp prepares the rows needed for distribution and returns a GL period
        ' ID. The payment is given that period, and the reversal is later checked against it.
        Dim lPeriodID As Long = DistributionTests.AddDistributionSetUp(typConnection)
        Dim lChequeID As Long
        ' NewPayment builds an unsaved payment and sets lChequeID through its ByRef argument.
        Dim typPayment As cls_FMS_PromptPayment = PromptPaymentTests.NewPayment(typConnection, lChequeID)
        typPayment.StatusID = lEnteredID
        typPayment.PaymentDate = Today
        typPayment.GLPeriodID = lPeriodID
        ' The message history is passed as the failure text, so a failing insert shows what was
        ' logged.
        Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The payment has gone to the general ledger.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FMS_PromptPayment] SET [DistributedFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", typPayment.ID}}))

        ' Cancelling a distributed payment sets the original to Corrected. It also saves a
        ' reversing payment, numbered as the original with R added: PP0001R.
        Assert.True(clsPromptPayment.CancelPayment(typPayment.ID, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal(lCorrectedID, clsPromptPayment.GetFMS_PromptPayment(typPayment.ID, typConnection).StatusID)
        Dim lReversalID As Long = CLng(Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_PromptPayment] WHERE [PaymentNo] = 'PP0001R'").Rows)(0))
        ' Read with True, the reversal comes back with Lines and DistLines filled, which the
        ' checks below need.
        Dim typReversal As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(lReversalID, typConnection, True)
        Assert.Equal(lCorrectingID, typReversal.StatusID)
        ' The reversal carries the original's 110 with the sign turned, -110, and stays in the
        ' same GL period.
        Assert.Equal(-110.0, typReversal.Amount)
        Assert.Equal(lPeriodID, typReversal.GLPeriodID)
        Dim typLine As cls_FMS_PromptPaymentLine = Assert.Single(typReversal.Lines)
        Assert.Equal("INV 55", typLine.Reference)
        ' The one line is negated as well: -110 in all, of which -10 is GST.
        Assert.Equal(-110D, typLine.Amount)
        Assert.Equal(-10D, typLine.GSTAmount)
        ' The contra distribution splits the -110 into -100 and -10, posted to GL accounts 22 and
        ' 61 from the distribution set-up.
        Assert.Equal({-100D, -10D}, typReversal.DistLines.OrderBy(Function(d) d.Amount).Select(Function(d) CDec(d.Amount)).ToArray())
        Assert.Equal({22L, 61L}, typReversal.DistLines.Select(Function(d) d.GL_AccountID).OrderBy(Function(l) l).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Turns a purchase credit charged to a customer into an invoice with one line and one batch
    ''' subline, and marks the credit as invoiced.
    ''' </summary>
    <Fact>
    Public Sub PurchaseCreditIsInvoicedToItsCustomerWithItsLinesAndBatches()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        ' The status and the run type are both found by code: INV for the credit's financial
        ' status and PCR for the run type.
        Dim lInvoicedID As Long = clsParamVar.GetClass(typConnection, "PURCHASE_CREDIT_FIN_STATUS", ManageParameters.ReturnTypes.Code, "INV").ID
        Dim lRunTypeID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "PCR").ID
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores"}
        ' The debtor is saved first so that the credit can point at its ID through ChargedID.
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        ' Credit PC100 charges the customer 22.00 (2.00 tax) for two returned pallets of lot LOT-7.
        With typConnection.dbcConnector
            ' Charged 1 with ChargedID names the debtor that the credit is charged to. The
            ' subtotal of 20 plus tax of 2 makes the total of 22.
            Assert.True(.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [Charged], [ChargedID], [Reference], [CreditDate], [InvoiceDate], [SubTotal], [TotalAmount]) VALUES ('PC100', 1, @DebtorID, 'Damaged', '2026-03-10', '2026-03-12', 20, 22)",
                                 New Hashtable From {{"@DebtorID", typDebtor.ID}}))
        End With
        Dim lCreditID As Long = typConnection.dbcConnector.Identity()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCreditLine] ([LineNumber], [PurchaseCreditID], [QtyCredited], [QtyDespatched], [UnitCost], [LineExtendedCost], [Tax], [LineTotal], [ProductDesc]) VALUES ('1', @CreditID, 2, 2, 10, 20, 2, 22, 'Returned pallets')",
                                                       New Hashtable From {{"@CreditID", lCreditID}}))
        ' The line's ID ties the batch detail below to this line.
        Dim lLineID As Long = typConnection.dbcConnector.Identity()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCreditBatchDetail] ([PurchaseCreditID], [PurchaseCreditLineID], [QtyCredited], [QtyDespatched], [SerialBatch]) VALUES (@CreditID, @LineID, 2, 2, 'LOT-7')",
                                                       New Hashtable From {{"@CreditID", lCreditID}, {"@LineID", lLineID}}))

        ' CreateInvoice is given only the credit's ID. It builds the invoice, its line and its
        ' batch subline from the credit's rows.
        Assert.True(clsPreInvoice_PurchaseCredit.CreateInvoice(lCreditID, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typCredit As cls_PurchaseCredit = clsPurchaseCredit.GetPurchaseCredit(lCreditID, typConnection)
        ' After invoicing, the credit holds the INV status, and its InvoiceID points at the new
        ' invoice.
        Assert.Equal(lInvoicedID, typCredit.FinancialStatusID)
        Dim typInvoice As cls_FMS_InvoiceHeader = clsInvoice.GetInvoiceDetail(typCredit.InvoiceID, typConnection)
        ' The invoice gets the first invoice number. The customer's ID and name are copied from
        ' the debtor, and the credit number goes into TextField1.
        Assert.Equal("INV0001", typInvoice.InvoiceNo)
        Assert.Equal(typDebtor.ID, typInvoice.CustID)
        Assert.Equal("Acme Stores", typInvoice.CustName)
        Assert.Equal("PC100", typInvoice.TextField1)
        Assert.Equal(22D, typInvoice.TotalAmount)
        Assert.Equal(lInvoiceTypeID, typInvoice.Type_InvCred)
        ' NumField10 holds the PCR run type ID as a Double.
        Assert.Equal(CDbl(lRunTypeID), typInvoice.NumField10)
        Dim typLine As cls_FMS_InvoiceLines = Assert.Single(typInvoice.InvoiceLines)
        Assert.Equal("Returned pallets", typLine.TextField2)
        ' The credit line's description goes to TextField2 and its total of 22 goes to NumField1.
        Assert.Equal(22.0, typLine.NumField1)
        Dim typBatch As cls_FMS_InvoiceSublines = Assert.Single(typLine.InvoiceSublines)
        Assert.Equal("LOT-7", typBatch.TextField1)
        ' The batch subline keeps the lot in TextField1 and the credited 2 in NumField1.
        Assert.Equal(2.0, typBatch.NumField1)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Inserts a sales order and reserves an invoice number for it as a pro forma. It then invoices
    ''' the order and checks that the reserved header became the invoice.
    ''' </summary>
    <Fact>
    Public Sub SalesOrderIsInvoicedUnderThePreviouslyReservedProFormaNumber()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoicedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Invoiced, ManageParameters.ReturnTypes.NumField1)
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        ' Five cartons (of 12) of product WIDGET at 2.50 for customer 12, from warehouse 4's stock.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code]) VALUES ('WIDGET')"))
        Dim lProductID As Long = typConnection.dbcConnector.Identity()
        ' The carton unit holds 12 of the product.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (@ProductID, @UOMID, 'Carton', 12)",
                                                       New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", AddParam(typConnection, "UOM", "CTN", 0)}}))
        Dim lCartonID As Long = typConnection.dbcConnector.Identity()
        ' Puts 100 of the product in stock at warehouse 4 for principal -1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 4, 100)", New Hashtable From {{"@ProductID", lProductID}}))
        ' 5 cartons at 2.50 make the order's subtotal and total of 12.50.
        Dim typOrder As New cls_SalesOrder With {.OrderDate = #3/2/2026#, .InvoiceDate = #3/3/2026#, .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4, .DestinationID = 77, .SubTotal = 12.5, .TotalAmount = 12.5,
                                                 .OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection),
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' SOHQtyOrdered 60 is the 5 cartons times the 12 of _UOMConvQty.
        typOrder.SalesOrderLines = {New cls_SalesOrderLine With {.LineNumber = "1", .ProductID = lProductID, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 5,
                                                                 .SOHQtyOrdered = 60, .ProductUOMID = lCartonID, ._UOMConvQty = 12, .UnitPrice = 2.5, .LineExtension = 12.5, .LineTotal = 12.5}}
        ' InsertSalesOrder returns the order number, which here is the first one, SO0001.
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))

        ' The reservation saves an invoice header in Reserved status and sets
        ' typOrder.ProFormaInvoiceID to that header's ID.
        Assert.True(clsPreInvoice_SalesOrder.ReserveProFormaInvoiceNumber(typOrder, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim lProFormaID As Long = typOrder.ProFormaInvoiceID
        Assert.Equal(clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Reserved, typConnection), clsInvoiceHeader.GetFMS_InvoiceHeader(lProFormaID, typConnection).StatusID)
        ' CreateSalesOrderInvoice takes only the order ID. The invoice is written on the reserved
        ' header, as the read by lProFormaID below shows.
        Assert.True(clsPreInvoice_SalesOrder.CreateSalesOrderInvoice(typOrder.ID, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typInvoice As cls_FMS_InvoiceHeader = clsInvoice.GetInvoiceDetail(lProFormaID, typConnection)
        ' The reserved header now has the number INV0001 and the Entered status.
        Assert.Equal("INV0001", typInvoice.InvoiceNo)
        Assert.Equal(clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection), typInvoice.StatusID)
        Assert.Equal(lInvoiceTypeID, typInvoice.Type_InvCred)
        Assert.Equal(12L, typInvoice.CustID)
        ' NumField1 holds the sales order's ID and NumField10 the ID of the SO run type, both as
        ' Double.
        Assert.Equal(CDbl(typOrder.ID), typInvoice.NumField1)
        Assert.Equal(CDbl(clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "SO").ID), typInvoice.NumField10)
        Dim typLine As cls_FMS_InvoiceLines = Assert.Single(typInvoice.InvoiceLines)
        Assert.Equal("WIDGET", typLine.TextField1)
        ' NumField7 holds the 5 cartons ordered, not the 60 stock units, and NumField5 holds the
        ' unit price of 2.50.
        Assert.Equal(5.0, typLine.NumField7)
        Assert.Equal(2.5, typLine.NumField5)
        ' On the order row, the invoice ID is now the reserved header, the pro forma ID is cleared
        ' to 0, and the financial status is Invoiced.
        Dim rowOrder As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [InvoiceID], [ProFormaInvoiceID], [FinancialStatusID] FROM [SalesOrder] WHERE [ID] = " & typOrder.ID).Rows(0)
        Assert.Equal(lProFormaID, CLng(rowOrder("InvoiceID")))
        Assert.Equal(0L, CLng(rowOrder("ProFormaInvoiceID")))
        Assert.Equal(lInvoicedID, CLng(rowOrder("FinancialStatusID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Posts two receipts and a despatch of one lot through ProcessTransaction, and checks that the
    ''' despatch draws from the oldest receipt first.
    ''' </summary>
    <Fact>
    Public Sub BinReceiptsAreDatedByTheirDocumentsAndADespatchTakesTheOldestFirst()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Lot LOT-1 of product 5 in bin 9 of warehouse 4, holding the stock already posted by the transactions below.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (-1, 5, 4, 9, 'LOT-1', 3)"))
        Dim lBatchBinID As Long = typConnection.dbcConnector.Identity()
        ' Each Post call raises this counter first, so the transactions get IDs 501, 502 and 503.
        Dim iTransactionID As Integer = 500
        ' Post builds a stock transaction for the lot in bin 9, hands it to ProcessTransaction,
        ' and returns its result.
        Dim Post = Function(eType As StockTransType, decQty As Decimal, datDocument As Date, lReferenceID As Long) As Boolean
                       iTransactionID += 1
                       Return clsProdWHBatchBinReceipt.ProcessTransaction(New cls_WMS_StockTransaction With {.ID = iTransactionID, .TransactionType = eType, .Qty = decQty, .DocumentDate = datDocument, .ReferenceID = lReferenceID,
                           .PrincipalID = -1, .ProductID = 5, .WarehouseID = 4, .BinLocationID = 9, .Serial_Batch = "LOT-1"}, typConnection)
                   End Function

        ' Each receipt becomes a receipt row dated by its document date and carrying its reference
        ' ID.
        Assert.True(Post(StockTransType.STOCKRECEIPT, 10, #3/1/2026#, 100))
        Assert.True(Post(StockTransType.STOCKRECEIPT, 5, #3/5/2026#, 101))
        ' The despatch of 12 empties the older receipt of 10 and takes the other 2 from the
        ' receipt of 5.
        Assert.True(Post(StockTransType.STOCKDESPATCH, -12, #3/8/2026#, 200))

        Dim dtaReceipts As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [ReceiptDate], [SOHQty], [ReferenceID] FROM [WMS_ProdWHBatchBinReceipt] WHERE [ProdWHBatchBinID] = " & lBatchBinID & " ORDER BY [ReceiptDate]")
        Assert.Equal({#3/1/2026#, #3/5/2026#}, dtaReceipts.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("ReceiptDate"))).ToArray())
        ' What is left on hand: 0 on the first receipt, and 5 - 2 = 3 on the second.
        Assert.Equal({0D, 3D}, dtaReceipts.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SOHQty"))).ToArray())
        Assert.Equal({100L, 101L}, dtaReceipts.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ReferenceID"))).ToArray())
        ' The despatch (transaction 503) is recorded against each receipt it took from.
        Dim dtaTaken As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ProdWHBatchBinReceiptID], [SOHQty] FROM [WMS_ProdWHBatchBinReceiptTransaction] WHERE [StockTransactionID] = 503 ORDER BY [ProdWHBatchBinReceiptID]")
        Assert.Equal({CLng(dtaReceipts.Rows(0)("ID")), CLng(dtaReceipts.Rows(1)("ID"))}, dtaTaken.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ProdWHBatchBinReceiptID"))).ToArray())
        ' The despatch is logged as -10 on the first receipt and -2 on the second, matching what
        ' each receipt lost.
        Assert.Equal({-10D, -2D}, dtaTaken.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SOHQty"))).ToArray())
        ' Reading the second receipt by its ID gives the same 3.
        Assert.Equal(3.0, clsProdWHBatchBinReceipt.GetWMS_ProdWHBatchBinReceipt(CLng(dtaReceipts.Rows(1)("ID")), typConnection).SOHQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Posts a receipt into a lot that is 4 short. The receipt fills the negative receipt row first
    ''' and keeps the rest as a new ordinary receipt.
    ''' </summary>
    <Fact>
    Public Sub AReceiptThatCoversABinsShortfallKeepsTheRestAsAnOrdinaryReceipt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Lot LOT-1 of product 5 in bin 9 is 4 short, held as a negative receipt row.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (-1, 5, 4, 9, 'LOT-1', -4)"))
        ' The bin's identity goes into colIDs, which is used as the parameter table for the insert
        ' and the select below.
        Dim colIDs As New Hashtable From {{"@BinID", typConnection.dbcConnector.Identity()}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBinReceipt] ([ProdWHBatchBinID], [ReceiptDate], [SOHQty], [NegativeReceiptFlag]) VALUES (@BinID, '2026-03-01T00:00:00', -4, 1)", colIDs))

        ' A receipt of 10 for the same product, warehouse, bin and lot as the short row.
        Assert.True(clsProdWHBatchBinReceipt.ProcessTransaction(New cls_WMS_StockTransaction With {.ID = 501, .TransactionType = StockTransType.STOCKRECEIPT, .Qty = 10, .DocumentDate = #3/5/2026#, .ReferenceID = 100,
            .PrincipalID = -1, .ProductID = 5, .WarehouseID = 4, .BinLocationID = 9, .Serial_Batch = "LOT-1"}, typConnection))

        ' The 10 fill the 4 short, and the other 6 are an ordinary receipt of the 5th.
        Dim dtaReceipts As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [SOHQty], [NegativeReceiptFlag], [ReferenceID] FROM [WMS_ProdWHBatchBinReceipt] WHERE [ProdWHBatchBinID] = @BinID ORDER BY [ID]", colIDs)
        ' Each row is turned into "qty flag reference". The short row is now 0, still flagged
        ' negative, with reference 0. The new row holds 10 - 4 = 6, unflagged, with reference 100.
        Assert.Equal({"0 1 0", "6 0 100"}, dtaReceipts.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0)).ToString("0") & " " & CLng(r(1)) & " " & CLng(r(2))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Builds a received purchase order line in lot L9 and asks for its label counts, which give
    ''' one label per carton-sized storage unit of the batch.
    ''' </summary>
    <Fact>
    Public Sub ReceivedPurchaseOrderLineGetsALabelPerStorageUnitOfEachBatch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The receipted status ID is used both for the order row and for the label query below.
        Dim lReceiptedID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1)
        ' Product NUT comes in cartons of 12; 30 of it were received in lot L9 against order PO0001.
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('NUT', 'Hex nut')"))
            ' colIDs collects each new ID in turn and serves as the parameter table of the inserts
            ' that follow.
            Dim colIDs As New Hashtable From {{"@ProductID", .Identity()}, {"@StatusID", lReceiptedID}}
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (@ProductID, @UOMID, 'Carton', 12)", New Hashtable From {{"@ProductID", colIDs("@ProductID")}, {"@UOMID", AddParam(typConnection, "UOM", "CTN", 0)}}))
            colIDs.Add("@UOMID", .Identity())
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierName], [StatusID], [ReceiptDate]) VALUES ('PO0001', 'Bolt Supplies', @StatusID, '2026-03-04')", colIDs))
            colIDs.Add("@OrderID", .Identity())
            ' 2 cartons ordered make 24 stock units.
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrderLine] ([LineNumber], [PurchaseOrderID], [ProductID], [ProductUOMID], [QtyOrdered], [SOHQtyOrdered], [ProductDesc]) VALUES ('1', @OrderID, @ProductID, @UOMID, 2, 24, 'Hex nut')", colIDs))
            colIDs.Add("@LineID", .Identity())
            ' 30 units received in lot L9.
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrderBatchDetail] ([PurchaseOrderID], [PurchaseOrderLineID], [SerialBatch], [QtyReceived], [SOHQtyReceived]) VALUES (@OrderID, @LineID, 'L9', 30, 30)", colIDs))

            Dim dtsLabels As DataSet = clsPOReceiptLabels.GetReceiptLabelCountData(CLng(colIDs("@OrderID")), 0, lReceiptedID, 1, 0, typConnection)

            Dim rowLabel As DataRow = Assert.Single(dtsLabels.Tables(0).Rows.Cast(Of DataRow)())
            ' 30 units in cartons of 12 are 2.5 cartons, which are counted as 3 labels.
            Assert.Equal(3D, CDec(rowLabel("NoLabels")))
            Assert.Equal("L9", rowLabel("SerialBatch").ToString())
            Assert.Equal("NUT", rowLabel("ProductCode").ToString())
            Assert.Equal("PO0001", rowLabel("OrderNo").ToString())
            Assert.Equal(0, CInt(rowLabel("NoBatches")))
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an invoice with one line, then finds the line by its ID and, through GetDetails, by
    ''' invoice number and by line ID.
    ''' </summary>
    <Fact>
    Public Sub InvoiceLineIsFoundByItsIDAndByItsInvoicesNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/12/2026#, .SubTotal = 100, .TotalTax = 10, .TotalAmount = 110, .ExchangeRate = 1}
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 110, .LineID = 1, .Notes = "Storage"}}
        ' The invoice is saved with an empty distribution array.
        typInvoice.InvoiceDistributions = {}
        ' SaveInvoice numbers the invoice INV0001 and puts its ID into typInvoice.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim lLineID As Long = Assert.Single(clsInvoiceLines.GetInvoiceLines(typInvoice.ID, typConnection)).ID

        Dim typLine As cls_FMS_InvoiceLines = clsInvoiceLines.GetFMS_InvoiceLines(lLineID, typConnection)
        Assert.Equal(typInvoice.ID, typLine.InvoiceHeaderID)
        Assert.Equal("Storage", typLine.Notes)
        ' GetDetails fills its arguments in place, so they are held in variables.
        Dim lID As Long = 0, sInvoiceNo As String = "INV0001", sCustomer As String = ""
        ' Searching by Code starts from the invoice number. GetDetails fills lID with the line's
        ' ID and sCustomer with the invoice's customer name.
        Assert.True(New clsInvoiceLines().GetDetails(lID, sInvoiceNo, sCustomer, "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(lLineID, lID)
        Assert.Equal("Acme Stores", sCustomer)
        sInvoiceNo = ""
        ' Searching by ID starts from lID, which still holds the line ID, and fills the invoice
        ' number back in.
        Assert.True(New clsInvoiceLines().GetDetails(lID, sInvoiceNo, sCustomer, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler))
        Assert.Equal("INV0001", sInvoiceNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves an entered prompt payment and reads the automatic cheque lines for it, one per paid
    ''' document.
    ''' </summary>
    <Fact>
    Public Sub PromptPaymentLinesAreGivenForItsChequeAsPaidDocuments()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        ' The parameters in the order PromptPaymentTests adds them: the payment statuses are kept for the process.
        AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PROMPT_PAYMENT_STATUS", ePromptPaymentStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lChequeID As Long
        Dim typPayment As cls_FMS_PromptPayment = PromptPaymentTests.NewPayment(typConnection, lChequeID)
        typPayment.StatusID = lEnteredID
        Assert.True(clsPromptPayment.InsertFMS_PromptPayment(typPayment, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' GetSQL_AutoChequeLines gives SQL text, which is run here through GetDataTable. Single
        ' shows one row for the payment's one document.
        Dim rowLine As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable(clsPromptPaymentLine.GetSQL_AutoChequeLines(typPayment.ID, typConnection)).Rows.Cast(Of DataRow)())

        Assert.Equal("INV 55", rowLine("DocumentNo").ToString())
        Assert.Equal("Leak repair", rowLine("Description").ToString())
        ' The original amount is the document's 110, and the amount paid is the same figure with
        ' the opposite sign.
        Assert.Equal(110D, CDec(rowLine("OriginalAmount")))
        Assert.Equal(-110D, CDec(rowLine("AmountPaid")))
        Assert.Equal(#3/10/2026#, CDate(rowLine("OriginalDate")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
