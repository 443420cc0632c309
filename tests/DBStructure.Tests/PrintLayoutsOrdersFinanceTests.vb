Imports System.Drawing

''' <summary>
''' The printouts of orders, POS and finance on the layouts that db/schema.sql ships: each printed from its public call on a
''' fresh database shows the document's own values where its layout puts them, with no error kept by the handler.
''' </summary>
Public Class PrintLayoutsOrdersFinanceTests
    Implements IDisposable

    ''' <summary>A printer failure a test leaves in the shared ErrorException would be reported by the next job that prints.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Print_Preview.PrintPreview.ErrorException = Nothing
    End Sub

    ''' <summary>Signs a user in on the connection, as the suite's programs print; returns the connection.</summary>
    Friend Shared Function SignIn(typConnection As clsConnectionVars) As clsConnectionVars
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.dbcConnector.Identity)
        Return typConnection
    End Function

    ''' <summary>
    ''' Drops the layouts that a print class keeps for the process in its Shared field, so that its next print reads them from
    ''' its database again: a test that prints on a layout other than the shipped one calls it before and after (every test
    ''' database is a copy of one, so its shipped rows never look newer than the ones kept).
    ''' </summary>
    Friend Shared Sub ForgetLayouts(typPrint As Type, sField As String)
        typPrint.GetField(sField, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A pro forma whose layout lacks its line rows still finishes: the lines take no height and their descriptions are fitted
    ''' in no room, which the library's text wrap meets by taking a line at a time (it once fitted nothing, and the pro forma
    ''' waited for ever); the page carries the header with the order number.
    ''' </summary>
    <Fact>
    Public Sub AProFormaWhoseLineRowsAreMissingStillPrints()
        Dim typConnection As clsConnectionVars = SalesDespatchTests.ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [LongDescription] = 'White widget, boxed'"))
        Assert.True(typConnection.dbcConnector.ExecSQL("DELETE FROM [Param] WHERE [Param] = 'SALES_ORD_PRO_FORMA_PRINT_FORMAT' AND [Code] IN ('LineDetail', 'LineNotes')"))
        Dim sFolder As String = PrintJobsTests.NewFolder()
        Dim bPrinted As Boolean
        ' The layout is read from this database, and kept for the process only as long as this test needs it.
        ForgetLayouts(GetType(clsSalesOrderProFormaInvoice), "_hstCustOrderFormats")
        Try
            Dim tskPrint = Threading.Tasks.Task.Run(Function() clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(typOrder.ID, sFolder, "SO0001.pdf", typConnection))
            Assert.True(tskPrint.Wait(60000), "The pro forma did not finish.")
            bPrinted = tskPrint.Result
        Finally
            ForgetLayouts(GetType(clsSalesOrderProFormaInvoice), "_hstCustOrderFormats")
        End Try

        Assert.True(bPrinted)
        Assert.True(PrintedPage.HasInk(Assert.Single(PrintedPage.PdfPages(sFolder & "SO0001.pdf")), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' An order of the lab test type (its PURCHASE_ORDER_TYPE's NumField1 3) prints on the shipped lab test layout: the order
    ''' number at the top right and, under its line, a row for each test ordered on it (one of no tax code here).
    ''' </summary>
    <Fact>
    Public Sub ALabTestPurchaseOrderPrintsItsTestsUnderTheirLine()
        Dim typConnection As clsConnectionVars = SignIn(ServicesTests.ConnectWithoutGeocoding())
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('SAMPLE', 'Grain sample')"))
        Dim lProductID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('MOIST', 'Moisture test')"))
        Dim lTestID As Long = dbc.Identity
        Dim lUOMID As Long = TestDatabase.AddParam(typConnection, "UOM", "EA", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 1)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lUOMID}}))
        Dim typOrder As New cls_PurchaseOrder With {.SupplierID = 7, .SupplierName = "Grain Lab", .WarehouseID = 1, .OrderDate = #2026-04-01#, .Reference = "Harvest",
                                                    .OrderTypeID = TestDatabase.AddParam(typConnection, "PURCHASE_ORDER_TYPE", "LAB", 3), .EnteredByID = 1,
                                                    .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        typOrder.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID, .QtyOrdered = 1, .UnitCost = 40, .LineExtendedCost = 40, .LocalExtendedCost = 40}}
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseOrderLabTest] ([PurchaseOrderLineID], [TestID], [QtyOrdered], [UnitCost], [ExtCost], [LineTotal]) SELECT [ID], @TestID, 2, 15, 30, 30 FROM [PurchaseOrderLine]", New Hashtable From {{"@TestID", lTestID}}))
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "PrintLayoutsOrdersFinanceTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

        Dim bPrinted As Boolean
        Using objPrint As New clsPrintPurchaseOrder(clsPurchaseOrder.GetPurchaseOrder(typOrder.ID, typConnection, False), typConnection)
            bPrinted = objPrint.PrintPurchaseOrderToPDF(typOrder.ID, sFolder, "PO.pdf", typConnection)
        End Using

        Assert.True(bPrinted)
        Dim bmpPage As Bitmap = Assert.Single(PrintedPage.PdfPages(sFolder & "PO.pdf"))
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 50, 7))
        ' The line's row at 50 mm, its test's row under it.
        Assert.True(PrintedPage.HasInk(bmpPage, 10, 50, 30, 5))
        Assert.True(PrintedPage.HasInk(bmpPage, 45, 56, 60, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A freight credit note (its line of kind 2) prints from the credit sections of the shipped invoice layout, its summary too.</summary>
    <Fact>
    Public Sub AFreightCreditNotePrintsFromItsCreditSections()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True, .ReceiverName = "Bolt Traders"}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Dim typCredit As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/11/2026#, .InvoiceDistributions = {},
                                                         .InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = -100, .LineID = 1, .Notes = "Damaged", .TextField8 = "CN000001", .NumField1 = typConsignment.ID, .NumField7 = 2}}}
        Assert.True(clsInvoice.SaveInvoice(typCredit, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceSublines] ([InvoiceLineID], [LineID], [TextField5], [NumField1]) SELECT [ID], 1, 'Freight', -100 FROM [FMS_InvoiceLines]"))
        Dim sFolder As String = PrintJobsTests.NewFolder()

        Assert.True(clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoiceToPDF(typCredit.ID, sFolder, "CR.pdf", typConnection))

        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Dim bmpPage As Bitmap = Assert.Single(PrintedPage.PdfPages(sFolder & "CR.pdf"))
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 50, 7))
        ' The credit note's summary (CreditSummaryDetails) gives the amount credited under the credited consignment's total.
        Assert.True(PrintedPage.HasInk(bmpPage, 128, 79, 8, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ABulkPickSlipIsPreviewedWithItsNumber()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim lSlipID As Long = OrderFinancePrintTests.AddBulkSlipWithAnOrder(typConnection)
        Dim iPreviews As Integer

        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() clsCustOrderBulkPickSlip.PrintBulkPickSlip(typConnection, lSlipID), iPreviews)

        Assert.Equal(1, iPreviews)
        Assert.Contains(">CB0001<", Assert.Single(lstMarkup))
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An order not yet receipted gets its lines' labels from prod_receiptlabels: a label a storage unit received.</summary>
    <Fact>
    Public Sub ReceiptLabelsOfAnOrderNotYetReceiptedArePreviewedALabelAUnit()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim dtsLabels As DataSet
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('NUT', 'Hex nut')"))
            Dim colIDs As New Hashtable From {{"@ProductID", .Identity()}, {"@StatusID", lEnteredID}}
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (@ProductID, @UOMID, 'Carton', 12)", New Hashtable From {{"@ProductID", colIDs("@ProductID")}, {"@UOMID", TestDatabase.AddParam(typConnection, "UOM", "CTN", 0)}}))
            colIDs.Add("@UOMID", .Identity())
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [BackOrderNo], [SupplierName], [StatusID], [ReceiptDate]) VALUES ('PO0001', '00', 'Bolt Supplies', @StatusID, '2026-03-04')", colIDs))
            colIDs.Add("@OrderID", .Identity())
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrderLine] ([LineNumber], [PurchaseOrderID], [ProductID], [ProductUOMID], [QtyOrdered], [SOHQtyOrdered], [ProductDesc]) VALUES ('1', @OrderID, @ProductID, @UOMID, 2, 24, 'Hex nut')", colIDs))
            colIDs.Add("@LineID", .Identity())
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrderBatchDetail] ([PurchaseOrderID], [PurchaseOrderLineID], [SerialBatch], [QtyReceived], [SOHQtyReceived]) VALUES (@OrderID, @LineID, 'L9', 24, 24)", colIDs))
            dtsLabels = clsPOReceiptLabels.GetReceiptLabelCountData(CLng(colIDs("@OrderID")), 0, clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1), 1, 0, typConnection)
        End With
        Dim iPreviews As Integer

        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() Assert.True(clsPOReceiptLabels.Print(dtsLabels, 2, #3/4/2026#, "", typConnection)), iPreviews)

        Dim sLabels() As String = Assert.Single(lstMarkup).Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sLabels.Length)
        Assert.All(sLabels, Sub(sLabel)
                                Assert.Contains(">NUT<", sLabel)
                                Assert.Contains(">PO0001-00<", sLabel)
                                Assert.Contains(">L9<", sLabel)
                            End Sub)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>With the SALES_ORDER default USE_ALT_CREDIT_NOTE_FORMAT Yes, a credit note's invoice is laid out on the shipped SALES_CREDIT_PRINT_FORMAT.</summary>
    <Fact>
    Public Sub ASalesCreditNoteIsPreviewedOnTheCreditNoteLayoutWhenTheDefaultAsks()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SalesDespatchTests.SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SalesDespatchTests.SaveOrder(typConnection, lProductID, lCartonID, 5)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [SalesOrder] SET [IsCreditNote] = 1"))
        ProductTests.AddPreference(typConnection, "SALES_ORDER", "USE_ALT_CREDIT_NOTE_FORMAT", clsYesNoVar.Yes(typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [NumField1], [DateField1]) VALUES ('CR0042', 12, @OrderID, @Date)", New Hashtable From {{"@OrderID", typOrder.ID}, {"@Date", Today}}))
        Dim lInvoiceID As Long = typConnection.dbcConnector.Identity
        Dim iPreviews As Integer

        Dim lstMarkup As List(Of String)
        Try
            lstMarkup = ServicesPrintTests.PreviewMarkups(Sub() clsDebtorInvoicePrinting.SalesOrderInvoice.PrintInvoice(lInvoiceID, typConnection), iPreviews)
        Finally
            clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        End Try

        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">Credit Note<", sPage)
        Assert.Contains(">CR0042<", sPage)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>With the DEBTOR default STATEMENT_INVOICEONLY Yes, a statement prints on the shipped invoices-only layout.</summary>
    <Fact>
    Public Sub AnInvoicesOnlyStatementPrintsToPdfWhenTheDefaultAsks()
        Dim typConnection As clsConnectionVars = SignIn(ServicesTests.ConnectWithoutGeocoding())
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [CurrentBalance]) VALUES ('D007', 'Acme Stores', 60)"))
        Dim lDebtorID As Long = typConnection.dbcConnector.Identity
        ProductTests.AddPreference(typConnection, "DEBTOR", "STATEMENT_INVOICEONLY", clsYesNoVar.Yes(typConnection))
        Dim sFolder As String = PrintJobsTests.NewFolder()

        Dim bPrinted As Boolean
        ' The statement keeps the layout it read for the process, whichever kind: it reads this kind's from this database
        ' here, and later statements read theirs again.
        ForgetLayouts(GetType(clsDebtorAccountPrint), "_hstFormats")
        Try
            bPrinted = clsDebtorAccountPrint.PrintDebtorAccountToPDF(lDebtorID, lPeriodID, sFolder, "D007.pdf", typConnection)
        Finally
            clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
            ForgetLayouts(GetType(clsDebtorAccountPrint), "_hstFormats")
        End Try

        Assert.True(bPrinted)
        ' The invoices-only layout puts the debtor's number alone at the top right, where the statement's puts its period.
        Assert.True(PrintedPage.HasInk(Assert.Single(PrintedPage.PdfPages(sFolder & "D007.pdf")), 150, 10, 20, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
