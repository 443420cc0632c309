''' <summary>Warehouse look-ups of round 5 (second pass) on the stand-in database: a stocktake read with its codes,
''' a substitute product with the stock to cover an order, and a kit's active components.</summary>
Public Class WarehouseLastJobsTests

    <Fact>
    Public Sub AStocktakeReadWithItsReferenceDetailNamesItsWarehouseAreaBinsProductAndGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lStocktakeID As Long
        With typConnection.dbcConnector
            Dim lAreaID As Long = CLng(.GetDataSet("SELECT [ID] FROM [WMS_WHArea] WHERE [AreaCode] = 'MAIN'").Tables(0).Rows(0)(0))
            Dim lGroupID As Long = CLng(.GetDataSet("SELECT [ProductGroupID] FROM [Product] WHERE [Code] = 'HINGE'").Tables(0).Rows(0)(0))
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [SnapshotNo], [WarehouseID], [AreaID], [BinLocationID_From], [BinLocationID_To], [ProductID], [ProductGroupID], [DateCreated]) VALUES ('Aisle A', 'ST9', @WarehouseID, @AreaID, @BinID, @BinID, @ProductID, @GroupID, GETDATE())",
                                 New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@AreaID", lAreaID}, {"@BinID", lIDs(1)}, {"@ProductID", lIDs(2)}, {"@GroupID", lGroupID}}))
            lStocktakeID = .Identity
        End With

        Dim typStocktake As cls_Stocktake = clsStocktake.GetStocktake(lStocktakeID, True, typConnection)

        Assert.Equal(lStocktakeID, typStocktake.ID)
        Assert.Equal("WH6", typStocktake._WarehouseCode)
        Assert.Equal("Counted warehouse", typStocktake._WarehouseDesc)
        Assert.Equal("MAIN", typStocktake._AreaCode)
        Assert.Equal("A-01", typStocktake._BinLocationCode_From)
        Assert.Equal("A-01", typStocktake._BinLocationCode_To)
        Assert.Equal("HINGE", typStocktake._ProductCode)
        Assert.Equal("HARDWARE", typStocktake._ProductGroupCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Seeds product ORDERED in warehouse WH7 and its alternatives with their rank, free stock (SOH less committed)
    ''' and auto-substitute flag. Returns {warehouse, ordered product, alternative IDs by code...}.</summary>
    Private Shared Function SeedAlternatives(typConnection As clsConnectionVars) As Dictionary(Of String, Long)
        Dim dicIDs As New Dictionary(Of String, Long)
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH7', 'Substitutes')"))
            dicIDs("WH") = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('ORDERED', 'Ordered')"))
            dicIDs("ORDERED") = .Identity
            For Each oAlt As Object() In {New Object() {"BIG", "1", 60D, 10D, 0}, New Object() {"SMALL", "1", 15D, 3D, 0}, New Object() {"SHORT", "0", 5D, 0D, 0}, New Object() {"AUTO", "2", 100D, 0D, 1}}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", oAlt(0)}}))
                dicIDs(CStr(oAlt(0))) = .Identity
                Assert.True(.ExecSQL("INSERT INTO [ProdAltProd] ([ProductID], [AltProdID], [Rank], [IsAutoSubstitute]) VALUES (@ProductID, @AltID, @Rank, @Auto)",
                                     New Hashtable From {{"@ProductID", dicIDs("ORDERED")}, {"@AltID", dicIDs(CStr(oAlt(0)))}, {"@Rank", oAlt(1)}, {"@Auto", oAlt(4)}}))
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
        Assert.Equal(dicIDs("BIG"), clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 13D, False))
        Assert.Equal(dicIDs("AUTO"), clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 10D, True))
        Assert.Equal(0L, clsProdAltProd.GetSubstituteProductSOH(typConnection, dicIDs("ORDERED"), dicIDs("WH"), 200D, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AKitsComponentSetHoldsOnlyItsActiveComponentsWithTheirCodesAndGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lKitID As Long
        With typConnection.dbcConnector
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "PARTS", 0)
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('KIT', 'Kit')"))
            lKitID = .Identity
            For Each oPart As Object() In {New Object() {"BOLT", 1, 4D}, New Object() {"OLDNUT", 0, 2D}}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [Active]) VALUES (@Code, @Code, @Active)", New Hashtable From {{"@Code", oPart(0)}, {"@Active", oPart(1)}}))
                Assert.True(.ExecSQL("INSERT INTO [ProdKitProd] ([ProductID], [KitProductID], [KitQuantity], [Sequence], [KitProductGroupID], [Mandatory]) VALUES (@KitID, @PartID, @Qty, '1', @GroupID, 1)",
                                     New Hashtable From {{"@KitID", lKitID}, {"@PartID", .Identity}, {"@Qty", oPart(2)}, {"@GroupID", lGroupID}}))
            Next
        End With

        Dim dtsKit As DataSet = clsProdKitProd.GetProdKitProdSet(lKitID, typConnection)

        Assert.Equal(1, dtsKit.Tables(0).Rows.Count)
        With dtsKit.Tables(0).Rows(0)
            Assert.Equal("BOLT", .Item("KitProdCode").ToString())
            Assert.Equal(4D, CDec(.Item("KitQuantity")))
            Assert.Equal("PARTS", .Item("KitProductGroup").ToString())
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
