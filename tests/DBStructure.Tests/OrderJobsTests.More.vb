''' <summary>More orders jobs of round 4: a quote accepted into a sales order, the totals of customer and stock orders, on the stand-in database.</summary>
Partial Public Class OrderJobsTests

    <Fact>
    Public Sub AcceptedQuoteBecomesAConfirmedSalesOrderAndTheQuoteRecordsIt()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        TestDatabase.AddAutoNumber(typConnection, "SALES_ORDER_QUOTE", "SalesOrder_Quote", "OrderNo", "SQ")
        Dim lConfirmedID As Long = TestDatabase.AddParam(typConnection, "SALES_ORDER_PHYSICAL_STATUS", "Confirmed", eSalesOrdPhysicalStatus.Confirmed)
        Dim typStatuses As New clsSalesOrderPhysicalStatusVariables(typConnection)
        Dim lAcceptedID As Long = TestDatabase.AddParam(typConnection, "SALES_ORDER_FINANCIAL_STATUS", "Accepted", 7)
        Dim typQuote As cls_SalesOrder = SalesQuoteTests.NewOrder(lCartonID)
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))

        Dim typReadQuote As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrderDetail(typQuote.ID, typConnection)
        Assert.True(clsSalesOrder.AcceptQuote(False, False, Nothing, typReadQuote, False, typConnection))

        Dim typOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [SalesOrder]").Tables(0).Rows(0)(0)), typConnection)
        Assert.Equal(typReadQuote.OrderNo, typOrder.OrderNo)
        Assert.Equal("SQ0001", typOrder.Reference)
        Assert.Equal(typQuote.ID, typOrder.QuoteID)
        Assert.Equal(lConfirmedID, typOrder.OperationalStatusID)
        Assert.Equal(5, typOrder.SalesOrderLines.Single().QtyOrdered, 2)
        Dim typAccepted As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrder(typQuote.ID, typConnection)
        Assert.Equal(lAcceptedID, typAccepted.FinancialStatusID)
        Assert.Equal(typOrder.ID, typAccepted.SalesOrderID)
        ' With despatch after accepting left off, the user is only told the new order's number.
        Assert.EndsWith(" frmSalesOrder_84: " & typOrder.OrderNo, typConnection.chlHandler.GetMessageHistory())
        Assert.DoesNotContain(vbCrLf, typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomerOrderIsTotalledFromItsLinesCountingShippedItemsOncePicking()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        CustomerOrderTests.AddOrderNumbering(typConnection)
        CustomerOrderTests.AddStockRow(typConnection)
        Dim lCartonID As Long = CustomerOrderTests.AddCartonUOM(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [ProdAltUOM] SET [Weight] = 2.5, [Volume] = 0.02 WHERE [ID] = @ID", New Hashtable From {{"@ID", lCartonID}}))
        Dim lEnteredID As Long = CustomerOrderTests.AddOrderStatus(typConnection, eCustOrdPhysicalStatus.Entered)
        Dim lDespatchedID As Long = CustomerOrderTests.AddOrderStatus(typConnection, eCustOrdPhysicalStatus.Despatched)
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(lEnteredID, lCartonID)
        typOrder.CustomerOrderLines(0).ChargeQuantity = 5
        Assert.Equal("CO000001", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))

        Dim typRead As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrderAllDetails(typOrder.ID, typConnection)
        Assert.Equal(12.5D, typRead.GetTotalWeight(typConnection))
        Assert.Equal(0.1D, typRead.GetTotalCubic(typConnection))
        Assert.Equal(5, typRead.GetTotalItems(typConnection))
        ' Once despatched, the order counts what was shipped.
        typRead.OperationalStatusID = lDespatchedID
        typRead.CustomerOrderLines(0).QtyShipped = 4
        Assert.Equal("QtyShipped", typRead.StatusQuantity(typConnection))
        Assert.Equal(4, typRead.GetTotalItems(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockOrderIsTotalledFromItsLinesCountingReceivedItemsOnceReceipted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [ProdAltUOM] SET [Weight] = 1.5, [Volume] = 0.5 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(4)}}))
        TestDatabase.AddAutoNumber(typConnection, "STOCK_ORDER", "StockOrder", "OrderNo", "SO")
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today, .CustomerReference = "Inbound 8"}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6, .ServiceQuantity = 6}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(typOrder.ID, typConnection)
        Assert.Equal(9D, typRead.GetTotalWeight(typConnection))
        Assert.Equal(3D, typRead.GetTotalCubic(typConnection))
        Assert.Equal(6, typRead.GetTotalItems(typConnection))
        ' Once receipted, the order counts what was received.
        typRead.StatusID = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'STOCK_ORDER_STATUS' AND [Code] = 'REC'").Tables(0).Rows(0)(0))
        typRead.StockOrderLines(0).QtyReceived = 5
        Assert.Equal("QtyReceived", typRead.StatusQuantity(typConnection))
        Assert.Equal(5, typRead.GetTotalItems(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReceiptUnderLastCostGivesTheProductTheCostItWasReceivedAt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        PurchaseOrderDetailsTests.ForgetPreferencesOfEarlierDatabases()
        Try
            PurchasingTests.SeedOrderNumbering(typConnection)
            Dim lProductID As Long
            Dim lUOMID As Long = PurchasingTests.SeedProductUOM(typConnection, lProductID, 12)
            Dim lLastCostID As Long = Insert(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('COST_UPDATE_METHOD', 'LAST', 'Last cost', @Method)", New Hashtable From {{"@Method", CInt(eCostUpdateMethod.LastCost)}})
            ProductTests.AddPreference(typConnection, "INVENTORY_PRICING", "BUY_COST_UPDATE_METHOD", lLastCostID)
            Insert(typConnection, "INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @Date, 2)", New Hashtable From {{"@ProductID", lProductID}, {"@Date", Today.AddDays(-30)}})
            Insert(typConnection, "INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (0, @ProductID, 1, 24)", New Hashtable From {{"@ProductID", lProductID}})
            Dim typOrder As cls_PurchaseOrder = PurchasingTests.NewOrder(typConnection, lProductID, lUOMID)
            Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))

            ' 3 cartons of 12 arrive for 90.00: 2.50 a unit, whatever the stock already held cost.
            typOrder._OrigStatusID = typOrder.StatusID
            typOrder.StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))
            typOrder._IsReceipt = True
            typOrder.ReceiptDate = Today
            With typOrder.PurchaseOrderLines(0)
                .UnitCost = 30
                .LineExtendedCost = 90
                .LocalExtendedCost = 90
                .QtyReceived = 3
            End With
            typOrder.SubTotal = 90
            typOrder.LocalSubTotal = 90
            Assert.True(clsPurchaseOrder.UpdatePurchaseOrder(typOrder, False, typConnection))

            Assert.Equal(2.5D, Pricing.clsProductCost.GetProductCost(Today, lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
            Assert.Equal(2D, Pricing.clsProductCost.GetProductCost(Today.AddDays(-1), lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            PurchaseOrderDetailsTests.ForgetPreferencesOfEarlierDatabases()
        End Try
    End Sub

    <Fact>
    Public Sub DeactivatedMinimumOrderHandsItsRangeBackToTheOneBeforeAndASameKeyIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFirst As New cls_WMS_MinSalesOrder With {.CustomerID = 12, .Quantity = 10, .EffectiveFrom = New Date(2026, 1, 1)}
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(typFirst, typConnection))
        Dim typSecond As New cls_WMS_MinSalesOrder With {.CustomerID = 12, .Quantity = 20, .EffectiveFrom = New Date(2026, 6, 1)}
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(typSecond, typConnection))
        Dim typSecondRead As cls_WMS_MinSalesOrder = clsMinSalesOrder.GetWMS_MinSalesOrder(" WHERE [Quantity] = 20", typConnection)

        ' Another minimum with the same customer and start is a duplicate; the saved one itself is not.
        Assert.True(clsMinSalesOrder.IsExists(New cls_WMS_MinSalesOrder With {.CustomerID = 12, .EffectiveFrom = New Date(2026, 6, 1)}, typConnection))
        Assert.False(clsMinSalesOrder.IsExists(typSecondRead, typConnection))
        Assert.False(clsMinSalesOrder.IsExists(New cls_WMS_MinSalesOrder With {.CustomerID = 13, .EffectiveFrom = New Date(2026, 6, 1)}, typConnection))

        typSecondRead.Active = 0
        Assert.True(clsMinSalesOrder.UpdateWMS_MinSalesOrder(typSecondRead, typConnection))
        Assert.Equal(0, clsMinSalesOrder.GetWMS_MinSalesOrder(typSecondRead.ID, typConnection).Active)
        Assert.Equal(9998, clsMinSalesOrder.GetWMS_MinSalesOrder(" WHERE [Quantity] = 10", typConnection).EffectiveTo.Year)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesOrderBelowItsMinimumOrOffItsMultipleIsWarnedOrRefusedByItsStatus()
        Dim lCartonID, lEnteredID As Long
        Dim typConnection As clsConnectionVars = SalesOrderTests.ConnectWithStock(lCartonID, lEnteredID)
        Dim lConfirmedID As Long = TestDatabase.AddParam(typConnection, "SALES_ORDER_PHYSICAL_STATUS", "Confirmed", eSalesOrdPhysicalStatus.Confirmed)
        ' Every customer orders product 31 by at least 6 cartons, in fours.
        Assert.True(clsMinSalesOrder.InsertWMS_MinSalesOrder(New cls_WMS_MinSalesOrder With {.ProductID = 31, .Quantity = 6, .Multiple = 4, .EffectiveFrom = New Date(2026, 1, 1)}, typConnection))

        ' An entered order is only warned: without a message it may be saved.
        Assert.True(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lEnteredID, lCartonID, 5), False, typConnection, False))
        Assert.True(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 8), False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A confirmed order below the minimum, or off the multiple, is refused with its message.
        Assert.False(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 3, 2), False, typConnection))
        Assert.EndsWith(" clsMinSalesOrder_3: 6, 0, 0, ", typConnection.chlHandler.GetMessageHistory())
        Assert.False(clsMinSalesOrder.ValidateMinSalesOrder(SalesOrderTests.NewSalesOrder(lConfirmedID, lCartonID, 6), False, typConnection))
        Assert.EndsWith(" clsMinSalesOrder_4: 4, ", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
