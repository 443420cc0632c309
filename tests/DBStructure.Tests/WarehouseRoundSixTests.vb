''' <summary>Warehouse jobs of round 6 on the stand-in database: a stocktake's lines for count entry folded by package.</summary>
Public Class WarehouseRoundSixTests

    <Fact>
    Public Sub AStocktakesLinesLoadedByPackageShowOneRowAPalletWithItsLinesBeneath()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus = StockCountTests.SeedStatuses(typConnection)
        Dim lIDs() As Long = StockCountTests.SeedTenToCount(typConnection)
        Dim lStocktakeID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('LATCH', 'Latch')"))
            Dim lLatchID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [WarehouseID]) VALUES ('PAL-1', @WarehouseID)", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            Dim lPackageID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [WarehouseID], [StocktakeStatusID], [DateCreated]) VALUES ('Pallets', @WarehouseID, @StatusID, GETDATE())", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@StatusID", dicStatus(eStocktakeStatus.Generated)}}))
            lStocktakeID = .Identity
            ' Loose hinges, a pallet of hinges and latches (the hinges counted), and precounted latches the entry leaves out.
            For Each oLine As Object() In {New Object() {lIDs(2), 0L, 4D, DBNull.Value, 0}, New Object() {lIDs(2), lPackageID, 6D, 6D, 0}, New Object() {lLatchID, lPackageID, 3D, DBNull.Value, 0}, New Object() {lLatchID, 0L, 2D, DBNull.Value, 1}}
                Assert.True(.ExecSQL("INSERT INTO [StocktakeLine] ([StocktakeID], [WarehouseID], [BinLocationID], [ProductID], [PackageID], [SOHQty], [CountQty], [PreCounted], [PageNo], [LineNo]) VALUES (@StocktakeID, @WarehouseID, @BinID, @ProductID, @PackageID, @SOH, @Count, @Pre, 1, 1)",
                                     New Hashtable From {{"@StocktakeID", lStocktakeID}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@ProductID", oLine(0)}, {"@PackageID", oLine(1)}, {"@SOH", oLine(2)}, {"@Count", oLine(3)}, {"@Pre", oLine(4)}}))
            Next
        End With

        Dim dtvLines As DataView = clsStocktakeLine.GetStocktakeLines(lStocktakeID, True, typConnection)

        ' The folded lines are deleted from the table; the view shows the rows that stay.
        Dim drwRows() As DataRow = dtvLines.Cast(Of DataRowView).Select(Function(v) v.Row).ToArray()
        Assert.Equal(2, drwRows.Length)
        Dim drwLoose As DataRow = drwRows.Single(Function(r) CStr(r("PalletNo")) = "")
        Assert.Equal(4D, CDec(drwLoose("SOHQty")))
        Dim drwPallet As DataRow = drwRows.Single(Function(r) CStr(r("PalletNo")) = "PAL-1")
        ' A pallet of two products shows as "Various", counted (one line counted) and in stock: 1 pallet each.
        Assert.Equal("Various 0 1 1", drwPallet("ProdCode") & " " & drwPallet("ProductID") & " " & CDec(drwPallet("SOHQty")) & " " & CDec(drwPallet("CountQty")))
        Assert.Equal({"HINGE 6", "LATCH 3"}, drwPallet.GetChildRows("PalletLines").Select(Function(r) r("ProdCode") & " " & CDec(r("SOHQty"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
