''' <summary>Warehouse jobs on the stand-in database: a stock order cancelled, a receipt reverted,
''' products' stock, units and dates, barcodes, bins, assets and re-orders.</summary>
Public Class WarehouseOrdersProductsAndBinsTests

    ''' <summary>An entered stock order of 6, its statuses set as the order screen sets them, of the seeded product (WarehouseTests.SeedTenInBinA). Returns its ID.</summary>
    Friend Shared Function OrderSix(typConnection As clsConnectionVars, lIDs() As Long) As Long
        ' lIDs follows WarehouseTests.SeedTenInBinA as this file uses it: 0 is the warehouse, 1
        ' bin A-01, 2 bin B-01, 3 the product and 4 its unit. Both statuses are looked up as Param
        ' IDs from their enum values.
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today,
            .StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Entered),
            .FinancialStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Entered)}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}}
        ' InsertStockOrder returns the order number, and SO0001 is expected for the first order
        ' made in the test.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        ' The insert fills in typOrder.ID, which is what callers get back.
        Return typOrder.ID
    End Function

    Private Shared Function OnOrder(typConnection As clsConnectionVars, lProductID As Long) As Decimal
        ' Reads OnOrderQty from the first WMS_ProdWH row found for the product, with no warehouse
        ' filter.
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub ACancelledStockOrderTakesItsQuantityOffOrderAndCannotBeCancelledAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOrderID As Long = OrderSix(typConnection, lIDs)
        ' Entering the order puts its 6 on order for the product.
        Assert.Equal(6D, OnOrder(typConnection, lIDs(3)))

        Assert.True(clsStockOrder.CancelStockOrder(lOrderID, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection, True)
        ' Both the order status and the financial status are expected to move to Cancelled.
        Assert.Equal(StockOrderStatus.Cancelled, clsStockOrderStatusVar.GetEnumValue(typRead.StatusID, typConnection))
        Assert.Equal(CLng(eStockOrderFinStatus.Cancelled), CLng(clsParamVar.GetEnum(typConnection, "STOCK_ORDER_FIN_STATUS", typRead.FinancialStatusID)))
        ' Cancelling takes the 6 back off order, leaving 0.
        Assert.Equal(0D, OnOrder(typConnection, lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A second cancel of the same order fails and logs the message key CancelStockOrder_1.
        Assert.False(clsStockOrder.CancelStockOrder(lOrderID, typConnection))
        Assert.Contains("CancelStockOrder_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARevertedReceiptIsEnteredAgainWithItsStockTakenBackOutOfTheBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOrderID As Long = OrderSix(typConnection, lIDs)
        ' The receipt is built on the order as read back, marked as a receipt with today's date
        ' and the Receipted status.
        Dim typReceipt As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        typReceipt._IsReceipt = True
        typReceipt.ReceiptDate = Today
        typReceipt.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        With typReceipt.StockOrderLines(0)
            .QtyReceived = 6
            ' All 6 are received into bin B-01 (lIDs(2)) through one batch detail line.
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 6, .QtyReceived = 6, .BinLocationID = lIDs(2)})
        End With
        Assert.True(clsStockOrder.UpdateStockOrder(typReceipt, False, typConnection))
        ' The seeded 10 plus the 6 received gives 16 on hand in the warehouse.
        Assert.Equal(16D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        ' The order's bin is the one its receipt went into.
        Assert.Equal(lIDs(2), clsStockOrder.GetOrderBinLocationID(lOrderID, typConnection))

        Assert.True(clsStockOrder.RevertStockOrder(lOrderID, typConnection))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection)
        ' Reverting returns the order to Entered and clears the quantity received on the line.
        Assert.Equal(StockOrderStatus.Entered, clsStockOrderStatusVar.GetEnumValue(typRead.StatusID, typConnection))
        Assert.Equal(0.0, typRead.StockOrderLines(0).SOHQtyReceived)
        ' Stock falls back to 10, and the 6 are on order again, as they were before the receipt.
        Assert.Equal(10D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        Assert.Equal(6D, OnOrder(typConnection, lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Assert.False(clsStockOrder.RevertStockOrder(lOrderID, typConnection))
        ' A second revert is refused, and its message key, CancelStockOrder_4, shares the cancel
        ' messages' prefix.
        Assert.Contains("CancelStockOrder_4", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsStockOnAPastDateLeavesOutTheMovementsDatedAfterIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOtherID As Long
        With typConnection.dbcConnector
            ' A movement of 4 dated today is written only to the transaction table, so the
            ' warehouse's stock on hand stays at the seeded 10.
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([ProductID], [WarehouseID], [Qty], [DocumentDate]) VALUES (@ProductID, @WarehouseID, 4, @Date)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@WarehouseID", lIDs(0)}, {"@Date", Today}}))
            ' Another 5 of the product sit in warehouse 99, which count toward the total but not
            ' toward the seeded warehouse.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, 99, 5)", New Hashtable From {{"@ProductID", lIDs(3)}}))
            ' BOLT has 7 on hand and no movements, so its figure is the same on any date.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOLT', 'Bolt')"))
            lOtherID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 7)", New Hashtable From {{"@ProductID", lOtherID}, {"@WarehouseID", lIDs(0)}}))
        End With
        Dim lstProducts As New List(Of Long) From {lIDs(3), lOtherID}

        ' Stock on yesterday's date is expected to be the stock now, less the movements dated
        ' after that date.
        Dim dicTotal As Dictionary(Of Long, Decimal) = clsProductWarehouse.GetTotalProductStock(lstProducts, typConnection, Today.AddDays(-1))
        Dim dicWarehouse As Dictionary(Of Long, Decimal) = clsProductWarehouse.GetProductStock(lstProducts, lIDs(0), typConnection, Today.AddDays(-1))

        ' Total: 10 + 5 now, less the 4 moved today, is 11. The seeded warehouse alone is 10 - 4 =
        ' 6.
        Assert.Equal(11D, dicTotal(lIDs(3)))
        Assert.Equal(7D, dicTotal(lOtherID))
        Assert.Equal(6D, dicWarehouse(lIDs(3)))
        Assert.Equal(7D, dicWarehouse(lOtherID))
        ' On today's date no movement is dated later, so the total is the full 10 + 5 = 15.
        Assert.Equal(15D, clsProductWarehouse.GetTotalProductStock(lstProducts, typConnection, Today)(lIDs(3)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductPutInAWarehouseIsFoundThereAndCanBeMadeInactive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH5', 'Fifth')"))
        Dim lWarehouseID As Long = typConnection.dbcConnector.Identity

        ' WH5 has no row for the product yet; the zero in the fourth argument leaves no row out of
        ' the check.
        Assert.False(clsProductWarehouse.IsExistProductWarehouse(lWarehouseID, 0, lIDs(3), 0, typConnection))
        ' The 3 here is the same value later passed as PrincipalID to ChangeActiveStatusProdWH and
        ' used to look the row up.
        Assert.True(clsProductWarehouse.CreateProductWarehouse(3, lWarehouseID, lIDs(3), typConnection))

        Dim lProdWHID As Long = clsProductWarehouse.GetWMS_ProdWHID(lWarehouseID, 3, lIDs(3), typConnection)
        Assert.NotEqual(0L, lProdWHID)
        Assert.Equal(lProdWHID, clsProductWarehouse.GetProdWHID(typConnection, lIDs(3), lWarehouseID))
        Assert.True(clsProductWarehouse.IsExistProductWarehouse(lWarehouseID, 0, lIDs(3), 0, typConnection))
        ' Leaving the row's own ID out of the check finds nothing, so an existing row does not
        ' count as a duplicate of itself.
        Assert.False(clsProductWarehouse.IsExistProductWarehouse(lWarehouseID, 0, lIDs(3), lProdWHID, typConnection))
        ' The product is now in the seeded warehouse and in WH5; the IDs are sorted because the
        ' order of the returned IDs is not asserted.
        Assert.Equal({lIDs(0), lWarehouseID}, clsProductWarehouse.GetProductWarehouse(lIDs(3), typConnection).Cast(Of Long).OrderBy(Function(l) l).ToArray())
        Assert.True(clsProductWarehouse.IsActiveProductWarehouse(lWarehouseID, 3, lIDs(3), typConnection))
        ' The seeded warehouse holds the ten, while WH5 holds nothing.
        Assert.True(clsProductWarehouse.DoesWarehouseHaveStock(lIDs(0), typConnection))
        Assert.False(clsProductWarehouse.DoesWarehouseHaveStock(lWarehouseID, typConnection))

        ' Sets Active to No on the WH5 row, found by principal, warehouse and product.
        Assert.True(clsProductWarehouse.ChangeActiveStatusProdWH({New cls_WMS_ProdWH With {.PrincipalID = 3, .WarehouseID = lWarehouseID, .ProductID = lIDs(3), .Active = DBConnector.YesNoType.No}}, typConnection))

        Assert.False(clsProductWarehouse.IsActiveProductWarehouse(lWarehouseID, 3, lIDs(3), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsStockUnitWeighsWhatItsUnitRowSaysAndPalletUnitsAreKnownByTypeOrFlag()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTypeIDs(1) As Long, lUnitIDs(2) As Long
        With typConnection.dbcConnector
            For nType As Integer = 0 To 1
                ' The IDs of the Pallet and Kilogram unit types, found through their enum values
                ' in NumField1.
                lTypeIDs(nType) = clsParamVar.GetID(typConnection, "UOM_TYPE", {eUOMType.Pallet, eUOMType.Kilogram}(nType), ManageParameters.ReturnTypes.NumField1)
            Next
            For nUnit As Integer = 0 To 2
                ' Three units: PAL is typed Pallet and KG is typed Kilogram, while CAGE has no
                ' type (0) but FlagField1 = 1.
                Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('UNIT_OF_MEASURE', @Code, @Code, @Type, @Flag)", New Hashtable From {{"@Code", {"PAL", "KG", "CAGE"}(nUnit)}, {"@Type", {lTypeIDs(0), lTypeIDs(1), 0}(nUnit)}, {"@Flag", {0, 0, 1}(nUnit)}}))
                lUnitIDs(nUnit) = .Identity
            Next
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('FLOUR', 'Flour', @UOMID)", New Hashtable From {{"@UOMID", lUnitIDs(1)}}))
            Dim lProductID As Long = .Identity
            ' The alternate-unit row for the product's stock unit carries the weight of 2.5 that
            ' GetStockOnHandWeight is expected to return.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Weight]) VALUES (@ProductID, @UOMID, 1, 2.5)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lUnitIDs(1)}}))

            Assert.Equal(2.5D, clsUnitOfMeasure.GetStockOnHandWeight(lProductID, typConnection))
        End With
        ' The kilogram unit is found as the unit whose type is Kilogram.
        Assert.Equal(lUnitIDs(1), clsUnitOfMeasure.GetKGParamUOMID(typConnection))
        Assert.True(clsUnitOfMeasure.IsPallet(lUnitIDs(0), typConnection))
        Assert.False(clsUnitOfMeasure.IsPallet(lUnitIDs(1), typConnection))
        ' CAGE counts as a pallet through its flag alone, and PAL through its type.
        Assert.True(clsUnitOfMeasure.IsPallet(lUnitIDs(2), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsUseByDateIsItsShelfLifeAfterTheMakingDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        With typConnection.dbcConnector
            ' Shelf life is 3 of the Week interval, and the product group is 12.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ShelfLifeInterval], [ShelfLifeIntervalID], [ProductGroupID]) VALUES ('MILK', 'Milk', 3, @IntervalID, 12)", New Hashtable From {{"@IntervalID", clsParamVar.GetID(typConnection, "INTERVAL", EnumIntervalType.Week, ManageParameters.ReturnTypes.NumField1)}}))
            lProductID = .Identity
        End With

        ' 1 March 2024 plus 3 weeks (21 days) is 22 March 2024.
        Assert.Equal(New Date(2024, 3, 22), clsProduct.GetUseByDate(lProductID, New Date(2024, 3, 1), typConnection))
        Assert.Equal(12L, clsProduct.GetProductGroupID(lProductID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACancelledPendingMovementIsRemovedAndFreesItsReservation()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The batch-bin row holding the seeded stock in bin A-01, which the movement draws from.
        Dim lBatchBinID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0))
        Dim typLine As New cls_StockMovementLine With {.ProductID = lIDs(3), .UOMID = lIDs(4), .TransferQty = 4}
        ' Moves 4 from bin A-01 to B-01 inside the same warehouse, taken from that batch-bin row.
        typLine.BatchDetailLines.Add(New cls_StockMovementBatchDetail With {.TransferQty = 4, ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2), .FromProdWHBatchBinID = lBatchBinID})
        Dim typMovement As New cls_StockMovement With {.FromWarehouseID = lIDs(0), .ToWarehouseID = lIDs(0), .StockMovementDate = Today, .StockMovementLines = {typLine},
            .StatusID = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)}
        Assert.True(clsStockMovement.InsertStockMovement(typMovement, True, False, typConnection))
        ' Inserting the pending movement reserves its 4 on the source batch-bin row.
        Assert.Equal(4D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))

        clsStockMovement.CancelStockMovement(typMovement.ID, typConnection)

        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        ' Cancelling frees the reservation and removes the movement, so no StockMovement rows are
        ' left.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StockMovement]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABarcodeLayoutEditedIsReadBackAndItsCodeIsTakenByItAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A 9-character layout. MapConstants fixes 93 in the first two places, and MapFields marks
        ' places 3 to 6 with P for the product and places 7 to 9 with B for the batch or lot,
        ' matching CharForProduct and CharForBatchLot.
        Dim typLayout As New cls_BarCodeRead With {.Code = "SUPPLIER93", .Description = "Supplier 93", .MinLength = 9, .MaxLength = 9,
            .MapConstants = "93       ", .MapFields = "  PPPPBBB", .CharForProduct = "P", .CharForBatchLot = "B"}
        Assert.True(clsBarCodeRead.InsertBarCodeRead(typLayout, typConnection))
        ' Read back by code to get the ID that the update and the later checks use.
        typLayout = clsBarCodeRead.GetBarCodeRead(" WHERE [Code] = 'SUPPLIER93'", typConnection)
        typLayout.Description = "Supplier 93 cartons"

        Assert.True(clsBarCodeRead.UpdateBarCodeRead(typLayout, typConnection))

        Assert.Equal("Supplier 93 cartons", clsBarCodeRead.GetBarCodeRead(typLayout.ID, typConnection).Description)
        Assert.True(clsBarCodeRead.IsExist_BarCodeRead("SUPPLIER93", typConnection))
        ' With the layout's own ID left out, its code is found nowhere else, so this layout alone
        ' holds it.
        Assert.False(clsBarCodeRead.IsExist_BarCodeRead("SUPPLIER93", typConnection, typLayout.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnUnmatchedBarcodeIsFoundByItsCodeEditedAndListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsUnmatchedBarcodes.InsertUnmatchedBarcodes(New cls_UnmatchedBarcodes With {.Barcode = "0099887766", .BarcodeScanLogID = 4, .ScanWhen = New Date(2024, 5, 1)}, typConnection))
        ' Read by its barcode to get its ID for the update and the existence checks.
        Dim typRead As cls_UnmatchedBarcodes = clsUnmatchedBarcodes.GetUnmatchedBarcodes(" WHERE [Barcode] = '0099887766'", typConnection)
        typRead.BarcodeScanLogID = 5

        Assert.True(clsUnmatchedBarcodes.UpdateUnmatchedBarcodes(typRead, typConnection))

        Assert.True(clsUnmatchedBarcodes.IsExist_UnmatchedBarcodes("0099887766", typConnection))
        ' With its own ID left out, no other row has this barcode.
        Assert.False(clsUnmatchedBarcodes.IsExist_UnmatchedBarcodes("0099887766", typConnection, typRead.ID))
        ' Single throws unless the list has exactly one row, so this also checks that the barcode
        ' is listed once.
        Assert.Equal(5L, clsUnmatchedBarcodes.GetUnmatchedBarcodesList("WHERE [Barcode] IN ('0099887766')", typConnection).Single().BarcodeScanLogID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseIsFoundByItsDebtorAndServerAndNamesItsReceiptCrossDockAndDropShipBins()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' Debtor 41 and machine DEPOT-PC identify the seeded warehouse. Receipt and drop-ship both
        ' point at bin A-01, and cross-dock points at B-01.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_Warehouse] SET [DebtorID] = 41, [LocalServerMachineName] = 'DEPOT-PC', [ReceiptLocationID] = @BinA, [CrossDockBinLocationID] = @BinB, [DropShipLocationID] = @BinA WHERE [ID] = @ID",
                                                       New Hashtable From {{"@BinA", lIDs(1)}, {"@BinB", lIDs(2)}, {"@ID", lIDs(0)}}))

        Assert.Equal(lIDs(0), clsWarehouse.GetWarehouseByDebtorID(41, typConnection).ID)
        ' WH4 is the seeded warehouse's code.
        Assert.Equal("WH4", clsWarehouse.GetWarehouseForMachineName(typConnection, "DEPOT-PC").Code)
        Assert.Equal("A-01", clsWarehouse.GetWarehouseReceiptBin(lIDs(0), typConnection).Code)
        Assert.Equal("B-01", clsWarehouse.GetWarehouseCrossDockBin(lIDs(0), typConnection).Code)
        Assert.Equal("A-01", clsWarehouse.GetWarehouseDropShipBin(lIDs(0), typConnection).Code)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinsRackPositionIsTakenUntilTheBinIsMadeInactive()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' Bin A-01 is placed at aisle 3, bay 7, height 2.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_BinLocation] SET [Aisle] = 3, [Bay] = 7, [Height] = 2 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(1)}}))

        ' With no bin left out (0), the position is taken.
        Assert.True(clsBinLocation.IsExist_BinPosition(3, 7, 2, lIDs(0), 0, typConnection))
        ' With bin A-01 itself left out, no other bin holds that position.
        Assert.False(clsBinLocation.IsExist_BinPosition(3, 7, 2, lIDs(0), lIDs(1), typConnection))
        ' Height 1 at the same aisle and bay is free.
        Assert.False(clsBinLocation.IsExist_BinPosition(3, 7, 1, lIDs(0), 0, typConnection))
        Assert.True(clsBinLocation.MakeBinLocation_Inactive(lIDs(1), typConnection))

        ' Once A-01 is inactive, its position no longer counts as taken.
        Assert.False(clsBinLocation.IsExist_BinPosition(3, 7, 2, lIDs(0), 0, typConnection))
        ' Only B-01 remains active in the warehouse.
        Assert.Equal({"B-01"}, clsBinLocation.GetWMS_BinLocations(" WHERE [WarehouseID] = " & lIDs(0) & " AND [Active] = 1", typConnection).Select(Function(typBin) typBin.Code).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BinsTakeTheirPickSequenceFromTheirAisleAndBay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' Every bin of the warehouse goes into aisle 1 with its bay set to its own ID, so each
        ' aisle and bay pair names exactly one bin.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_BinLocation] SET [Aisle] = 1, [Bay] = [ID] WHERE [WarehouseID] = @ID", New Hashtable From {{"@ID", lIDs(0)}}))
        Dim tblLines As New DataTable
        tblLines.Columns.Add("Aisle", GetType(Integer))
        tblLines.Columns.Add("Bay", GetType(Integer))
        tblLines.Columns.Add("PickSequenceNo", GetType(Integer))
        ' Bin A-01 gets pick sequence 20 and B-01 gets 10; the IDs are converted to Integer to fit
        ' the Bay column.
        tblLines.Rows.Add(1, CInt(lIDs(1)), 20)
        tblLines.Rows.Add(1, CInt(lIDs(2)), 10)

        Assert.True(clsBinLocation.UpdateSequenceNumbers(lIDs(0), New DataView(tblLines), typConnection))

        Assert.Equal(20, clsBinLocation.GetWMS_BinLocation(lIDs(1), typConnection).PickSequenceNo)
        Assert.Equal(10, clsBinLocation.GetWMS_BinLocation(lIDs(2), typConnection).PickSequenceNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEnteredOrderIsReleasedForReceiptAndCannotBeHeldBackOnceAssigned()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lOrderID As Long = OrderSix(typConnection, lIDs)

        ' Releases the order for receipt with a receipt date of 3 June 2024.
        Assert.True(clsStockOrder.AlterReleaseForReceiptFlag(New List(Of Long) From {lOrderID}, True, typConnection, New Date(2024, 6, 3)))

        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(lOrderID, typConnection, True)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.ReleaseForReceipt)
        ' Only the date part of the stored receipt date is compared.
        Assert.Equal(New Date(2024, 6, 3), typRead.ReceiptDate.Date)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Assigns the order to 7.
        Assert.True(clsStockOrder.AssignOrder(New List(Of Long) From {lOrderID}, 7, typConnection))
        ' Once the order is assigned, taking back its release fails and logs
        ' UpdateReleaseForReceiptFlag_1.
        Assert.False(clsStockOrder.AlterReleaseForReceiptFlag(New List(Of Long) From {lOrderID}, False, typConnection, Today))
        Assert.Contains("UpdateReleaseForReceiptFlag_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAssetEditedKeepsItsNumberAndRecordsTheAmendment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsAMS_Product.InsertAMS_Product(New cls_AMS_Product With {.Code = "LAPTOP", .Description = "Laptop"}, typConnection))
        ' The asset's ProductID is the LAPTOP product inserted just above, found by its code.
        Dim typAsset As New cls_AMS_Asset With {.ProductID = clsAMS_Product.GetAMS_Product(" WHERE [AMS_Product].[Code] = 'LAPTOP'", typConnection).ID, .LocationID = 3, .PurchaseDate = Today, .PurchaseCost = 1200}
        Assert.True(clsAsset.InsertAMS_Asset(typAsset, typConnection))
        ' Read back before editing, so the update works from the stored row.
        typAsset = clsAsset.GetAMS_Asset(typAsset.ID, typConnection)
        typAsset.Notes = "New battery"

        Assert.True(clsAsset.UpdateAMS_Asset(typAsset, typConnection))

        Assert.Equal("New battery", clsAsset.GetAMS_Asset(typAsset.ID, typConnection).Notes)
        ' AS0001 is expected as the number of the first asset made in the test.
        Assert.Equal("AS0001", clsAsset.GetAssetNo(typAsset.ID, typConnection))
        Assert.True(clsAsset.IsExist_AssetNo("AS0001", typConnection))
        ' With the asset's own ID left out, no other asset has AS0001.
        Assert.False(clsAsset.IsExist_AssetNo("AS0001", typConnection, typAsset.ID))
        ' After one insert and one update, the asset has two AMS_Transaction rows.
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [AMS_Transaction] WHERE [AssetID] = " & typAsset.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReOrderEditedReplacesItsLinesAndWarehousesAndIsDeletedOnlyAtTheStatusExpected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Status 5 is the status that the later deletes are checked against.
        Dim typReOrder As New cls_StockReOrder With {.Description = "Weekly top-up", .WarehouseID = 2, .SupplierID = 6, .StatusID = 5}
        typReOrder.StockReOrderLines = {New cls_StockReOrderLine With {.ProductID = 7, .OrderQty = 24, .SupplierID = 6, .WarehouseID = 2}}
        typReOrder.Warehouses.Add(New cls_StockReOrderWarehouse With {.WarehouseID = 2})
        typReOrder.MultipleDocuments.Add(New cls_StockReOrderDocuments With {.DocumentID = 31, .DocumentTypeID = 4})
        Assert.True(clsStockReOrder.InsertStockReOrder(typReOrder, typConnection, False))
        typReOrder = clsStockReOrder.GetStockReOrder(typReOrder.ID, typConnection)
        ' Replaces the lines with a single line of 30, and the next step adds warehouse 3 beside
        ' the stored 2.
        typReOrder.StockReOrderLines = {New cls_StockReOrderLine With {.ProductID = 7, .OrderQty = 30, .SupplierID = 6, .WarehouseID = 2}}
        typReOrder.Warehouses.Add(New cls_StockReOrderWarehouse With {.WarehouseID = 3})

        Assert.True(clsStockReOrder.UpdateStockReOrder(typReOrder, typConnection, False))

        ' The line read back has 30, the replacement's quantity, not the original 24.
        Assert.Equal(30D, clsStockReOrderLine.GetStockReOrderLine(" WHERE [StockReOrderID] = " & typReOrder.ID, typConnection).OrderQty)
        ' The warehouses are sorted because the order of the list is not asserted.
        Assert.Equal({2L, 3L}, clsStockReOrderWarehouse.GetStockReOrderWarehouseList(" WHERE [StockReOrderID] = " & typReOrder.ID, typConnection).Select(Function(typWH) typWH.WarehouseID).OrderBy(Function(l) l).ToArray())
        ' The document link was not edited and remains after the update.
        Assert.Equal(31L, clsStockReOrderDocuments.GetStockReOrderDocumentsList(" WHERE [StockReOrderDocuments].[StockReOrderID] = " & typReOrder.ID, typConnection).Single().DocumentID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Deleting with an expected status of 6 fails against status 5 and logs clsStockReOrder_1.
        Assert.False(clsStockReOrder.DeleteStockReOrder(typReOrder.ID, typConnection, 6))
        Assert.Contains("clsStockReOrder_1", typConnection.chlHandler.GetMessageHistory())
        Assert.True(clsStockReOrder.DeleteStockReOrder(typReOrder.ID, typConnection, 5))
        ' UNION ALL counts the rows of both tables together, so 0 means the lines and the header
        ' are both gone.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StockReOrderLine] UNION ALL SELECT [ID] FROM [StockReOrder]").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ASubAssetMovedToAnotherParentIsListedUnderItAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two parent assets, both of product 1.
        Dim typParents() As cls_AMS_Asset = {New cls_AMS_Asset With {.ProductID = 1, .PurchaseDate = Today}, New cls_AMS_Asset With {.ProductID = 1, .PurchaseDate = Today}}
        For Each typParent As cls_AMS_Asset In typParents
            Assert.True(clsAsset.InsertAMS_Asset(typParent, typConnection))
        Next
        ' The child starts under the first parent.
        Dim typChild As New cls_AMS_Asset With {.ProductID = 2, .ParentID = typParents(0).ID, .PurchaseDate = Today}
        Assert.True(clsAsset.InsertAMS_Asset(typChild, typConnection))
        typChild = clsAsset.GetAMS_Asset(typChild.ID, typConnection)
        typChild.ParentID = typParents(1).ID

        Assert.True(clsAsset.UpdateAMS_Asset(typChild, typConnection))

        ' The first parent no longer lists the child, and the second lists it alone.
        Assert.Empty(clsSubAsset.GetSubAssets(typParents(0).ID, typConnection))
        Assert.Equal({typChild.ID}, clsSubAsset.GetSubAssets(typParents(1).ID, typConnection).ToArray())
        ' GetSubAsset finds the link by parent and child, and its AssetID is the child's ID.
        Assert.Equal(typChild.ID, CLng(clsSubAsset.GetSubAsset(typParents(1).ID, typChild.ID, typConnection).AssetID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsWebsiteLinkIsAddedMovedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Product 7 is linked to website 3, then moved to 5.
        Dim typLink As New cls_ProductWebsite With {.ProductID = 7, .WebsiteID = 3}
        Assert.True(clsProductWebsite.InsertProductWebsite(typLink, typConnection))
        typLink = clsProductWebsite.GetProductWebsite(" WHERE [ProductID] = 7", typConnection)
        typLink.WebsiteID = 5

        Assert.True(clsProductWebsite.UpdateProductWebsite(typLink, typConnection))

        Assert.Equal(5, clsProductWebsite.GetProductWebsite(typLink.ID, typConnection).WebsiteID)
        ' After the delete, no link remains for product 7.
        Assert.True(clsProductWebsite.DeleteProductWebsite(typLink, typConnection))
        Assert.Empty(clsProductWebsite.GetProductWebsiteList(" WHERE [ProductID] = 7", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsLockToASenderIsAddedAndMovedToAnother()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Product 7 is locked to sender/receiver 11, then moved to 12.
        Assert.True(clsLockedProducts.InsertLockedProducts(New cls_LockedProducts With {.ProductID = 7, .SenderReceiverID = 11}, typConnection))
        Dim typLock As cls_LockedProducts = clsLockedProducts.GetLockedProducts(" WHERE [ProductID] = 7", typConnection)
        typLock.SenderReceiverID = 12

        Assert.True(clsLockedProducts.UpdateLockedProducts(typLock, typConnection))

        Assert.Equal(12L, clsLockedProducts.GetLockedProducts(typLock.ID, typConnection).SenderReceiverID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
