' Tests batch cards, their pick jobs, completions, load sequences and put-away batches against the
' database that TestDatabase.Connect opens. Each test seeds products, bins and stock rows by
' direct SQL: WMS_ProdWH holds stock per warehouse and WMS_ProdWHBatchBin per lot in a bin. It
' then saves documents through clsBatchCard, clsBatchPickJob and the other document classes, and
' reads tables back to check numbers, committed, on-order and reserved quantities, and status
' changes. SeedBatchCardSetup and SeedProduct feed most tests. SeedIssuedResinPick builds the
' card, warehouse, bins and pick job that the last three tests share, and can stop before issuing
' the job. After the calls expected to succeed, each test asserts the message history is empty.
Imports DBConnector

''' <summary>Production documents: batch cards and manufacturing jobs, on the stand-in database.</summary>
Public Class ProductionTests

    ''' <summary>Inserts a product row with the given code and returns its ID.</summary>
    Private Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        ' The code doubles as the long description.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        ' Identity is read straight after the insert on the same connector to return the new
        ' product's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>Returns the Entered batch card status ID (the schema holds the statuses) and sets lForecastID.</summary>
    Private Shared Function SeedBatchCardSetup(typConnection As clsConnectionVars, Optional ByRef lForecastID As Long = 0) As Long
        ' Nothing is inserted here: both IDs come from clsBatchCardStatusVar by enum value, out of
        ' the statuses the schema holds.
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))
        ' lForecastID is an optional ByRef, so callers needing only Entered omit it; the lookup
        ' runs either way.
        lForecastID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Forecast, typConnection))
        Return lEnteredID
    End Function

    <Fact>
    Public Sub SavedBatchCardIsNumberedAndLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        ' The resin row starts with 10 already committed, so the card's 120 is expected to bring
        ' it to 130.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty], [MFGCommittedQty]) VALUES (-1, @ProductID, 3, 500, 10)", New Hashtable From {{"@ProductID", lResin}}))
        ' No BatchNumber is set; the insert assigns one and writes it back to typCard.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        ' 120 of resin in its stock unit (conversion 1) for the 200 of paint.
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}

        ' The second argument is Nothing and bIsTopMostBC is True; the checks below expect
        ' TopMostBatchCardID to come back as the card's own ID.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))

        ' A positive ID shows the insert wrote the new row's ID back onto the object.
        Assert.True(typCard.ID > 0)
        ' As the only card saved in this test, it is expected to take the number B0001, both on
        ' the object and in the table.
        Assert.Equal("B0001", typCard.BatchNumber)
        Dim dtCard As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [BatchNumber], [Quantity] FROM [FML_BatchCard] WHERE [ID] = " & typCard.ID).Tables(0)
        Assert.Equal("B0001", dtCard.Rows(0)("BatchNumber").ToString())
        ' A top-most card points at itself (its stored TopMostBatchCardID stays 0).
        Assert.Equal(typCard.ID, typCard.TopMostBatchCardID)
        ' Quantity is stored as given, 200.
        Assert.Equal(200.0, CDbl(dtCard.Rows(0)("Quantity")))
        Dim dtHistory As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ActionType] FROM [FML_BatchCardHistory] WHERE [BatchCardID] = " & typCard.ID).Tables(0)
        Assert.Equal(1, dtHistory.Rows.Count)
        ' Exactly one history row is written, with the Created action.
        Assert.Equal(CInt(eBatchCardHistoryAction.Created), CInt(dtHistory.Rows(0)(0)))
        ' The resin the card needs is committed to manufacturing in the card's warehouse.
        Assert.Equal(130D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)(0)))
        ' SOHStdQuantity is StdQuantity times _SOHConvQty, 120 × 1 = 120; the forecast test below
        ' shows the same rule with a factor of 0.5.
        Assert.Equal(120.0, CDbl(typConnection.dbcConnector.GetDataSet("SELECT [SOHStdQuantity] FROM [FML_BatchCardLine] WHERE [BatchCardID] = " & typCard.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ForecastBatchCardCommitsItsMaterialsAsForecast()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lForecastID As Long
        SeedBatchCardSetup(typConnection, lForecastID)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        ' No committed quantities are set here; the checks below expect the ordinary committed
        ' column to read 0 after the save.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lResin}}))
        ' With the Forecast status instead of Entered, the material is expected in the forecast
        ' committed column.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 100, .StatusID = lForecastID, .WarehouseID = 3, .ScheduledDate = #2/1/2027#}
        ' 2 of resin in the line's unit make 1 stock unit.
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 80, .MixName = "Mix", ._SOHConvQty = 0.5D}}
        typCard.BatchProcLines = {}

        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))

        Dim rowStock As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [FcstMFGCommittedQty], [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)
        ' 80 × 0.5 = 40 stock units of resin: the line's quantity converted by _SOHConvQty.
        Assert.Equal(40D, CDec(rowStock("FcstMFGCommittedQty")))
        ' The ordinary committed column stays 0, so a Forecast card commits to the forecast column
        ' alone.
        Assert.Equal(0D, CDec(rowStock("MFGCommittedQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PutAwayBatchesAreListedWithTheirProductAndBin()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        ' One bin, A01, holds both put-away batches.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A01', 3)"))
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        For Each sBatch As String In {"B0001", "B0002"}
            ' Both rows belong to put-away 5, with 40 each, and differ only in batch.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_PutAwayBatchBin] ([PutAwayID], [ProductID], [SerialBatch], [StockQty], [BinLocationID]) VALUES (5, @ProductID, @Batch, 40, @BinID)",
                                                           New Hashtable From {{"@ProductID", lPaint}, {"@Batch", sBatch}, {"@BinID", lBinID}}))
        Next

        ' The result is a DataView with ProductCode and BinLocationCode columns next to the stored
        ' fields, which the next checks read.
        Dim dtvBatches As DataView = clsPutAwayBatchBin.GetPutAwayBatchBins(5, typConnection)

        Assert.Equal(2, dtvBatches.Count)
        Assert.Equal("PAINT", dtvBatches(0)("ProductCode").ToString)
        Assert.Equal("A01", dtvBatches(1)("BinLocationCode").ToString)
        ' The last argument picks the view row: index 1 is expected to be B0002, the second row
        ' inserted.
        Dim typBatch As cls_WMS_PutAwayBatchBin = clsPutAwayBatchBin.Populate_WMS_PutAwayBatchBin(dtvBatches, typConnection, 1)
        Assert.Equal("B0002", typBatch.SerialBatch)
        Assert.Equal(40.0, typBatch.StockQty)
        ' A put-away with no rows gives an empty view rather than Nothing.
        Assert.Equal(0, clsPutAwayBatchBin.GetPutAwayBatchBins(6, typConnection).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UsedQuantityFillsTheLoadSequenceInOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two loads of 50 picked for the parts-used line 7.
        For iSequence As Integer = 1 To 2
            ' Each load starts with 50 picked and 50 still open in Quantity, for parts-used ID 7.
            ' No parts-used row is inserted; only the ID is referenced.
            Assert.True(clsBatchCardLoadSeq.InsertFML_BatchCardLoadSeq(New cls_FML_BatchCardLoadSeq With {.BatchCardPartsUsedID = 7, .Sequence = iSequence, .SeqPickedQty = 50, .Quantity = 50}, typConnection))
        Next

        ' Only the parts-used ID and the newly used quantity are passed. The results below show
        ' the 70 spread over ID 7's loads in Sequence order: 50 to load 1 and the remaining 20 to
        ' load 2.
        Assert.True(clsBatchCardLoadSeq.SavePartsUsedIntoSequence(New cls_FML_BatchCardPartsUsed With {.ID = 7, .UsedQty = 70}, typConnection))

        ' The first load is used up, the second gives 20 and keeps 30.
        Dim typFirst As cls_FML_BatchCardLoadSeq = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(" WHERE [BatchCardPartsUsedID] = 7 AND [Sequence] = 1", typConnection)
        Dim typSecond As cls_FML_BatchCardLoadSeq = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(" WHERE [BatchCardPartsUsedID] = 7 AND [Sequence] = 2", typConnection)
        ' Quantity falls by what was used, 50 − 50 = 0, while SeqUsedQty rises to 50.
        Assert.Equal({50D, 0D}, {typFirst.SeqUsedQty, typFirst.Quantity})
        ' ThisLoadComplete turns Yes once a load's open quantity reaches 0, and stays No for load
        ' 2 with 30 open.
        Assert.Equal(YesNoType.Yes, typFirst.ThisLoadComplete)
        Assert.Equal({20D, 30D}, {typSecond.SeqUsedQty, typSecond.Quantity})
        Assert.Equal(YesNoType.No, typSecond.ThisLoadComplete)
        ' 50 more than the 30 still open: the last load takes it all and goes below nothing.
        Assert.True(clsBatchCardLoadSeq.SavePartsUsedIntoSequence(New cls_FML_BatchCardPartsUsed With {.ID = 7, .UsedQty = 50}, typConnection))
        ' The load is read again by its ID, through the other overload of GetFML_BatchCardLoadSeq.
        typSecond = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(typSecond.ID, typConnection)
        ' Load 1 being complete, all 50 go to load 2: 20 + 50 = 70 used and 30 − 50 = −20 open, so
        ' the excess is taken, not refused.
        Assert.Equal({70D, -20D}, {typSecond.SeqUsedQty, typSecond.Quantity})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardListsItsProcedureLinesByTypeAndItsCompletions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        ' The standard comment STIR carries the block text that its procedure line shows later.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_StdComment] ([Code], [Description], [BlockText], [Active]) VALUES ('STIR', 'Stir well', 'Stir for ten minutes', 1)"))
        Dim lCommentID As Long = typConnection.dbcConnector.Identity
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        ' The line type IDs come from clsProcedureLineTypeVar by enum. LineNumber 1 points at the
        ' resin product; LineNumber 2 points at the STIR comment and has no product.
        typCard.BatchProcLines = {New cls_FML_BatchCardProcLine With {.LineNumber = 1, .LineTypeID = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection)), .ProductID = lResin, .Quantity = 120},
                                  New cls_FML_BatchCardProcLine With {.LineNumber = 2, .LineTypeID = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection)), .CommentID = lCommentID}}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        ' The completion is inserted by SQL directly against the card's ID: 180 made, with serial
        ' batch B0001.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WarehouseID], [ActualQty], [CompletionDate], [SerialBatch]) VALUES (@CardID, @ProductID, 3, 180, '2027-01-06T15:00:00', 'B0001')",
                                                       New Hashtable From {{"@CardID", typCard.ID}, {"@ProductID", lPaint}}))

        ' The procedure lines come back as a DataView, and the completions as a DataSet whose
        ' first table is used.
        Dim dtvLines As DataView = clsBatchCardProcLine.GetBatchCardLines(typCard.ID, typConnection)
        Dim dtCompletions As DataTable = clsBatchCardCompletion.GetBatchCardCompletions(typCard.ID, typConnection).Tables(0)

        ' Each line shows what its type points at: the product, or the standard comment and its text.
        dtvLines.Sort = "LineNumber"
        ' Sorting by LineNumber puts RESIN at index 0 and STIR at index 1. ReferenceCode holds the
        ' product code for one and the comment code for the other.
        Assert.Equal({"RESIN", "STIR"}, dtvLines.Cast(Of DataRowView).Select(Function(r) r("ReferenceCode").ToString).ToArray)
        ' DisplayBlockText carries the comment's BlockText onto its line.
        Assert.Equal("Stir for ten minutes", dtvLines(1)("DisplayBlockText").ToString)
        Assert.Equal(1, dtCompletions.Rows.Count)
        Assert.Equal("B0001", dtCompletions.Rows(0)("SerialBatch").ToString)
        ' A line deleted in the grid is left out of the card's lines.
        dtvLines(0).Delete()
        ' arrLines starts as Nothing and is filled by the call below.
        Dim arrLines() As cls_FML_BatchCardProcLine = Nothing
        clsBatchCardProcLine.PopulateProcLinesClass(dtvLines, arrLines, typConnection)
        ' Assert.Single returns the one element, and its LineNumber of 2 shows the deleted
        ' LineNumber 1 was left out.
        Assert.Equal(2, CInt(Assert.Single(arrLines).LineNumber))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CompletionsAreTotalledByTheShiftTheyFellIn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        ' The shift runs from 22:00 to 06:00 across midnight on weekdays, with a
        ' ReportingDateAdjust of 1.
        Dim typNight As New cls_Shift With {.Code = "NIGHT", .Name = "NIGHT", .StartTime = #1/1/1900 10:00:00 PM#, .EndTime = #1/1/1900 6:00:00 AM#, .SpanMidnightFlag = YesNoType.Yes, .ReportingDateAdjust = 1,
                                            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        ' InsertShift saves the night shift, and the next line takes its ID from Identity.
        Assert.True(clsShift.InsertShift(typNight, typConnection))
        Dim lNightID As Long = typConnection.dbcConnector.Identity
        ' 40 of paint in drums of 20 (units 7) late on Monday night and 30 early Tuesday morning: one night shift.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, 7, 20)", New Hashtable From {{"@ProductID", lPaint}}))
        ' Each anonymous object gives a completion's time, quantity and unit: 2 of unit 7 at 23:00
        ' on 4 January, and 30 of unit 0 at 03:00 on 5 January, both inside the same night shift.
        For Each oCompletion In {New With {.Time = "2027-01-04T23:00:00", .Qty = 2, .UOM = 7}, New With {.Time = "2027-01-05T03:00:00", .Qty = 30, .UOM = 0}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (8, @ProductID, 4, @ShiftID, @Time, @Qty, @UOM, 0, 0)",
                                                           New Hashtable From {{"@ProductID", lPaint}, {"@ShiftID", lNightID}, {"@Time", oCompletion.Time}, {"@Qty", oCompletion.Qty}, {"@UOM", oCompletion.UOM}}))
        Next

        ' Both completions belong to card 8, which is not inserted in this test; the two flags are
        ' passed as True and False.
        Dim dtShifts As DataTable = clsBatchCardCompletion.GetBatchCardCompletionsByShift(8, True, False, typConnection).Tables(0)

        Assert.Equal(1, dtShifts.Rows.Count)
        ' 2 × 20 = 40, plus 30 taken as is, gives 70, in one row since both completions fall in
        ' one shift.
        Assert.Equal(70D, CDec(dtShifts.Rows(0)("CompletedQty")))
        ' The start comes from the shift's 22:00 on the date the first completion fell, 4 January,
        ' not from the completion times.
        Assert.Equal(#1/4/2027 10:00:00 PM#, CDate(dtShifts.Rows(0)("MinShiftStartDate")))
        ' A night shift reports on the day after it starts.
        Assert.Equal(#1/5/2027#, CDate(dtShifts.Rows(0)("ShiftReportingDate")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickJobOfABatchCardIsNumberedAfterItReservesItsBinsAndPutsTheCardInProgress()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        ' There are 500 of resin in warehouse 3, with nothing committed before the card.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lResin}}))
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        ' _BatchNumber carries the card's B0001 into the job, and the pick number read back is
        ' expected to start with it.
        Dim typJob As New cls_FML_BatchPickJob With {.BatchCardID = typCard.ID, .WarehouseID = 3, .PickDate = #1/6/2027#, .PickQty = 200, ._BatchNumber = typCard.BatchNumber}
        ' One line picks 120 of resin at a conversion of 1, so its quantity and stock quantity are
        ' equal.
        typJob.PickJobLines.Add(New cls_FML_BatchPickJobLine With {.LineNumber = "1", .ProductID = lResin, .MixName = "Mix", .Quantity = 120, .SOHQuantity = 120, .NeededQty = 120, .NeededSOHQty = 120, ._UOMConvQty = 1})
        ' The resin is picked from lot R1 in bin A01.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A01', 3)"))
        Dim lBinID As Long = typConnection.dbcConnector.Identity
        ' Lot R1 has all 500 in bin A01, and the next line takes this row's ID for the pick.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 3, 'R1', @BinID, 500)",
                                                       New Hashtable From {{"@ProductID", lResin}, {"@BinID", lBinID}}))
        Dim lBatchBinID As Long = typConnection.dbcConnector.Identity
        ' The pick's lot line draws 120 from that bin row, by ProdWHBatchBinID.
        typJob.PickJobLines(0).BatchBinLines.Add(New cls_FML_BatchPickJobBatchBin With {.SerialBatch = "R1", .BinLocationID = lBinID, .ProdWHBatchBinID = lBatchBinID, .Quantity = 120})
        ' The finished product row carries the 200 of paint the pick is for.
        typJob.FinishedProducts.Add(New cls_FML_BatchPickJobFinProd With {.ProductID = lPaint, .PickQty = 200, .SOHPickQty = 200})

        ' Both flags are False for this insert.
        Assert.True(clsBatchPickJob.InsertFML_BatchPickJob(typJob, False, False, typConnection))

        Dim typRead As cls_FML_BatchPickJob = clsBatchPickJob.GetFML_BatchPickJob(typJob.ID, typConnection)
        ' The pick number is the card's number, followed by a dash and more characters.
        Assert.StartsWith("B0001-", typRead.PickNumber)
        Dim dtLines As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ProductID], [Quantity] FROM [FML_BatchPickJobLine] WHERE [BatchPickJobID] = " & typJob.ID).Tables(0)
        Assert.Equal(1, dtLines.Rows.Count)
        Assert.Equal(120.0, CDbl(dtLines.Rows(0)("Quantity")))
        ' The finished product row is read back through a WHERE on the job ID.
        Assert.Equal(200.0, clsBatchPickJobFinProd.GetFML_BatchPickJobFinProd(" WHERE [BatchPickJobID] = " & typJob.ID, typConnection).PickQty)
        ' The lot's stock in the bin is reserved for the pick, and the job reads back with it.
        Assert.Equal(120D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [ID] = " & lBatchBinID).Tables(0).Rows(0)(0)))
        ' The lot lines are read by the job ID and the job's status as read back, and each line
        ' shows its bin's code.
        Assert.Equal({"A01"}, clsBatchPickJobBatchBin.GetFML_BatchPickJobBatchBin(typJob.ID, typRead.StatusID, typConnection).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("BinLocationCode").ToString).ToArray)
        Dim rowCard As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ActivePickJobID], [StatusID] FROM [FML_BatchCard] WHERE [ID] = " & typCard.ID).Tables(0).Rows(0)
        ' The card now points at this job as its active pick job.
        Assert.Equal(typJob.ID, CLng(rowCard("ActivePickJobID")))
        ' Saving the pick job moves the card from Entered to In Progress.
        Assert.Equal(CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)), CLng(rowCard("StatusID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardSavesItsCompletionsWithTheirPartsAndUsedBatchesAndPutsTheRestOnOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        ' Paint and resin each get 500 in warehouse 3, so each has a stock row for on-order and
        ' committed quantities to land in.
        For Each lProductID As Long In {lPaint, lResin}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lProductID}}))
        Next
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' 200 of paint expected, 60 already made; 70 of resin lot R1 used so far.
        typCard.CompletionLines = {New cls_FML_BatchCardCompletion With {.ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 200, .ActualQty = 60, .CompletionDate = #1/6/2027 10:00:00 AM#, .SerialBatch = "B0001"}}
        ' The 60 made took 36 of the resin lot.
        typCard.CompletionLines(0).CompletionParts.Add(New cls_FML_BatchCardCompletePart With {.ProductID = lResin, .SerialBatch = "R1", .MixName = "Mix", .Quantity = 36})
        ' Parts used records 70 of lot R1 both used and picked, more than the 36 the completion
        ' part took.
        typCard.CompletionPartsUsed.Add(New cls_FML_BatchCardPartsUsed With {.ProductID = lResin, .SerialBatch = "R1", .MixName = "Mix", .UsedQty = 70, .PickedQty = 70})

        ' One insert saves the card together with its completion, completion parts and parts used.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))

        ' The completion's new ID is written back onto its object.
        Assert.True(typCard.CompletionLines(0).ID > 0)
        Dim dtCompletions As DataTable = clsBatchCardCompletion.GetBatchCardCompletions(typCard.ID, typConnection).Tables(0)
        Assert.Equal(1, dtCompletions.Rows.Count)
        ' Only the 60 made is a completion; the 140 still to come, 200 − 60, is what the on-order
        ' check expects.
        Assert.Equal(60.0, CDbl(dtCompletions.Rows(0)("ActualQty")))
        ' What is still to come of the paint is on order from manufacturing.
        Assert.Equal(140D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGOnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lPaint).Tables(0).Rows(0)(0)))
        ' Populate takes the parts-used rows as a view and returns a single object, here the one
        ' R1 row.
        Dim typUsed As cls_FML_BatchCardPartsUsed = clsBatchCardPartsUsed.Populate_FML_BatchCardPartsUsed(clsBatchCardPartsUsed.GetFML_BatchCardPartsUsed(typCard.ID, typConnection).Tables(0).DefaultView, typConnection)
        Assert.Equal("R1", typUsed.SerialBatch)
        Assert.Equal(70D, typUsed.UsedQty)
        ' Completion parts are read by the completion's ID, not the card's.
        Dim lstParts As List(Of cls_FML_BatchCardCompletePart) = clsBatchCardCompletePart.GetCompletionParts(typCard.CompletionLines(0).ID, typConnection)
        Assert.Equal({"R1"}, lstParts.Select(Function(p) p.SerialBatch).ToArray)
        Assert.Equal(36.0, lstParts(0).Quantity)
        ' BatchCardID is not set on the part in this test, yet it reads back as the card's ID.
        Assert.Equal(typCard.ID, lstParts(0).BatchCardID)
        ' The resin line's completed quantity takes the 70 from parts used, not the 36 on the
        ' completion part.
        Assert.Equal(70.0, CDbl(typConnection.dbcConnector.GetDataSet("SELECT [SOHStdQtyCompleted] FROM [FML_BatchCardLine] WHERE [BatchCardID] = " & typCard.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MultiProductBatchCardCountsEachProductsCompletionsAndPutsTheRestOnOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)
        Dim lWhite As Long = SeedProduct(typConnection, "WHITE")
        Dim lGrey As Long = SeedProduct(typConnection, "GREY")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        For Each lProductID As Long In {lWhite, lGrey, lResin}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lProductID}}))
        Next
        ' One mix made into 100 white and 50 grey; 30 white made so far.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lWhite, .Quantity = 150, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#, .MultipleProdFlag = YesNoType.Yes}
        ' One mix of 90 resin serves both colours.
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 90, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' With MultipleProdFlag Yes, each colour is a finished product row with its own estimate:
        ' 100 white and 50 grey, making up the card's 150.
        typCard.FinishedProducts.Add(New cls_FML_BatchCardProduct With {.ProductID = lWhite, .EstimatedQty = 100, .SOHEstimatedQty = 100})
        typCard.FinishedProducts.Add(New cls_FML_BatchCardProduct With {.ProductID = lGrey, .EstimatedQty = 50, .SOHEstimatedQty = 50})
        ' The only completion is 30 of white, with no EstimatedQty.
        typCard.CompletionLines = {New cls_FML_BatchCardCompletion With {.ProductID = lWhite, .WarehouseID = 3, .ActualQty = 30, .CompletionDate = #1/6/2027 10:00:00 AM#}}

        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))

        ' White was inserted before Grey, so ordering by ProductID puts White first.
        Dim dtProducts As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ProductID], [SOHCompletedQty] FROM [FML_BatchCardProduct] WHERE [BatchCardID] = " & typCard.ID & " ORDER BY [ProductID]").Tables(0)
        ' White's completed stock quantity is its 30; grey, with no completion, reads 0.
        Assert.Equal({30.0, 0.0}, dtProducts.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("SOHCompletedQty"))).ToArray)
        ' What is still to come of each colour is on order from manufacturing.
        Dim dtStock As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [MFGOnOrderQty] FROM [WMS_ProdWH] WHERE [ProductID] IN (" & lWhite & ", " & lGrey & ") ORDER BY [ProductID]").Tables(0)
        ' Each colour's on-order quantity is its own estimate less what was made: 100 − 30 = 70
        ' white and 50 − 0 = 50 grey, not the card's 150 less 30.
        Assert.Equal({70D, 50D}, dtStock.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickJobReservesPackageNumbersForTheCardsPallets()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lResin}}))
        ' Paint is made in litres and goes on pallets of 100, the pallet being the unit of the master unit type; three package numbers are free.
        Dim lMasterTypeID As Long = clsParamVar.GetID(typConnection, "UOM_TYPE", eUOMType.Pallet, ManageParameters.ReturnTypes.NumField1)
        ' lUnits(1) declares two elements, at indices 0 and 1.
        Dim lUnits(1) As Long
        For i As Integer = 0 To 1
            ' Index 0 makes L with unit type 0, and index 1 makes PLT with the master type; the
            ' inline arrays pick each iteration's values.
            Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UNIT_OF_MEASURE', @Code, @Code, @TypeID)", New Hashtable From {{"@Code", {"L", "PLT"}(i)}, {"@TypeID", {0L, lMasterTypeID}(i)}}))
            lUnits(i) = dbc.Identity
            ' The paint converts at 1 per litre and 100 per pallet.
            Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, @Qty)", New Hashtable From {{"@ProductID", lPaint}, {"@UOMID", lUnits(i)}, {"@Qty", {1, 100}(i)}}))
        Next
        ' Each package number is added with the Available status ID.
        Dim lAvailableID As Long = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection, ManageParameters.ReturnTypes.ID))
        For Each sNumber As String In {"PN1", "PN2", "PN3"}
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PackageNumber] ([PackageNumber], [StatusID]) VALUES (@Number, @StatusID)", New Hashtable From {{"@Number", sNumber}, {"@StatusID", lAvailableID}}))
        Next
        ' The card's 200 are in litres, the unit made at index 0.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .UOMID = lUnits(0), .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        ' _BatchCard hands the job the saved card, and _ReservePackageNumbers True asks it to
        ' reserve numbers when inserted.
        Dim typJob As New cls_FML_BatchPickJob With {.BatchCardID = typCard.ID, .WarehouseID = 3, .PickDate = #1/6/2027#, .PickQty = 200, ._BatchNumber = typCard.BatchNumber,
                                                     ._BatchCard = typCard, ._ReservePackageNumbers = True}
        typJob.PickJobLines.Add(New cls_FML_BatchPickJobLine With {.LineNumber = "1", .ProductID = lResin, .MixName = "Mix", .Quantity = 120, .SOHQuantity = 120, .NeededQty = 120, .NeededSOHQty = 120, ._UOMConvQty = 1})

        ' The product's units are cached for the process by product ID: another test's product of that ID is dropped.
        clsProdAltUOM.ClearProdAltUOMCache(typConnection)
        ' Both flags are False, as in the other pick job test.
        Assert.True(clsBatchPickJob.InsertFML_BatchPickJob(typJob, False, False, typConnection))

        ' Two pallets: two numbers are reserved for the card, one stays free.
        Dim lReservedID As Long = CLng(clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Reserved, typConnection, ManageParameters.ReturnTypes.ID))
        ' 200 litres at 100 a pallet makes 2 pallets, so two package rows are expected for the
        ' card, each with a number now Reserved.
        Dim dtReserved As DataTable = dbc.GetDataSet("SELECT N.[StatusID] FROM [FML_BatchCardPackage] P INNER JOIN [WMS_PackageNumber] N ON N.[ID] = P.[PackageNumberID] WHERE P.[BatchCardID] = " & typCard.ID).Tables(0)
        Assert.Equal({lReservedID, lReservedID}, dtReserved.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray)
        ' Three free numbers less the two reserved leaves 1 Available.
        Assert.Equal(1, clsPackageNumber.GetAvailablePackageNumbers(0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A card for 200 of paint in a warehouse whose work in progress is bin WIP (lBins(1)), with a pick job for 120 of resin from lot R1
    ''' in bin A01 (lBins(0), 500 there), issued unless bIssue is False. Seeds the batch pick job statuses. Returns the job.
    ''' </summary>
    Private Shared Function SeedIssuedResinPick(typConnection As clsConnectionVars, ByRef lResin As Long, ByRef lBins() As Long, ByRef typCard As cls_FML_BatchCard, Optional bIssue As Boolean = True) As cls_FML_BatchPickJob
        ' dbc is the connector used by every seed step below, and each Identity read follows its
        ' own insert on it.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lEnteredID As Long = SeedBatchCardSetup(typConnection)

        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        lResin = SeedProduct(typConnection, "RESIN")
        ' ReDim gives the caller's array two elements, 0 for A01 and 1 for WIP, whatever was
        ' passed in.
        ReDim lBins(1)
        For i As Integer = 0 To 1
            ' The bins are made before the warehouse because the warehouse row needs the WIP bin's
            ' ID; the bins get their warehouse once it exists.
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code]) VALUES (@Code)", New Hashtable From {{"@Code", {"A01", "WIP"}(i)}}))
            lBins(i) = dbc.Identity
        Next
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [WIPBinLocationID]) VALUES ('MAIN', 'Main', @WIP)", New Hashtable From {{"@WIP", lBins(1)}}))
        Dim lWarehouseID As Long = dbc.Identity
        ' The UPDATE has no WHERE, so every row in WMS_BinLocation gets this warehouse, the two
        ' just added included.
        Assert.True(dbc.ExecSQL("UPDATE [WMS_BinLocation] SET [WarehouseID] = @WH", New Hashtable From {{"@WH", lWarehouseID}}))
        ' The warehouse stock row of 500 matches the one lot row below.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, @WH, 500)", New Hashtable From {{"@ProductID", lResin}, {"@WH", lWarehouseID}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, @WH, 'R1', @BinID, 500)",
                                New Hashtable From {{"@ProductID", lResin}, {"@WH", lWarehouseID}, {"@BinID", lBins(0)}}))
        ' This lot row's ID is what the pick's lot line draws against.
        Dim lBatchBinID As Long = dbc.Identity
        typCard = New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = lWarehouseID, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        ' The job starts at PickGenerated, the status the cancel test cancels from.
        Dim typJob As New cls_FML_BatchPickJob With {.BatchCardID = typCard.ID, .WarehouseID = lWarehouseID, .PickDate = #1/6/2027#, .PickQty = 200, ._BatchNumber = typCard.BatchNumber,
                                                     .StatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated)}
        ' The resin is picked in kilograms, its stock unit.
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, 9, 1)", New Hashtable From {{"@ProductID", lResin}}))
        ' ProductUOMID takes the Identity of the ProdAltUOM row just inserted for unit 9, with a
        ' conversion of 1.
        typJob.PickJobLines.Add(New cls_FML_BatchPickJobLine With {.LineNumber = "1", .ProductID = lResin, .ProductUOMID = dbc.Identity, .MixName = "Mix", .Quantity = 120, .SOHQuantity = 120, .NeededQty = 120, .NeededSOHQty = 120, ._UOMConvQty = 1})
        typJob.PickJobLines(0).BatchBinLines.Add(New cls_FML_BatchPickJobBatchBin With {.SerialBatch = "R1", .BinLocationID = lBins(0), .ProdWHBatchBinID = lBatchBinID, .Quantity = 120})
        ' The first save stores the job at PickGenerated.
        Assert.True(clsBatchPickJob.InsertFML_BatchPickJob(typJob, False, False, typConnection))

        ' With bIssue False, the job is returned still generated, which the cancel test needs.
        If Not bIssue Then Return typJob
        ' The picker confirms the pick.
        typJob.StatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.Issued)
        ' The job is saved again with the Issued status, passing True as the first flag where the
        ' insert passed False; the next test checks that the lot has moved.
        Assert.True(clsBatchPickJob.UpdateFML_BatchPickJob(typJob, True, False, typConnection))
        Return typJob
    End Function

    ''' <summary>A product's stock in a bin, over all its lots.</summary>
    Private Shared Function StockInBin(typConnection As clsConnectionVars, lProductID As Long, lBinID As Long) As Decimal
        ' ISNULL makes a SUM over no rows read 0, since CDec throws on the DBNull an empty SUM
        ' gives; this is how an emptied WIP bin reads 0.
        Return CDec(typConnection.dbcConnector.GetDataSet("SELECT ISNULL(SUM([SOHQty]), 0) FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = @ProductID AND [BinLocationID] = @BinID",
                                                          New Hashtable From {{"@ProductID", lProductID}, {"@BinID", lBinID}}).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub IssuedBatchPickJobMovesTheLotIntoWorkInProgressAndLogsItAsUsed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long, lBins() As Long = Nothing, typCard As cls_FML_BatchCard = Nothing

        Dim typJob As cls_FML_BatchPickJob = SeedIssuedResinPick(typConnection, lResin, lBins, typCard)

        ' 500 − 120 = 380 stays in A01.
        Assert.Equal(380D, StockInBin(typConnection, lResin, lBins(0)))
        ' The 120 issued now sits in the warehouse's WIP bin.
        Assert.Equal(120D, StockInBin(typConnection, lResin, lBins(1)))
        Dim typUsed As cls_FML_BatchCardPartsUsed = clsBatchCardPartsUsed.Populate_FML_BatchCardPartsUsed(clsBatchCardPartsUsed.GetFML_BatchCardPartsUsed(typCard.ID, typConnection).Tables(0).DefaultView, typConnection)
        Assert.Equal("R1", typUsed.SerialBatch)
        ' Parts used records the lot and the 120 picked.
        Assert.Equal(120D, typUsed.PickedQty)
        Dim rowCard As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ActivePickJobID], [PickedQty] FROM [FML_BatchCard] WHERE [ID] = " & typCard.ID).Tables(0).Rows(0)
        ' Issuing clears the card's active pick job back to 0.
        Assert.Equal(0L, CLng(rowCard("ActivePickJobID")))
        ' The card's PickedQty is the job's PickQty of 200 paint, not the 120 of resin.
        Assert.Equal(200.0, CDbl(rowCard("PickedQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A further issue of 400 from the 380 left, where stock may not go negative, fails and leaves the bin as it was.
        Dim typMore As New cls_FML_BatchPickJob With {.BatchCardID = typCard.ID, .WarehouseID = typJob.WarehouseID, .PickDate = #1/7/2027#, .PickQty = 200, ._BatchNumber = typCard.BatchNumber, .StatusID = typJob.StatusID}
        ' 400 is asked for against the 380 left in A01, through the same unit and lot row as the
        ' first job.
        typMore.PickJobLines.Add(New cls_FML_BatchPickJobLine With {.LineNumber = "1", .ProductID = lResin, .ProductUOMID = typJob.PickJobLines(0).ProductUOMID, .MixName = "Mix", .Quantity = 400, .SOHQuantity = 400, .NeededQty = 400, .NeededSOHQty = 400, ._UOMConvQty = 1})
        typMore.PickJobLines(0).BatchBinLines.Add(New cls_FML_BatchPickJobBatchBin With {.SerialBatch = "R1", .BinLocationID = lBins(0), .ProdWHBatchBinID = typJob.PickJobLines(0).BatchBinLines(0).ProdWHBatchBinID, .Quantity = 400})
        ' This insert passes True as its first flag, unlike the first job's insert, and is
        ' expected to fail.
        Assert.False(clsBatchPickJob.InsertFML_BatchPickJob(typMore, True, False, typConnection))
        ' A01 still holds 380, so nothing of the failed issue stays.
        Assert.Equal(380D, StockInBin(typConnection, lResin, lBins(0)))
    End Sub

    <Fact>
    Public Sub CancelledPickJobReleasesItsBinsAndPutsTheCardBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long, lBins() As Long = Nothing, typCard As cls_FML_BatchCard = Nothing
        ' With bIssue False, the job is left generated, not issued.
        Dim typJob As cls_FML_BatchPickJob = SeedIssuedResinPick(typConnection, lResin, lBins, typCard, bIssue:=False)

        ' Cancelling takes only the job's ID.
        Assert.True(clsBatchPickJob.CancelBatchPickJob(typJob.ID, typConnection))

        ' The lot's reservation in A01 drops back to 0.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBins(0)).Tables(0).Rows(0)(0)))
        Dim rowCard As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ActivePickJobID], [StatusID] FROM [FML_BatchCard] WHERE [ID] = " & typCard.ID).Tables(0).Rows(0)
        Assert.Equal(0L, CLng(rowCard("ActivePickJobID")))
        ' The card returns to Entered, with no active pick job.
        Assert.Equal(CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)), CLng(rowCard("StatusID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The job is gone: a second cancel finds nothing.
        Assert.False(clsBatchPickJob.CancelBatchPickJob(typJob.ID, typConnection))
        ' The second cancel returns False and logs a message; the history, trimmed, ends with
        ' clsBatchPickJob_1.
        Assert.EndsWith("clsBatchPickJob_1", typConnection.chlHandler.GetMessageHistory().Trim)
    End Sub

    <Fact>
    Public Sub ReversedPickPutsTheLotBackAndReservesItAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long, lBins() As Long = Nothing, typCard As cls_FML_BatchCard = Nothing
        Dim typJob As cls_FML_BatchPickJob = SeedIssuedResinPick(typConnection, lResin, lBins, typCard)

        ' Reversing takes only the issued job's ID.
        Assert.True(clsBatchPickJob.ReversePick(typJob.ID, typConnection))

        ' 380 + 120 = 500 is back in A01, and the WIP bin is empty again.
        Assert.Equal(500D, StockInBin(typConnection, lResin, lBins(0)))
        Assert.Equal(0D, StockInBin(typConnection, lResin, lBins(1)))
        ' The lot's 120 is reserved again, as it was before the issue.
        Assert.Equal(120D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [ReservedQty] FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = " & lBins(0)).Tables(0).Rows(0)(0)))
        ' The job is open again; the card has nothing picked and the job is its active one.
        Assert.Equal(clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", eBatchPickJobStatus.PickGenerated), clsBatchPickJob.GetFML_BatchPickJob(typJob.ID, typConnection).StatusID)
        Dim rowCard As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ActivePickJobID], [PickedQty] FROM [FML_BatchCard] WHERE [ID] = " & typCard.ID).Tables(0).Rows(0)
        ' The card points at this job once more.
        Assert.Equal(typJob.ID, CLng(rowCard("ActivePickJobID")))
        ' PickedQty goes back from 200 to 0.
        Assert.Equal(0.0, CDbl(rowCard("PickedQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
