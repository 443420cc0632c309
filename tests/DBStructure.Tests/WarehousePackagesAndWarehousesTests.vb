''' <summary>Warehouse jobs on the stand-in database: packages split, broken up and brought back, warehouses
''' edited and synced, stocktakes regenerated, receipts' pallet numbers, charges, valuations and containers.</summary>
Partial Public Class WarehousePackagesAndWarehousesTests

    ''' <summary>
    ''' Sums SOHQty over every WMS_ProdWHBatchBin row in the given bin. ISNULL turns a bin with no
    ''' rows into 0, so an emptied or never-used bin gives 0D rather than a DBNull that CDec would
    ''' reject.
    ''' </summary>
    Private Shared Function BinStock(typConnection As clsConnectionVars, lBinID As Long) As Decimal
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT ISNULL(SUM([SOHQty]), 0) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBinID).Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Reads the package number row and maps its StatusID back to the enum through
    ''' clsPackageNumberStatusVar. This lets assertions compare enum members instead of status row
    ''' IDs, which depend on how the database was seeded.
    ''' </summary>
    Private Shared Function NumberStatus(typConnection As clsConnectionVars, lPackageNumberID As Long) As ePackageNumberStatus
        Return clsPackageNumberStatusVar.GetEnumValue(clsPackageNumber.GetWMS_PackageNumber(lPackageNumberID, typConnection).StatusID, typConnection)
    End Function

    <Fact>
    Public Sub ASplitPackageKeepsWhatIsAskedAndPutsTheRestOnTheNextFreeNumber()
        ' Each test opens its own connection and seeds its own rows, so no test relies on rows
        ' another test left behind.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        ' A second Available number is put on file so the split has a free number to take. The
        ' assertions below expect the new package to carry "PAL0002" and this number's row to be
        ' marked Used and pointed at that package.
        Dim typFree As New cls_WMS_PackageNumber With {.PackageNumber = "PAL0002", .BarCode = "00093000000002", .StatusID = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))}
        Assert.True(clsPackageNumber.InsertWMS_PackageNumber(typFree, typConnection))

        ' Splitting ten with 4 kept leaves 4 on the original package, and the remaining 10 - 4 = 6
        ' go to a new package, whose ID is returned.
        Dim lNewID As Long = clsPackage.SplitPackage(typPackage.ID, 4, False, typConnection)

        Assert.True(lNewID > 0)
        Assert.Equal(4D, clsPackage.GetPackageLineTotalItemQuantity(typPackage.ID, typConnection))
        Assert.Equal(6D, clsPackage.GetPackageLineTotalItemQuantity(lNewID, typConnection))
        Dim typNew As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, lNewID, False)
        Assert.Equal("PAL0002", typNew.PalletNo)
        ' The split-off package is expected in the same bin, lIDs(1), as the original one.
        Assert.Equal(lIDs(1), typNew.BinLocationID)
        Assert.Equal(ePackageNumberStatus.Used, NumberStatus(typConnection, typFree.ID))
        Assert.Equal(lNewID, clsPackageNumber.GetWMS_PackageNumber(typFree.ID, typConnection).PackageID)
        ' The bin still holds all 10, because a split only divides the quantity between two
        ' packages and moves nothing out of the bin.
        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        ' An empty message history means none of the calls above logged a message. The same check
        ' closes every test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADeconstructedPackageLeavesItsStockInTheBinAndCannotBeDeconstructedTwice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        ' Deconstruction is tried on a package that is not reserved.
        Assert.False(clsPackage.IsPackageReserved(typPackage.ID, typConnection))

        Assert.True(clsPackage.DeconstructPackage(typPackage.ID, typConnection))

        ' After deconstruction the package reads as despatched, and its number's status becomes
        ' Deconstructed.
        Assert.Equal(DBConnector.YesNoType.Yes, clsPackage.GetWMS_Package(typConnection, typPackage.ID, False).IsDespatched)
        Assert.Equal(ePackageNumberStatus.Deconstructed, NumberStatus(typConnection, typPackage.PackageNumberID))
        ' The ten stay in bin A and nothing lands in bin 0, so breaking the package up is expected
        ' to move no stock.
        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(0D, BinStock(typConnection, 0))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A second deconstruction of the same package must fail and log clsPackage_1. This check
        ' comes after the empty-history check because the failure fills the history.
        Assert.False(clsPackage.DeconstructPackage(typPackage.ID, typConnection))
        Assert.Contains("clsPackage_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The package of the ten in bin A (WarehouseTests.SavePackageOfTheTenInBinA), its line's original quantity 10 kept as a receipt keeps it.</summary>
    Private Shared Function PackageOfTenKeepingItsOriginal(typConnection As clsConnectionVars, lIDs() As Long) As cls_WMS_Package
        ' Builds the usual package of ten in bin A, then writes OrigQuantity 10 straight into its
        ' line. The cancel, reverse and restore tests need that original quantity to bring the
        ' package back to.
        Dim typPackage As cls_WMS_Package = WarehouseTests.SavePackageOfTheTenInBinA(typConnection, lIDs)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_PackageLine] SET [OrigQuantity] = 10 WHERE [PackageID] = @PackageID", New Hashtable From {{"@PackageID", typPackage.ID}}))
        Return typPackage
    End Function

    <Fact>
    Public Sub AReversedDespatchPutsThePackagesStockBackInItsBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A DAMAGED stock-adjust reason is registered as the package cancel-reason preference
        ' before any package is cancelled.
        ProductTests.AddPreference(typConnection, "PACKAGE", "REASON_FOR_CANCEL_PACKAGE", TestDatabase.AddParam(typConnection, "STOCK_ADJUST_REASON", "DAMAGED", 0))
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = PackageOfTenKeepingItsOriginal(typConnection, lIDs)
        ' Cancelling takes the package's 10 out of bin A, which the next line confirms before the
        ' reversal is tried.
        Assert.True(clsPackage.CancelPackage(typPackage.ID, typConnection))
        Assert.Equal(0D, BinStock(typConnection, lIDs(1)))

        ' Reversing the despatch is expected to put the 10 back in bin A, clear IsDespatched and
        ' leave the line at its original quantity of 10.
        Assert.True(clsPackage.ReverseDespatch(typPackage.ID, typConnection))

        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        ' The fourth argument asks for the package lines as well, so PackageLines can be read.
        Dim typRead As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, typPackage.ID, False, True)
        Assert.Equal(DBConnector.YesNoType.No, typRead.IsDespatched)
        Assert.Equal(10.0, typRead.PackageLines.Single().Quantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A second reversal on a package that is no longer despatched must fail and log
        ' clsPackage_9.
        Assert.False(clsPackage.ReverseDespatch(typPackage.ID, typConnection))
        Assert.Contains("clsPackage_9", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APackageAdjustedToNothingIsRestoredToItsOriginalQuantity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim typPackage As cls_WMS_Package = PackageOfTenKeepingItsOriginal(typConnection, lIDs)
        ' A PALLETADJUST of -10 tied to the package through PackageID takes all ten out of bin A.
        ' Qty and TransactionQty match because the same unit, lIDs(4), is used throughout.
        Dim typOff As New cls_WMS_StockTransaction With {.ProductID = lIDs(3), .WarehouseID = lIDs(0), .BinLocationID = lIDs(1), .UOMID = lIDs(4), .Qty = -10, .TransactionQty = -10,
            .TransactionType = StockTransType.PALLETADJUST, .DocumentDate = Today, .PackageID = typPackage.ID}
        Assert.True(clsStockAdjustment.SaveStockAdjustment({typOff}, typConnection))
        Assert.Equal(0D, BinStock(typConnection, lIDs(1)))

        ' Restoring is expected to bring the bin back to 10 and the line back to 10. It also
        ' zeroes OrigQuantity, so the original is used up once restored.
        Assert.True(clsPackage.RestorePackageStock(typPackage.ID, typConnection))

        Assert.Equal(10D, BinStock(typConnection, lIDs(1)))
        Dim typLine As cls_WMS_PackageLine = clsPackage.GetWMS_Package(typConnection, typPackage.ID, False, True).PackageLines.Single()
        Assert.Equal(10.0, typLine.Quantity)
        Assert.Equal(0L, typLine.OrigQuantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' With OrigQuantity now 0 there is nothing left to restore, so the second call must fail
        ' and log clsPackage_7.
        Assert.False(clsPackage.RestorePackageStock(typPackage.ID, typConnection))
        Assert.Contains("clsPackage_7", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseEditedKeepsItsNewTextEmailAndTelephone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "EAST", .Description = "East"}
        ' The insert fills typWarehouse.ID, which the re-read on the next line relies on.
        Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
        ' The stored record is re-read before editing, so the update works on what the database
        ' holds rather than on the object that was built for the insert.
        typWarehouse = clsWarehouse.GetWarehouse(typConnection, typWarehouse.ID)
        typWarehouse.Description = "East depot"
        typWarehouse.OrderNumberPrefix = "E"
        ' One default email and one default telephone are given. Assert.Single below checks that
        ' exactly one of each is stored after the update.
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
    Public Sub AWarehouseEditedKeepsItsFractionalTargetWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "EAST", .Description = "East"}
        ' The target row is added before the insert with a whole AvgPerSale of 25, so only the
        ' update carries a fraction.
        typWarehouse.WarehouseTargets.Add(New cls_WMS_WarehouseTargets With {.TargetMonth = 3, .AvgPerSale = 25, .StoreTarget = 9000})
        Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
        ' WarehouseTargets(0) is the same object the insert saved, so the update sees 25.5 on a
        ' row that already exists.
        typWarehouse.WarehouseTargets(0).AvgPerSale = 25.5
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so 25.5 turned into text under this culture reads
        ' "25,5". The assertion below checks that 25.5 still reaches the database.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsWarehouse.UpdateWarehouse(typWarehouse, typConnection))
        Finally
            ' The culture is restored in Finally so that a failed update cannot leave de-DE on the
            ' thread for tests that run after this one.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' The where clause is passed as text with its leading space and WHERE keyword.
        Assert.Equal(25.5, clsWarehouseTargets.GetWMS_WarehouseTargets(" WHERE [WarehouseID] = " & typWarehouse.ID, typConnection).AvgPerSale)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehouseSyncedInKeepsItsGuidAndIsFoundByIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A fresh Guid is used so the lookups below can find this warehouse by GUID alone.
        Dim gidWarehouse As Guid = Guid.NewGuid()
        Dim typWarehouse As New cls_WMS_Warehouse With {.Code = "WEST", .Description = "West", .GUID = gidWarehouse}
        typWarehouse.EmailAddresses = {New cls_Email With {.EmailAddress = "west@example.com", .IsDefault = 1}}

        ' InsertWarehouseWithGUID is expected to keep the supplied GUID, since every lookup below
        ' searches by it.
        Assert.True(clsWarehouse.InsertWarehouseWithGUID(typWarehouse, typConnection))

        ' Guid.ToString gives the hyphenated form, quoted here as a SQL string literal for the
        ' GUID column.
        Dim sWhere As String = " WHERE [GUID] = '" & gidWarehouse.ToString & "'"
        Dim typRead As cls_WMS_Warehouse = clsWarehouse.GetWarehouseWithGUID(typConnection, sWhere)
        Assert.Equal("West", typRead.Description)
        ' GetWarehouseGUID must return exactly one GUID, the one inserted.
        Assert.Equal(gidWarehouse, Assert.Single(clsWarehouse.GetWarehouseGUID(typConnection, sWhere)))
        Assert.Equal("WEST", clsWarehouse.GetWarehousesWithGUID(typConnection, sWhere).Tables(0).Rows(0)("Code"))
        ' The email given before the insert must be stored with the warehouse, read back through
        ' the ordinary ID lookup.
        Assert.Equal("west@example.com", Assert.Single(clsWarehouse.GetWarehouse(typConnection, typRead.ID).EmailAddresses).EmailAddress)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWarehousesSenderAndOrderPrefixAreCheckedAgainstTheOtherWarehouses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' lIDs(1) declares a two-element array, holding NORTH at index 0 and SOUTH at index 1.
        Dim lIDs(1) As Long
        For nWarehouse As Integer = 0 To 1
            ' Both warehouses share SenderReceiverID 7 and order prefix "N", so each one clashes
            ' with the other.
            Dim typWarehouse As New cls_WMS_Warehouse With {.Code = {"NORTH", "SOUTH"}(nWarehouse), .Description = "Depot", .Active = 1, .SenderReceiverID = 7, .OrderNumberPrefix = "N"}
            Assert.True(clsWarehouse.InsertWarehouse(typWarehouse, typConnection))
            lIDs(nWarehouse) = typWarehouse.ID
        Next
        Dim sOther As String = ""

        ' Checking 7 from SOUTH's side excludes SOUTH itself and finds NORTH, whose code comes
        ' back in sOther.
        Assert.True(clsWarehouse.IsSenderReceiverOnOtherWarehouse(7, lIDs(1), sOther, typConnection))
        Assert.Equal("NORTH", sOther)
        ' No warehouse uses sender/receiver 8, so the check is False.
        Assert.False(clsWarehouse.IsSenderReceiverOnOtherWarehouse(8, lIDs(1), sOther, typConnection))
        Assert.True(clsWarehouse.IsSenderReceiverLinkedToWarehouse(7, typConnection))
        Assert.False(clsWarehouse.IsSenderReceiverLinkedToWarehouse(8, typConnection))
        ' From NORTH's side, prefix "N" is also used by SOUTH, whose code is returned. Prefix "S"
        ' is used by no other warehouse, so the result is the empty string.
        Assert.Equal("SOUTH", clsWarehouse.SharedOrderPrefix_Warehouse(lIDs(0), "N", typConnection))
        Assert.Equal("", clsWarehouse.SharedOrderPrefix_Warehouse(lIDs(0), "S", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARegeneratedStocktakeTakesTheBinsStockAgainAndOrdersOfItsProductNameIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SeedStatuses returns a dictionary from stocktake status to its row ID, which is used
        ' when building stocktakes below.
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        ' A full-warehouse stocktake is created already in the Generated status.
        Dim typStocktake As New cls_Stocktake With {.Description = "Full count", .WarehouseID = lIDs(0), .StocktakeStatusID = dicStatus(eStocktakeStatus.Generated), .IsFullWarehouseStocktake = DBConnector.YesNoType.Yes, .DateCreated = Now}
        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))
        ' After the insert, the batch-bin row lIDs(3) is raised to 12, so the update can be seen
        ' to read stock again. The single stocktake line must then hold 12 rather than the earlier
        ' quantity.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = 12 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(3)}}))
        typStocktake = clsStocktake.GetStocktake(typStocktake.ID, False, typConnection)
        typStocktake.Description = "Full count again"

        Assert.True(clsStocktake.UpdateStocktake(typStocktake, False, False, typConnection))

        Assert.Equal("Full count again", clsStocktake.GetStocktake(typStocktake.ID, False, typConnection).Description)
        Assert.Equal(12D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID).Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        ' The batch-bin row stays flagged InStockTake = 1 after the regeneration.
        Assert.Equal(1D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lIDs(3)).Tables(0).Rows(0)(0)))
        With typConnection.dbcConnector
            ' Stock order 31 and customer order 41 each get a line for product lIDs(2), the
            ' product being counted. Both lookups must then name stocktake ST0001.
            Assert.True(.ExecSQL("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID]) VALUES (31, @ProductID)", New Hashtable From {{"@ProductID", lIDs(2)}}))
            Assert.True(.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID]) VALUES (41, @ProductID)", New Hashtable From {{"@ProductID", lIDs(2)}}))
        End With
        Assert.Equal("ST0001", clsStocktake.StockOrder_InStockTakeNo(lIDs(0), 31, typConnection))
        Assert.Equal("ST0001", clsStocktake.CustomerOrder_InStockTakeNo(lIDs(0), 41, typConnection))
        ' Order 32 has no lines, so no stocktake holds it and the result is the empty string.
        Assert.Equal("", clsStocktake.StockOrder_InStockTakeNo(lIDs(0), 32, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LeftoverStocktakeFlagsAreClearedOnlyWhenNoStocktakeHoldsTheWarehouse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        ' One Hashtable serves all three statements below, which share the warehouse ID.
        Dim colWarehouse As New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", dicStatus(eStocktakeStatus.Generated)}}
        With typConnection.dbcConnector
            ' Stocktake flags are set straight on the batch-bin rows and on the warehouse to stand
            ' for leftovers.
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [InStockTake] = 1 WHERE [WarehouseID] = @WarehouseID", colWarehouse))
            Assert.True(.ExecSQL("UPDATE [WMS_Warehouse] SET [InStocktake] = 1 WHERE [ID] = @WarehouseID", colWarehouse))
            ' An open stocktake in the Generated status is inserted for the warehouse.
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [WarehouseID], [StocktakeStatusID]) VALUES ('Open count', @WarehouseID, @StatusID)", colWarehouse))
        End With
        ' Identity is read right after the stocktake insert, so it returns that stocktake's ID.
        Dim lStocktakeID As Long = typConnection.dbcConnector.Identity

        ' While a Generated stocktake holds the warehouse, the reset succeeds but must leave the
        ' warehouse flagged.
        Assert.True(clsStocktake.ResetIncorrectStocktakeFlags(typConnection, lIDs(0)))
        Assert.True(clsWarehouse.InStockTake(lIDs(0), typConnection))

        ' Moving the stocktake to Updated means, by this test's expectations, that it no longer
        ' holds the warehouse. The second reset then clears both the warehouse flag and the
        ' batch-bin flag.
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
        ' lEachID is the UOMID behind ProdAltUOM row lIDs(4). Receipt quantities below are given
        ' in this unit.
        Dim lEachID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [UOMID] FROM [ProdAltUOM] WHERE [ID] = " & lIDs(4)).Tables(0).Rows(0)(0))
        ' A PLT unit is added, with its third argument taken from the Pallet UOM type's NumField1.
        Dim lPalletUnitID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PLT", clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Pallet, ManageParameters.ReturnTypes.NumField1))
        With typConnection.dbcConnector
            ' One pallet of this product holds 10 of the product's units.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 10)", New Hashtable From {{"@ProductID", lIDs(3)}, {"@UOMID", lPalletUnitID}}))
            ' The product is linked to the PAL prefix, so only numbers carrying that prefix count
            ' for it.
            Assert.True(.ExecSQL("UPDATE [Product] SET [PackagePrefixID] = @PrefixID WHERE [ID] = @ProductID", New Hashtable From {{"@ProductID", lIDs(3)}, {"@PrefixID", lPrefixID}}))
        End With
        ' Two Available numbers carry the PAL prefix. XYZ0001 gets PrefixID 0 and must not be
        ' offered for this product.
        For Each sNumber As String In {"PAL0001", "PAL0002", "XYZ0001"}
            Assert.True(clsPackageNumber.InsertWMS_PackageNumber(New cls_WMS_PackageNumber With {.PackageNumber = sNumber, .BarCode = "0009" & sNumber, .PrefixID = If(sNumber.StartsWith("PAL"), lPrefixID, 0),
                .StatusID = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))}, typConnection))
        Next

        ' Only the two PAL-prefixed numbers are expected back, not XYZ0001.
        Assert.Equal(2, clsPackageNumber.GetPackageNumbers(lIDs(3), 0, 0, 3, typConnection).Count)
        ' 20 units at 10 per pallet fill 2 pallets, which the two numbers cover. 25 units make 2.5
        ' pallets, more than two numbers can cover, so that check is False.
        Assert.True(clsPackageNumber.CheckEnoughPalletNumbers(0, lIDs(3), 20, lEachID, typConnection))
        Assert.False(clsPackageNumber.CheckEnoughPalletNumbers(0, lIDs(3), 25, lEachID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACancelledConsolidatedChargeSetsItsReceiptsBackToPricedAndIsRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Priced is the financial status the order starts in and must end in again after the
        ' cancel.
        Dim lPricedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Priced)
        Dim lOrderID As Long
        With typConnection.dbcConnector
            ' The order is Receipted and Priced, with a receipt date of 10 May, inside the
            ' charge's May window.
            Dim colOrder As New Hashtable From {{"@StatusID", clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)}, {"@FinStatusID", lPricedID}, {"@ReceiptDate", New Date(2024, 5, 10)}}
            ' Principal 3 and warehouse 2 match the charge below, so this order falls within it.
            Assert.True(.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [BackOrderNo], [PrincipalID], [WarehouseID], [StatusID], [FinancialStatusID], [ReceiptDate]) VALUES ('SO9', '00', 3, 2, @StatusID, @FinStatusID, @ReceiptDate)", colOrder))
            lOrderID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOX', 'Box')"))
            ' .Identity is read when the Hashtable is built, before ExecSQL runs, so it is still
            ' the BOX product's ID. The line carries service 8, service unit 9 and a service
            ' quantity of 5.
            Assert.True(.ExecSQL("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID], [ServiceID], [ServiceUOMID], [ServiceQuantity]) VALUES (@OrderID, @ProductID, 8, 9, 5)", New Hashtable From {{"@OrderID", lOrderID}, {"@ProductID", .Identity}}))
        End With
        Dim typCharge As New cls_WMS_ConsolCharge With {.PrincipalID = 3, .WarehouseID = 2, .FromDate = New Date(2024, 5, 1), .ToDate = New Date(2024, 5, 31)}
        Assert.True(clsWMSConsolCharge.InsertWMS_ConsolCharge(typCharge, typConnection))
        ' The first charge is numbered CH0001.
        Assert.Equal("CH0001", clsWMSConsolCharge.GetWMS_ConsolCharge(typCharge.ID, typConnection).ChargeNo)

        Assert.True(clsWMSConsolCharge.CancelWMS_ConsolCharge(typCharge.ID, typConnection))

        ' After the cancel, reading the charge gives an object with ID 0, meaning its row is gone.
        Assert.Equal(0L, clsWMSConsolCharge.GetWMS_ConsolCharge(typCharge.ID, typConnection).ID)
        Assert.Equal(lPricedID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [FinancialStatusID] FROM [StockOrder] WHERE [ID] = " & lOrderID).Tables(0).Rows(0)(0)))
        ' UNION ALL counts rows from both tables together, so 0 means no charge documents and no
        ' summaries remain.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ConsolChargeDoc] UNION ALL SELECT [ID] FROM [WMS_ConsolChargeSummary]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsDefaultBinMovedInASingleBinWarehouseTakesItsStockAlong()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The warehouse is switched to one bin per product, which is the mode in which moving the
        ' default bin is expected to move stock.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_Warehouse] SET [SingleBinProduct] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(0)}}))
        ' The arguments are warehouse, 0, then product, matching the later reads.
        Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(lIDs(0), 0, lIDs(3), typConnection)
        ' The default bin is moved from bin A, lIDs(1), to lIDs(2), and the minimum level is
        ' changed in the same update.
        typProdWH.BinLocationID = lIDs(2)
        typProdWH.MinStockLevel = 4

        Assert.True(clsProductWarehouse.UpdateWMS_ProdWH(typProdWH, typConnection))

        Dim typRead As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(lIDs(0), 0, lIDs(3), typConnection)
        Assert.Equal(lIDs(2), typRead.BinLocationID)
        Assert.Equal(4.0, typRead.MinStockLevel)
        ' All 10 are expected to leave bin A for the new bin, and the warehouse's available
        ' quantity must stay 10.
        Assert.Equal(0D, BinStock(typConnection, lIDs(1)))
        Assert.Equal(10D, BinStock(typConnection, lIDs(2)))
        Assert.Equal(10D, clsProductWarehouse.getWHAvailableQty(lIDs(0), lIDs(3), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinMoveInASingleBinWarehouseCarriesTheMovedProductsOwnStockUnit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Another product's stock unit, a box, is on file first.
        With typConnection.dbcConnector
            ' A BOLT product whose stock unit is BOX is inserted before the seed, so another
            ' product's unit is already on file when the move runs.
            Dim lBoxID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "BOX", 0)
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('BOLT', 'Bolt', @BoxID)", New Hashtable From {{"@BoxID", lBoxID}}))
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @BoxID, 1)", New Hashtable From {{"@ProductID", .Identity}, {"@BoxID", lBoxID}}))
        End With
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The seeded product's SOH_UOMID is set to the UOMID behind ProdAltUOM row lIDs(4).
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [SOH_UOMID] = (SELECT [UOMID] FROM [ProdAltUOM] WHERE [ID] = @UnitID) WHERE [ID] = @ProductID", New Hashtable From {{"@UnitID", lIDs(4)}, {"@ProductID", lIDs(3)}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_Warehouse] SET [SingleBinProduct] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lIDs(0)}}))
        Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(lIDs(0), 0, lIDs(3), typConnection)
        typProdWH.BinLocationID = lIDs(2)

        Assert.True(clsProductWarehouse.UpdateWMS_ProdWH(typProdWH, typConnection))

        ' Exactly two stock transactions are expected for the moved product, and both must carry
        ' lIDs(4), not the BOLT's box unit.
        Dim dtsMoves As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [UOMID] FROM [WMS_StockTransaction] WHERE [ProductID] = " & lIDs(3))
        Assert.Equal({lIDs(4), lIDs(4)}, dtsMoves.Tables(0).Rows.Cast(Of DataRow).Select(Function(rowMove) CLng(rowMove(0))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductWarehousesSavedForAListAddOnlyTheWarehousesNotYetHeld()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' A second warehouse that the product is not yet held in.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH5', 'Fifth warehouse')"))
        Dim lOtherID As Long = typConnection.dbcConnector.Identity

        ' The list holds the warehouse the product already has, with MinStockLevel 9, and the new
        ' warehouse, with 2.
        Assert.True(clsProductWarehouse.SaveProductWarehouses({New cls_WMS_ProdWH With {.WarehouseID = lIDs(0), .ProductID = lIDs(3), .MinStockLevel = 9},
                                                               New cls_WMS_ProdWH With {.WarehouseID = lOtherID, .ProductID = lIDs(3), .MinStockLevel = 2}}, typConnection))

        ' The existing row keeps MinStockLevel 0, so the 9 was not written, while the new
        ' warehouse's row is added with 2.
        Assert.Equal(0.0, clsProductWarehouse.GetWMS_ProdWH(lIDs(0), 0, lIDs(3), typConnection).MinStockLevel)
        Assert.Equal(2.0, clsProductWarehouse.GetWMS_ProdWH(lOtherID, 0, lIDs(3), typConnection).MinStockLevel)
        ' The list is sorted before comparison because its order is not part of what is checked.
        Assert.Equal({lIDs(0), lOtherID}, clsProductWarehouse.GetDistinctWarehouseList(typConnection).OrderBy(Function(l) l).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ExpectedSalesTakeEachCustomersForecastOrActualWhicheverIsLarger()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' FORECAST is the operational status that marks a sales order as a forecast. Orders with
        ' status 0 count as actual.
        Dim lForecastID As Long = TestDatabase.AddParam(typConnection, "SALES_ORDER_OPERATIONAL_STATUS", "FORECAST", 9)
        With typConnection.dbcConnector
            ' Each entry is customer, status and quantity. Customer 1 has a forecast of 100 and
            ' actual orders of 60. Customer 2 has a forecast of 20 and actual orders of 30 + 40 =
            ' 70.
            For Each vOrder As Object() In {New Object() {1, lForecastID, 100}, New Object() {1, 0, 60}, New Object() {2, lForecastID, 20}, New Object() {2, 0, 30}, New Object() {2, 0, 40}}
                Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([CustomerID], [OperationalStatusID], [DeliveryDate]) VALUES (@CustomerID, @StatusID, @Date)", New Hashtable From {{"@CustomerID", vOrder(0)}, {"@StatusID", vOrder(1)}, {"@Date", New Date(2024, 6, 10)}}))
                Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyOrdered]) VALUES (@OrderID, 7, 2, @Qty)", New Hashtable From {{"@OrderID", .Identity}, {"@Qty", vOrder(2)}}))
            Next
        End With

        ' With the forecast flag True, customer 1 gives its forecast of 100. With False, customer
        ' 2 gives its actual total of 70.
        Assert.Equal(100D, clsStockForecast.GetSales_Qty(7, 2, 1, True, New Date(2024, 6, 1), New Date(2024, 6, 30), typConnection))
        Assert.Equal(70D, clsStockForecast.GetSales_Qty(7, 2, 2, False, New Date(2024, 6, 1), New Date(2024, 6, 30), typConnection))
        ' For each customer the larger of forecast and actual is taken: max(100, 60) + max(20, 70)
        ' = 100 + 70 = 170.
        Assert.Equal(170D, CDec(clsStockForecast.GetTotalActualOrForecast_Qty(7, 2, New Date(2024, 6, 1), New Date(2024, 6, 30), typConnection)))
        ' No orders fall in July, so the total is 0.
        Assert.Equal(0D, CDec(clsStockForecast.GetTotalActualOrForecast_Qty(7, 2, New Date(2024, 7, 1), New Date(2024, 7, 31), typConnection)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AValuationRegeneratedForALaterDateReplacesItsLinesWithThatDatesStockAndCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel]) VALUES ('LIST', 'List', 0)"))
            Dim colStock As New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@ProductID", lIDs(3)}, {"@March", New Date(2024, 3, 1)}, {"@May", New Date(2024, 5, 2)}}
            ' A May 2 transaction of 4 is added for the product, after the April 30 valuation date
            ' but before May 31.
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([WarehouseID], [ProductID], [BinLocationID], [Qty], [DocumentDate]) VALUES (@WarehouseID, @ProductID, 3, 4, @May)", colStock))
            ' Two costs are on file, 1.5 from 1 March and 1.75 from 2 May. A May 31 valuation
            ' should take 1.75.
            Assert.True(.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @March, 1.5)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @May, 1.75)", colStock))
        End With
        Dim typValuation As New cls_WMS_StockValuation With {.ValuationDate = New Date(2024, 4, 30), .WarehouseID = lIDs(0)}
        ' The first generation is for April 30. Its ID is used to re-read and regenerate the same
        ' valuation.
        Dim lValuationID As Long = clsStockValuation.GenerateStockValuation(typValuation.ValuationDate, typValuation, False, typConnection)
        typValuation = clsStockValuation.GetWMS_StockValuation(lValuationID, typConnection)
        typValuation.ValuationDate = New Date(2024, 5, 31)

        Assert.True(clsStockValuation.RegenerateStockValuation(typValuation, False, typConnection))

        Assert.Equal(New Date(2024, 5, 31), clsStockValuation.GetWMS_StockValuation(lValuationID, typConnection).ValuationDate.Date)
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [UnitCost] FROM [WMS_StockValuationDetail] WHERE [StockValuationID] = " & lValuationID).Tables(0).Rows.Cast(Of DataRow).Single()
        ' The single detail line is expected to hold 10 units at 1.75, and its date must move to
        ' May 31.
        Assert.Equal(10D, CDec(rowDetail("SOHQty")))
        Assert.Equal(1.75D, CDec(rowDetail("UnitCost")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ThePalletNumberOfAPackTypeHandedOutIsReservedSoTheNextCallGetsTheNextNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAvailableID As Long = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection))
        ' CHP002 is inserted before CHP001, so the result shows numbers being handed out in number
        ' order, not in insertion order.
        For Each sNumber As String In {"CHP002", "CHP001", "PAL001"}
            ' CHP numbers are pack type 4 and PAL001 is pack type 5, so PAL001 never comes back
            ' for pack type 4.
            Assert.True(clsPackageNumber.InsertWMS_PackageNumber(New cls_WMS_PackageNumber With {.PackageNumber = sNumber, .BarCode = "0009" & sNumber, .StatusID = lAvailableID, .PackageTypeID = If(sNumber.StartsWith("CHP"), 4, 5)}, typConnection))
        Next

        ' The True argument reserves the number handed out. Its status is checked as Reserved
        ' below.
        Dim typFirst As cls_WMS_PackageNumber = clsPackageNumber.GetNextAvailablePackageNumberByPackType(4, typConnection, True)

        Assert.Equal("CHP001", typFirst.PackageNumber)
        Assert.Equal(ePackageNumberStatus.Reserved, clsPackageNumberStatusVar.GetEnumValue(typFirst.StatusID, typConnection))
        ' Without the reserve argument, the next call for pack type 4 skips the reserved CHP001
        ' and gives CHP002.
        Assert.Equal("CHP002", clsPackageNumber.GetNextAvailablePackageNumberByPackType(4, typConnection).PackageNumber)
        ' A count of 1 means CHP002 is still Available, so the previous call did not reserve it.
        Assert.Equal(1, clsPackageNumber.GetAvailablePackageNumbers(4, typConnection))
        ' Sets PackageID 77 on the reserved number's row, which is read back on the next line.
        Assert.True(clsPackageNumber.UpdatePackageIDField(typFirst.ID, 77, typConnection))
        Assert.Equal(77L, clsPackageNumber.GetWMS_PackageNumber(typFirst.ID, typConnection).PackageID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AContainerEditedReplacesItsLinesAndIsInUseWhileAnOpenBatchCardHoldsIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProducts(2) As Long
        For nProduct As Integer = 0 To 2
            ' Each product's code is also used as its description.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", {"DRUM", "LID", "SEAL"}(nProduct)}}))
            lProducts(nProduct) = typConnection.dbcConnector.Identity
        Next
        ' The container is itself product DRUM, and its first line uses LID.
        Dim typContainer As New cls_FML_Container With {.Code = "DRUM200", .Description = "200 litre drum", .ProductID = lProducts(0), .Active = 1}
        typContainer.ContainerLines = {New cls_FML_ContainerLine With {.ProductID = lProducts(1), .Quantity = 1}}
        Assert.True(clsContainer.InsertFML_Container(typContainer, typConnection))
        typContainer = clsContainer.GetFML_Container(typContainer.ID, typConnection, True)
        typContainer.Description = "Sealed drum"
        ' The new line array replaces the LID line with SEAL, quantity 2. The read-back must find
        ' only SEAL.
        typContainer.ContainerLines = {New cls_FML_ContainerLine With {.ProductID = lProducts(2), .Quantity = 2}}

        Assert.True(clsContainer.UpdateFML_Container(typContainer, typConnection))

        Dim typRead As cls_FML_Container = clsContainer.GetFML_Container(typContainer.ID, typConnection, True)
        Assert.Equal("Sealed drum", typRead.Description)
        Assert.Equal("SEAL", typRead.ContainerLines.Single()._ProductCode)
        ' Passing 0 excludes no container, so DRUM is found. Passing the container's own ID
        ' excludes it, so nothing is found.
        Assert.True(clsContainer.IsExist_FML_ContainerProduct(lProducts(0), 0, typConnection))
        Assert.False(clsContainer.IsExist_FML_ContainerProduct(lProducts(0), typContainer.ID, typConnection))
        ' No batch card refers to the container yet.
        Assert.False(clsContainer.ContainerUsedInBatch(typContainer.ID, typConnection))
        With typConnection.dbcConnector
            ' A batch card in the Entered status counts as open for ContainerUsedInBatch.
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchCard] ([StatusID]) VALUES (@StatusID)", New Hashtable From {{"@StatusID", clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)}}))
            ' .Identity is read when the Hashtable is built, so it is the new batch card's ID.
            Assert.True(.ExecSQL("INSERT INTO [FML_BatchCardContainer] ([BatchCardID], [ContainerID], [Qty]) VALUES (@BatchCardID, @ContainerID, 1)", New Hashtable From {{"@BatchCardID", .Identity}, {"@ContainerID", typContainer.ID}}))
        End With
        Assert.True(clsContainer.ContainerUsedInBatch(typContainer.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
