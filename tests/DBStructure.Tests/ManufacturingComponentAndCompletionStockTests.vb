' Drives batch cards and BOMs through InsertFML_BatchCard, UpdateFML_BatchCard and
' ReplaceBOMProducts, then reads tables directly to check the records and the stock they leave.
' Stock is seeded with raw SQL into WMS_ProdWH, WMS_BinLocation, WMS_Warehouse and
' WMS_ProdWHBatchBin, always for warehouse 3 and principal -1. A card holds two related lists:
' CompletionParts on each completion line, and the card-level CompletionPartsUsed. The tests check
' how saving the card splits or fills these two lists. The two auto-issue tests give parts no
' SerialBatch and expect the save to pick lots from bin stock. Every test ends by asserting an
' empty message history.
Imports DBConnector

''' <summary>Manufacturing reached from its own public calls: a batch card's full completion, a component replaced in its bill of materials, and consumables auto-issued from their bins, on the stand-in database.</summary>
Public Class ManufacturingComponentAndCompletionStockTests

    <Fact>
    Public Sub FullCompletionSharesEachUsedBatchOutOverTheCompletions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Entered status ID is looked up through clsBatchCardStatusVar rather than written as
        ' a number, and it becomes the card's StatusID.
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        For Each lProductID As Long In {lPaint, lResin}
            ' Both paint and resin get 500 on hand in warehouse 3, so stock levels do not hold up
            ' saving the card.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lProductID}}))
        Next
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' Two completions of 60 and 20 took 30 and 10 of resin lot R1; 80 of the lot was used in all.
        typCard.CompletionLines = {New cls_FML_BatchCardCompletion With {.ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 200, .ActualQty = 60, .CompletionDate = #1/6/2027 10:00:00 AM#, .SerialBatch = "B0001"},
                                   New cls_FML_BatchCardCompletion With {.ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 200, .ActualQty = 20, .CompletionDate = #1/6/2027 11:00:00 AM#, .SerialBatch = "B0001"}}
        ' The two completion parts add up to only 40 (30 + 10), while the used batch below records
        ' 80. The update later replaces 30 and 10 with shares of the 80.
        typCard.CompletionLines(0).CompletionParts.Add(New cls_FML_BatchCardCompletePart With {.ProductID = lResin, .SerialBatch = "R1", .MixName = "Mix", .Quantity = 30})
        typCard.CompletionLines(1).CompletionParts.Add(New cls_FML_BatchCardCompletePart With {.ProductID = lResin, .SerialBatch = "R1", .MixName = "Mix", .Quantity = 10})
        typCard.CompletionPartsUsed.Add(New cls_FML_BatchCardPartsUsed With {.ProductID = lResin, .SerialBatch = "R1", .MixName = "Mix", .UsedQty = 80, .PickedQty = 80})
        ' The card is saved with bIsTopMostBC True and Nothing as the second argument. The IDs
        ' this insert gives the completion lines and the used batch are read back later.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True), typConnection.chlHandler.GetMessageHistory())

        ' The screen ties each completion's part to the used batch it came from.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_BatchCardCompletePart] SET [BatchCardPartsUsedID] = @UsedID WHERE [BatchCardID] = @CardID", New Hashtable From {{"@UsedID", typCard.CompletionPartsUsed(0).ID}, {"@CardID", typCard.ID}}))
        ' The card is completed as read back: the 80 used is shared 60 : 20 over the completions.
        Dim typEdit As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(typCard.ID, typConnection, True)
        ' The card is reloaded with its third argument True so the update works on stored rows,
        ' including the BatchCardPartsUsedID set by the raw UPDATE. With _IsCompletion set, the
        ' part quantities checked below are rewritten.
        typEdit._IsCompletion = True
        Assert.True(clsBatchCard.UpdateFML_BatchCard(typEdit, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Worked share: 80 used over completions of 60 and 20 gives 80 × 60 / 80 = 60 and 80 × 20
        ' / 80 = 20. Single also asserts each completion kept exactly one part.
        Assert.Equal(60.0, clsBatchCardCompletePart.GetCompletionParts(typCard.CompletionLines(0).ID, typConnection).Single.Quantity)
        Assert.Equal(20.0, clsBatchCardCompletePart.GetCompletionParts(typCard.CompletionLines(1).ID, typConnection).Single.Quantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ComponentIsReplacedInItsBillOfMaterialsAndTheOldOneNoLongerFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three products are seeded: the table, the wooden leg it first uses, and the steel leg
        ' that replaces it.
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG"), lSteelLeg As Long = FormulaTests.SeedProduct(typConnection, "STEEL LEG")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True}}
        ' The BOM rows are linked by ID and ParentID as given, so the leg row is the only one with
        ' TopLevel = 0.
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))

        ' The wooden legs give way to steel ones in the same BOM, with no new version.
        Assert.Equal(typBOM.ID, New clsBOM().ReplaceBOMProducts(typBOM.ID, lLeg, 0, lSteelLeg, 0, False, False, False, 0, typConnection))

        ' ReplaceBOMProducts, called with all three flags False, returned the same BOM ID, so the
        ' leg row was edited in place.
        Dim typLegs As cls_MFG_BOMProcess = clsBOMProcess.GetMFG_BOMProcess(" WHERE [MFG_BOMProcess].[BOMID] = " & typBOM.ID & " AND [MFG_BOMProcess].[TopLevel] = 0", typConnection)
        Assert.Equal(lSteelLeg, typLegs.ProductID)
        ' The quantity 4 of the wooden legs carries over unchanged to the steel legs.
        Assert.Equal(4D, CDec(typLegs.Quantity))
        ' IsProductInActiveBOM is expected to give an empty result for the wooden leg once it is
        ' replaced in the only BOM that used it.
        Assert.Equal("", clsBOMProcess.IsProductInActiveBOM(lLeg, False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsumableMarkedForAutoIssueIsIssuedFromItsBinWhenTheCardIsSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lLabel As Long = FormulaTests.SeedProduct(typConnection, "LABEL")
        ' Warehouse 3 is given 500 labels in total, matching the 500 put into lot L1 in bin A01
        ' below.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lLabel}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A01', 3)"))
        ' Identity is read straight after the A01 insert, because the WIP insert that follows
        ' would replace it.
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        ' Issued stock goes to the warehouse's work-in-progress bin.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('WIP', 3)"))
        ' Identity here is the WIP bin's ID, stored as warehouse 3's WIPBinLocationID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([ID], [Code], [WIPBinLocationID]) VALUES (3, 'MAIN', @WIP)", New Hashtable From {{"@WIP", typConnection.dbcConnector.Identity}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 3, 'L1', @BinID, 500)",
                                                       New Hashtable From {{"@ProductID", lLabel}, {"@BinID", lBinID}}))
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lLabel, .StdQuantity = 200, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' The used part's UOMID is taken from the label product's SOH_UOMID, so the issue is
        ' counted in its stock unit.
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lLabel).Tables(0).Rows(0)(0))
        ' The formula uses one label per unit of paint, so 200 paint calls for the 200 labels
        ' below.
        typCard.Formula.FormulaLines.Add(New cls_FML_FormulaLine With {.ProductID = lLabel, .ParentProductID = lPaint, .MixName = "Mix", .Quantity = 1})
        ' 200 labels used on the first 200 of paint, issued on their own as the card is saved.
        typCard.CompletionLines = {New cls_FML_BatchCardCompletion With {.ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 200, .ActualQty = 200, .CompletionDate = #1/6/2027 10:00:00 AM#, .SerialBatch = "B0001"}}
        ' The part and the used record carry no SerialBatch, which leaves the lot for the save to
        ' choose through _AutoIssue.
        typCard.CompletionLines(0).CompletionParts.Add(New cls_FML_BatchCardCompletePart With {.ProductID = lLabel, .MixName = "Mix", .Quantity = 200, ._AutoIssue = True})
        typCard.CompletionPartsUsed.Add(New cls_FML_BatchCardPartsUsed With {.ProductID = lLabel, .MixName = "Mix", .UOMID = lKG, .UsedQty = 200, ._AutoIssue = True})
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True), typConnection.chlHandler.GetMessageHistory())

        Dim typUsed As cls_FML_BatchCardPartsUsed = clsBatchCardPartsUsed.GetFML_BatchCardPart(typCard.CompletionPartsUsed(0).ID, typConnection)
        ' L1 is the only label lot in any bin, so the save must have filled SerialBatch from it.
        Assert.Equal("L1", typUsed.SerialBatch)
        Assert.Equal(200D, typUsed.UsedQty)
        ' Bin stock for lot L1 drops from 500 to 300 (500 − 200 issued).
        Assert.Equal(300D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lLabel).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsumableAutoIssuedFromTwoLotsIsUsedFromEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' dbc is a short name for the connection's connector, used by every query in this test.
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lLabel As Long = FormulaTests.SeedProduct(typConnection, "LABEL")
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lLabel}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('WIP', 3)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([ID], [Code], [WIPBinLocationID]) VALUES (3, 'MAIN', @WIP)", New Hashtable From {{"@WIP", dbc.Identity}}))
        ' The next statement reads dbc.Identity as A01's ID, so this insert must stay the last one
        ' before it. The WIP bin is inserted earlier for the same reason.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A01', 3)"))
        ' 200 labels are needed and bin A01 holds lots L1 and L2 of 100 and 400.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 3, 'L1', @BinID, 100), (-1, @ProductID, 3, 'L2', @BinID, 400)",
                                New Hashtable From {{"@ProductID", lLabel}, {"@BinID", dbc.Identity}}))
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)), .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lLabel, .StdQuantity = 200, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        typCard.Formula.FormulaLines.Add(New cls_FML_FormulaLine With {.ProductID = lLabel, .ParentProductID = lPaint, .MixName = "Mix", .Quantity = 1})
        typCard.CompletionLines = {New cls_FML_BatchCardCompletion With {.ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 200, .ActualQty = 200, .CompletionDate = #1/6/2027 10:00:00 AM#, .SerialBatch = "B0001"}}
        typCard.CompletionLines(0).CompletionParts.Add(New cls_FML_BatchCardCompletePart With {.ProductID = lLabel, .MixName = "Mix", .Quantity = 200, ._AutoIssue = True})
        ' The used record asks for 200 labels in the product's SOH unit, with no lot given.
        typCard.CompletionPartsUsed.Add(New cls_FML_BatchCardPartsUsed With {.ProductID = lLabel, .MixName = "Mix", .UOMID = CLng(dbc.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lLabel).Tables(0).Rows(0)(0)), .UsedQty = 200, ._AutoIssue = True})

        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True), typConnection.chlHandler.GetMessageHistory())

        ' Each lot picked is used as picked, 200 in all.
        Dim dtUsed As DataTable = dbc.GetDataSet("SELECT [PickedQty], [UsedQty] FROM [FML_BatchCardPartsUsed] WHERE [BatchCardID] = " & typCard.ID).Tables(0)
        ' Lot L2 alone holds enough, yet two rows are expected, so the issue spans both lots. The
        ' test fixes only the row count and the totals, not how the 200 is split between them.
        Assert.Equal(2, dtUsed.Rows.Count)
        Assert.All(dtUsed.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CDec(r("PickedQty")), CDec(r("UsedQty"))))
        ' Picked and used agree on each row, and the used quantities sum to the 200 on the card.
        Assert.Equal(200D, dtUsed.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("UsedQty"))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
