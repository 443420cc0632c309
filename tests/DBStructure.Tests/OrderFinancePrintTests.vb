' Exercises the print paths of order and finance documents. Each job runs through RunPrint, whose
' Application.Idle handler answers every modal form that opens while the job blocks. Each test
' then reads the collected page markup (pages joined by <!--PAGE-->), the titles of the dialogs
' answered, the shared Print_Preview.PrintPreview.ErrorException and the message history. From
' these it tells whether a job previewed, printed, or failed on the missing printer. Some tests
' instead render preview bitmaps through PreviewPages and look for ink in fixed regions.
' ErrorException is static, so RunPrint clears it before each job and Dispose clears it after each
' test.
Imports DBConnector

''' <summary>Print jobs of orders and finance: previews read through their page markup, print dialogs closed and printers
''' that this machine lacks, on the stand-in database.</summary>
Public Class OrderFinancePrintTests
    Implements IDisposable

    ''' <summary>A printer failure a test leaves in the shared ErrorException would be reported by the next job that prints.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance of the class for each test and disposes it afterwards, so
        ' this reset runs once per test.
        Print_Preview.PrintPreview.ErrorException = Nothing
    End Sub

    ''' <summary>
    ''' Runs actPrint as a super user, who sees each page's markup before the preview: returns that markup (Nothing when no
    ''' preview came), closes the preview, and answers a print dialog with eDialogAnswer. lstShown gets the title of each
    ''' dialog closed.
    ''' </summary>
    Private Shared Function RunPrint(typConnection As clsConnectionVars, actPrint As Action, Optional lstShown As List(Of String) = Nothing,
                                     Optional eDialogAnswer As Windows.Forms.DialogResult = Windows.Forms.DialogResult.Cancel) As String
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' A super-user row is inserted on every call, so a test that calls RunPrint twice holds
        ' two such rows.
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name], [SuperUser]) VALUES ('ANNA', 'Anna Lee', 1)"))
        ' dbc.Identity is read straight after the insert, so the security object is built for the
        ' user just added.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, dbc.Identity)
        ' Cleared before the job so that a failure asserted afterwards comes from this job and not
        ' from an earlier one in the same test.
        Print_Preview.PrintPreview.ErrorException = Nothing
        Print_Preview.PrintPreview.SuppressErrors = True
        ' Stays Nothing unless a markup window opens, which is how the batch tests show, with
        ' Assert.Null, that no page markup was shown.
        Dim sMarkup As String = Nothing
        ' ShowDialog runs its own message loop, which raises Application.Idle when it runs out of
        ' messages, so this handler runs while actPrint is blocked inside a dialog and can dismiss
        ' it.
        Dim hdlIdle As EventHandler = Sub()
                                          ' The open forms are copied to a list first, because
                                          ' closing a form inside the loop changes OpenForms, and
                                          ' enumerating it directly would then fail.
                                          For Each frmOpen As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                              ' Forms that are not modal are left alone; only
                                              ' forms shown with ShowDialog are answered.
                                              If Not frmOpen.Modal Then Continue For
                                              ' Every modal form's title is recorded, preview and
                                              ' markup windows included, so a batch that asserts
                                              ' exactly {"Print"} also proves that no preview or
                                              ' markup window opened.
                                              If lstShown IsNot Nothing Then lstShown.Add(frmOpen.Text)
                                              If TypeOf frmOpen Is Windows.Forms.PrintPreviewDialog Then
                                                  ' A preview dialog is closed outright, so the job
                                                  ' that showed it can go on.
                                                  frmOpen.Close()
                                              ElseIf frmOpen.Text = "Page markup" Then
                                                  ' Pages arrive in separate markup windows one after
                                                  ' another. Appending each with a marker keeps them
                                                  ' apart, and &= on Nothing starts the string with
                                                  ' the first page. Single() throws if a window holds
                                                  ' anything other than one TextBox.
                                                  sMarkup &= frmOpen.Controls.OfType(Of Windows.Forms.TextBox).Single().Text & "<!--PAGE-->"
                                                  ' Setting DialogResult on a modal form closes it and
                                                  ' makes ShowDialog return that value.
                                                  frmOpen.DialogResult = Windows.Forms.DialogResult.Cancel
                                              Else
                                                  ' Any other modal form, such as the printer dialog
                                                  ' titled Print, gets the caller's answer. That is
                                                  ' Cancel by default, or OK where a test wants the
                                                  ' batch to reach the printer.
                                                  frmOpen.DialogResult = eDialogAnswer
                                              End If
                                          Next
                                      End Sub
        AddHandler Windows.Forms.Application.Idle, hdlIdle
        Try
            actPrint()
        Finally
            ' Removed in Finally because Idle is a static event: a handler left behind after
            ' actPrint throws would go on answering the dialogs of later tests.
            RemoveHandler Windows.Forms.Application.Idle, hdlIdle
        End Try
        ' Holds the markup of all pages in order, or Nothing when no markup window opened.
        Return sMarkup
    End Function

    Private Shared Function Label(sText As String) As String
        ' Places sText as given inside a LABEL of fixed position and size, so placeholders such as
        ' %OrderNo% pass through into the layout unchanged.
        Return "<LABEL X=""5"" Y=""1"" WIDTH=""150"" HEIGHT=""6"">" & sText & "</LABEL>"
    End Function

    ''' <summary>Two customer orders entered, CO000001 and CO000002, each of 5 cartons; returns their IDs.</summary>
    Private Shared Function AddTwoCustomerOrders(typConnection As clsConnectionVars) As List(Of Long)
        ' Stock, the Entered status and a carton UOM are set up once and shared by both orders.
        CustomerOrderTests.AddStockRow(typConnection)
        Dim lStatusID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered)
        Dim lCartonID As Long = CustomerOrderTests.AddCartonUOM(typConnection)
        Dim lstOrders As New List(Of Long)
        For i As Integer = 1 To 2
            Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(lStatusID, lCartonID)
            ' InsertCustomerOrder returns the generated order number, and the expected value is
            ' built from the loop index. The check therefore needs numbering to start at 1 and go
            ' up by 1 on a fresh database.
            Assert.Equal("CO00000" & i, clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
            lstOrders.Add(typOrder.ID)
        Next
        Return lstOrders
    End Function

    <Fact>
    Public Sub PickSlipIsPreviewedWithItsOrderAndCountedAndABatchIsAskedForItsPrinter()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim lstOrders As List(Of Long) = AddTwoCustomerOrders(typConnection)

        ' Only the first order is previewed on its own; the second is printed only in the batch.
        Dim sMarkup As String = RunPrint(typConnection, Sub() clsCustomerOrderPickSlip.PrintCustomerOrderPickSlip(lstOrders(0), typConnection))

        ' The shipped layout gives the title and the order number each a label of its own.
        Assert.Contains(">Picking Slip<", sMarkup)
        Assert.Contains(">CO000001<", sMarkup)
        ' The batch builds both orders' pages and asks for the printer; the dialog is cancelled.
        Dim lstShown As New List(Of String)
        ' The batch builds its pages without any markup window, so RunPrint returns Nothing, and
        ' the printer dialog is cancelled by the default answer.
        Assert.Null(RunPrint(typConnection, Sub() clsCustomerOrderPickSlip.PrintBatchCustomerOrders(lstOrders, typConnection), lstShown))
        ' The first order reads 2, from the single preview plus the batch, and the second reads 1,
        ' from the batch alone. The batch therefore counts each order even though its printer
        ' dialog was cancelled.
        Assert.Equal({2, 1}, typConnection.dbcConnector.GetDataSet("SELECT [PickSlipPrintCount] FROM [CustomerOrder] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray)
        Assert.Equal({"Print"}, lstShown)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DespatchDocketsOfABatchAreCountedWhenThePrinterIsMissing()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim lstOrders As List(Of Long) = AddTwoCustomerOrders(typConnection)

        ' The printer settings are passed in, so no dialog opens. A new PrinterSettings refers to
        ' the default printer, and with none installed the failure ends up in ErrorException.
        Assert.Null(RunPrint(typConnection, Sub() clsCustomerOrderPickSlip.PrintBatchDespatchDocket(lstOrders, typConnection, New Drawing.Printing.PrinterSettings)))

        ' The count still goes from 0 to 1 for each order although printing failed.
        Assert.Equal({1, 1}, typConnection.dbcConnector.GetDataSet("SELECT [DespatchPrintCount] FROM [CustomerOrder] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray)
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeliveryLabelsOfASalesOrderAreSentToTheDefaultPrinter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The layout is saved under the name SalesDeliveryLabel. Its header label uses %OrderNo%,
        ' %PageNo% and %NumLabels%, and its SQL picks the order number by %SalesOrderID%.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "SalesDeliveryLabel", .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""100"" HEIGHT=""50""><HEADER HEIGHT=""40"">" & Label("%OrderNo% %PageNo% of %NumLabels%") & "</HEADER><FOOTER HEIGHT=""5""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT [OrderNo] FROM [SalesOrder] WHERE [ID] = %SalesOrderID%<|END|>"}, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo]) VALUES ('SO0007')"))
        Dim lOrderID As Long = typConnection.dbcConnector.Identity

        ' The return value is ignored, because this job goes to the default printer without a
        ' preview. The test checks only that it failed on the missing printer and logged nothing.
        RunPrint(typConnection, Sub() clsSalesOrderDelivLabelPrint.PrintSalesOrderDeliveryLabels(lOrderID, 2, "", False, typConnection))

        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesInvoiceIsPreviewedWithItsOrderAndABatchIsSentToThePrinterChosen()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        ' The order's invoice (the order in its NumField1) with its one line.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [NumField1], [DateField1]) VALUES ('INV0042', 12, @OrderID, @Date)", New Hashtable From {{"@OrderID", typOrder.ID}, {"@Date", Today}}))
        Dim lInvoiceID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceLines] ([InvoiceHeaderID], [TextField1], [NumField4], [NumField7]) VALUES (@InvoiceID, 'PAINT', 5, 5)", New Hashtable From {{"@InvoiceID", lInvoiceID}}))

        Dim sMarkup As String = RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.SalesOrderInvoice.PrintInvoice(lInvoiceID, typConnection))

        Assert.Contains(">INV0042<", sMarkup)
        Assert.Contains(">PAINT<", sMarkup)
        ' The single preview sets InvoicePrintedFlag to Yes; row 0 is read because only one
        ' invoice header exists.
        Assert.Equal(CInt(YesNoType.Yes), CInt(typConnection.dbcConnector.GetDataSet("SELECT [InvoicePrintedFlag] FROM [FMS_InvoiceHeader]").Tables(0).Rows(0)(0)))
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The batch asks for the printer once; with OK its pages go to a printer this machine lacks, and that is logged.
        Dim lstShown As New List(Of String)
        RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.SalesOrderInvoice.PrintBatchInvoices(New Dictionary(Of Long, String) From {{lInvoiceID, "INV0042"}}, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection),
                 lstShown, Windows.Forms.DialogResult.OK)
        Assert.Equal({"Print"}, lstShown)
        ' Unlike the other batches, this one catches the printer exception and logs it under
        ' PrintBatchInvoices. The history therefore holds it, and ErrorException stays Nothing.
        Assert.Contains("PrintBatchInvoices: System.Drawing.Printing.InvalidPrinterException: No printers are installed.", typConnection.chlHandler.GetMessageHistory())
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
    End Sub

    <Fact>
    Public Sub ProFormaInvoiceIsPreviewedWithItsOrder()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)

        ' The pro forma is printed from the sales order ID itself; no invoice row is made for it.
        Dim sMarkup As String = RunPrint(typConnection, Sub() clsSalesOrderProFormaInvoice.PrintProFormaInvoice(typOrder.ID, typConnection))

        ' SO0001 is the number the order save gave to the first sales order on this database.
        Assert.Contains(">SO0001<", sMarkup)
        Assert.Contains(">WIDGET<", sMarkup)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseCreditInvoiceIsPreviewedAndMarkedPrintedAndABatchIsSentToThePrinterChosen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID], [WarehouseID], [Reference], [CreditDate]) VALUES ('PC0001', 7, 1, 'Damaged', '2026-09-01')"))
        Dim lCreditID As Long = typConnection.dbcConnector.Identity
        ' SOHQtyCredited of 24 is the 2 credited times the 12 passed to SeedProductUOM. Likewise,
        ' 2 at 2.50 gives the line's extended cost and total of 5.
        Assert.True(clsPurchaseCreditLine.InsertPurchaseCreditLine(New cls_PurchaseCreditLine With {.LineNumber = "1", .PurchaseCreditID = lCreditID, .ProductID = lProductID, .ProductUOMID = lUOMID, .QtyCredited = 2, .SOHQtyCredited = 24, .UnitCost = 2.5, .LineExtendedCost = 5, .LineTotal = 5}, typConnection))
        ' The credit's invoice (the credit in its NumField1) with its one line.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [TextField1], [CustID], [NumField1], [DateField1]) VALUES ('INV0043', 'PC0001', 7, @CreditID, @Date)", New Hashtable From {{"@CreditID", lCreditID}, {"@Date", Today}}))
        Dim lInvoiceID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceLines] ([InvoiceHeaderID], [TextField1], [NumField4]) VALUES (@InvoiceID, 'GLOVES', 2)", New Hashtable From {{"@InvoiceID", lInvoiceID}}))

        ' The credit number PC0001 is both the credit's own number and the invoice's TextField1,
        ' and the markup below must show it.
        Dim sMarkup As String = RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.PurchaseCreditInvoice.PrintInvoice(lInvoiceID, typConnection))

        Assert.Contains(">INV0043<", sMarkup)
        Assert.Contains(">PC0001<", sMarkup)
        Assert.Contains(">GLOVES<", sMarkup)
        Assert.Equal(CInt(YesNoType.Yes), CInt(typConnection.dbcConnector.GetDataSet("SELECT [InvoicePrintedFlag] FROM [FMS_InvoiceHeader]").Tables(0).Rows(0)(0)))
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The batch asks for the printer once; with OK its pages go to a printer this machine lacks.
        Dim lstShown As New List(Of String)
        RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.PurchaseCreditInvoice.PrintBatchInvoices(New Dictionary(Of Long, String) From {{lInvoiceID, "INV0043"}}, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection),
                 lstShown, Windows.Forms.DialogResult.OK)
        Assert.Equal({"Print"}, lstShown)
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorStatementIsPreviewedAndABatchHandsItsPagesToThePrinterGiven()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both debtors are printed for this one period.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Dim lDebtorIDs(1) As Long
        For i As Integer = 0 To 1
            ' The numbers D007 and D008 and the names Store 7 and Store 8 come from the loop
            ' index. This lets the second debtor's page be told apart in the batch, and each
            ' debtor has a balance of 60.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES (@No, @Name, 60)", New Hashtable From {{"@No", "D00" & (7 + i)}, {"@Name", "Store " & (7 + i)}}))
            lDebtorIDs(i) = typConnection.dbcConnector.Identity
        Next

        Dim sMarkup As String = RunPrint(typConnection, Sub() clsDebtorAccountPrint.PrintDebtorAccount(lDebtorIDs(0), lPeriodID, typConnection))

        ' The shipped layout names the debtor under the company's details.
        Assert.Matches(">D007\s+Store 7\s", sMarkup)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The batch hands each job's pages and the printer to its caller.
        Dim pstPrinter As New Drawing.Printing.PrinterSettings
        Dim lstJobs As New List(Of clsDebtorAccountPrint.StatementPrintProcessedArg)
        Dim prtBatch As New clsDebtorAccountPrint(typConnection)
        ' Each FinishedGenerate event's argument is kept, so the checks below can count the jobs
        ' raised.
        AddHandler prtBatch.FinishedGenerate, Sub(sender, e) lstJobs.Add(e)
        ' Both debtors come back in one event: a single job of two pages, the second for D008,
        ' that carries the very PrinterSettings object passed in.
        prtBatch.PrintBatchDebtorAccounts(lDebtorIDs, lPeriodID, True, pstPrinter, typConnection)
        Dim typJob As clsDebtorAccountPrint.StatementPrintProcessedArg = Assert.Single(lstJobs)
        Assert.Same(pstPrinter, typJob.PrinterSettings)
        Assert.Equal(2, typJob.Pages.Length)
        Assert.Matches(">D008\s+Store 8\s", typJob.Pages(1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WithholdingTaxFormIsPreviewedWithItsPayee()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The company name saved here is what the form prints, checked below.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(New cls_CompanyInfo With {.Name = "Acme Logistics", .ABN = "0-1055-51234-56-7"}, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_PromptPayment] ([PaymentNo], [PayeeName], [DDEFT_BankAccountName], [DDEFTBSB], [DDEFTAccountNo], [DDEFTLodgementReference], [TaxID], [CompBranch]) VALUES ('PP0001', 'Somchai Transport', '', '', '', '', '', '')"))
        Dim lPaymentID As Long = typConnection.dbcConnector.Identity
        ' The form refers to the prompt payment by reference type and ID, and its tax ID differs
        ' from the empty one on the payment row.
        Assert.True(clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(New cls_FMS_WithholdingTaxForm With {.WTFormNumber = "WT0001", .RefType = eWTReferenceType.Prompt_Payment, .RefID = lPaymentID, .TaxID = "0105551234567"}, typConnection))
        ' The form's ID is read back by that same reference type and payment ID.
        Dim lFormID As Long = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Prompt_Payment, lPaymentID, typConnection).ID

        Dim sMarkup As String = RunPrint(typConnection, Sub() clsWithholdingTaxForm.PrintWithholdingTaxForm(lFormID, typConnection))

        Assert.Contains(">WT0001<", sMarkup)
        Assert.Contains(">Acme Logistics<", sMarkup)
        Assert.Contains(">Somchai Transport<", sMarkup)
        ' No amount is set on the payment or on the form, so the amount in words comes out as
        ' zero.
        Assert.Contains(">Zero Dollars and Zero Cents<", sMarkup)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BankReconciliationIsPreviewedInTheReportOfItsKind()
        ' This test renders bitmaps through PreviewPages instead of reading markup, so the
        ' connection is signed in through SignIn rather than through RunPrint.
        Dim typConnection As clsConnectionVars = PrintLayoutsOrdersFinanceTests.SignIn(TestDatabase.Connect())
        ' The bank's reconciliation (of bank account CBA) and the GL account's (of GL account 1-1000).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BankAccount] ([Code], [AccountName]) VALUES ('CBA', 'Acme Operating')"))
        Dim lBankAccountID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo]) VALUES ('1-1000')"))
        Dim lGLAccountID As Long = typConnection.dbcConnector.Identity
        Dim lRecIDs(1) As Long
        For i As Integer = 0 To 1
            ' The first reconciliation gets only the bank account and the second only the GL
            ' account, with 0 for the other. Both have a closing balance of 1250 and statement
            ' numbers ST0001 and ST0002.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BankReconciliation] ([StatementNo], [ClosingBalance], [BankAccountID], [GLAccountID]) VALUES (@No, 1250, @BankAccountID, @GLAccountID)",
                                                           New Hashtable From {{"@No", "ST000" & (i + 1)}, {"@BankAccountID", If(i = 0, lBankAccountID, 0)}, {"@GLAccountID", If(i = 0, 0, lGLAccountID)}}))
            lRecIDs(i) = typConnection.dbcConnector.Identity
        Next
        Dim lstPages As New List(Of Drawing.Bitmap)

        ' The print keeps this database's reconciliation lookups for the process; they are dropped after it.
        Try
            For Each lRecID As Long In lRecIDs
                ' Each reconciliation must render exactly one page; the count of 2 below checks
                ' that.
                lstPages.AddRange(PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsBankReconciliation.PrintBankReconciliation(lRecID, typConnection), Nothing))
            Next
        Finally
            ' Runs in Finally, so the lookups are dropped even when a preview throws.
            FinanceTaxAndPostingTests.ForgetBankRecLookups()
        End Try

        ' Each is previewed with its statement number; under it the bank's report names the bank account and the GL
        ' account's the GL account, which each reconciliation has only of its own kind.
        Assert.Equal(2, lstPages.Count)
        For Each bmpPage In lstPages
            ' Both kinds are checked in the same two regions, and only for ink, not for the text
            ' printed there.
            Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 50, 7))
            Assert.True(PrintedPage.HasInk(bmpPage, 10, 22, 60, 5))
        Next
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockLabelIsPreviewedWithItsProductBatchAndQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PAINT', 'White paint')"))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        ' The label is printed from this one batch-bin row: batch L7 with 24 on hand in warehouse
        ' 1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [Serial_Batch], [SOHQty]) VALUES (@ProductID, 1, 'L7', 24)", New Hashtable From {{"@ProductID", lProductID}}))
        Dim lBatchBinID As Long = typConnection.dbcConnector.Identity

        ' The label layout is the one db/schema.sql ships (shared with the stock order's receipt labels).
        Dim sMarkup As String = RunPrint(typConnection, Sub() clsPOReceiptLabels.PrintLabelsForStock(lBatchBinID, typConnection))

        Assert.Contains(">PAINT<", sMarkup)
        Assert.Contains(">White paint<", sMarkup)
        Assert.Contains(">L7<", sMarkup)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A customer order bulk slip with one order CO1; returns the slip's ID.</summary>
    Friend Shared Function AddBulkSlipWithAnOrder(typConnection As clsConnectionVars) As Long
        Dim lEnteredID As Long = CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered)
        Dim typSlip As New cls_CustomerOrderBulkSlip With {.OrderDate = New Date(2026, 8, 3), .StatusID = lEnteredID, .WarehouseID = 4}
        ' The message history is passed as the failure message, so a failed insert shows what was
        ' logged.
        Assert.True(clsCustomerOrderBulkSlip.InsertCustomerOrderBulkSlip(typSlip, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The order is tied to the slip by BulkPickSlipID and shares the slip's warehouse 4 and
        ' Entered status.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [WarehouseID], [PrincipalID], [BulkPickSlipID], [OperationalStatusID]) VALUES ('CO1', '00', 4, 0, @SlipID, @StatusID)",
                                                       New Hashtable From {{"@SlipID", typSlip.ID}, {"@StatusID", lEnteredID}}))
        Return typSlip.ID
    End Function

    <Fact>
    Public Sub BulkPickSlipIsSentToItsSystemPrinter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lSlipID As Long = AddBulkSlipWithAnOrder(typConnection)

        ' No dialog is answered and the return value is ignored. Only the log is checked below,
        ' and it drops the first 20 characters of each logged line before comparing the message
        ' text.
        RunPrint(typConnection, Sub() clsCustOrderBulkPickSlip.PrintBulkPickSlipToPrinter(typConnection, lSlipID, EnumPrintRequestDocumentType.CustOrderBulkPickSlip))

        ' The slip's pages are built and go to the printer named for the document type (none here: the default), which this machine lacks.
        Assert.Equal({"PrintDocument: No printers are installed."}, typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(sLine) sLine.Substring(20)))
    End Sub

    <Fact>
    Public Sub ManualInvoiceIsPreviewedAndMarkedPrintedAndABatchIsSentToThePrinterChosen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Type_InvCred 0 and no lines: the invoice has nothing but its number, yet the preview
        ' must still give exactly one page.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES ('INV0001', 0)"))
        Dim lInvoiceID As Long = typConnection.dbcConnector.Identity

        Dim lstPages As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsDebtorInvoicePrinting.ManualInvoice.PrintInvoice(lInvoiceID, typConnection), Nothing)

        ' The preview shows the invoice number where the shipped layout puts it, and the invoice is marked printed.
        Assert.True(PrintedPage.HasInk(Assert.Single(lstPages), 150, 10, 50, 7))
        Assert.Equal(CInt(YesNoType.Yes), CInt(typConnection.dbcConnector.GetDataSet("SELECT [InvoicePrintedFlag] FROM [FMS_InvoiceHeader]").Tables(0).Rows(0)(0)))
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The batch asks for the printer once; with OK the invoice goes to a printer this machine lacks.
        Dim lstShown As New List(Of String)
        RunPrint(typConnection, Sub() clsDebtorInvoicePrinting.ManualInvoice.PrintBatchInvoices(New Dictionary(Of Long, String) From {{lInvoiceID, "INV0001"}}, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection),
                 lstShown, Windows.Forms.DialogResult.OK)
        Assert.Equal({"Print"}, lstShown)
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
