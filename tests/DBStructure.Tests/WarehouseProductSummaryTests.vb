''' <summary>Warehouse look-ups on the stand-in database: a product's stock summed over its
''' warehouses, whether a product's receipt test is still in date, a product's default target amount, and a list of products.</summary>
Public Class WarehouseProductSummaryTests

    <Fact>
    Public Sub AProductsSummarisedStockAddsItsWarehousesAndAvailableIsOnHandLessBothCommittedQuantities()
        ' TestDatabase.Connect gives the test its connection. Every insert below goes through its
        ' dbcConnector, and the handler's message history is checked at the end.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('SUMMED', 'Summed')"))
            ' Identity has to be read straight after the product insert, because each warehouse
            ' insert in the loop replaces it.
            lProductID = .Identity
            ' Each array holds SOH, committed, MFG committed and on-order for one warehouse, so
            ' the expected totals are SOH 60+40=100, committed 20+10=30, MFG committed 5+15=20 and
            ' on order 7+3=10.
            For Each oRow As Object() In {New Object() {60D, 20D, 5D, 7D}, New Object() {40D, 10D, 15D, 3D}}
                ' Each pass adds a fresh warehouse. The Hashtable on the next insert is built
                ' after this call, so its .Identity is that warehouse's ID.
                Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WS', 'Summed stock')"))
                Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty], [CommittedQty], [MFGCommittedQty], [OnOrderQty]) VALUES (@ProductID, @WarehouseID, @SOH, @Committed, @MFG, @OnOrder)",
                                     New Hashtable From {{"@ProductID", lProductID}, {"@WarehouseID", .Identity}, {"@SOH", oRow(0)}, {"@Committed", oRow(1)}, {"@MFG", oRow(2)}, {"@OnOrder", oRow(3)}}))
            Next
        End With

        Dim dtrSummary As DataRow = clsProduct.GetSummarisedDetails(lProductID, typConnection).Tables(0).Rows(0)
        ' An ID 1000 past the new product has no stock rows, yet Rows(0) is still read, so the
        ' summary returns a row even then.
        Dim dtrNone As DataRow = clsProduct.GetSummarisedDetails(lProductID + 1000, typConnection).Tables(0).Rows(0)

        Assert.Equal(100D, CDec(dtrSummary("SOHQty")))
        Assert.Equal(30D, CDec(dtrSummary("CommittedQty")))
        ' The MFGCommittedQty column comes back named ProdCommittedQty.
        Assert.Equal(20D, CDec(dtrSummary("ProdCommittedQty")))
        Assert.Equal(10D, CDec(dtrSummary("OnOrderQty")))
        ' Available is on hand less both committed quantities, 100 - 30 - 20 = 50. The 10 on order
        ' is not added.
        Assert.Equal(50D, CDec(dtrSummary("AvailQty")))
        ' With no stock rows, the available quantity is 0 rather than null.
        Assert.Equal(0D, CDec(dtrNone("AvailQty")))
        ' An empty history shows that no message was raised through the handler during the
        ' look-ups.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiptTestIsInDateUntilItsIntervalHasPassedSinceTheLastTest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicIDs As New Dictionary(Of String, Long)
        With typConnection.dbcConnector
            ' This is the INTERVAL parameter whose NumField1 holds the week value, so every
            ' product below counts its interval in weeks.
            Dim lWeekID As Long = clsParamVar.GetID(typConnection, "INTERVAL", EnumIntervalType.Week, ManageParameters.ReturnTypes.NumField1)
            ' Each row holds the code, the interval count, and the days from now back to the last
            ' test, applied with DATEADD on GETDATE.
            For Each oRow As Object() In {New Object() {"RECENT", 2, -10}, New Object() {"LAPSED", 2, -20}, New Object() {"UNTESTED", 0, -400}}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [RcptTestInterval], [RcptTestIntervalID], [LastRcptTestDate]) VALUES (@Code, @Code, @Interval, @IntervalID, DATEADD(DAY, @Days, GETDATE()))",
                                     New Hashtable From {{"@Code", oRow(0)}, {"@Interval", oRow(1)}, {"@IntervalID", lWeekID}, {"@Days", oRow(2)}}))
                ' The IDs are keyed by code so the checks below can name each case.
                dicIDs(CStr(oRow(0))) = .Identity
            Next
        End With

        ' Two weeks after the last test: 10 days ago is in date, 20 days ago has lapsed; no interval needs no test.
        Assert.True(clsProduct.CheckReceiptTestDate(dicIDs("RECENT"), typConnection))
        ' 20 days is past the two-week (14-day) interval, so the test has lapsed.
        Assert.False(clsProduct.CheckReceiptTestDate(dicIDs("LAPSED"), typConnection))
        Assert.True(clsProduct.CheckReceiptTestDate(dicIDs("UNTESTED"), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductsDefaultTargetAmountIsItsLastUnitWithATargetAtLeastTheDeclaredWeight()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID, lUnderID As Long
        Dim lUOMIDs As New List(Of Long)
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('TARGETED', 'Targeted')"))
            lProductID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('UNDER', 'Under target')"))
            lUnderID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'CTN', 'Carton')"))
            ' A single carton unit is shared by all four ProdAltUOM rows; its code is expected
            ' back on the chosen unit.
            Dim lCartonID As Long = .Identity
            ' Target/declared 0/0, 10.2/10 and 25/25 on TARGETED; UNDER's only unit has its target below the declared weight.
            For Each oRow As Object() In {New Object() {lProductID, 1D, 0D, 0D}, New Object() {lProductID, 6D, 10.2D, 10D}, New Object() {lProductID, 12D, 25D, 25D}, New Object() {lUnderID, 6D, 9D, 10D}}
                ' Every row is for principal 5, the same principal passed to
                ' GetDefaultProductTargetAmount below.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [ConversionQty], [TargetWeight], [DeclaredWeight]) VALUES (5, @ProductID, @UOMID, @Qty, @Target, @Declared)",
                                     New Hashtable From {{"@ProductID", oRow(0)}, {"@UOMID", lCartonID}, {"@Qty", oRow(1)}, {"@Target", oRow(2)}, {"@Declared", oRow(3)}}))
                ' The IDs are kept in insert order, so index 2 is the 25/25 row.
                lUOMIDs.Add(.Identity)
            Next
        End With

        Dim typTargetUOM As New cls_ProdAltUOM
        ' All three TARGETED units have a target of at least the declared weight (0 ≥ 0, 10.2 ≥
        ' 10, 25 ≥ 25). The expected pick is the last of these, and it is copied into
        ' typTargetUOM.
        Assert.True(clsProduct.GetDefaultProductTargetAmount(5, lProductID, typTargetUOM, typConnection))
        Assert.Equal(lUOMIDs(2), typTargetUOM.ID)
        Assert.Equal(25D, typTargetUOM.TargetWeight)
        ' _UOM_Code comes back filled, giving the Param code of the unit and not only its ID.
        Assert.Equal("CTN", typTargetUOM._UOM_Code)
        Dim typUnder As New cls_ProdAltUOM
        ' UNDER's single unit has 9 < 10, so no unit qualifies. The call returns False and leaves
        ' typUnder's ID at 0.
        Assert.False(clsProduct.GetDefaultProductTargetAmount(5, lUnderID, typUnder, typConnection))
        Assert.Equal(0, typUnder.ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductListHoldsTheProductsTheConditionPicksWithTheirGroupAndStockUnit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRODUCT_GROUP', 'PAINT', 'Paints')"))
            Dim lGroupID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'TIN', 'Tin')"))
            Dim lTinID As Long = .Identity
            ' LISTB is inserted before LISTA, so the expected order comes from the ORDER BY in the
            ' condition and not from insert order. OTHER fails LIKE 'LIST%'.
            For Each sCode As String In {"LISTB", "LISTA", "OTHER"}
                Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductGroupID], [SOH_UOMID]) VALUES (@Code, @Code, @GroupID, @UOMID)",
                                     New Hashtable From {{"@Code", sCode}, {"@GroupID", lGroupID}, {"@UOMID", lTinID}}))
            Next
        End With

        ' The condition string carries both the filter and the sort.
        Dim arProducts As List(Of cls_Product) = clsProduct.GetProductList(typConnection, " WHERE [Code] LIKE 'LIST%' ORDER BY [Code]")

        Assert.Equal({"LISTA", "LISTB"}, arProducts.Select(Function(typProduct) typProduct.Code).ToArray())
        ' Each product comes back with its group's and stock unit's codes taken from the Param
        ' rows inserted above.
        Assert.Equal("PAINT", arProducts(0)._ProductGroupCode)
        Assert.Equal("TIN", arProducts(1)._SOH_UOM_Code)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
