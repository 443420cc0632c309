''' <summary>Warehouse postings on the stand-in database: stocktake variances, stock valuation, batch renames and snapshots.</summary>
Public Class StockPostingTests

    <Fact>
    Public Sub PostingAStocktakeAppliesEachVarianceToTheBinAndMarksItUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The status IDs are looked up by enum value in the STOCKTAKE_STATUS parameters rather
        ' than hard-coded, so the assertions compare against whatever IDs this database holds.
        Dim lEntryCompletedID As Long = clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", eStocktakeStatus.EntryCompleted, ManageParameters.ReturnTypes.NumField1)
        Dim lUpdatedID As Long = clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", eStocktakeStatus.Updated, ManageParameters.ReturnTypes.NumField1)
        ' Slots hold, in order, the warehouse, product, bin-stock row and stocktake IDs, each
        ' filled from Identity straight after its own insert.
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'Counted warehouse')"))
            lIDs(0) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('PEAR', 'Pear', 4)"))
            lIDs(1) = .Identity
            ' One parameter table serves every insert in this test; @BinID and @StocktakeID are
            ' added to it once their rows exist, so later inserts can refer to them.
            Dim colStock As New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@ProductID", lIDs(1)}, {"@StatusID", lEntryCompletedID}}
            ' Gives the product's stock unit, the same ID as its SOH_UOMID, a conversion of 1, so
            ' a count of 8 is expected to post as 8 and not as some multiple of it.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, 4, 1)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([WarehouseID], [ProductID], [SOHQty]) VALUES (@WarehouseID, @ProductID, 10)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([WarehouseID], [ProductID], [SOHQty]) VALUES (@WarehouseID, @ProductID, 10)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([WarehouseID], [ProductID], [BinLocationID], [SOHQty]) VALUES (@WarehouseID, @ProductID, 3, 10)", colStock))
            ' Identity is read here, after the bin insert, because the stocktake line must point
            ' at this exact bin row.
            lIDs(2) = .Identity
            colStock("@BinID") = lIDs(2)
            Assert.True(.ExecSQL("INSERT INTO [Stocktake] ([Description], [SnapshotNo], [WarehouseID], [StocktakeStatusID], [DateCreated]) VALUES ('Bin 3', 'ST1', @WarehouseID, @StatusID, GETDATE())", colStock))
            lIDs(3) = .Identity
            colStock("@StocktakeID") = lIDs(3)
            ' The single stocktake line records 10 on hand and 8 counted, a variance of -2 that
            ' posting must apply.
            Assert.True(.ExecSQL("INSERT INTO [StocktakeLine] ([StocktakeID], [WHBatchBinID], [WarehouseID], [BinLocationID], [ProductID], [SOHQty], [CountQty]) VALUES (@StocktakeID, @BinID, @WarehouseID, 3, @ProductID, 10, 8)", colStock))
        End With

        Assert.True(clsStocktake.UpdateStocktakeVariance(lIDs(3), typConnection))

        ' An empty history shows that posting logged no warning or error, not only that it
        ' returned True.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(lUpdatedID, clsStocktake.GetStocktake(lIDs(3), False, typConnection).StocktakeStatusID)
        ' The bin row and the product-warehouse total must both drop from 10 to 8; the batch row
        ' is not checked here.
        Assert.Equal(8D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lIDs(2)).Tables(0).Rows(0)(0)))
        Assert.Equal(8D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lIDs(1)).Tables(0).Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' Valued as at 30 April 2024: 20 are held now, but the receipt of 5 is dated 2 May, so 20 - 5
    ''' = 15 should be valued. Of the two costs, the March one (1.5) applies and the May one (1.75)
    ''' does not, and the March list price of 4 is the only price.
    ''' </summary>
    <Fact>
    Public Sub AValuationTakesEachProductsStockAsAtItsDateWithItsCostAndListPrice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWarehouseID, lProductID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'Valued warehouse')"))
            lWarehouseID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PLUM', 'Plum')"))
            lProductID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel]) VALUES ('LIST', 'List', 0)"))
            ' Identity here still belongs to the PriceLevel insert just above, so it is captured
            ' as @LevelID before any further insert.
            Dim colStock As New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@ProductID", lProductID}, {"@LevelID", .Identity}, {"@March", New Date(2024, 3, 1)}, {"@May", New Date(2024, 5, 2)}}
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([WarehouseID], [ProductID], [SOHQty]) VALUES (@WarehouseID, @ProductID, 20)", colStock))
            ' This receipt is dated after the valuation date, so the valuation must take it back
            ' out of the current stock of 20.
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([WarehouseID], [ProductID], [BinLocationID], [Qty], [DocumentDate]) VALUES (@WarehouseID, @ProductID, 3, 5, @May)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @March, 1.5)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @May, 1.75)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [ProductPriceLevel] ([ProductID], [PriceLevelID], [EffectiveDate], [Price]) VALUES (@ProductID, @LevelID, @March, 4)", colStock))
        End With
        Dim typValuation As New cls_WMS_StockValuation With {.ValuationDate = New Date(2024, 4, 30), .WarehouseID = lWarehouseID}

        ' The valuation date goes in both as an argument and on the object; the returned ID is the
        ' key for finding the detail rows.
        Dim lValuationID As Long = clsStockValuation.GenerateStockValuation(typValuation.ValuationDate, typValuation, False, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Single requires exactly one detail row, for the one product held in this warehouse.
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [UnitCost], [ListPrice] FROM [WMS_StockValuationDetail] WHERE [StockValuationID] = " & lValuationID).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(15D, CDec(rowDetail("SOHQty")))
        Assert.Equal(1.5D, CDec(rowDetail("UnitCost")))
        Assert.Equal(4D, CDec(rowDetail("ListPrice")))
    End Sub

    <Fact>
    Public Sub RenamingABatchRenamesItInTheStockItsTransactionsAndItsPackages()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID, lBinID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('CHEESE', 'Cheese')"))
            lProductID = .Identity
            ' Batch B1 is written into four tables below; in the package line the column is
            ' SerialBatch, without the underscore, while the other three use Serial_Batch.
            Dim colStock As New Hashtable From {{"@ProductID", lProductID}, {"@Batch", "B1"}}
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([WarehouseID], [ProductID], [Serial_Batch], [SOHQty]) VALUES (2, @ProductID, @Batch, 10)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (2, @ProductID, 3, @Batch, 10)", colStock))
            lBinID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [Qty], [TransactionType]) VALUES (2, @ProductID, 3, @Batch, 10, 1)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [SerialBatch], [Quantity]) VALUES (5, @ProductID, @Batch, 10)", colStock))
        End With
        ' ModifyType selects the batch kind of change; BatchChangeInfo then carries the old batch
        ' in typSerial and the new one in typNewSerial.
        Dim clsRename As New clsModifyTraceabilityFunction(typConnection) With {.ModifyType = clsModifyTraceabilityFunction.enumModifyType.BatchTraceability}
        With clsRename.BatchChangeInfo
            .ProductID = lProductID
            .ProductCode = "CHEESE"
            .Traceability = New cls_ProductTraceability With {.BatchSerialRequired = True}
            .typSerial.SerialBatch = "B1"
            .typNewSerial.SerialBatch = "B2"
        End With

        ' The message history is given as the failure text, so any logged reason for a False
        ' result shows in the test output.
        Assert.True(clsRename.Process(), typConnection.chlHandler.GetMessageHistory())

        ' With Multiline, ^ matches at each line start, so every history line loses its leading
        ' date, time token and space, and the text can be compared exactly.
        Dim sHistory As String = Text.RegularExpressions.Regex.Replace(typConnection.chlHandler.GetMessageHistory(), "^\d{4}-\d\d-\d\d \S+ ", "", Text.RegularExpressions.RegexOptions.Multiline)
        ' Two entries are expected: a coded one with its arguments, then a readable one. The
        ' readable one ends with a space after the product code before its line break.
        Assert.Equal("clsModifyTraceabilityFunction_4: Serial batch - 'B1', Serial batch - 'B2', 4, CHEESE" & vbCrLf &
                     "Modified Traceability Details: Changed batch details for Product CHEESE " & vbCrLf & "From: Serial batch - 'B1'" & vbCrLf & "To: Serial batch - 'B2'" & vbCrLf, sHistory)
        ' Each query must return a single row that now reads B2, so the rename changes existing
        ' rows in every table rather than adding new ones.
        For Each sSQL As String In {"SELECT [Serial_Batch] FROM [WMS_ProdWHBatch]", "SELECT [Serial_Batch] FROM [WMS_ProdWHBatchBin]", "SELECT [Serial_Batch] FROM [WMS_StockTransaction]", "SELECT [SerialBatch] FROM [WMS_PackageLine]"}
            Assert.Equal("B2", typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows.Cast(Of DataRow).Single()(0).ToString)
        Next
        ' The bin row keeps its ID, so the rename updated it in place and did not delete and
        ' re-insert it.
        Assert.Equal(lBinID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin]").Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub AStockSnapshotCountsEachBinsPalletsAtItsDateAndIsFoundAgainForThatDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Adds a PALLET unit of measure and keeps its ID, so a pallet conversion can be set for
        ' the product.
        Dim lPalletUOMID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PALLET", 1)
        Dim lProductID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('RICE', 'Rice', 5)"))
            lProductID = .Identity
            Dim colStock As New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lPalletUOMID}, {"@After", New Date(2024, 3, 5)}}
            ' 32.5 stock units make one pallet.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 32.5)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Volume]) VALUES (@ProductID, 5, 1, 0.02)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (4, 2, @ProductID, 8, '', 170)", colStock))
            ' 20 received on 5 March, after the snapshot date of 3 March, so the stock held at
            ' that date is 170 - 20 = 150.
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [Qty], [DocumentDate], [TransactionType]) VALUES (4, 2, @ProductID, 8, '', 20, @After, 1)", colStock))
        End With
        Dim typSnapshot As New cls_WMS_StockSnapshot With {.PrincipalID = 4, .WarehouseID = 2, .EffectiveDate = New Date(2024, 3, 3)}

        ' The ?. leaves the exception message empty when the connector holds no error.
        Assert.True(clsStockSnapshot.GetSnapshot(typSnapshot, typConnection), typConnection.chlHandler.GetMessageHistory() & typConnection.dbcConnector.GetErrorException?.Message)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' 150 / 32.5 = 4.615..., which is expected as 5 whole pallets here and as 4.62, rounded to
        ' two places, in the actual figure.
        Assert.Equal(5, typSnapshot.TotalNonDGPalletsCalc)
        Assert.Equal(4.62, typSnapshot.TotalNonDGPalletsActual)
        ' A second snapshot with the same principal, warehouse and date must come back with the
        ' first snapshot's ID, not a new one.
        Dim typAgain As New cls_WMS_StockSnapshot With {.PrincipalID = 4, .WarehouseID = 2, .EffectiveDate = New Date(2024, 3, 3)}
        Assert.True(clsStockSnapshot.GetSnapshot(typAgain, typConnection))
        Assert.Equal(typSnapshot.ID, typAgain.ID)
        ' GetSnapshotID takes the warehouse before the principal, the reverse of the order used
        ' when building the objects.
        Assert.Equal(typSnapshot.ID, clsStockSnapshot.GetSnapshotID(2, 4, New Date(2024, 3, 3), typConnection))
    End Sub

    <Fact>
    Public Sub AStoragePeriodsSnapshotRollsEachBinBackThroughLaterMovementsAndCountsItsPallets()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPalletUOMID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "PALLET", 1)
        ' The principal is given the storage calculation method looked up by
        ' VirtualPalletByProductBin in the STORAGE_CALC_TYPE parameters.
        Dim lVirtualID As Long = clsParamVar.GetID(typConnection, "STORAGE_CALC_TYPE", eStorageCalcType.VirtualPalletByProductBin, ManageParameters.ReturnTypes.NumField1)
        Dim lPrincipalID, lProductID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([StorageCalcMethodID]) VALUES (@MethodID)", New Hashtable From {{"@MethodID", lVirtualID}}))
            lPrincipalID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [SOH_UOMID]) VALUES ('RICE', 'Rice', 5)"))
            lProductID = .Identity
            ' Its Identity is read straight into @BinID below, so the stock and transactions refer
            ' to a bin row that exists.
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (2, 'A-08', 'Aisle A')"))
            Dim colStock As New Hashtable From {{"@ProductID", lProductID}, {"@PrincipalID", lPrincipalID}, {"@BinID", .Identity}, {"@UOMID", lPalletUOMID}, {"@In", New Date(2024, 3, 1)}, {"@After", New Date(2024, 3, 5)}}
            ' 40 stock units make one pallet, so the 160 expected below is 4 pallets.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 40)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (@PrincipalID, 2, @ProductID, @BinID, '', 170)", colStock))
            ' 20 came in after the snapshot's date; 10 went out the day after the period's first day.
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [Qty], [DocumentDate], [TransactionType]) VALUES (@PrincipalID, 2, @ProductID, @BinID, '', 20, @After, 1)", colStock))
            ' New Hashtable(colStock) copies the shared parameters and adds @Despatch to the copy
            ' only, with the despatch transaction type as an integer.
            Assert.True(.ExecSQL("INSERT INTO [WMS_StockTransaction] ([PrincipalID], [WarehouseID], [ProductID], [BinLocationID], [Serial_Batch], [Qty], [DocumentDate], [TransactionType]) VALUES (@PrincipalID, 2, @ProductID, @BinID, '', -10, @In, @Despatch)", New Hashtable(colStock) From {{"@Despatch", CInt(StockTransType.STOCKDESPATCH)}}))
        End With
        Dim typSnapshot As New cls_WMS_StockSnapshot With {.PrincipalID = lPrincipalID, .WarehouseID = 2, .EffectiveDate = New Date(2024, 3, 3)}
        ' The pallet UOM ID is set up first; InsertSnapshot then gives typSnapshot the ID that the
        ' detail calculation is given.
        Assert.True(clsStockSnapshot.PopulatePalletUOMID(typConnection))
        Assert.True(clsStockSnapshot.InsertSnapshot(typSnapshot, typConnection))

        Dim clsSnapshot As New clsStockSnapshot
        Dim lstShown As New List(Of String)
        ' Error messages raised as events are collected with their arguments, so they appear both
        ' in the failure text and in the emptiness check.
        AddHandler clsSnapshot.ShowErrorMessage, Sub(sender, e) lstShown.Add(e.ErrorMessage & " " & String.Join(", ", e.Arguments))
        Assert.True(clsSnapshot.CreateSnapshotDetailsByReceiptDate(typSnapshot.ID, clsPrincipal.GetPrincipal(typConnection, lPrincipalID), 2, typSnapshot.EffectiveDate, False, False, typConnection, False, False, New clsDefaultValueVar(typConnection, "STORAGE")),
                    typConnection.chlHandler.GetMessageHistory() & String.Join(vbNewLine, lstShown) & typConnection.dbcConnector.GetErrorException?.Message)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory() & String.Join(vbNewLine, lstShown))
        ' Single requires exactly one detail row, for the one bin and product.
        Dim rowDetail As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty], [DespatchSOHQty], [CalcPallets], [DespatchPallets] FROM [WMS_StockSnapshotDetail]").Tables(0).Rows.Cast(Of DataRow).Single()
        ' 170 now, less the 20 received since, and the 10 despatched within the week put back: 160 held, 4 pallets of 40, a quarter despatched.
        Assert.Equal({160D, 10D, 4D, 0.25D}, {CDec(rowDetail(0)), CDec(rowDetail(1)), CDec(rowDetail(2)), CDec(rowDetail(3))})
    End Sub

End Class
