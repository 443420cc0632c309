''' <summary>Warehouse look-ups on the stand-in database: a stocktake read with its codes,
''' a substitute product with the stock to cover an order, and a kit's active components.</summary>
Public Class WarehouseLookupTests

    <Fact>
    Public Sub AStocktakeReadWithItsReferenceDetailNamesItsWarehouseAreaBinsProductAndGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lStocktakeID As Long
        With typConnection.dbcConnector
            ' The area and the product group do not come from the seed's returned IDs, so both are
            ' read back by their codes; Rows(0) throws if the seeding did not create them.
            Dim lAreaID As Long = CLng(.GetDataSet("SELECT [ID] FROM [WMS_WHArea] WHERE [AreaCode] = 'MAIN'").Tables(0).Rows(0)(0))
            Dim lGroupID As Long = CLng(.GetDataSet("SELECT [ProductGroupID] FROM [Product] WHERE [Code] = 'HINGE'").Tables(0).Rows(0)(0))
            ' The from and to bins are the same seeded bin, which is why both bin code fields are
            ' expected to read A-01.
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [SnapshotNo], [WarehouseID], [AreaID], [BinLocationID_From], [BinLocationID_To], [ProductID], [ProductGroupID], [DateCreated]) VALUES ('Aisle A', 'ST9', @WarehouseID, @AreaID, @BinID, @BinID, @ProductID, @GroupID, GETDATE())",
                                 New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@AreaID", lAreaID}, {"@BinID", lIDs(1)}, {"@ProductID", lIDs(2)}, {"@GroupID", lGroupID}}))
            ' Identity is read straight after the insert, so it holds the new stocktake's ID
            ' before any other statement runs on the connector.
            lStocktakeID = .Identity
        End With

        ' With the second argument True, the read is expected to fill the underscore-prefixed code
        ' and description fields from the rows that the stocktake's IDs point to.
        Dim typStocktake As cls_Stocktake = clsStocktake.GetStocktake(lStocktakeID, True, typConnection)

        Assert.Equal(lStocktakeID, typStocktake.ID)
        ' These codes and descriptions are the ones StockCountTests.SeedTenToCount gives the
        ' warehouse, bin, product and group it creates.
        Assert.Equal("WH6", typStocktake._WarehouseCode)
        Assert.Equal("Counted warehouse", typStocktake._WarehouseDesc)
        Assert.Equal("MAIN", typStocktake._AreaCode)
        Assert.Equal("A-01", typStocktake._BinLocationCode_From)
        Assert.Equal("A-01", typStocktake._BinLocationCode_To)
        Assert.Equal("HINGE", typStocktake._ProductCode)
        Assert.Equal("HARDWARE", typStocktake._ProductGroupCode)
        ' An empty message history shows the handler logged nothing during the calls; every test
        ' here ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Seeds product ORDERED in warehouse WH7 and its alternatives with their rank, free stock (SOH less committed)
    ''' and auto-substitute flag. Returns {warehouse, ordered product, alternative IDs by code...}.</summary>
    Private Shared Function SeedAlternatives(typConnection As clsConnectionVars) As Dictionary(Of String, Long)
        Dim dicIDs As New Dictionary(Of String, Long)
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH7', 'Substitutes')"))
            ' Keys WH and ORDERED hold the warehouse and the ordered product, and each alternative
            ' is stored under its own code, so callers look it up by code.
            dicIDs("WH") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('ORDERED', 'Ordered')"))
            dicIDs("ORDERED") = .Identity
            ' Each row is code, rank (as text), stock on hand, committed and auto-substitute flag.
            ' Free stock is BIG 60-10=50, SMALL 15-3=12, SHORT 5, AUTO 100 and TENTH 100, and only
            ' AUTO is flagged. As text, '10' sorts before '2', which would put TENTH ahead of
            ' AUTO; the substitute test expects AUTO.
            For Each oAlt As Object() In {New Object() {"BIG", "1", 60D, 10D, 0}, New Object() {"SMALL", "1", 15D, 3D, 0}, New Object() {"SHORT", "0", 5D, 0D, 0}, New Object() {"AUTO", "2", 100D, 0D, 1}, New Object() {"TENTH", "10", 100D, 0D, 0}}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", oAlt(0)}}))
                ' Identity here is the alternative product just inserted, and it is stored before
                ' the link insert replaces it.
                dicIDs(CStr(oAlt(0))) = .Identity
                ' Links the alternative to ORDERED with its rank and its auto-substitute flag.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltProd] ([ProductID], [AltProdID], [Rank], [IsAutoSubstitute]) VALUES (@ProductID, @AltID, @Rank, @Auto)",
                                     New Hashtable From {{"@ProductID", dicIDs("ORDERED")}, {"@AltID", dicIDs(CStr(oAlt(0)))}, {"@Rank", oAlt(1)}, {"@Auto", oAlt(4)}}))
                ' Stock rows are written for WH7 alone, with SOH and committed quantities from
                ' which free stock is taken.
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty], [CommittedQty]) VALUES (@ProductID, @WarehouseID, @SOH, @Committed)",
                                     New Hashtable From {{"@ProductID", dicIDs(CStr(oAlt(0)))}, {"@WarehouseID", dicIDs("WH")}, {"@SOH", oAlt(2)}, {"@Committed", oAlt(3)}}))
            Next
        End With
        Return dicIDs
    End Function

    <Fact>
    Public Sub ASubstituteIsTheBestRankedAlternativeWhoseFreeStockCoversTheQuantityAndTheSmallestSuch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicIDs As Dictionary(Of String, Long) = SeedAlternatives(typConnection)

        ' SHORT ranks first but has only 5 free; BIG (50 free) and SMALL (12 free) share rank 1, and SMALL is the smaller.
        Assert.Equal(dicIDs("SMALL"), clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 10D, False))
        ' At 13, SMALL's 12 free falls short, so BIG, the other rank-1 alternative with 50 free,
        ' is chosen.
        Assert.Equal(dicIDs("BIG"), clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 13D, False))
        ' With the last argument True, the expected result is AUTO, the one alternative flagged as
        ' auto-substitute, even though SMALL covers 10 at a better rank.
        Assert.Equal(dicIDs("AUTO"), clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 10D, True))
        ' No alternative has 200 free, so the lookup gives 0 instead of an ID.
        Assert.Equal(0L, clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 200D, False))
        ' AUTO (rank 2) and TENTH (rank 10) both cover 60; rank 2 comes first.
        Assert.Equal(dicIDs("AUTO"), clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 60D, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AKitsComponentSetHoldsOnlyItsActiveComponentsWithTheirCodesAndGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lKitID As Long
        With typConnection.dbcConnector
            ' AddParam adds a PRODUCT_GROUP parameter coded PARTS and returns its ID, which
            ' becomes each component's kit product group.
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "PARTS", 0)
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('KIT', 'Kit')"))
            lKitID = .Identity
            ' Each row is code, Active flag and kit quantity. BOLT is active with 4 and OLDNUT is
            ' inactive with 2, so only BOLT should come back.
            For Each oPart As Object() In {New Object() {"BOLT", 1, 4D}, New Object() {"OLDNUT", 0, 2D}}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [Active]) VALUES (@Code, @Code, @Active)", New Hashtable From {{"@Code", oPart(0)}, {"@Active", oPart(1)}}))
                ' The hashtable is built before ExecSQL runs, so Identity inside it is still the
                ' component product inserted just above.
                Assert.True(.ExecSQL("INSERT INTO [ProdKitProd] ([ProductID], [KitProductID], [KitQuantity], [Sequence], [KitProductGroupID], [Mandatory]) VALUES (@KitID, @PartID, @Qty, '1', @GroupID, 1)",
                                     New Hashtable From {{"@KitID", lKitID}, {"@PartID", .Identity}, {"@Qty", oPart(2)}, {"@GroupID", lGroupID}}))
            Next
        End With

        Dim dtsKit As DataSet = clsProdKitProd.GetProdKitProdSet(lKitID, typConnection)

        ' There is one row, because OLDNUT's Active = 0 keeps it out even though its ProdKitProd
        ' link exists.
        Assert.Equal(1, dtsKit.Tables(0).Rows.Count)
        With dtsKit.Tables(0).Rows(0)
            Assert.Equal("BOLT", .Item("KitProdCode").ToString())
            Assert.Equal(4D, CDec(.Item("KitQuantity")))
            ' The group comes back as its code, PARTS, not as its ID.
            Assert.Equal("PARTS", .Item("KitProductGroup").ToString())
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnSsccBarcodeNumberCarriesItsCheckDigitAndTheNextFollowsOnWithoutIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Sets the BARCODE_NUMBER auto-number's prefix in TextField3 and sets FlagField1. Each
        ' number below is that seven-digit prefix, a four-digit counter and then the check digit.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [TextField3] = @Prefix, [FlagField1] = 1 WHERE [Param] = 'AUTO_NUMBER' AND [Code] = @Code", New Hashtable From {{"@Prefix", "0093000"}, {"@Code", "BARCODE_NUMBER"}}))

        ' The GS1 check digit: weights 3,1,3,... from the right, then up to the next ten.
        Assert.Equal("009300000017", clsBarCodeNumber.GenerateBarcodeNumber(typConnection))
        ' Traced: the body 00930000002, weighted from the right, gives 2×3 + 3×1 + 9×3 = 36, so
        ' the check digit is 4. The first body ends in 1 and gives 33, hence 7. The counter moves
        ' from 0001 to 0002, so the check digit is not carried into it.
        Assert.Equal("009300000024", clsBarCodeNumber.GenerateBarcodeNumber(typConnection))
        ' The published GS1 example SSCC 1 0614141 123456789 has check digit 7.
        Assert.Equal(7, clsBarCodeNumber.GetSSCCCheckDigit("10614141123456789", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABarcodeDefinitionEditedKeepsItsNewSizeAndFont()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The definition is inserted with the BinLabel code. The read-back filter uses
        ' 'BIN_LABEL', so that is the text this code is expected to store.
        Dim typInfo As New cls_BarCodeInfo With {.Code = clsBarCodeInfoName.BinLabel, .Name = "Bin label", .Width = 60, .Height = 20, .Font = "Arial", .FontSize = 8}
        Assert.True(clsBarCodeInfo.InsertBarCodeInfo(typInfo, typConnection))
        ' Read back by code to get the ID the insert assigned, which the update and the later read
        ' by ID rely on.
        typInfo = clsBarCodeInfo.GetBarCodeInfo(" WHERE [Code] = 'BIN_LABEL'", typConnection)
        typInfo.Name = "Large bin label"
        typInfo.Width = 90
        typInfo.Font = "Courier New"

        Assert.True(clsBarCodeInfo.UpdateBarCodeInfo(typInfo, typConnection))

        Dim typRead As cls_BarCodeInfo = clsBarCodeInfo.GetBarCodeInfo(typInfo.ID, typConnection)
        Assert.Equal("Large bin label", typRead.Name)
        Assert.Equal(90D, typRead.Width)
        ' Height and font size were not edited; Height staying 20 shows that the update writes
        ' back the untouched fields as they were read.
        Assert.Equal(20D, typRead.Height)
        Assert.Equal("Courier New", typRead.Font)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASnapshotsSummaryLineIsFoundByItsSnapshotAndBinAndZeroWhenNoneFits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lSummaryID As Long
        With typConnection.dbcConnector
            ' Two summary rows for snapshot 9, for bins 3 and 4. Identity after the loop is the
            ' second row's, the one for bin 4.
            For Each lBinID As Long In {3, 4}
                Assert.True(.ExecSQL("INSERT INTO [WMS_StockSnapshotSummary] ([StockSnapshotID], [BinLocationID], [SOHQuantity]) VALUES (9, @BinID, 5)", New Hashtable From {{"@BinID", lBinID}}))
            Next
            lSummaryID = .Identity
        End With

        Assert.Equal(lSummaryID, clsStockSnapshot.GetSnapshotSummaryID(" WHERE StockSnapshotID = 9 AND BinLocationID = 4", typConnection))
        ' Snapshot 8 has no summary rows, so 0 comes back instead of an ID.
        Assert.Equal(0L, clsStockSnapshot.GetSnapshotSummaryID(" WHERE StockSnapshotID = 8", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheStoragePeriodIsTheIntervalAndFrequencyTheStoragePreferencesSetAndAWeekWhenNoneIsSet()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim iInterval As EnumIntervalType
        Dim iFrequency As Integer
        ' Adds the STORAGE group to CLIENT_PREFERENCES_GROUPNAME. The parameter is then Reset
        ' because its rows were changed directly in the database, as INTERVAL is further down.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "STORAGE", 0)
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")

        ' No storage preferences are stored yet, so the settings fall back to one week: interval
        ' Week and frequency 1.
        clsStockSnapshot.GetStorageFrequencySettings(New clsDefaultValueVar(typConnection, "STORAGE"), iInterval, iFrequency, typConnection)
        Assert.Equal(EnumIntervalType.Week, iInterval)
        Assert.Equal(1, iFrequency)

        For Each sField As String In {"STORAGE_INTERVAL", "STORAGE_FREQUENCY"}
            ' Defines the two preference fields under the STORAGE group by putting the group's ID
            ' in NumField1.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', @Code, @Code, @GroupID, 1)", New Hashtable From {{"@Code", sField}, {"@GroupID", lGroupID}}))
        Next
        ' The interval preference refers to the Month row of INTERVAL by its Param ID, found
        ' through the enum value held in NumField1.
        Dim lMonthID As Long = clsParamVar.GetID(typConnection, "INTERVAL", EnumIntervalType.Month, ManageParameters.ReturnTypes.NumField1)
        clsParamVar.Reset(typConnection, "INTERVAL")
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "STORAGE_INTERVAL", .DefaultID = lMonthID}, typConnection))
        ' The frequency preference keeps the number itself, 2, in DefaultID rather than a Param
        ' ID.
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "STORAGE_FREQUENCY", .DefaultID = 2}, typConnection))

        clsStockSnapshot.GetStorageFrequencySettings(New clsDefaultValueVar(typConnection, "STORAGE"), iInterval, iFrequency, typConnection)
        Assert.Equal(EnumIntervalType.Month, iInterval)
        Assert.Equal(2, iFrequency)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FinishedStockAddedToAStocktakeThatLeftItOutComesOnPage999AndIsHeld()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SeedStatuses returns stocktake status IDs keyed by status; the Generated one is used
        ' below.
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lFinishedBinID As Long
        With typConnection.dbcConnector
            ' DOOR is flagged as a MakeItem and given the same product group as the seeded
            ' product.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [MakeItem], [ProductGroupID]) SELECT 'DOOR', 'Door', 1, [ProductGroupID] FROM [Product] WHERE [ID] = @ProductID", New Hashtable From {{"@ProductID", lIDs(2)}}))
            ' Four DOORs go into the counted bin. Identity is still DOOR's when the hashtable is
            ' built, and after the insert it is the new batch-bin row.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 4)", New Hashtable From {{"@ProductID", .Identity}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
            lFinishedBinID = .Identity
        End With
        ' With ExcludeFinishedStock = 1, the stocktake is inserted with a single line, the seeded
        ' stock, and DOOR is left out.
        Dim typStocktake As New cls_Stocktake With {.Description = "Month end", .WarehouseID = lIDs(0), .StocktakeStatusID = dicStatus(eStocktakeStatus.Generated), .ExcludeFinishedStock = 1, .DateCreated = Now}
        Assert.True(clsStocktake.InsertStocktake(typStocktake, False, False, False, typConnection))
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID).Tables(0).Rows.Count)

        ' _AddFinStockToStocktake and _ExistEOMStocktakeID direct the add at the existing
        ' stocktake instead of a new one.
        Dim typAdd As New cls_Stocktake With {.WarehouseID = lIDs(0), ._AddFinStockToStocktake = True, ._ExistEOMStocktakeID = typStocktake.ID}
        ' The caller owns the transaction.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsStocktake.AddFinProductsToStocktake(typAdd, False, False, False, typConnection, True))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Dim dtLines As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [WHBatchBinID], [PageNo], [LineNo], [SOHQty] FROM [StocktakeLine] WHERE [StocktakeID] = " & typStocktake.ID & " ORDER BY [LineNo]").Tables(0)
        Assert.Equal(2, dtLines.Rows.Count)
        Assert.Equal(lFinishedBinID, CLng(dtLines.Rows(1)("WHBatchBinID")))
        Assert.Equal("999 2 4", CInt(dtLines.Rows(1)("PageNo")) & " " & CInt(dtLines.Rows(1)("LineNo")) & " " & CDec(dtLines.Rows(1)("SOHQty")))
        Dim typRead As cls_Stocktake = clsStocktake.GetStocktake(typStocktake.ID, False, typConnection)
        ' After the add, the stocktake no longer excludes finished stock and counts as a
        ' full-warehouse stocktake.
        Assert.Equal(0, typRead.ExcludeFinishedStock)
        Assert.Equal(1, CInt(typRead.IsFullWarehouseStocktake))
        ' InStockTake = 1 marks DOOR's batch-bin row as held by the stocktake.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataSet("SELECT [InStockTake] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lFinishedBinID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsSalesUnitItsInventoryLinkAndAPrincipalsStockProductsAreLookedUp()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' lIDs holds the debtor, the principal, the stored product and the sold product, in that
        ' order.
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('C1', 'Client')"))
            lIDs(0) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID], [Active]) VALUES (@CustomerID, 1)", New Hashtable From {{"@CustomerID", lIDs(0)}}))
            lIDs(1) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [CustomerID], [Sales_UOMID]) VALUES ('STORED', 'Stored', @CustomerID, 12)", New Hashtable From {{"@CustomerID", lIDs(0)}}))
            lIDs(2) = .Identity
            ' SOLD refers to STORED through WMSProductID, and STORED has no such link of its own.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [WMSProductID]) VALUES ('SOLD', 'Sold', @WMSProductID)", New Hashtable From {{"@WMSProductID", lIDs(2)}}))
            lIDs(3) = .Identity
            ' A second principal, with CustomerID 0, owns no products; the connector's Identity
            ' still holds its ID at the last check.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID], [Active]) VALUES (0, 1)"))
        End With

        Assert.Equal(12L, clsProduct.GetProductSales_UOMID(lIDs(2), typConnection))
        ' An ID of 0 matches no product and gives 0.
        Assert.Equal(0L, clsProduct.GetProductSales_UOMID(0, typConnection))
        ' STORED counts as linked because SOLD refers to it, while SOLD, which nothing refers to,
        ' does not.
        Assert.True(clsProduct.IsWMSProductLinkedToIMS(lIDs(2), typConnection))
        Assert.False(clsProduct.IsWMSProductLinkedToIMS(lIDs(3), typConnection))
        ' The first principal's customer owns STORED, so that principal has inventory products.
        Assert.True(clsProduct.DoesPrincipalHaveInventoryProducts(lIDs(1), typConnection))
        Assert.False(clsProduct.DoesPrincipalHaveInventoryProducts(typConnection.dbcConnector.Identity, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
