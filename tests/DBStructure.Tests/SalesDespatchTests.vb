''' <summary>Sales orders picked from their bins (the quantity shipped filled from bins that add up to it) and despatched, invoiced (printed to a PDF), reversed, and gathered on bulk slips, on the stand-in database.</summary>
Public Class SalesDespatchTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so saving an order's address calls no geocoder.</summary>
    Friend Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
        Return typConnection
    End Function

    ''' <summary>Runs SQL with parameters and returns the new row's ID.</summary>
    Private Shared Function Insert(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal hshParameters As Hashtable) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The first column of the first row of a query.</summary>
    Private Shared Function Scalar(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, Optional ByVal hshParameters As Hashtable = Nothing) As Object
        Return typConnection.dbcConnector.GetDataSet(sSQL, If(hshParameters, New Hashtable)).Tables(0).Rows(0)(0)
    End Function

    ''' <summary>
    ''' Sales order statuses, product WIDGET with its carton of 12 in warehouse 4, and bin A01 of that warehouse
    ''' holding decBinQty of it; returns the product's ID and gives the bin batch's ID.
    ''' </summary>
    Friend Shared Function SeedStockInBin(ByVal typConnection As clsConnectionVars, ByVal decBinQty As Decimal, ByRef lCartonID As Long, ByRef lBatchBinID As Long) As Long
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        Dim lProductID As Long = Insert(typConnection, "INSERT INTO [Product] ([Code]) VALUES ('WIDGET')", New Hashtable)
        lCartonID = Insert(typConnection, "INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [Description], [ConversionQty]) VALUES (@ProductID, @UOMID, 'Carton', 12)",
                           New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", TestDatabase.AddParam(typConnection, "UOM", "CTN", 0)}})
        Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 4, @Qty)", New Hashtable From {{"@ProductID", lProductID}, {"@Qty", decBinQty}})
        Dim lBinID As Long = Insert(typConnection, "INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (4, 'A01', 'Aisle A bin 1')", New Hashtable)
        lBatchBinID = Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 4, @BinID, @Qty)",
                             New Hashtable From {{"@ProductID", lProductID}, {"@BinID", lBinID}, {"@Qty", decBinQty}})
        Return lProductID
    End Function

    ''' <summary>A saved sales order of customer 12 from warehouse 4 to destination 77: iCartons cartons of the product at 2.50, with the financial status given.</summary>
    Friend Shared Function SaveOrder(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, ByVal lCartonID As Long, ByVal iCartons As Integer, Optional ByVal lFinancialStatusID As Long = 0) As cls_SalesOrder
        Dim typOrder As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = 12, .CustomerReference = "PO-900", .WarehouseID = 4, .DestinationID = 77, .FinancialStatusID = lFinancialStatusID,
                                                 .OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection),
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        typOrder.SalesOrderLines = {New cls_SalesOrderLine With {.LineNumber = "1", .ProductID = lProductID, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = iCartons,
                                                                 .SOHQtyOrdered = iCartons * 12, .ProductUOMID = lCartonID, ._UOMConvQty = 12, .UnitPrice = 2.5, .LineExtension = iCartons * 2.5}}
        Assert.Equal("SO0001", clsSalesOrder.InsertSalesOrder(typOrder, False, False, False, False, typConnection))
        Return typOrder
    End Function

    <Fact>
    Public Sub DespatchedOrderIsPickedFromItsBinAndReplenishesTheWarehouseItGoesTo()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        ' Destination 77 is the sender and receiver of the company's warehouse NORTH.
        Dim lNorthID As Long = Insert(typConnection, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [SenderReceiverID]) VALUES ('NORTH', 'North store', 77)", New Hashtable)
        Dim typOrder As cls_SalesOrder = SaveOrder(typConnection, lProductID, lCartonID, 5)
        Dim bPicked As Boolean

        Assert.True(clsSalesOrderAutoDespatch.DespatchSalesOrder(typOrder.ID, True, typConnection, bPicked), typConnection.chlHandler.GetMessageHistory())

        Assert.True(bPicked)
        Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Despatched, typConnection), clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).OperationalStatusID)
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ProdWHBatchBinID], [SOHQtyShipped] FROM [SalesOrderBatchDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(lBatchBinID, CLng(rowDetail("ProdWHBatchBinID")))
        Assert.Equal(60D, CDec(rowDetail("SOHQtyShipped")))
        Assert.Equal(40D, CDec(Scalar(typConnection, "SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID)))
        ' The stock is in transit to NORTH on a purchase order that carries the sales order's number.
        Dim typReplenish As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder("WHERE SalesOrderID = " & typOrder.ID, typConnection, True)
        Assert.Equal(lNorthID, typReplenish.WarehouseID)
        Assert.Equal("SO0001", typReplenish.OrderNo)
        Dim rowLine As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ProductID], [QtyOrdered], [SOHQtyOrdered], [UnitCost] FROM [PurchaseOrderLine] WHERE [PurchaseOrderID] = " & typReplenish.ID).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(lProductID, CLng(rowLine("ProductID")))
        Assert.Equal(5D, CDec(rowLine("QtyOrdered")))
        Assert.Equal(60D, CDec(rowLine("SOHQtyOrdered")))
        Assert.Equal(2.5D, CDec(rowLine("UnitCost")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProFormaInvoiceOfAnOrderPrintsToPdf()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SaveOrder(typConnection, lProductID, lCartonID, 5)
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sFolder)

        Assert.True(clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(typOrder.ID, sFolder, "SO0001.pdf", typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The shipped layout puts the pro forma's number (the order's, none being reserved) alone at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "SO0001.pdf")(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReversedDespatchPutsTheStockBackAndPricesTheOrderFromNothingShipped()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim lPricedID As Long = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", eSalesOrdFinancialStatus.Priced, ManageParameters.ReturnTypes.NumField1)
        Dim typOrder As cls_SalesOrder = SaveOrder(typConnection, lProductID, lCartonID, 5, lPricedID)
        Dim bPicked As Boolean
        Assert.True(clsSalesOrderAutoDespatch.DespatchSalesOrder(typOrder.ID, True, typConnection, bPicked), typConnection.chlHandler.GetMessageHistory())
        Dim lBinID As Long = CLng(Scalar(typConnection, "SELECT [BinLocationID] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID))
        Dim bEditOrder As Boolean

        Assert.True(clsSalesOrder.ReverseSalesOrder(typOrder.ID, lPricedID, bEditOrder, lBinID, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Every line was shipped in full, so the order needs no editing before it is shipped again.
        Assert.False(bEditOrder)
        Assert.Equal(clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection), clsSalesOrder.GetSalesOrder(typOrder.ID, typConnection, True).OperationalStatusID)
        Assert.Equal(100D, CDec(Scalar(typConnection, "SELECT SUM([SOHQty]) FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lProductID)))
        ' Nothing is shipped now, so the line and the order are worth nothing until it is shipped again.
        Dim rowLine As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [QtyShipped], [LineExtension], [LineTotal] FROM [SalesOrderLine]").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(0D, CDec(rowLine("QtyShipped")))
        Assert.Equal(0D, CDec(rowLine("LineTotal")))
        Assert.Equal(0D, CDec(Scalar(typConnection, "SELECT [TotalAmount] FROM [SalesOrder] WHERE [ID] = " & typOrder.ID)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoiceOfAnOrderPrintsToPdf()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim lCartonID, lBatchBinID As Long
        Dim lProductID As Long = SeedStockInBin(typConnection, 100, lCartonID, lBatchBinID)
        Dim typOrder As cls_SalesOrder = SaveOrder(typConnection, lProductID, lCartonID, 5)
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sFolder)
        ' The sales invoice of the order (its NumField1) to customer 12, one line of 5 cartons, handed over as a caller that holds it does.
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.InvoiceNo = "INV0001", .NumField1 = typOrder.ID, .CustID = 12, .DateField1 = Today,
            .InvoiceLines = {New cls_FMS_InvoiceLines With {.NumField4 = 5, .NumField9 = 12.5, .InvoiceSublines = {}}}}

        Assert.NotNull(New clsSalesOrderPrint().PrintInvoicePDF(0, sFolder, "INV1.pdf", typConnection, typInvoice))

        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The shipped layout puts the invoice number alone at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "INV1.pdf")(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub QuantityShippedIsFilledFromPickBinsThatAddUpToIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstBins As List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail) = {3D, 5D, 2D}.Select(Function(d, i) New clsSalesOrderAutoFillShippedQty.cls_PickBinDetail With {.Index = i, .AvailableQty = d}).ToList()
        Dim objAutoFill As New clsSalesOrderAutoFillShippedQty With {.GetFirstResultOnly = True}

        Assert.Equal({0, 1}, objAutoFill.GetAutoFillDetail(8, lstBins, typConnection).Single().Select(Function(b) b.Index).ToArray())
        Assert.Equal({1, 2}, objAutoFill.GetAutoFillDetail(7, lstBins, typConnection).Single().Select(Function(b) b.Index).ToArray())
        ' More than the bins hold together, or no set of them adding up to it: nothing to fill.
        Assert.Empty(objAutoFill.GetAutoFillDetail(11, lstBins, typConnection))
        Assert.Empty(objAutoFill.GetAutoFillDetail(6, {New clsSalesOrderAutoFillShippedQty.cls_PickBinDetail With {.AvailableQty = 4}, New clsSalesOrderAutoFillShippedQty.cls_PickBinDetail With {.AvailableQty = 4}}.ToList(), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
