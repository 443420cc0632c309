''' <summary>Stock jobs on the stand-in database: regrades, re-order runs, revaluations and their distribution rows, storage charges and a stock order's charges.</summary>
Public Class StockTests

    ''' <summary>A warehouse with bin A-01 holding 10 of an ungraded product counted in each. Returns {warehouse, bin, product, batch bin}.</summary>
    Private Shared Function SeedTenUngraded(typConnection As clsConnectionVars) As Long()
        ' Upper bound 3 gives four slots, one per seeded row, each filled from .Identity straight
        ' after its own insert. Reordering the inserts would shift which ID lands in which slot.
        Dim lIDs(3) As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH5', 'Fifth warehouse')"))
            lIDs(0) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description]) VALUES (@WarehouseID, 'A-01', 'Aisle A')", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            lIDs(1) = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('APPLE', 'Apple')"))
            lIDs(2) = .Identity
            ' One parameter table serves all three stock inserts, and only the batch-bin insert
            ' names @BinID. No GradeID is written, and later tests find this row with
            ' BinStockOfGrade(..., 0), so the seeded stock counts as grade 0.
            Dim colStock As New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}}
            ' The same 10 is written at warehouse, batch and bin level so the three totals agree
            ' before any job runs.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 10)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatch] ([ProductID], [WarehouseID], [SOHQty]) VALUES (@ProductID, @WarehouseID, 10)", colStock))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (@ProductID, @WarehouseID, @BinID, 10)", colStock))
            ' This is the batch-bin row's identity, which regrade lines pass as _WMS_WBatchBinID
            ' to point at the exact row to move stock from.
            lIDs(3) = .Identity
        End With
        Return lIDs
    End Function

    ''' <summary>
    ''' Reads SOHQty from the first batch-bin row for the product and grade, with the IDs pasted
    ''' into the SQL text. If no row matches, Rows(0) throws, so a missing grade row fails the test
    ''' here rather than at an assert.
    ''' </summary>
    Private Shared Function BinStockOfGrade(typConnection As clsConnectionVars, lProductID As Long, lGradeID As Long) As Decimal
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lProductID & " AND [GradeID] = " & lGradeID)
        Return CDec(dtsData.Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub ARegradeIsNumberedAndMovesStockToTheNewGrade()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        ' Registers a PRODUCT_GRADE parameter and returns its row ID, which serves as the target
        ' grade.
        Dim lSecondsID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GRADE", "SECONDS", 2)
        Dim typRegrade As New cls_StockRegrade With {.RegradeDate = Today, .WarehouseID = lIDs(0), .Notes = "Bruised"}
        ' _WMS_SOHQty of 10 matches the bin as seeded; the next test shows that a mismatch here
        ' makes the line be refused. Moving 4 of 10 should leave 6 at grade 0 and put 4 at the new
        ' grade.
        typRegrade.StockRegradeLines.Add(New cls_StockRegradeLine With {.LineNumber = 1, .ProductID = lIDs(2), .BinLocationID = lIDs(1), .SOHQty = 10,
            .SOHRegradeQty = 4, .NewGradeID = lSecondsID, ._WMS_WBatchBinID = lIDs(3), ._WMS_SOHQty = 10, ._SaveLine = True})
        Dim bAllLinesSaved As Boolean

        ' bAllLinesSaved is filled ByRef by the save, separately from the Boolean result, which
        ' covers the whole regrade.
        Assert.True(clsStockRegrade.SaveStockRegrade(typRegrade, bAllLinesSaved, typConnection))

        Assert.True(bAllLinesSaved)
        ' The first regrade in an empty database is expected to get the RG prefix with a
        ' four-digit counter starting at 1.
        Assert.Equal("RG0001", typRegrade.RegradeNo)
        Assert.Equal("Bruised", clsStockRegrade.GetStockRegrade(typRegrade.ID, typConnection).Notes)
        Assert.Equal(6D, BinStockOfGrade(typConnection, lIDs(2), 0))
        Assert.Equal(4D, BinStockOfGrade(typConnection, lIDs(2), lSecondsID))
        ' An empty message history means the handler recorded no error or warning during the job.
        ' Every test ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARegradeOfStockThatChangedSinceItWasReadSavesNoLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        Dim typRegrade As New cls_StockRegrade With {.RegradeDate = Today, .WarehouseID = lIDs(0)}
        typRegrade.StockRegradeLines.Add(New cls_StockRegradeLine With {.ProductID = lIDs(2), .BinLocationID = lIDs(1), .SOHRegradeQty = 4, .NewGradeID = 9,
            ._WMS_WBatchBinID = lIDs(3), ._WMS_SOHQty = 12, ._SaveLine = True})
        Dim bAllLinesSaved As Boolean

        ' The save as a whole still reports success; only the flag below tells the caller that a
        ' line was skipped.
        Assert.True(clsStockRegrade.SaveStockRegrade(typRegrade, bAllLinesSaved, typConnection))

        Assert.False(bAllLinesSaved)
        Assert.Equal(10D, BinStockOfGrade(typConnection, lIDs(2), 0))
        ' No StockRegradeLine row exists and the bin still holds 10 at grade 0, so a refused line
        ' leaves no partial change. The empty message history checked next shows that the refusal
        ' is not logged.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [StockRegradeLine]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReOrderRunIsNumberedWithItsLinesWarehousesAndDocuments()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typReOrder As New cls_StockReOrder With {.Description = "Weekly top-up", .WarehouseID = 2, .SupplierID = 6}
        ' Lines are assigned as an array, while warehouses and documents are collections filled
        ' with Add. One InsertStockReOrder call is expected to write all three kinds of child
        ' rows.
        typReOrder.StockReOrderLines = {New cls_StockReOrderLine With {.ProductID = 7, .OrderQty = 24, .SupplierID = 6, .WarehouseID = 2}}
        typReOrder.Warehouses.Add(New cls_StockReOrderWarehouse With {.WarehouseID = 2})
        typReOrder.MultipleDocuments.Add(New cls_StockReOrderDocuments With {.DocumentID = 31, .DocumentTypeID = 4})

        ' InsertStockReOrder fills typReOrder.ID, which every read below uses as its key.
        Assert.True(clsStockReOrder.InsertStockReOrder(typReOrder, typConnection, False))
        Dim typRead As cls_StockReOrder = clsStockReOrder.GetStockReOrder(typReOrder.ID, typConnection)

        Assert.Equal("RO0001", typRead.StockReOrderNo)
        Assert.Equal("Weekly top-up", typRead.Description)
        ' The line's quantity is read straight from the table, so the check does not depend on how
        ' GetStockReOrder loads its lines.
        Assert.Equal(24D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [OrderQty] FROM [StockReOrderLine] WHERE [StockReOrderID] = " & typReOrder.ID).Tables(0).Rows(0)(0)))
        ' The Get methods take a raw WHERE clause, with a leading space, that is appended to their
        ' query.
        Assert.Equal(2L, clsStockReOrderWarehouse.GetStockReOrderWarehouse(" WHERE [StockReOrderID] = " & typReOrder.ID, typConnection).WarehouseID)
        Assert.Equal(31L, clsStockReOrderDocuments.GetStockReOrderDocuments(" WHERE [StockReOrderDocuments].[StockReOrderID] = " & typReOrder.ID, typConnection).DocumentID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACostChangeIsRevaluedInEachWarehouseHoldingStockAndAwaitsDistribution()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        With typConnection.dbcConnector
            ' Two stock rows for product 7: warehouse 1 holds 20 and warehouse 2 holds 0.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty], [Active]) VALUES (7, 1, 20, 1)"))
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty], [Active]) VALUES (7, 2, 0, 1)"))
        End With
        Dim typChange As New cls_WMS_StockRevaluation With {.ProductID = 7, .PrevCostPrice = 2, .NewCostPrice = 2.5, .UpdatedDate = Today, .PurchaseOrderID = 15}

        ' One cost change (2 to 2.5, tied to purchase order 15) is spread over the product's
        ' warehouses. Single() below proves that only warehouse 1 gets a row, so the warehouse
        ' holding 0 is skipped.
        Assert.True(clsWMS_StockRevaluation.InsertStockRevaluationForAllWarehouses(typChange, typConnection))
        Dim lstRead As List(Of cls_WMS_StockRevaluation) = clsWMS_StockRevaluation.GetWMS_StockRevaluationList(" WHERE [WMS_StockRevaluation].[ProductID] = 7", typConnection, True)

        Assert.Equal(1L, lstRead.Single().WarehouseID)
        Assert.Equal(20.0, lstRead.Single().SOHQty)
        Assert.Equal(2.5, lstRead.Single().NewCostPrice)
        ' No distribution row exists for the new revaluation yet, so it is reported as needing
        ' distribution.
        Assert.True(lstRead.Single()._NeedsDistribution)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARevaluationCostedAgainByItsOrderAwaitsDistributionAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [SOHQty], [Active]) VALUES (7, 1, 20, 1)"))
        ' Sets up one revaluation of 20 units in warehouse 1, raised by purchase order 15.
        Assert.True(clsWMS_StockRevaluation.InsertStockRevaluationForAllWarehouses(New cls_WMS_StockRevaluation With {.ProductID = 7, .PrevCostPrice = 2, .NewCostPrice = 2.5, .UpdatedDate = Today, .PurchaseOrderID = 15}, typConnection))
        Dim lRevaluationID As Long = clsWMS_StockRevaluation.GetWMS_StockRevaluationList(" WHERE [WMS_StockRevaluation].[ProductID] = 7", typConnection, True).Single().ID
        ' The revaluation has been distributed once.
        Assert.True(clsStockDistribution.InsertWMS_StockDistribution(New cls_WMS_StockDistribution With {.ProductID = 7, .DocumentType = eStockDistributionType.StockRevaluation, .DocumentID = lRevaluationID,
            .DocumentDate = Today, .DistributedAmount = 10, .NeedsRedistributionFlag = DBConnector.YesNoType.No}, typConnection))
        ' After a distribution row with the No flag and an amount of 10 is saved against the
        ' revaluation's ID, the revaluation no longer reports that it needs distribution.
        Assert.False(clsWMS_StockRevaluation.GetWMS_StockRevaluationList(" WHERE [WMS_StockRevaluation].[ProductID] = 7", typConnection, True).Single()._NeedsDistribution)

        ' The caller opens the transaction around SaveStockRevaluations and asserts the commit, so
        ' a failed commit also fails the test.
        typConnection.dbcConnector.BeginTransaction()
        ' The order has ID 15, matching the revaluation's PurchaseOrderID, but warehouse 3.
        ' Single() below shows that the existing row is updated to cost 2.75 rather than a new row
        ' being added.
        Assert.True(clsPurchaseOrderLine.SaveStockRevaluations(7, New cls_PurchaseOrder With {.ID = 15, .WarehouseID = 3, .ReceiptDate = Today}, 2, 2.75D, False, False, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Dim typRead As cls_WMS_StockRevaluation = clsWMS_StockRevaluation.GetWMS_StockRevaluationList(" WHERE [WMS_StockRevaluation].[ProductID] = 7", typConnection, True).Single()
        Assert.Equal(2.75, typRead.NewCostPrice)
        ' Re-costing is expected to zero the distribution row's DistributedAmount (10 to 0) and
        ' mark the revaluation as needing distribution again.
        Assert.True(typRead._NeedsDistribution)
        Assert.Equal(0.0, clsStockDistribution.GetWMS_StockDistribution(" WHERE [DocumentID] = " & lRevaluationID, typConnection).DistributedAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnInvoicesDistributionSavedAsDistributedClearsTheStockTakingRowsOfItsDocument()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three rows: an invoice and a stock-taking row for document 42, and a stock-taking row
        ' for document 43. All are saved flagged Yes below.
        For Each typRow As cls_WMS_StockDistribution In {New cls_WMS_StockDistribution With {.DocumentType = eStockDistributionType.PurchaseOrderInvoiced, .DocumentID = 42},
                                                         New cls_WMS_StockDistribution With {.DocumentType = eStockDistributionType.StockTaking, .DocumentID = 42},
                                                         New cls_WMS_StockDistribution With {.DocumentType = eStockDistributionType.StockTaking, .DocumentID = 43}}
            typRow.ProductID = 7
            typRow.DocumentDate = Today
            typRow.NeedsRedistributionFlag = DBConnector.YesNoType.Yes
            ' SaveWMS_StockDistribution serves both the first write of a new row and, further
            ' down, the update of a row read back with its ID.
            Assert.True(clsStockDistribution.SaveWMS_StockDistribution(typRow, typConnection))
        Next
        ' The enum is concatenated into the WHERE text, so its numeric value becomes part of the
        ' SQL.
        Dim typInvoiceRow As cls_WMS_StockDistribution = clsStockDistribution.GetWMS_StockDistribution(" WHERE [DocumentType] = " & eStockDistributionType.PurchaseOrderInvoiced, typConnection)
        typInvoiceRow.DistributedAmount = 30
        typInvoiceRow.NeedsRedistributionFlag = DBConnector.YesNoType.No

        ' Saving the invoice row as distributed (flag No, amount 30) is the step expected to touch
        ' the stock-taking rows.
        Assert.True(clsStockDistribution.SaveWMS_StockDistribution(typInvoiceRow, typConnection))

        ' The No and Yes flags compare equal to 0 and 1. Only the stock-taking row of the same
        ' document (42) is cleared; document 43 keeps Yes.
        Assert.Equal(0, clsStockDistribution.GetWMS_StockDistribution(" WHERE [DocumentType] = " & eStockDistributionType.StockTaking & " AND [DocumentID] = 42", typConnection).NeedsRedistributionFlag)
        Assert.Equal(1, clsStockDistribution.GetWMS_StockDistribution(" WHERE [DocumentType] = " & eStockDistributionType.StockTaking & " AND [DocumentID] = 43", typConnection).NeedsRedistributionFlag)
        Assert.Equal(30.0, clsStockDistribution.GetWMS_StockDistribution(typInvoiceRow.ID, typConnection).DistributedAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageChargeIsNumberedKeepsItsDaysAndSummaryAndSetsThePrincipalsLastChargeDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' 31 days at a rate of 3 gives the charge total of 93, the same figure the summary line
        ' carries (ChargeQty 31 × ChargeRate 3).
        Dim typCharge As New cls_WMS_StorageCharge With {.PrincipalID = 3, .WarehouseID = 2, .StartDate = New Date(2024, 3, 1), .EndDate = New Date(2024, 3, 31), .ChargeTotal = 93}
        typCharge.StorageChargeDetail.Add(New cls_WMS_StorageChargeDetail With {.PrincipalID = 3, .ChargeDate = New Date(2024, 3, 1), .BinLocationID = 5, .ProductID = 7, .Qty = 1, .ChargeQty = 1, .ChargeRate = 3})
        typCharge.StorageChargeSummary.Add(New cls_WMS_StorageChargeSummary With {.PrincipalID = 3, .ChargeDate = New Date(2024, 3, 1), .NumBins = 1, .ChargeQty = 31, .ChargeRate = 3, .ChargeTotal = 93})

        ' InsertWMS_StorageCharge fills ID and StorageChargeNo on the object passed in; the number
        ' is checked on that object, not on the copy read back.
        Assert.True(clsStorageCharge.InsertWMS_StorageCharge(typCharge, False, typConnection))
        Dim typRead As cls_WMS_StorageCharge = clsStorageCharge.GetWMS_StorageCharge(typCharge.ID, typConnection)

        Assert.Equal("STC0001", typCharge.StorageChargeNo)
        Assert.Equal(93.0, CDbl(typRead.ChargeTotal))
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_StorageChargeDetail] WHERE [StorageChargeID] = " & typCharge.ID).Tables(0).Rows.Count)
        Assert.Equal(93D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ChargeTotal] FROM [WMS_StorageChargeSummary] WHERE [StorageChargeID] = " & typCharge.ID).Tables(0).Rows(0)(0)))
        ' The principal's last charge date is expected to equal the charge's EndDate; .Date drops
        ' any time part before comparing.
        Assert.Equal(New Date(2024, 3, 31), clsStorageCharge.GetLastChargeDate(3, typConnection).Date)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AConsolidatedChargeSumsThePricedReceiptsServicesAndMarksThemProcessed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Upper bound 4 lets the financial status IDs be indexed by status number 1 to 4; slot 0
        ' stays unused.
        Dim lFinStatus(4) As Long
        For nStatus As Integer = 1 To 4
            lFinStatus(nStatus) = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", nStatus)
        Next
        ' The receipted status is looked up by NumField1 and becomes the order's StatusID, which
        ' the charge run filters on.
        Dim lReceiptedID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted, ManageParameters.ReturnTypes.NumField1, False)
        Dim lOrderID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOX', 'Box')"))
            ' .Identity is read here, while the Product insert is still the latest, before the
            ' StockOrder insert below changes it. The order starts at financial status 2, and its
            ' receipt date falls inside the charge period set below.
            Dim colOrder As New Hashtable From {{"@ProductID", .Identity}, {"@StatusID", lReceiptedID}, {"@FinStatusID", lFinStatus(2)}, {"@ReceiptDate", New Date(2024, 5, 10)}}
            Assert.True(.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [BackOrderNo], [PrincipalID], [WarehouseID], [StatusID], [FinancialStatusID], [ReceiptDate]) VALUES ('SO9', '00', 3, 2, @StatusID, @FinStatusID, @ReceiptDate)", colOrder))
            lOrderID = .Identity
            ' @OrderID is added after the order insert so both line inserts reuse the same table.
            colOrder("@OrderID") = lOrderID
            For nLine As Integer = 1 To 2
                ' Two identical lines, each with service 8, UOM 9 and quantity 5.
                Assert.True(.ExecSQL("INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID], [ServiceID], [ServiceUOMID], [ServiceQuantity]) VALUES (@OrderID, @ProductID, 8, 9, 5)", colOrder))
            Next
        End With
        Dim typCharge As New cls_WMS_ConsolCharge With {.PrincipalID = 3, .WarehouseID = 2, .FromDate = New Date(2024, 5, 1), .ToDate = New Date(2024, 5, 31)}

        ' Consolidation should sum the two lines by service, link the order as a document, and
        ' advance the order's financial status from 2 to 3.
        Assert.True(clsWMSConsolCharge.InsertWMS_ConsolCharge(typCharge, typConnection))

        Dim rowSummary As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ChargeTypeID], [ChargeQuantity], [UOMID] FROM [WMS_ConsolChargeSummary] WHERE [ConsolChargeID] = " & typCharge.ID).Tables(0).Rows(0)
        Assert.Equal(8L, CLng(rowSummary("ChargeTypeID")))
        ' 5 + 5 from the two lines gives 10 under charge type 8. Only the first summary row is
        ' checked.
        Assert.Equal(10D, CDec(rowSummary("ChargeQuantity")))
        Assert.Equal(lOrderID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [DocumentID] FROM [WMS_ConsolChargeDoc] WHERE [ConsolChargeID] = " & typCharge.ID).Tables(0).Rows(0)(0)))
        Assert.Equal(lFinStatus(3), CLng(typConnection.dbcConnector.GetDataSet("SELECT [FinancialStatusID] FROM [StockOrder] WHERE [ID] = " & lOrderID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StorageChargeDaysTakeEachDaysClosingStockInEachBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        ' Stock of 4 is recorded as arriving in the bin on the 2nd, on top of a bin whose stock
        ' now stands at 10.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_StockTransaction] ([ProductID], [WarehouseID], [BinLocationID], [Qty], [DocumentDate]) VALUES (@ProductID, @WarehouseID, @BinID, 4, @Date)",
                                                       New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@Date", New Date(2024, 3, 2)}}))

        ' Per-day detail from the 1st to the 3rd gives one row per day for the bin, in date order
        ' as dvDays(0) shows.
        Dim dvDays As DataView = clsStorageChargeDetail.GenerateStorageChargeDetail_PerDay(0, lIDs(0), New Date(2024, 3, 1), New Date(2024, 3, 3), False, typConnection)

        ' Closing stock works back from today's 10: the 4 booked on the 2nd is taken off for the
        ' 1st, leaving 6, while the 2nd and 3rd close at 10.
        Assert.Equal({6D, 10D, 10D}, dvDays.Cast(Of DataRowView).Select(Function(r) CDec(r("Qty"))).ToArray())
        Assert.Equal(New Date(2024, 3, 1), CDate(dvDays(0)("ChargeDate")).Date)
        Assert.Equal("A-01", dvDays(0)("BinLocationCode").ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StockWithinThePrincipalsFreeStorageDaysIsNotCharged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        With typConnection.dbcConnector
            ' .Identity is read into the table right away, before the next statement can change
            ' it.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([FreeStorageDays]) VALUES (2)"))
            Dim colStock As New Hashtable From {{"@PrincipalID", .Identity}, {"@BatchBinID", lIDs(3)}, {"@Received", New Date(2024, 3, 1)}}
            ' The UPDATE has no WHERE and so sets every batch-bin row; the seed creates only one.
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [PrincipalID] = @PrincipalID", colStock))
            ' The receipt row dates the bin's 10 units to the 1st, and free days are counted from
            ' that receipt date.
            Assert.True(.ExecSQL("INSERT INTO [WMS_ProdWHBatchBinReceipt] ([ProdWHBatchBinID], [ReceiptDate], [SOHQty]) VALUES (@BatchBinID, @Received, 10)", colStock))
        End With

        Dim dvDays As DataView = clsStorageChargeDetail.GenerateStorageChargeDetail_PerDay(0, lIDs(0), New Date(2024, 3, 1), New Date(2024, 3, 4), True, typConnection)

        ' With 2 free storage days from the 1st, the 1st and 2nd are flagged 0 and charging starts
        ' on the 3rd.
        Assert.Equal({0, 0, 1, 1}, dvDays.Cast(Of DataRowView).Select(Function(r) CInt(r("ChargeFlag"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrderKeepsItsExtraChargesAndItsImportExceptionsUntilCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        ' An empty line array lets the order be saved with only its extra charge and its import
        ' exception.
        Dim typOrder As New cls_StockOrder With {.WarehouseID = lIDs(0), .OrderDate = Today, .StockOrderLines = {}}
        typOrder.StockOrderExtraCharges = {New cls_StockOrderExtraCharges With {.ChargeID = 4, .ChargeQuantity = 2, .ChargeRate = 15, .ChargeTotal = 30, .Comment = "Unloading"}}
        typOrder.StockOrderImportExceptions.Add(New cls_StockOrderImportException With {.RawDataLine = "APPLE,x", .ErrorMessage = "Bad quantity", .FileName = "in.csv", .LogWhen = Today})

        ' InsertStockOrder returns the new order number as a string rather than a success flag;
        ' the first order gets SO0001.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))

        Dim rowCharge As DataRow = clsStockOrderExtraCharges.GetStockOrderExtraCharges(typOrder.ID, typConnection).Tables(0).Rows.Cast(Of DataRow)().Single()
        Assert.Equal("Unloading", rowCharge("Comment").ToString())
        ' 2 × 15 gives the stored total of 30, taken from the object as given.
        Assert.Equal(30D, CDec(rowCharge("ChargeTotal")))
        ' The exception stays stored against the order; nothing in this flow clears it.
        Assert.True(clsStockOrderImportException.IsExistExceptions(typOrder.ID, typConnection))
        Assert.Equal("Bad quantity", clsStockOrderImportException.GetStockOrderImportException(" WHERE [StockOrderID] = " & typOrder.ID, typConnection).ErrorMessage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStorageChargeIsLinkedToEachServiceChargeItCovers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The links are built without a StorageChargeID; the save call stamps it from its first
        ' argument.
        Dim lstLinks As New List(Of cls_WMS_StorageCharge_ServiceCharge) From {
            New cls_WMS_StorageCharge_ServiceCharge With {.ServiceChargeID = 11}, New cls_WMS_StorageCharge_ServiceCharge With {.ServiceChargeID = 12}}

        Assert.True(clsWMS_StorageCharge_ServiceCharge.SaveStorageCharge_ServiceCharge(5, lstLinks, typConnection))

        ' Charge 5 is expected on each link, including service charge 12, and the count below
        ' confirms two rows.
        Assert.Equal(5L, clsWMS_StorageCharge_ServiceCharge.GetWMS_StorageCharge_ServiceCharge(" WHERE [ServiceChargeID] = 12", typConnection).StorageChargeID)
        Assert.Equal(2, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [WMS_StorageCharge_ServiceCharge] WHERE [StorageChargeID] = 5").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AProductWarehousesMinimumMaximumAndActiveFlagAreUpdatedFromTheList()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        ' GetWMS_ProdWH has an overload taking a WHERE clause, used here, and one taking the row
        ' ID, used below.
        Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, " WHERE [WMS_ProdWH].[ProductID] = " & lIDs(2), True)
        typProdWH.MinStockLevel = 4
        typProdWH.MaxStockLevel = 40
        typProdWH.Active = 0

        ' UpdateMinMaxList writes minimum, maximum and the Active flag for every row in the list.
        Assert.True(clsProductWarehouse.UpdateMinMaxList(New List(Of cls_WMS_ProdWH) From {typProdWH}, typConnection))

        Dim typRead As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, typProdWH.ID, True)
        Assert.Equal(4D, CDec(typRead.MinStockLevel))
        Assert.Equal(40D, CDec(typRead.MaxStockLevel))
        ' Setting Active to 0 makes the product-warehouse count as inactive.
        Assert.False(clsProductWarehouse.IsActiveProductWarehouse(lIDs(0), 0, lIDs(2), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheForecastFindsTheDayASalesOrderTakesStockBelowItsMinimum()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        Dim dteDelivery As Date = Today.AddDays(3)
        With typConnection.dbcConnector
            Dim colOrder As New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@Delivery", dteDelivery}, {"@Later", Today.AddDays(20)}}
            ' The UPDATE has no WHERE; the seed creates only one WMS_ProdWH row. Its minimum
            ' becomes 5.
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWH] SET [MinStockLevel] = 5", colOrder))
            For Each sDate As String In {"@Delivery", "@Later"}
                ' The parameter name, not its value, is pasted into the SQL, so each pass binds a
                ' different date. Both orders reuse number S1.
                Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [DeliveryDate]) VALUES ('S1', @WarehouseID, " & sDate & ")", colOrder))
                ' @OrderID is overwritten on each pass so each line attaches to the order just
                ' inserted.
                colOrder("@OrderID") = .Identity
                Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyOrdered]) VALUES (@OrderID, @ProductID, @WarehouseID, 8)", colOrder))
            Next
        End With

        ' The forecast runs up to day 10. The order on day 3 takes 10 − 8 = 2, below the minimum
        ' of 5. The second order, on day 20, lies past that horizon.
        Dim dteLow As Date = New clsStockForecast().GetProductForecastLowStockDate(typConnection, lIDs(2), lIDs(0), Today.AddDays(10), False, True)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(dteDelivery, dteLow)
        ' The forecast also writes its result onto the product-warehouse row: the low date and the
        ' stock of 2 on that day.
        Dim rowProdWH As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [EstimatedLowStockDate], [EstimatedLowStockQty] FROM [WMS_ProdWH]").Tables(0).Rows(0)
        Assert.Equal(dteDelivery, CDate(rowProdWH("EstimatedLowStockDate")))
        Assert.Equal(2D, CDec(rowProdWH("EstimatedLowStockQty")))
    End Sub

    <Fact>
    Public Sub TheForecastRunsTheStockThroughEachOpenPurchaseAndSalesOrderInDateOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        With typConnection.dbcConnector
            Dim colOrder As New Hashtable From {{"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@Day2", Today.AddDays(2)}, {"@Day3", Today.AddDays(3)},
                {"@StatusID", clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Entered, ManageParameters.ReturnTypes.NumField1)}}
            Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [WarehouseID], [DeliveryDate]) VALUES ('S1', @WarehouseID, @Day3)", colOrder))
            colOrder("@OrderID") = .Identity
            ' 9 ordered minus 1 shipped leaves 8 outstanding on day 3.
            Assert.True(.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID], [ProductID], [WarehouseID], [SOHQtyOrdered], [SOHQtyShipped]) VALUES (@OrderID, @ProductID, @WarehouseID, 9, 1)", colOrder))
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [WarehouseID], [StatusID]) VALUES ('P1', @WarehouseID, @StatusID)", colOrder))
            colOrder("@OrderID") = .Identity
            ' 5 more units are due on day 2, ahead of the sales order.
            Assert.True(.ExecSQL("INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [SOHQtyOrdered], [ETADate]) VALUES (@OrderID, @ProductID, 5, @Day2)", colOrder))
        End With

        Dim dtvForecast As DataView = New clsStockForecast().GetForecastData(lIDs(2), 0, 0, lIDs(0), 0, Today.AddDays(10), Today, Today.AddDays(10), False, False, False, False,
                                                                              False, False, False, False, True, 0, 0, False, False, Nothing, False, False, "", typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Dim lstRows = dtvForecast.Cast(Of DataRowView)().ToList()
        ' Rows come in date order. The first row holds the opening 10, the purchase order on day 2
        ' brings it to 15, the sales order on day 3 takes 8 to leave 7, and the last row holds the
        ' closing 7.
        Assert.Equal({7, 2, 1, 8}, lstRows.Select(Function(r) CInt(r("DocumentType"))).ToArray())
        Assert.Equal({10D, 15D, 7D, 7D}, lstRows.Select(Function(r) CDec(r("NetStockAmt"))).ToArray())
        Assert.Equal("P1", lstRows(1)("OrderNo").ToString)
        Assert.Equal("APPLE", lstRows(0)("ProductCode").ToString)
    End Sub

    ''' <summary>A principal (its debtor's storage price, 0.5 a unit, keyed on a Debtor pricing table line, and a general price of 0.9)
    ''' owning the seeded stock, under the pricing code sCode. Returns the principal's ID.</summary>
    Private Shared Function SeedStoragePrice(typConnection As clsConnectionVars, lIDs() As Long, sCode As String) As Long
        Dim lPrincipalID As Long
        With typConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D1', 'Fruit Co')"))
            ' The pricing code and the Debtor pricing-table type are both registered as
            ' parameters, and their IDs key the pricing headers below.
            Dim colPrice As New Hashtable From {{"@DebtorID", .Identity}, {"@CodeID", TestDatabase.AddParam(typConnection, "PRICING_CODE", sCode, 0)},
                {"@TableID", TestDatabase.AddParam(typConnection, "PRICING_TABLE", "DEBTOR", Pricing.enumPricingTableType.Debtor)}, {"@From", New Date(2024, 1, 1)}}
            Assert.True(.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (@DebtorID)", colPrice))
            lPrincipalID = .Identity
            ' Every batch-bin row becomes owned by the new principal, whose CustomerID points at
            ' the debtor.
            Assert.True(.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [PrincipalID] = @PrincipalID", New Hashtable From {{"@PrincipalID", lPrincipalID}}))
            For Each dRate As Decimal In {0.5D, 0.9D}
                colPrice("@Rate") = dRate
                ' The 0.5 header is keyed to the debtor's ID and the 0.9 header to key 0, so a
                ' lookup finds both a debtor-specific price and a general one.
                colPrice("@KeyID") = If(dRate = 0.5D, colPrice("@DebtorID"), 0)
                Assert.True(.ExecSQL("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableID_1], [PricingTableTypeID_1]) VALUES (@CodeID, @KeyID, @TableID)", colPrice))
                ' @HeaderID is replaced on each pass so each effective-date row joins its own
                ' header.
                colPrice("@HeaderID") = .Identity
                Assert.True(.ExecSQL("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue]) VALUES (@HeaderID, @From, @Rate)", colPrice))
            Next
        End With
        Return lPrincipalID
    End Function

    <Fact>
    Public Sub WeeklyStorageChargeLinesTakeEachWeeksLargestStockAtTheDebtorsPrice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        Dim lPrincipalID As Long = SeedStoragePrice(typConnection, lIDs, "ST")
        ' 4 units for the principal arrive on the 9th, inside the second week.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Qty], [DocumentDate]) VALUES (@PrincipalID, @ProductID, @WarehouseID, @BinID, 4, @Date)",
                                                       New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@ProductID", lIDs(2)}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@Date", New Date(2024, 3, 9)}}))

        ' Weeks start at the period start: the 1st to 7th and the 8th to 14th.
        Dim dvWeeks As DataView = clsStorageChargeDetail.GenerateStorageChargeDetail_General(lPrincipalID, lIDs(0), New Date(2024, 3, 1), New Date(2024, 3, 14), True, False, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.Equal({New Date(2024, 3, 1), New Date(2024, 3, 8)}, dvWeeks.Cast(Of DataRowView).Select(Function(r) CDate(r("ChargeDate")).Date).ToArray())
        ' Week one peaks at 6 because the 4 units had not yet arrived; week two reaches 10. The
        ' debtor's 0.5 is used, not the general 0.9.
        Assert.Equal({6D, 10D}, dvWeeks.Cast(Of DataRowView).Select(Function(r) CDec(r("ChargeQty"))).ToArray())
        Assert.Equal(0.5D, CDec(dvWeeks(0)("ChargeRate")))
        Assert.Equal("Fruit Co", dvWeeks(0)("DebtorName").ToString)
        ' Row index 1 is the second week, so 10 × 0.5 gives 5 (row 0 would give 3).
        Assert.Equal(5D, clsStorageChargeDetail.Populate_WMS_StorageChargeDetail(dvWeeks, typConnection, 1).ChargeQty * clsStorageChargeDetail.Populate_WMS_StorageChargeDetail(dvWeeks, typConnection, 1).ChargeRate)
    End Sub

    <Fact>
    Public Sub PalletStorageChargesEachPalletHeldThatDayAndTheStockOfBinsWithoutPallets()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = SeedTenUngraded(typConnection)
        Dim lPrincipalID As Long = SeedStoragePrice(typConnection, lIDs, "STP")
        ' ST is registered with no pricing header, while STP carries the 0.5 and 0.9 prices.
        TestDatabase.AddParam(typConnection, "PRICING_CODE", "ST", 0)
        With typConnection.dbcConnector
            Dim colPallet As New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@WarehouseID", lIDs(0)}, {"@BinID", lIDs(1)}, {"@In", New Date(2024, 3, 2, 10, 0, 0)}}
            ' Pallet P1 enters the bin mid-morning on the 2nd, so it is held only on the second
            ' day of the run.
            Assert.True(.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [PrincipalID], [WarehouseID], [BinLocationID], [ProductID], [DateEntered]) VALUES ('P1', @PrincipalID, @WarehouseID, @BinID, 0, @In)", colPallet))
        End With

        Dim dvDays As DataView = clsStorageChargeDetail.GenerateStorageChargeDetail_Pallets(lPrincipalID, lIDs(0), New Date(2024, 3, 1), New Date(2024, 3, 2), False, False, typConnection)

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Rows are sorted by ChargeDate first so the checks do not depend on the order of the
        ' view.
        Dim lstRows = dvDays.Cast(Of DataRowView).OrderBy(Function(r) CDate(r("ChargeDate"))).ToList()
        ' On the 1st the bin has no pallet and its 10 units are charged as stock at rate 0. On the
        ' 2nd only the one pallet is charged, at the debtor's 0.5, with no separate row for the
        ' bin's stock.
        Assert.Equal({10D, 1D}, lstRows.Select(Function(r) CDec(r("ChargeQty"))).ToArray())
        Assert.Equal({0D, 0.5D}, lstRows.Select(Function(r) CDec(r("ChargeRate"))).ToArray())
        Assert.NotEqual(0L, CLng(lstRows(1)("PackageID")))
    End Sub

End Class
