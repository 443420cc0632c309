''' <summary>Warehouse jobs of round 4's second pass on the stand-in database: a stock order cancelled, a receipt reverted,
''' and the other public calls no earlier test reached.</summary>
Public Class WarehouseMoreJobsTests

    ''' <summary>An entered stock order of 6, its statuses set as the order screen sets them, of the seeded product (WarehouseTests.SeedTenInBinA). Returns its ID.</summary>
    Private Shared Function OrderSix(typConnection As clsConnectionVars, lIDs() As Long) As Long
        TestDatabase.AddAutoNumber(typConnection, "STOCK_ORDER", "StockOrder", "OrderNo", "SO")
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today,
            .StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Entered),
            .FinancialStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Entered)}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        Return typOrder.ID
    End Function

    Private Shared Function OnOrder(typConnection As clsConnectionVars, lProductID As Long) As Decimal
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub ACancelledStockOrderTakesItsQuantityOffOrderAndCannotBeCancelledAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOrderID As Long = OrderSix(typConnection, lIDs)
        Assert.Equal(6D, OnOrder(typConnection, lIDs(3)))

        Assert.True(clsStockOrder.CancelStockOrder(lOrderID, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection, True)
        Assert.Equal(StockOrderStatus.Cancelled, clsStockOrderStatusVar.GetEnumValue(typRead.StatusID, typConnection))
        Assert.Equal(CLng(eStockOrderFinStatus.Cancelled), CLng(clsParamVar.GetEnum(typConnection, "STOCK_ORDER_FIN_STATUS", typRead.FinancialStatusID)))
        Assert.Equal(0D, OnOrder(typConnection, lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Assert.False(clsStockOrder.CancelStockOrder(lOrderID, typConnection))
        Assert.Contains("CancelStockOrder_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARevertedReceiptIsEnteredAgainWithItsStockTakenBackOutOfTheBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOrderID As Long = OrderSix(typConnection, lIDs)
        Dim typReceipt As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        typReceipt._IsReceipt = True
        typReceipt.ReceiptDate = Today
        typReceipt.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        With typReceipt.StockOrderLines(0)
            .QtyReceived = 6
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 6, .QtyReceived = 6, .BinLocationID = lIDs(2)})
        End With
        Assert.True(clsStockOrder.UpdateStockOrder(typReceipt, False, typConnection))
        Assert.Equal(16D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))

        Assert.True(clsStockOrder.RevertStockOrder(lOrderID, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        Assert.Equal(StockOrderStatus.Entered, clsStockOrderStatusVar.GetEnumValue(typRead.StatusID, typConnection))
        Assert.Equal(0.0, typRead.StockOrderLines(0).SOHQtyReceived)
        Assert.Equal(10D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        Assert.Equal(6D, OnOrder(typConnection, lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Assert.False(clsStockOrder.RevertStockOrder(lOrderID, typConnection))
        Assert.Contains("CancelStockOrder_4", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsStockOnAPastDateLeavesOutTheMovementsDatedAfterIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOtherID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([ProductID], [WarehouseID], [Qty], [DocumentDate]) VALUES (@ProductID, @WarehouseID, 4, @Date)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@WarehouseID", lIDs(0)}, {"@Date", Today}}))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, 99, 5)", New Hashtable From {{"@ProductID", lIDs(3)}}))
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOLT', 'Bolt')"))
            lOtherID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 7)", New Hashtable From {{"@ProductID", lOtherID}, {"@WarehouseID", lIDs(0)}}))
        End With
        Dim lstProducts As New List(Of Long) From {lIDs(3), lOtherID}

        Dim dicTotal As Dictionary(Of Long, Decimal) = clsProductWarehouse.GetTotalProductStock(lstProducts, typConnection, Today.AddDays(-1))
        Dim dicWarehouse As Dictionary(Of Long, Decimal) = clsProductWarehouse.GetProductStock(lstProducts, lIDs(0), typConnection, Today.AddDays(-1))

        Assert.Equal(11D, dicTotal(lIDs(3)))
        Assert.Equal(7D, dicTotal(lOtherID))
        Assert.Equal(6D, dicWarehouse(lIDs(3)))
        Assert.Equal(7D, dicWarehouse(lOtherID))
        Assert.Equal(15D, clsProductWarehouse.GetTotalProductStock(lstProducts, typConnection, Today)(lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductPutInAWarehouseIsFoundThereAndCanBeMadeInactive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH5', 'Fifth')"))
        Dim lWarehouseID As Long = typConnection.dbcConnector.Identity

        Assert.False(clsProductWarehouse.IsExistProductWarehouse(lWarehouseID, 0, lIDs(3), 0, typConnection))
        Assert.True(clsProductWarehouse.CreateProductWarehouse(3, lWarehouseID, lIDs(3), typConnection))

        Dim lProdWHID As Long = clsProductWarehouse.GetWMS_ProdWHID(lWarehouseID, 3, lIDs(3), typConnection)
        Assert.NotEqual(0L, lProdWHID)
        Assert.Equal(lProdWHID, clsProductWarehouse.GetProdWHID(typConnection, lIDs(3), lWarehouseID))
        Assert.True(clsProductWarehouse.IsExistProductWarehouse(lWarehouseID, 0, lIDs(3), 0, typConnection))
        Assert.False(clsProductWarehouse.IsExistProductWarehouse(lWarehouseID, 0, lIDs(3), lProdWHID, typConnection))
        Assert.Equal({lIDs(0), lWarehouseID}, clsProductWarehouse.GetProductWarehouse(lIDs(3), typConnection).Cast(Of Long).OrderBy(Function(l) l).ToArray())
        Assert.True(clsProductWarehouse.IsActiveProductWarehouse(lWarehouseID, 3, lIDs(3), typConnection))
        Assert.True(clsProductWarehouse.DoesWarehouseHaveStock(lIDs(0), typConnection))
        Assert.False(clsProductWarehouse.DoesWarehouseHaveStock(lWarehouseID, typConnection))

        Assert.True(clsProductWarehouse.ChangeActiveStatusProdWH({New cls_WMS_ProdWH With {.PrincipalID = 3, .WarehouseID = lWarehouseID, .ProductID = lIDs(3), .Active = DBConnector.YesNoType.No}}, typConnection))

        Assert.False(clsProductWarehouse.IsActiveProductWarehouse(lWarehouseID, 3, lIDs(3), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
