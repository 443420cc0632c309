Imports DBConnector

''' <summary>Slips seen by use in orders, manufacturing and finance (issue 31), each from its public call on the stand-in database.</summary>
Public Class SlipsOrdersManufacturingFinanceTests

#Region "Orders"

    <Fact>
    Public Sub ShipmentStagedWithAHandheldPickIsReadBackWithItsOrder()
        Dim lCartonID As Long
        Dim typConnection As clsConnectionVars = ServerQueueTests.ConnectWithStock(lCartonID)
        Dim typOrder As cls_CustomerOrder = ServerQueueTests.SaveOrder(typConnection, lCartonID, 5)
        ' Five cartons of 40 x 30 x 20 weighing 12.5 between them.
        Dim lPackageID As Long = TestDatabase.AddParam(typConnection, "PACKAGE_TYPE", "CTN", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [NumField4] = 40, [NumField5] = 30, [NumField6] = 20 WHERE [ID] = @ID", New Hashtable From {{"@ID", lPackageID}}))
        ServerQueueTests.QueuePick(typConnection, typOrder, 1, 5, 10, 0)
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerCustomerOrderPickShipment] ([CustomerOrderID], [PackageTypeID], [Qty], [Weight]) VALUES (@OrderID, @PackageID, 5, 12.5)",
                                New Hashtable From {{"@OrderID", typOrder.ID}, {"@PackageID", lPackageID}})

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Dim rowShipment As DataRow = Assert.Single(clsCustomerOrderShipmentDetail.GetCustomerOrderShipmentDetails(typOrder, typConnection).Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal(5D, CDec(rowShipment("Qty")))
        Dim typTotals As cls_CustomerOrderShipmentTotals = clsCustomerOrderShipmentDetail.GetShipmentTotals(ReferenceType.CUSTOMERORDER, typOrder.ID, typConnection)
        Assert.Equal(12.5D, typTotals.TotalWeight)
        Assert.Equal(0.12D, typTotals.TotalVolume)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderMadeOnAHandheldIsSavedWithItsNumberDocketAndLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
        ServerQueueTests.Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID]) VALUES (@ProductID, 1)", New Hashtable From {{"@ProductID", lProductID}})
        ' The handheld's new order (staged as -7) HH-0007 from supplier 7 into warehouse 1: 2 cartons of batch B7 into bin 5.
        Dim hshOrder As New Hashtable From {{"@StatusID", CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}, {"@When", New Date(2026, 6, 2)},
                                            {"@ProductID", lProductID}, {"@UOMID", lUOMID}, {"@Type", CInt(eServerQueueReferenceType.PurchaseOrder)}}
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerPurchaseOrder] ([PurchaseOrderID], [OrderNo], [BackOrderNo], [OrderDate], [DateWanted], [SupplierID], [WarehouseID], [Reference], [DeliveryDocketNo], [StatusID], [ReceiptDate], [UserID]) " &
                                "VALUES (-7, 'HH-0007', '00', @When, @When, 7, 1, 'Q-7', 'DD-7', @StatusID, @When, 1)", hshOrder)
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerPurchaseOrderBinLine] ([PurchaseOrderID], [PurchaseOrderLineID], [ProductID], [SerialBatch], [BinLocationID], [UOMID], [QtyReceived]) VALUES (-7, 0, @ProductID, 'B7', 5, @UOMID, 2)", hshOrder)
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, -7, 1, GETDATE())", hshOrder)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(0L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [ServerPurchaseOrderBinLine]")))
        Dim typRead As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(CLng(ServerQueueTests.Value(typConnection, "SELECT [ID] FROM [PurchaseOrder]")), typConnection, True)
        Assert.Equal("HH-0007", typRead.OrderNo)
        Assert.Equal("DD-7", typRead.DeliveryDocketNo)
        Assert.Equal(lProductID, typRead.PurchaseOrderLines.Single().ProductID)
        Assert.Equal(2, typRead.PurchaseOrderLines(0).QtyReceived, 2)
        Assert.Equal("B7", typRead.PurchaseOrderLines(0).BatchDetailLines.Single().SerialBatch)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LabelCheckOfADeletedBulkSlipIsSkippedWithoutLeavingItsTransactionOpen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim hshCheck As New Hashtable From {{"@StatusID", TestDatabase.AddParam(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", "DELETED", eCustOrdPhysicalStatus.Deleted)},
                                            {"@Type", CInt(eServerQueueReferenceType.LabelVerification)}}
        hshCheck("@SlipID") = ServerQueueTests.Insert(typConnection, "INSERT INTO [CustomerOrderBulkSlip] ([SlipNumber], [StatusID], [WarehouseID], [PrincipalID], [ManifestID]) VALUES ('BP1', @StatusID, 4, 3, 77)", hshCheck)
        hshCheck("@CheckID") = ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerLabelVerification] ([BulkSlipID], [ManifestID]) VALUES (@SlipID, 77)", hshCheck)
        ServerQueueTests.Insert(typConnection, "INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen]) VALUES (@Type, @CheckID, 1, GETDATE())", hshCheck)

        clsServerQueue.ProcessQueue(typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        Assert.Equal(0L, CLng(ServerQueueTests.Value(typConnection, "SELECT COUNT(*) FROM [ServerQueue]")))
        ' The deleted slip's labels are not marked verified.
        Assert.Equal(0L, CLng(ServerQueueTests.Value(typConnection, "SELECT [LabelsVerifiedFlag] FROM [CustomerOrderBulkSlip] WHERE [ID] = @SlipID", hshCheck)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesTemplateGivesAnOrderWithItsCustomerStatusAndLines()
        Dim typConnection As clsConnectionVars = SalesQuoteTests.ConnectWithoutGeocoding()
        TestDatabase.AddAutoNumber(typConnection, "SALES_ORDER_TEMPLATE", "SalesOrder_Template", "OrderNo", "ST")
        Dim lCartonID As Long = SalesQuoteTests.AddStockedProduct(typConnection)
        Dim typTemplate As cls_SalesOrder = SalesQuoteTests.NewOrder(lCartonID)
        typTemplate.SalesOrderLines = {typTemplate.SalesOrderLines(0), New cls_SalesOrderLine With {.LineNumber = "2", .ProductID = 31, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 2, .ProductUOMID = lCartonID, .UnitPrice = 2.5, .LineExtension = 5}}
        Assert.Equal("ST0001", clsSalesOrder_Template.InsertSalesOrder(typTemplate, typConnection))
        Dim typRead As cls_SalesOrder = clsSalesOrder_Template.GetSalesOrderDetail(typTemplate.ID, typConnection)

        Dim typOrder As cls_SalesOrder = clsSalesOrder_Template.GetSalesOrderFromSalesTemplate(typRead, 77, typConnection)

        Assert.Equal(12L, typOrder.CustomerID)
        Assert.Equal(77L, typOrder.OperationalStatusID)
        Assert.Equal({5.0, 2.0}, typOrder.SalesOrderLines.Select(Function(l) CDbl(l.QtyOrdered)).OrderByDescending(Function(d) d).ToArray)
        ' The lines are new ones of the order, from its warehouse.
        Assert.All(typOrder.SalesOrderLines, Sub(l)
                                                 Assert.Equal(0L, l.ID)
                                                 Assert.Equal(4L, l.WarehouseID)
                                             End Sub)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PurchaseOrderCostIsFoundByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCost As New cls_PurchaseOrderCostDetail With {.PurchaseOrderID = 5, .PurchaseCostID = TestDatabase.AddParam(typConnection, "PURCHASE_COST", "FREIGHT", 0), .CostResult = 42.5}
        Assert.True(clsPurchaseOrderCostDetail.InsertPurchaseOrderCostDetail(typCost, typConnection))
        Dim lCostID As Long = CLng(ServerQueueTests.Value(typConnection, "SELECT [ID] FROM [PurchaseOrderCostDetail]"))

        Dim typRead As cls_PurchaseOrderCostDetail = clsPurchaseOrderCostDetail.GetPurchaseOrderCostDetail(lCostID, typConnection)

        Assert.Equal(lCostID, typRead.ID)
        Assert.Equal(42.5, typRead.CostResult)
        Assert.Equal("FREIGHT", typRead._CostCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

#End Region

End Class
