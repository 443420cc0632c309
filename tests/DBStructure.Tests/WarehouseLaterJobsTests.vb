''' <summary>Warehouse jobs of round 5 on the stand-in database: packages split, broken up and brought back, warehouses
''' edited and synced, and the other public calls no earlier test reached.</summary>
Public Class WarehouseLaterJobsTests

    Private Shared Function BinStock(typConnection As clsConnectionVars, lBinID As Long) As Decimal
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT ISNULL(SUM([SOHQty]), 0) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBinID).Tables(0).Rows(0)(0))
    End Function

    Private Shared Function NumberStatus(typConnection As clsConnectionVars, lPackageNumberID As Long) As ePackageNumberStatus
        Return clsPackageNumberStatusVar.GetEnumValue(clsPackageNumber.GetWMS_PackageNumber(lPackageNumberID, typConnection).StatusID, typConnection)
    End Function

    <Fact>
    Public Sub ASplitPackageKeepsWhatIsAskedAndPutsTheRestOnTheNextFreeNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        Dim typFree As New cls_WMS_PackageNumber With {.PackageNumber = "PAL0002", .BarCode = "00093000000002", .StatusID = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))}
        Assert.True(clsPackageNumber.InsertWMS_PackageNumber(typFree, typConnection))

        Dim lNewID As Long = clsPackage.SplitPackage(typPackage.ID, 4, False, typConnection)

        Assert.True(lNewID > 0)
        Assert.Equal(4D, clsPackage.GetPackageLineTotalItemQuantity(typPackage.ID, typConnection))
        Assert.Equal(6D, clsPackage.GetPackageLineTotalItemQuantity(lNewID, typConnection))
        Dim typNew As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, lNewID, False)
        Assert.Equal("PAL0002", typNew.PalletNo)
        Assert.Equal(lIDs(1), typNew.BinLocationID)
        Assert.Equal(ePackageNumberStatus.Used, NumberStatus(typConnection, typFree.ID))
        Assert.Equal(lNewID, clsPackageNumber.GetWMS_PackageNumber(typFree.ID, typConnection).PackageID)
        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADeconstructedPackageLeavesItsStockInTheBinAndCannotBeDeconstructedTwice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        Assert.False(clsPackage.IsPackageReserved(typPackage.ID, typConnection))

        Assert.True(clsPackage.DeconstructPackage(typPackage.ID, typConnection))

        Assert.Equal(DBConnector.YesNoType.Yes, clsPackage.GetWMS_Package(typConnection, typPackage.ID, False).IsDespatched)
        Assert.Equal(ePackageNumberStatus.Deconstructed, NumberStatus(typConnection, typPackage.PackageNumberID))
        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(0D, BinStock(typConnection, 0))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Assert.False(clsPackage.DeconstructPackage(typPackage.ID, typConnection))
        Assert.Contains("clsPackage_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The package of the ten in bin A (WarehouseTests.SavePackageOfTheTenInBinA), its line's original quantity 10 kept as a receipt keeps it.</summary>
    Private Shared Function PackageOfTenKeepingItsOriginal(typConnection As clsConnectionVars, lIDs() As Long) As cls_WMS_Package
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_PackageLine] SET [OrigQuantity] = 10 WHERE [PackageID] = @PackageID", New Hashtable From {{"@PackageID", typPackage.ID}}))
        Return typPackage
    End Function

    <Fact>
    Public Sub AReversedDespatchPutsThePackagesStockBackInItsBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ProductTests.AddPreference(typConnection, "PACKAGE", "REASON_FOR_CANCEL_PACKAGE", TestDatabase.AddParam(typConnection, "STOCK_ADJUST_REASON", "DAMAGED", 0))
        TestDatabase.AddAutoNumber(typConnection, "STOCK_ADJUSTMENT", "WMS_StockAdjustment", "AdjustmentNo", "SA")
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = PackageOfTenKeepingItsOriginal(typConnection, lIDs)
        Assert.True(clsPackage.CancelPackage(typPackage.ID, typConnection))
        Assert.Equal(0D, BinStock(typConnection, lIDs(1)))

        Assert.True(clsPackage.ReverseDespatch(typPackage.ID, typConnection))

        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Dim typRead As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, typPackage.ID, False, True)
        Assert.Equal(DBConnector.YesNoType.No, typRead.IsDespatched)
        Assert.Equal(10.0, typRead.PackageLines.Single().Quantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Assert.False(clsPackage.ReverseDespatch(typPackage.ID, typConnection))
        Assert.Contains("clsPackage_9", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APackageAdjustedToNothingIsRestoredToItsOriginalQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "STOCK_ADJUSTMENT", "WMS_StockAdjustment", "AdjustmentNo", "SA")
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = PackageOfTenKeepingItsOriginal(typConnection, lIDs)
        Dim typOff As New cls_WMS_StockTransaction With {.ProductID = lIDs(3), .WarehouseID = lIDs(0), .BinLocationID = lIDs(1), .UOMID = lIDs(4), .Qty = -10, .TransactionQty = -10,
            .TransactionType = StockTransType.PALLETADJUST, .DocumentDate = Today, .PackageID = typPackage.ID}
        Assert.True(clsStockAdjustment.SaveStockAdjustment({typOff}, typConnection))
        Assert.Equal(0D, BinStock(typConnection, lIDs(1)))

        Assert.True(clsPackage.RestorePackageStock(typPackage.ID, typConnection))

        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Dim typLine As cls_WMS_PackageLine = clsPackage.GetWMS_Package(typConnection, typPackage.ID, False, True).PackageLines.Single()
        Assert.Equal(10.0, typLine.Quantity)
        Assert.Equal(0L, typLine.OrigQuantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Assert.False(clsPackage.RestorePackageStock(typPackage.ID, typConnection))
        Assert.Contains("clsPackage_7", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseEditedKeepsItsNewTextEmailAndTelephone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "EAST", .Description = "East"}
        Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
        typWarehouse = clsWarehouse.GetWarehouse(typConnection, typWarehouse.ID)
        typWarehouse.Description = "East depot"
        typWarehouse.OrderNumberPrefix = "E"
        typWarehouse.EmailAddresses = {New cls_Email With {.EmailAddress = "east@example.com", .IsDefault = 1}}
        typWarehouse.TelephoneNos = {New cls_Telephone With {.TelephoneNo = "02 9000 0000", .IsDefault = 1}}

        Assert.True(clsWarehouse.UpdateWarehouse(typWarehouse, typConnection))

        Dim typRead As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, typWarehouse.ID)
        Assert.Equal("East depot", typRead.Description)
        Assert.Equal("E", typRead.OrderNumberPrefix)
        Assert.Equal("east@example.com", Assert.Single(typRead.EmailAddresses).EmailAddress)
        Assert.Equal("02 9000 0000", Assert.Single(typRead.TelephoneNos).TelephoneNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseSyncedInKeepsItsGuidAndIsFoundByIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim gidWarehouse As Guid = Guid.NewGuid()
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "WEST", .Description = "West", .GUID = gidWarehouse}
        typWarehouse.EmailAddresses = {New cls_Email With {.EmailAddress = "west@example.com", .IsDefault = 1}}

        Assert.True(clsWarehouse.InsertWarehouseWithGUID(typWarehouse, typConnection))

        Dim sWhere As String = " WHERE [GUID] = '" & gidWarehouse.ToString & "'"
        Dim typRead As cls_WMS_Warehouse = clsWarehouse.GetWarehouseWithGUID(typConnection, sWhere)
        Assert.Equal("West", typRead.Description)
        Assert.Equal(gidWarehouse, Assert.Single(clsWarehouse.GetWarehouseGUID(typConnection, sWhere)))
        Assert.Equal("WEST", clsWarehouse.GetWarehousesWithGUID(typConnection, sWhere).Tables(0).Rows(0)("Code"))
        Assert.Equal("west@example.com", Assert.Single(clsWarehouse.GetWarehouse(typConnection, typRead.ID).EmailAddresses).EmailAddress)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehousesSenderAndOrderPrefixAreCheckedAgainstTheOtherWarehouses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs(1) As Long
        For nWarehouse As Integer = 0 To 1
            Dim typWarehouse As New cls_WMS_Warehouse With {.Code = {"NORTH", "SOUTH"}(nWarehouse), .Description = "Depot", .Active = 1, .SenderReceiverID = 7, .OrderNumberPrefix = "N"}
            Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
            lIDs(nWarehouse) = typWarehouse.ID
        Next
        Dim sOther As String = ""

        Assert.True(clsWarehouse.IsSenderReceiverOnOtherWarehouse(7, lIDs(1), sOther, typConnection))
        Assert.Equal("NORTH", sOther)
        Assert.False(clsWarehouse.IsSenderReceiverOnOtherWarehouse(8, lIDs(1), sOther, typConnection))
        Assert.True(clsWarehouse.IsSenderReceiverLinkedToWarehouse(7, typConnection))
        Assert.False(clsWarehouse.IsSenderReceiverLinkedToWarehouse(8, typConnection))
        Assert.Equal("SOUTH", clsWarehouse.SharedOrderPrefix_Warehouse(lIDs(0), "N", typConnection))
        Assert.Equal("", clsWarehouse.SharedOrderPrefix_Warehouse(lIDs(0), "S", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARegeneratedStocktakeTakesTheBinsStockAgainAndOrdersOfItsProductNameIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        TestDatabase.AddAutoNumber(typConnection, "STOCKTAKE", "Stocktake", "SnapshotNo", "ST")
        Dim typStocktake As New cls_Stocktake With {.Description = "Full count", .WarehouseID = lIDs(0), .StocktakeStatusID = dicStatus(eStocktakeStatus.Generated), .IsFullWarehouseStocktake = DBConnector.YesNoType.Yes, .DateCreated = Now}
        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = 12 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(3)}}))
        typStocktake = clsStocktake.GetStocktake(typStocktake.ID, False, typConnection)
        typStocktake.Description = "Full count again"

        Assert.True(clsStocktake.UpdateStocktake(typStocktake, False, False, typConnection))

        Assert.Equal("Full count again", clsStocktake.GetStocktake(typStocktake.ID, False, typConnection).Description)
        Assert.Equal(12D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID).Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal(1D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lIDs(3)).Tables(0).Rows(0)(0)))
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID]) VALUES (31, @ProductID)", New Hashtable From {{"@ProductID", lIDs(2)}}))
            Assert.True(.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID]) VALUES (41, @ProductID)", New Hashtable From {{"@ProductID", lIDs(2)}}))
        End With
        Assert.Equal("ST0001", clsStocktake.StockOrder_InStockTakeNo(lIDs(0), 31, typConnection))
        Assert.Equal("ST0001", clsStocktake.CustomerOrder_InStockTakeNo(lIDs(0), 41, typConnection))
        Assert.Equal("", clsStocktake.StockOrder_InStockTakeNo(lIDs(0), 32, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LeftoverStocktakeFlagsAreClearedOnlyWhenNoStocktakeHoldsTheWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim colWarehouse As New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", dicStatus(eStocktakeStatus.Generated)}}
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [InStockTake] = 1 WHERE [WarehouseID] = @WarehouseID", colWarehouse))
            Assert.True(.ExecSQL("UPDATE [WMS_Warehouse] SET [InStocktake] = 1 WHERE [ID] = @WarehouseID", colWarehouse))
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [WarehouseID], [StocktakeStatusID]) VALUES ('Open count', @WarehouseID, @StatusID)", colWarehouse))
        End With
        Dim lStocktakeID As Long = typConnection.dbcConnector.Identity

        Assert.True(clsStocktake.ResetIncorrectStocktakeFlags(typConnection, lIDs(0)))
        Assert.True(clsWarehouse.InStockTake(lIDs(0), typConnection))

        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Stocktake] SET [StocktakeStatusID] = @StatusID WHERE [ID] = @ID", New Hashtable From {{"@ID", lStocktakeID}, {"@StatusID", dicStatus(eStocktakeStatus.Updated)}}))
        Assert.True(clsStocktake.ResetIncorrectStocktakeFlags(typConnection, lIDs(0)))

        Assert.False(clsWarehouse.InStockTake(lIDs(0), typConnection))
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lIDs(3)).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiptNeedsAPalletNumberForEachPalletItsQuantityFills()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lPrefixID As Long = TestDatabase.AddParam(typConnection, "PACKAGE_NUM_PREFIX", "PAL", 0)
        Dim lEachID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [UOMID] FROM [ProdAltUOM] WHERE [ID] = " & lIDs(4)).Tables(0).Rows(0)(0))
        Dim lPalletUnitID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PLT", TestDatabase.AddParam(typConnection, "UOM_TYPE", "PALLET", eUOMType.Pallet))
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 10)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@UOMID", lPalletUnitID}}))
            Assert.True(.ExecSQL("UPDATE [Product] SET [PackagePrefixID] = @PrefixID WHERE [ID] = @ProductID", New Hashtable From {{"@ProductID", lIDs(3)}, {"@PrefixID", lPrefixID}}))
        End With
        For Each sNumber As String In {"PAL0001", "PAL0002", "XYZ0001"}
            Assert.True(clsPackageNumber.InsertWMS_PackageNumber(New cls_WMS_PackageNumber With {.PackageNumber = sNumber, .BarCode = "0009" & sNumber, .PrefixID = If(sNumber.StartsWith("PAL"), lPrefixID, 0),
                .StatusID = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))}, typConnection))
        Next

        Assert.Equal(2, clsPackageNumber.GetPackageNumbers(lIDs(3), 0, 0, 3, typConnection).Count)
        Assert.True(clsPackageNumber.CheckEnoughPalletNumbers(0, lIDs(3), 20, lEachID, typConnection))
        Assert.False(clsPackageNumber.CheckEnoughPalletNumbers(0, lIDs(3), 25, lEachID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
