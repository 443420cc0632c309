''' <summary>WMS jobs on the stand-in database: warehouses, bin locations, units of measure, products and stock.</summary>
Public Class WarehouseTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so no test calls the geocoder.</summary>
    Private Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        ' Each call gets its own connection from TestDatabase.Connect and adds the preference to
        ' it.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The ADDRESS group's ID is looked up by its code among the CLIENT_PREFERENCES_GROUPNAME
        ' parameters.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Dim colParameters As New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}
        ' The preference row is written straight after connecting, so it is in place before the
        ' caller inserts any address.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)", colParameters))
        Return typConnection
    End Function

    ''' <summary>
    ''' Inserts one warehouse with an address and one monthly target, then finds it by code and by
    ''' ID. It checks the saved target, the contact, the suburb, the single-bin flag and whether the
    ''' code counts as taken.
    ''' </summary>
    <Fact>
    Public Sub InsertedWarehouseIsReadBackWithItsAddressAndItsCodeIsTaken()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        ' SingleBinProduct = 1 is the value IsWarehouseSingleBin is expected to report as True.
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "MAIN", .Description = "Main warehouse", .ContactPerson = "Pat", .SingleBinProduct = 1}
        typWarehouse.Address.Address = "5 Dock Road"
        typWarehouse.Address.Suburb = "Botany"
        typWarehouse.Address.Postcode = "2019"
        ' The target rides on the warehouse object and is saved by InsertWarehouse with it, under
        ' the new warehouse's ID.
        typWarehouse.WarehouseTargets.Add(New cls_WMS_WarehouseTargets With {.TargetMonth = 3, .AvgPerSale = 25, .ItemsPerTxn = 2, .StoreTarget = 9000})

        Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
        Dim lWarehouseID As Long = clsWarehouse.GetWarehouse(typConnection, " WHERE [Code] = 'MAIN'", True).ID
        Dim typRead As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, lWarehouseID)

        Assert.True(lWarehouseID > 0)
        ' InsertWarehouse writes the new ID back onto the object passed in, so it equals the ID
        ' found by code.
        Assert.Equal(lWarehouseID, typWarehouse.ID)
        Assert.Equal(9000.0, clsWarehouseTargets.GetWMS_WarehouseTargets(" WHERE [WarehouseID] = " & lWarehouseID, typConnection).StoreTarget)
        Assert.Equal("Main warehouse", typRead.Description)
        Assert.Equal("Pat", typRead.ContactPerson)
        Assert.Equal("Botany", typRead.Address.Suburb)
        Assert.True(clsWarehouse.IsWarehouseSingleBin(lWarehouseID, typConnection))
        Assert.True(clsWarehouse.IsExist_Warehouse("MAIN", typConnection))
        ' Passing the warehouse's own ID leaves that row out of the check, so its code no longer
        ' counts as taken.
        Assert.False(clsWarehouse.IsExist_Warehouse("MAIN", typConnection, lWarehouseID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A warehouse with an area coded DEFAULT is seeded. SaveDefaultLocation must create a bin
    ''' coded DEFAULT in that area, with the warehouse's description and aisle 99, found both by
    ''' code and by ID.
    ''' </summary>
    <Fact>
    Public Sub DefaultBinLocationIsSavedInTheWarehousesDefaultAreaAndFoundByCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWarehouseID, lAreaID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH2', 'Second warehouse')"))
            lWarehouseID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_WHArea] ([WarehouseID], [AreaCode], [Description], [Active]) VALUES (@WarehouseID, 'DEFAULT', 'Default area', 1)", New Hashtable From {{"@WarehouseID", lWarehouseID}}))
            lAreaID = .Identity
        End With

        ' Only the code is set on the warehouse object, so SaveDefaultLocation has to find
        ' warehouse WH2 from that code alone.
        Assert.True(clsBinLocation.SaveDefaultLocation(New cls_WMS_Warehouse With {.Code = "WH2"}, typConnection))
        Dim typBin As cls_WMS_BinLocation = clsBinLocation.GetWMS_BinLocation(" WHERE [Code] = 'DEFAULT' AND [WarehouseID] = " & lWarehouseID, typConnection)

        Assert.True(typBin.ID > 0)
        Assert.Equal("Second warehouse", typBin.Description)
        Assert.Equal(lAreaID, typBin.WHAreaID)
        Assert.Equal(99, typBin.Aisle)
        Assert.Equal(typBin.ID, clsBinLocation.GetWMS_BinLocation(typBin.ID, typConnection).ID)
        Assert.True(clsBinLocation.IsExist_BinLocation("DEFAULT", lWarehouseID, typConnection))
        ' As with warehouses, passing the bin's own ID leaves it out of the code check.
        Assert.False(clsBinLocation.IsExist_BinLocation("DEFAULT", lWarehouseID, typConnection, typBin.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Seeds the UNIT_OF_MEASURE rows EACH and CTN and a product's units: 1 each, 12 to a carton. Returns {each, carton} Param IDs.</summary>
    Private Shared Function SeedEachAndCarton(typConnection As clsConnectionVars, lProductID As Long) As Long()
        ' lUnits(0) receives the EACH Param ID and lUnits(1) the CTN one.
        Dim lUnits(1) As Long
        With typConnection.dbcConnector
            For nUnit As Integer = 0 To 1
                ' The inline arrays pick the code by loop index: EACH with conversion 1, then CTN
                ' with 12.
                Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', @Code, @Code)", New Hashtable From {{"@Code", {"EACH", "CTN"}(nUnit)}}))
                lUnits(nUnit) = .Identity
                ' After the last pass, Identity holds the carton's ProdAltUOM row, and a caller
                ' can read it straight after this function returns.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, @Qty)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lUnits(nUnit)}, {"@Qty", {1, 12}(nUnit)}}))
            Next
        End With
        Return lUnits
    End Function

    <Fact>
    Public Sub QuantitiesConvertBetweenAProductsUnitsThroughStockOnHandUnits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Product 7 exists only through its ProdAltUOM rows; no Product row is inserted for it.
        Dim lUnits() As Long = SeedEachAndCarton(typConnection, 7)
        ' Identity is still the CTN ProdAltUOM row from the seed's last insert.
        Dim lCartonRowID As Long = typConnection.dbcConnector.Identity

        ' 3 cartons at 12 each give 36 in stock-on-hand units.
        Assert.Equal(36D, clsUnitOfMeasure.GetStockOnHandUOMQty(7, lUnits(1), 3D, typConnection))
        ' This overload takes the ProdAltUOM row ID directly: 2 cartons × 12 = 24.
        Assert.Equal(24D, clsUnitOfMeasure.GetStockOnHandUOMQty(lCartonRowID, 2D, typConnection))
        ' The reverse direction: 36 ÷ 12 = 3 cartons.
        Assert.Equal(3D, clsUnitOfMeasure.GetFromStockOnHandUOMQty(7, lUnits(1), 36D, typConnection))
        ' From each to carton for product 7: 24 ÷ 12 = 2.
        Assert.Equal(2D, clsUnitOfMeasure.GetUnitOfMeasureQty(lUnits(0), lUnits(1), 7, 24D, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Product 8 has no carton row. The conversion therefore returns 0 and leaves a message keyed
    ''' UnitOfMeasure_1 in the handler's history.
    ''' </summary>
    <Fact>
    Public Sub AUnitTheProductLacksConvertsToZeroAndTellsTheUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lUnits() As Long = SeedEachAndCarton(typConnection, 7)

        Assert.Equal(0D, clsUnitOfMeasure.GetStockOnHandUOMQty(8, lUnits(1), 3D, typConnection))
        Assert.Contains("UnitOfMeasure_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InsertedProductIsFoundByCodeWithItsUnitsOfMeasure()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The seed units are made for product 0 because the product has no ID yet; its own
        ' ProdAltUOM row is saved along with it below.
        Dim lUnits() As Long = SeedEachAndCarton(typConnection, 0)
        Dim typProduct As New cls_Product With {.Code = "WIDGET", .LongDescription = "Blue widget", .ShortDescription = "Widget", .SOH_UOMID = lUnits(0), .Sales_UOMID = lUnits(1)}
        ' A carton of 12 is listed as an active alternate unit, so InsertProduct saves it under
        ' the new product's ID.
        typProduct.AlternateUnitOfMeasures = {New cls_ProdAltUOM With {.UOMID = lUnits(1), .ConversionQty = 12, .Active = DBConnector.YesNoType.Yes}}

        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        Dim typRead As cls_Product = clsProduct.GetProduct(typConnection, typProduct.ID)

        Assert.True(typProduct.ID > 0)
        Assert.Equal(typProduct.ID, clsProduct.GetProductID("WIDGET", 0, typConnection))
        Assert.True(clsProduct.IsExistProduct("WIDGET", 0, typConnection))
        Assert.False(clsProduct.IsExistProduct("WIDGET", 0, typConnection, typProduct.ID))
        Assert.Equal("Blue widget", typRead.LongDescription)
        ' The _SOH_UOM_Code and _Sales_UOM_Code fields are filled on read with the Param codes of
        ' the two unit IDs.
        Assert.Equal("EACH", typRead._SOH_UOM_Code)
        Assert.Equal("CTN", typRead._Sales_UOM_Code)
        ' Through the product's own carton row: 5 × 12 = 60.
        Assert.Equal(60D, clsUnitOfMeasure.GetStockOnHandUOMQty(typProduct.ID, lUnits(1), 5D, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Adds a 10-unit stock adjustment to a bin with no stock. The test expects number SA00001, a
    ''' warehouse stock of 10, a processed transaction, and yesterday's cost of 2.5 copied onto the
    ''' adjustment line.
    ''' </summary>
    <Fact>
    Public Sub StockAdjustmentIsNumberedAndRaisesTheBinsStockOnHand()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWarehouseID, lBinID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH3', 'Third warehouse')"))
            lWarehouseID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (@WarehouseID, 'A-01', 'Aisle A')", New Hashtable From {{"@WarehouseID", lWarehouseID}}))
            lBinID = .Identity
        End With
        Dim typProduct As New cls_Product With {.Code = "BOLT", .LongDescription = "Bolt"}
        Assert.True(clsProduct.InsertProduct(typProduct, typConnection))
        ' The cost is effective yesterday, so it is already in force on today's document date.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @Date, 2.5)", New Hashtable From {{"@ProductID", typProduct.ID}, {"@Date", Today.AddDays(-1)}}))
        Dim typTransaction As New cls_WMS_StockTransaction With {.ProductID = typProduct.ID, .WarehouseID = lWarehouseID, .BinLocationID = lBinID,
            .Qty = 10, .TransactionQty = 10, .TransactionType = StockTransType.STOCKADJUST, .DocumentDate = Today, .TransactionDate = Now, .Reference = "Count fix"}

        ' SaveStockAdjustment sets ReferenceID on the transaction to the new adjustment's ID,
        ' which the next line reads it back by.
        Assert.True(clsStockAdjustment.SaveStockAdjustment({typTransaction}, typConnection))
        Dim typAdjustment As cls_WMS_StockAdjustment = clsStockAdjustment.GetWMS_StockAdjustment(typTransaction.ReferenceID, typConnection)

        Assert.True(typAdjustment.ID > 0)
        Assert.Equal("SA00001", typAdjustment.AdjustmentNo)
        Assert.Equal(typProduct.ID, typAdjustment.ProductID)
        ' No stock existed before, so the whole 10 on hand comes from this adjustment.
        Assert.Equal(10D, clsStockAdjustment.GetProductSOHQty(0, typProduct.ID, lWarehouseID, typConnection))
        ' IsProcessed reads back as "1", so saving the adjustment also processed its transaction.
        Assert.Equal("1", typConnection.dbcConnector.GetDataSet("SELECT [IsProcessed] FROM [WMS_StockTransaction] WHERE [ID] = " & typTransaction.ID).Tables(0).Rows(0)(0).ToString())
        Assert.Equal(2.5, clsStockAdjustmentLine.GetWMS_StockAdjustmentLine(" WHERE [StockAdjustmentID] = " & typAdjustment.ID, typConnection).ProductCost)
        Dim typReadTransaction As cls_WMS_StockTransaction = clsStockTransaction.GetWMS_StockTransaction(typTransaction.ID, typConnection)
        Assert.Equal("Count fix", typReadTransaction.Reference)
        Assert.Equal(10D, CDec(typReadTransaction.Qty))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A warehouse with bins A-01 and B-01, a product counted in each (ProdAltUOM row with ConversionQty 1) and 10 of it in A-01. Returns {warehouse, bin A, bin B, product, unit row}.</summary>
    Friend Shared Function SeedTenInBinA(typConnection As clsConnectionVars) As Long()
        ' Layout of the returned array: 0 warehouse, 1 bin A, 2 bin B, 3 product, 4 ProdAltUOM
        ' row.
        Dim lIDs(4) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH4', 'Fourth warehouse')"))
            lIDs(0) = .Identity
            For nBin As Integer = 1 To 2
                Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (@WarehouseID, @Code, @Code)", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@Code", {"A-01", "B-01"}(nBin - 1)}}))
                lIDs(nBin) = .Identity
            Next
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('NUT', 'Nut')"))
            lIDs(3) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'EACH', 'Each')"))
            ' Identity here is still the EACH Param row just inserted, used as UOMID.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 1)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@UOMID", .Identity}}))
            ' Now Identity is the ProdAltUOM row, kept as the unit row ID.
            lIDs(4) = .Identity
            ' The same 10 is written at bin, batch and warehouse level so the three stock totals
            ' agree.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 10)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 10)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@WarehouseID", lIDs(0)}}))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 10)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@WarehouseID", lIDs(0)}}))
        End With
        Return lIDs
    End Function

    ''' <summary>A completed movement of dQty from bin A to bin B of the seeded warehouse.</summary>
    Private Shared Function MovementFromAToB(lIDs() As Long, dQty As Double) As cls_StockMovement
        ' The line and its single batch detail carry the same dQty.
        Dim typLine As New cls_StockMovementLine With {.ProductID = lIDs(3), .UOMID = lIDs(4), .TransferQty = dQty}
        typLine.BatchDetailLines.Add(New cls_StockMovementBatchDetail With {.TransferQty = dQty, ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2)})
        ' Source and destination warehouse are the same; only the bins differ.
        Return New cls_StockMovement With {.FromWarehouseID = lIDs(0), .ToWarehouseID = lIDs(0), .StockMovementDate = Today, .Reference = "Replenish", .StockMovementLines = {typLine}}
    End Function

    Private Shared Function BinStock(typConnection As clsConnectionVars, lBinID As Long) As Decimal
        ' Reads the first batch-bin row for the bin, relying on these seeds putting only one
        ' product in each bin.
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBinID).Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Moves 4 of the 10 from bin A to bin B. Bin A must then hold 6 and bin B 4, while the
    ''' warehouse total stays 10. The second flag is True here for a completed movement and False in
    ''' the pending tests that follow.
    ''' </summary>
    <Fact>
    Public Sub CompletedStockMovementTakesStockFromOneBinToAnother()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typMovement As cls_StockMovement = MovementFromAToB(lIDs, 4)

        Assert.True(clsStockMovement.InsertStockMovement(typMovement, True, True, typConnection))
        Dim typRead As cls_StockMovement = clsStockMovement.GetStockMovement(typMovement.ID, typConnection)

        ' The first movement numbered here is SM00001.
        Assert.Equal("SM00001", typRead.StockMovementNo)
        Assert.Equal("Replenish", typRead.Reference)
        Assert.Equal(6D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(4D, BinStock(typConnection, lIDs(2)))
        Assert.Equal(10D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A pending movement of 4 names the batch-bin row it draws from. The 4 is reserved on that row
    ''' and recorded as SOHQuantity on the detail, while bin A's stock stays 10.
    ''' </summary>
    <Fact>
    Public Sub APendingStockMovementReservesTheStockInItsSourceBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        ' ID of the batch-bin row holding bin A's 10.
        Dim lBatchBinID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0))
        Dim typMovement As cls_StockMovement = MovementFromAToB(lIDs, 4)
        typMovement.StockMovementLines(0).BatchDetailLines(0).FromProdWHBatchBinID = lBatchBinID

        Assert.True(clsStockMovement.InsertStockMovement(typMovement, True, False, typConnection))

        Assert.Equal(4D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(4D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQuantity] FROM [StockMovementBatchDetail] WHERE [StockMovementID] = " & typMovement.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A pending line of 10 is picked as two details of 4 and 6 from the same batch-bin row.
    ''' CommittedQty on the batch and ReservedQty on the batch-bin row must each reach 4 + 6 = 10,
    ''' so each detail is counted once and only once.
    ''' </summary>
    <Fact>
    Public Sub APendingStockMovementPickedFromTwoBatchRowsCommitsEachRowsOwnQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim lBatchBinID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0))
        ' A line of 10 picked as 4 and 6 from the same batch.
        Dim typMovement As cls_StockMovement = MovementFromAToB(lIDs, 10)
        With typMovement.StockMovementLines(0).BatchDetailLines
            ' The first detail is cut from 10 to 4 so that it and the added 6 sum to the line's
            ' 10.
            .Item(0).TransferQty = 4
            .Add(New cls_StockMovementBatchDetail With {.TransferQty = 6, ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2)})
            ' Both details draw from bin A's one batch-bin row.
            .ForEach(Sub(typDetail) typDetail.FromProdWHBatchBinID = lBatchBinID)
        End With

        Assert.True(clsStockMovement.InsertStockMovement(typMovement, True, False, typConnection))

        Assert.Equal(10D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [CommittedQty] FROM [WMS_ProdWHBatch] WHERE [ProductID] = " & lIDs(3)).Tables(0).Rows(0)(0)))
        Assert.Equal(10D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Moving 12 from a bin holding 10 must fail. StockMovement_1 appears in the message history,
    ''' bin A still holds 10, and no StockMovement row is left behind.
    ''' </summary>
    <Fact>
    Public Sub MovingMoreThanTheBinHoldsIsRefusedAndUndone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)

        Assert.False(clsStockMovement.InsertStockMovement(MovementFromAToB(lIDs, 12), True, True, typConnection))

        Assert.Contains("StockMovement_1", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StockMovement]").Tables(0).Rows.Count)
    End Sub

    ''' <summary>
    ''' Inserting a stock order of 6 must return number SO0001, save its line and raise OnOrderQty
    ''' for the product by 6.
    ''' </summary>
    <Fact>
    Public Sub AStockOrderIsNumberedKeepsItsLinesAndPutsTheirQuantityOnOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today, .CustomerReference = "Inbound 7"}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}}

        ' InsertStockOrder returns the order number and sets the order's ID used just below.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        Dim typRead As cls_StockOrder = clsStockOrder.GetStockOrder(typOrder.ID, typConnection)

        Assert.Equal("Inbound 7", typRead.CustomerReference)
        ' The unit row's ConversionQty is 1, so 6 ordered is also 6 in stock-on-hand units.
        Assert.Equal(6.0, typRead.StockOrderLines.Single().SOHQtyOrdered)
        Assert.Equal(6D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [OnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lIDs(3)).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A package of the 10 in bin A with package number PAL0001, saved for receipt 12.</summary>
    Friend Shared Function SavePackageOfTheTenInBinA(typConnection As clsConnectionVars, lIDs() As Long) As cls_WMS_Package
        ' The package number starts with the Available status.
        Dim typNumber As New cls_WMS_PackageNumber With {.PackageNumber = "PAL0001", .BarCode = "00093000000001", .StatusID = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))}
        Assert.True(clsPackageNumber.InsertWMS_PackageNumber(typNumber, typConnection))
        Dim typPackage As New cls_WMS_Package With {.PalletNo = "PAL0001", .Barcode = "00093000000001", .PackageNumberID = typNumber.ID, .WarehouseID = lIDs(0),
            .BinLocationID = lIDs(1), .ProductID = lIDs(3), .DateEntered = Today}
        typPackage.PackageLines.Add(New cls_WMS_PackageLine With {.ProductID = lIDs(3), .Quantity = 10, ._BinLocationID = lIDs(1), ._OrigPalletLineQuantity = 10})
        ' 12 is the stock order ID the package is saved against as a stock receipt; no order 12 is
        ' created in these tests.
        Assert.True(clsPackage.SavePackages(New List(Of cls_WMS_Package) From {typPackage}, 12, ePackageDocType.StockReceipt, typConnection, Today))
        Return typPackage
    End Function

    ''' <summary>
    ''' Saving the package must keep its barcode, bin and one line of 10. It must also link the
    ''' number to the package, change the number's status to Used and add a StockOrderPackage row
    ''' for order 12.
    ''' </summary>
    <Fact>
    Public Sub APackageSavedForAReceiptTakesItsNumberKeepsItsLineAndIsLinkedToTheReceipt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)

        Dim typPackage As cls_WMS_Package = SavePackageOfTheTenInBinA(typConnection, lIDs)
        Dim typRead As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, typPackage.ID, True, True)
        Dim typReadNumber As cls_WMS_PackageNumber = clsPackageNumber.GetWMS_PackageNumber(typPackage.PackageNumberID, typConnection)

        Assert.Equal("00093000000001", typRead.Barcode)
        Assert.Equal(lIDs(1), typRead.BinLocationID)
        Assert.Equal(10.0, typRead.PackageLines.Single().Quantity)
        Assert.Equal(typPackage.ID, typReadNumber.PackageID)
        Assert.Equal(ePackageNumberStatus.Used, clsPackageNumberStatusVar.GetEnumValue(typReadNumber.StatusID, typConnection))
        Assert.Equal(typPackage.ID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [PackageID] FROM [StockOrderPackage] WHERE [StockOrderID] = 12").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The product-warehouse row is saved with one replenishment range from bin A to bin B, with a
    ''' minimum of 5 and a maximum of 40.
    ''' </summary>
    <Fact>
    Public Sub AProductWarehouseIsSavedWithItsReplenishmentBinRange()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typProdWH As New cls_WMS_ProdWH With {.ProductID = lIDs(3), .WarehouseID = lIDs(0), .PrincipalID = 5, .BinLocationID = lIDs(1)}
        typProdWH.BinRanges = {New cls_WMS_ProdWHBinRange With {.Ranking = 1, .BinLocationFromID = lIDs(1), .BinLocationToID = lIDs(2), .MinStockLevel = 5, .MaxStockLevel = 40}}

        Assert.True(clsProductWarehouse.InsertWMS_ProdWH(typConnection, typProdWH))
        ' PrincipalID 5 tells the new row apart from the seeded WMS_ProdWH row, which has no
        ' principal set.
        Dim lProdWHID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWH] WHERE [PrincipalID] = 5").Tables(0).Rows(0)(0))
        Dim typRange As cls_WMS_ProdWHBinRange = clsProductWarehouseBinRange.GetWMS_ProdWHBinRange(" WHERE [ProductWarehouseID] = " & lProdWHID, typConnection)

        Assert.Equal(lIDs(2), typRange.BinLocationToID)
        Assert.Equal(40D, typRange.MaxStockLevel)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Gives the product a volume of 0.5 and a weight of 2 in its stock unit, then recomputes bin
    ''' A's usage from the 10 stored there.
    ''' </summary>
    <Fact>
    Public Sub ABinsUsageIsTheVolumeWeightAndQuantityOfTheStockInIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        With typConnection.dbcConnector
            Dim colProduct As New Hashtable From {{"@ProductID", lIDs(3)}, {"@RowID", lIDs(4)}}
            ' The product's stock unit is set to the EACH unit of its ProdAltUOM row, whose volume
            ' and weight the next line sets.
            Assert.True(.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = (SELECT [UOMID] FROM [ProdAltUOM] WHERE [ID] = @RowID) WHERE [ID] = @ProductID", colProduct))
            Assert.True(.ExecSQL("UPDATE [ProdAltUOM] SET [Volume] = 0.5, [Weight] = 2 WHERE [ID] = @RowID", colProduct))
        End With

        Assert.True(clsBinUsage.UpdateTotalUsedInBin(typConnection, lIDs(1), True))

        Dim rowBin As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [VolumeUse], [WeightUse], [QuantityUse] FROM [WMS_BinLocation] WHERE [ID] = " & lIDs(1)).Tables(0).Rows(0)
        ' 10 in bin A: volume 10 × 0.5 = 5, weight 10 × 2 = 20, quantity 10.
        Assert.Equal(5D, CDec(rowBin("VolumeUse")))
        Assert.Equal(20D, CDec(rowBin("WeightUse")))
        Assert.Equal(10D, CDec(rowBin("QuantityUse")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An order of 6 is saved and then receipted in full into bin B. Bin B must hold 6, the
    ''' warehouse total 10 + 6 = 16, and the line must record 6 received.
    ''' </summary>
    <Fact>
    Public Sub ReceiptingAStockOrderPutsItsStockInTheReceiptBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        ' The order is read back so its line carries the ID it was saved with.
        Dim typReceipt As cls_StockOrder = clsStockOrder.GetStockOrder(typOrder.ID, typConnection)
        typReceipt._IsReceipt = True
        typReceipt.ReceiptDate = Today
        typReceipt.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        With typReceipt.StockOrderLines(0)
            .QtyReceived = 6
            ' The batch detail sends all 6 received to bin B.
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 6, .QtyReceived = 6, .BinLocationID = lIDs(2)})
        End With

        Assert.True(clsStockOrder.UpdateStockOrder(typReceipt, False, typConnection))

        Assert.Equal(6D, BinStock(typConnection, lIDs(2)))
        Assert.Equal(16D, clsStockAdjustment.GetProductSOHQty(0, lIDs(3), lIDs(0), typConnection))
        Assert.Equal(6.0, clsStockOrder.GetStockOrder(typOrder.ID, typConnection).StockOrderLines(0).SOHQtyReceived)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A receipt of 6 is split into two details of batch B1 in bin B, 4 and 2. The plain query
    ''' returns both rows. The print grid groups them into one row of 6 with the bin code B-01 and
    ''' the order line's ID.
    ''' </summary>
    <Fact>
    Public Sub TheAlternateBatchPrintSumsABatchReceivedTwiceIntoTheSameBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        Dim typReceipt As cls_StockOrder = clsStockOrder.GetStockOrder(typOrder.ID, typConnection)
        typReceipt._IsReceipt = True
        typReceipt.ReceiptDate = Today
        typReceipt.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        With typReceipt.StockOrderLines(0)
            .QtyReceived = 6
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 4, .QtyReceived = 4, .SerialBatch = "B1", .BinLocationID = lIDs(2)})
            .BatchDetailLines.Add(New cls_StockOrderBatchDetail With {.QtyOrdered = 2, .QtyReceived = 2, .SerialBatch = "B1", .BinLocationID = lIDs(2)})
        End With
        Assert.True(clsStockOrder.UpdateStockOrder(typReceipt, False, typConnection))

        ' The grid name grdStockOrderBatches_Print selects the grouped form; without it, each
        ' detail comes back as its own row.
        Dim dtvPrint As DataView = clsStockOrderBatchDetail.GetStockorderBatchDetails(typOrder.ID, typConnection, "grdStockOrderBatches_Print")

        Assert.Equal(2, clsStockOrderBatchDetail.GetStockorderBatchDetails(typOrder.ID, typConnection).Count)
        Assert.Equal(1, dtvPrint.Count)
        Assert.Equal(6D, CDec(dtvPrint(0)("QtyReceived")))
        Assert.Equal("B-01", dtvPrint(0)("BinLocationCode").ToString())
        Assert.Equal(typReceipt.StockOrderLines(0).ID, CLng(dtvPrint(0)("StockOrderLineID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Label data for an order of 6 in a unit of ConversionQty 1 must give one row with 6 labels,
    ''' the product code and an empty allergen column.
    ''' </summary>
    <Fact>
    Public Sub AnOrderLinesReceiptLabelsAreCountedInItsStorageUnitsWithNoAllergens()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.LineNumber = "1", .ProductID = lIDs(3), .ProductUOMID = lIDs(4), .QtyOrdered = 6}}
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        ' The receipted status ID is looked up by enum through NumField1 and passed to the label
        ' query.
        Dim lReceiptedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)

        Dim dtsLabels As DataSet = clsStockOrderReceiptLabels.GetReceiptLabelCountData(typOrder.ID, 0, lReceiptedID, 1, 0, typConnection)

        Dim rowLabel As DataRow = dtsLabels.Tables(0).Rows.Cast(Of DataRow)().Single()
        Assert.Equal(6D, CDec(rowLabel("NoLabels")))
        Assert.Equal("NUT", rowLabel("ProductCode").ToString())
        Assert.Equal("", rowLabel("Allergens").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A package holding all 10 in bin A is cancelled. Bin A must drop to 0, the package must read
    ''' as despatched and its number must become Cancelled.
    ''' </summary>
    <Fact>
    Public Sub ACancelledPackageTakesItsStockOutAndCancelsItsNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The PACKAGE preference REASON_FOR_CANCEL_PACKAGE is set to a new DAMAGED stock adjust
        ' reason before any package is cancelled.
        ProductTests.AddPreference(typConnection, "PACKAGE", "REASON_FOR_CANCEL_PACKAGE", TestDatabase.AddParam(typConnection, "STOCK_ADJUST_REASON", "DAMAGED", 0))
        Dim lIDs() As Long = SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = SavePackageOfTheTenInBinA(typConnection, lIDs)

        Assert.True(clsPackage.CancelPackage(typPackage.ID, typConnection))

        ' The package held the whole 10 in bin A, so cancelling it leaves nothing there.
        Assert.Equal(0D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(DBConnector.YesNoType.Yes, clsPackage.GetWMS_Package(typConnection, typPackage.ID, False).IsDespatched)
        Assert.Equal(ePackageNumberStatus.Cancelled, clsPackageNumberStatusVar.GetEnumValue(clsPackageNumber.GetWMS_PackageNumber(typPackage.PackageNumberID, typConnection).StatusID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
