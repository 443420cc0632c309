''' <summary>Warehouse stock jobs on the stand-in database: a bin's stock records, its reservations and stocktake,
''' a batch detail scanned onto a pending movement, and an order line picked from the bins holding its stock.</summary>
Public Class WarehouseStockJobsTests

    ''' <summary>A warehouse with bins A-01 and B-01 and a product. Returns {warehouse, bin A, bin B, product}.</summary>
    Private Shared Function SeedTwoBins(typConnection As clsConnectionVars) As Long()
        ' Slots: 0 warehouse, 1 bin A, 2 bin B, 3 product.
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH2', 'Second')"))
            ' Identity is read straight after each insert, before the next statement replaces it.
            lIDs(0) = .Identity
            For nBin As Integer = 1 To 2
                ' The code serves as both Code and Description, and nBin − 1 picks "A-01" or
                ' "B-01".
                Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (@WarehouseID, @Code, @Code)", New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@Code", {"A-01", "B-01"}(nBin - 1)}}))
                lIDs(nBin) = .Identity
            Next
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('SOAP', 'Soap')"))
            lIDs(3) = .Identity
        End With
        Return lIDs
    End Function

    <Fact>
    Public Sub ABinsStockRecordIsMadeOnceAndFoundAgainByItsBatch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTwoBins(typConnection)

        ' Makes the product's default stock record in bin A and returns its ID.
        Dim lDefaultID As Long = clsProductWarehouseBatchBin.CreateDefaultEntry(lIDs(3), lIDs(0), lIDs(1), -1, typConnection)
        Assert.True(lDefaultID > 0)
        ' A second call for the same product, warehouse and bin returns the same ID, so no
        ' duplicate is made.
        Assert.Equal(lDefaultID, clsProductWarehouseBatchBin.CreateDefaultEntry(lIDs(3), lIDs(0), lIDs(1), -1, typConnection))
        Assert.Equal(lDefaultID, clsProductWarehouseBatchBin.GetProdWHBatchBin(lIDs(3), lIDs(0), lIDs(1), typConnection).ID)
        ' A batch's record is added when missing.
        Dim typBatch As New cls_WMS_ProdWHBatchBin With {.ProductID = lIDs(3), .WarehouseID = lIDs(0), .BinLocationID = lIDs(2), .Serial_Batch = "B7"}
        ' Batch B7 has no record in bin B, so one is created and its new ID is returned.
        Dim lBatchID As Long = clsProductWarehouseBatchBin.CreateDefaultEntryIfMissing(typBatch, typConnection)
        Assert.True(lBatchID > 0)
        Assert.Equal("B7", clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lBatchID, typConnection).Serial_Batch)
        ' This create returns only success, so the new record is found afterwards by its batch
        ' code.
        Assert.True(clsProductWarehouseBatchBin.CreateProdWHBatchBin(lIDs(3), lIDs(0), lIDs(2), "B8", 0, typConnection))
        Assert.Equal(lIDs(2), clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(" WHERE [Serial_Batch] = 'B8'", typConnection).BinLocationID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinsStockRecordIsFoundByItsBinCodeInTheLookup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTwoBins(typConnection)
        ' Batch B1 holds 5 in bin A. Its ID is the value the lookup should return.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 'B1', 5)",
                                                       New Hashtable From {{"@ProductID", lIDs(3)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}))
        Dim lRecordID As Long = typConnection.dbcConnector.Identity

        ' lID and sDescription are filled by the lookup. sCode is the text being searched for.
        Dim lID As Long, sCode As String = "A-01", sDescription As String = ""
        ' The search runs on the Code field and is limited to the warehouse, whose ID is passed as
        ' text.
        Assert.True(New clsProductWarehouseBatchBin().GetDetails(lID, sCode, sDescription, lIDs(0).ToString, "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(lRecordID, lID)
        ' The description comes from the bin, whose description SeedTwoBins set to its code.
        Assert.Equal("A-01", sDescription)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABinsStockIsFoundWithItsReservationsAndItsStocktake()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTwoBins(typConnection)
        Dim colBins As New Hashtable From {{"@WarehouseID", lIDs(0)}, {"@BinA", lIDs(1)}, {"@BinB", lIDs(2)}, {"@ProductID", lIDs(3)}}
        ' Batch B1: 5 in bin A, 2 of them reserved, in a stocktake; batch B2: none left in bin B, 1 reserved.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty], [ReservedQty], [InStockTake]) VALUES (@ProductID, @WarehouseID, @BinA, 'B1', 5, 2, 1)", colBins))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [SOHQty], [ReservedQty], [InStockTake]) VALUES (@ProductID, @WarehouseID, @BinB, 'B2', 0, 1, 0)", colBins))

        ' B1 has 5 on hand, so stock exists.
        Assert.True(clsProductWarehouseBatchBin.DoesStockExist(lIDs(3), lIDs(0), 0, "B1", Nothing, Nothing, typConnection))
        ' B2 has a reservation but 0 on hand, so it counts as no stock.
        Assert.False(clsProductWarehouseBatchBin.DoesStockExist(lIDs(3), lIDs(0), 0, "B2", Nothing, Nothing, typConnection))
        ' Reservations are summed across the warehouse's rows whatever their stock on hand: 2 + 1
        ' = 3.
        Assert.Equal(3D, clsProductWarehouseBatchBin.GetTotalReservedQuantity(lIDs(3), typConnection, lIDs(0)))
        ' Only B1's row in bin A has InStockTake set.
        Assert.True(clsProductWarehouseBatchBin.IsInStocktake(lIDs(0), 0, lIDs(3), lIDs(1), "B1", typConnection))
        Assert.False(clsProductWarehouseBatchBin.IsInStocktake(lIDs(0), 0, lIDs(3), lIDs(2), "B2", typConnection))
        ' A bin counts as in a stocktake only through its rows. Bin B's single row is not flagged.
        Assert.True(clsProductWarehouseBatchBin.IsBinInStocktake(lIDs(0), 0, lIDs(1), typConnection))
        Assert.False(clsProductWarehouseBatchBin.IsBinInStocktake(lIDs(0), 0, lIDs(2), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchDetailScannedOntoAPendingMovementGetsALineAndReservesItsStock()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Slots used: 0 warehouse, 1 bin A holding the stock, 2 bin B, 3 product, 4 unit.
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' The pending movement status is the STOCK_MOVEMENT_STATUS parameter whose NumField1 is 1.
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
        Dim lMovementID, lBatchBinID As Long
        With typConnection.dbcConnector
            ' The one stock row in bin A, which the detail takes its stock from.
            lBatchBinID = CLng(.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0))
            Assert.True(.ExecSQL("INSERT INTO [StockMovement] ([StockMovementNo], [StockMovementDate], [FromWarehouseID], [ToWarehouseID], [StatusID]) VALUES ('SM0001', @Today, @WarehouseID, @WarehouseID, @StatusID)",
                                 New Hashtable From {{"@Today", Today}, {"@WarehouseID", lIDs(0)}, {"@StatusID", lPendingID}}))
            lMovementID = .Identity
        End With
        ' 4 of the nut scanned from bin A for bin B, then corrected to 6.
        Dim typDetail As New cls_StockMovementBatchDetail With {.StockMovementID = lMovementID, .ProductID = lIDs(3), ._UOMID = lIDs(4), .FromProdWHBatchBinID = lBatchBinID,
            ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2), .SOHQuantity = 4, .TransferQty = 4}

        ' The first save adds the detail and a line for the movement and gives typDetail its ID.
        ' The second save, with the same object, goes down the update path.
        Assert.True(clsStockMovementBatchDetail.UpdateAddStockMovementBatchDetail(typDetail, typConnection, False, lPendingID), typConnection.chlHandler.GetMessageHistory())
        typDetail.SOHQuantity = 6
        typDetail.TransferQty = 6
        Assert.True(clsStockMovementBatchDetail.UpdateAddStockMovementBatchDetail(typDetail, typConnection, False, lPendingID), typConnection.chlHandler.GetMessageHistory())

        Dim typLine As cls_StockMovementLine = clsStockMovementLine.GetStockMovementLine(" WHERE [StockMovementID] = " & lMovementID, typConnection)
        ' The line shows the latest quantity, 6, not 4 + 6 = 10.
        Assert.Equal(6.0, typLine.SOHQuantity)
        ' There is still one line, so the second save did not add another.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StockMovementLine] WHERE [StockMovementID] = " & lMovementID).Tables(0).Rows.Count)
        ' The reservation is the new 6 and not 4 + 6, so the old amount was released before the
        ' new one was reserved.
        Assert.Equal(6D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        ' typDetail.ID was set by the first save.
        Assert.Equal(6D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [SOHQtyReserved] FROM [StockMovementBatchDetail] WHERE [ID] = " & typDetail.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchDetailPutAwayAndSavedAgainMovesItsStockOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
        Dim lMovementID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [StockMovement] ([StockMovementNo], [StockMovementDate], [FromWarehouseID], [ToWarehouseID], [StatusID]) VALUES ('SM0001', @Today, @WarehouseID, @WarehouseID, @StatusID)",
                                 New Hashtable From {{"@Today", Today}, {"@WarehouseID", lIDs(0)}, {"@StatusID", lPendingID}}))
            lMovementID = .Identity
        End With
        ' 4 of the nut put away from bin A into bin B, and the detail saved a second time unchanged.
        Dim typDetail As New cls_StockMovementBatchDetail With {.StockMovementID = lMovementID, .ProductID = lIDs(3), ._UOMID = lIDs(4), ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2),
            .FromProdWHBatchBinID = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0)),
            .SOHQuantity = 4, .TransferQty = 4, .ToSOHQtyPutAway = 4}

        ' With ToSOHQtyPutAway at 4, the first save moves 4 of the 10 from bin A into bin B.
        Assert.True(clsStockMovementBatchDetail.UpdateAddStockMovementBatchDetail(typDetail, typConnection, False, lPendingID), typConnection.chlHandler.GetMessageHistory())
        ' The same detail saved again unchanged must not move the stock a second time.
        Assert.True(clsStockMovementBatchDetail.UpdateAddStockMovementBatchDetail(typDetail, typConnection, False, lPendingID), typConnection.chlHandler.GetMessageHistory())

        Dim dtsBins As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [BinLocationID], SUM([SOHQty]) AS [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lIDs(3) & " GROUP BY [BinLocationID] ORDER BY [BinLocationID]")
        ' Bin A has 10 − 4 = 6 left and bin B has 4, with bin A's row first because of its lower
        ' ID. A doubled move would show 2 and 8.
        Assert.Equal({6D, 4D}, dtsBins.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SOHQty"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An entered order of principal 3 from warehouse 4 for iCartons cartons of 12 of product 31, grade PRIME, whose stock is 40 in bin A-01
    ''' and 30 in bin B-01, and its lines and batch details as its despatch reads them. Returns the grade's ID.</summary>
    Private Shared Function SeedGradedOrder(typConnection As clsConnectionVars, iCartons As Integer, ByRef dtsLines As DataSet, ByRef dtsBatches As DataSet) As Long
        CustomerOrderTests.AddStockRow(typConnection)
        Dim lGradeID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GRADE", "PRIME", 1)
        For Each sBin As String In {"A-01", "B-01"}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (4, @Code, @Code)", New Hashtable From {{"@Code", sBin}}))
            ' Identity still holds the bin just inserted, so the stock row lands in that bin: 40
            ' in A-01, 30 in B-01.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [GradeID], [SOHQty]) VALUES (3, 31, 4, @BinID, @GradeID, @Qty)",
                                                           New Hashtable From {{"@BinID", typConnection.dbcConnector.Identity}, {"@GradeID", lGradeID}, {"@Qty", If(sBin = "A-01", 40, 30)}}))
        Next
        ' An order in Entered status, ordered in cartons.
        Dim typOrder As cls_CustomerOrder = CustomerOrderTests.NewCustomerOrder(CustomerOrderTests.OrderStatus(typConnection, eCustOrdPhysicalStatus.Entered), CustomerOrderTests.AddCartonUOM(typConnection))
        typOrder.GradeID = lGradeID
        ' The quantity is in cartons of 12.
        typOrder.CustomerOrderLines(0).QtyOrdered = iCartons
        ' A non-empty order number shows the insert succeeded.
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        dtsLines = clsCustomerOrderLine.GetCustomerLines(typOrder, typConnection)
        dtsBatches = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typOrder, typConnection)
        ' The line is marked fully shipped, so the auto-pick has a quantity to spread over the
        ' bins.
        dtsLines.Tables(0).Rows(0)("QtyShipped") = dtsLines.Tables(0).Rows(0)("QtyOrdered")
        Return lGradeID
    End Function

    <Fact>
    Public Sub AnOrderLineIsPickedFromTheBinsHoldingItsGradeUntilItIsFilled()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim dtsLines As DataSet = Nothing, dtsBatches As DataSet = Nothing
        Dim lGradeID As Long = SeedGradedOrder(typConnection, 5, dtsLines, dtsBatches)

        ' 5 cartons are 60 units. A-01 gives 40 and B-01 gives 20, so nothing is short.
        Dim decShort As Decimal = clsProductWarehouseBatchBin.AutoPopulateBins(dtsLines, dtsBatches, 0, 5, 4, Today, "CustomerOrderLineID", "QtyShipped", 3, typConnection, False, False, lGradeID, False)

        Assert.Equal(0D, decShort)
        Dim rowsPicked() As DataRow = dtsBatches.Tables(0).Select("", "BinLocationCode")
        Assert.Equal({"A-01", "B-01"}, rowsPicked.Select(Function(r) r("BinLocationCode").ToString()).ToArray())
        ' The quantities picked are in cartons: 40/12 + 20/12 = 5.
        Assert.Equal(5D, rowsPicked.Sum(Function(r) CDec(r("QtyShipped"))))
        ' The picked rows carry the grade the order asked for.
        Assert.Equal("PRIME", rowsPicked(0)("GradeCode").ToString())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WhatTheBinsCannotFillIsPutOnTheShortStockLocation()
        Dim typConnection As clsConnectionVars = CustomerOrderTests.ConnectWithoutGeocoding()
        Dim dtsLines As DataSet = Nothing, dtsBatches As DataSet = Nothing
        Dim lGradeID As Long = SeedGradedOrder(typConnection, 10, dtsLines, dtsBatches)

        ' 120 wanted, 70 held: 50 short, put on the short-stock location in cartons.
        Dim decShort As Decimal = clsProductWarehouseBatchBin.AutoPopulateBins(dtsLines, dtsBatches, 0, 10, 4, Today, "CustomerOrderLineID", "QtyShipped", 3, typConnection, False, False, lGradeID, False)
        ' 10 cartons are 120 units, and the bins hold 40 + 30 = 70, leaving 50 units short.
        Assert.Equal(50D, decShort)
        ' The shortfall is in units and is handed to the short-stock line, which puts it on bin
        ' −99.
        Assert.True(clsProductWarehouseBatchBin.PopulateShortStockBinLine(dtsLines, dtsBatches, 0, decShort, 4, Today, "CustomerOrderLineID", "QtyShipped", 3, typConnection))

        Dim rowShort As DataRow = dtsBatches.Tables(0).Select("BinLocationID = -99").Single()
        ' 50 units in cartons of 12 gives 50/12, rounded to 6 places: 4.166667.
        Assert.Equal(Math.Round(50D / 12, 6), CDec(rowShort("QtyShipped")))
        ' The short line points at the stock record for product 31 in bin −99 of warehouse 4,
        ' found through the same lookup.
        Assert.Equal(CLng(rowShort("ProdWHBatchBinID")), clsProductWarehouseBatchBin.GetProdWHBatchBin(31, 4, -99, 3, typConnection).ID)
        ' Three rows: bin A, bin B and the short-stock line.
        Assert.Equal(3, dtsBatches.Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APendingMovementEditedReservesItsNewQuantityInsteadOfTheOld()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        Dim lBatchBinID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lIDs(1)).Tables(0).Rows(0)(0))
        Dim typLine As New cls_StockMovementLine With {.ProductID = lIDs(3), .UOMID = lIDs(4), .TransferQty = 4}
        ' One batch detail moves 4 from bin A's stock row into bin B.
        typLine.BatchDetailLines.Add(New cls_StockMovementBatchDetail With {.TransferQty = 4, ._FromBinLocationID = lIDs(1), .ToBinLocationID = lIDs(2), .FromProdWHBatchBinID = lBatchBinID})
        Dim typMovement As New cls_StockMovement With {.FromWarehouseID = lIDs(0), .ToWarehouseID = lIDs(0), .StockMovementDate = Today, .Reference = "Replenish", .StockMovementLines = {typLine}}
        ' The movement is inserted pending, which reserves 4 on bin A's stock row.
        Assert.True(clsStockMovement.InsertStockMovement(typMovement, True, False, typConnection))

        ' The screen's movement, changed from 4 to 6 and saved again, still pending.
        typLine.TransferQty = 6
        ' Both the line and its batch detail are changed, as the screen would change them.
        typLine.BatchDetailLines(0).TransferQty = 6
        Assert.True(clsStockMovement.UpdateStockMovement(typMovement, True, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        With typConnection.dbcConnector
            ' The reservation is the new 6, not 4 + 6 = 10.
            Assert.Equal(6D, CDec(.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
            ' The detail's stock quantity follows the new 6. Single() fails if the update added a
            ' second detail.
            Assert.Equal(6D, CDec(.GetDataSet("SELECT [SOHQuantity] FROM [StockMovementBatchDetail] WHERE [StockMovementID] = " & typMovement.ID).Tables(0).Rows.Cast(Of DataRow)().Single()(0)))
            ' The update kept the one line instead of adding another.
            Assert.Equal(1, .GetDataSet("SELECT [ID] FROM [StockMovementLine] WHERE [StockMovementID] = " & typMovement.ID).Tables(0).Rows.Count)
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
