' Most tests here make one manufacturing change through the business classes, then check what the
' change carried into other records: replaced formula lines and their needs, rollback of a whole
' replace run, routing change detection, shift reporting days, child card locks, container and
' floor plan edits, stock moved by an issued pick job, master batch regeneration, batch card
' commitments and the wastage cache. Each test opens its own connection with TestDatabase.Connect
' and builds its rows with helpers from FormulaTests, MasterBatchTests and MfgJobTests or with SQL
' through dbcConnector. Results are read back through the classes' getters or plain SELECTs. Most
' tests end by requiring an empty message history, so any message raised on the way fails them.
Imports DBConnector

''' <summary>Manufacturing records changed, and what follows from the change: a raw material replaced in the formulas that use it, routings, shifts, master batches, pick jobs, batch cards and wastage, on the stand-in database.</summary>
Partial Public Class ManufacturingChangeTests

    ''' <summary>
    ''' The replace is driven by a DataView shaped like the replace screen's grid. The test then
    ''' checks that the formula lines, the wastage row and the computed needs all moved to the new
    ''' product.
    ''' </summary>
    <Fact>
    Public Sub RawMaterialIsReplacedInTheFormulaThatUsesItAndItsNeedsFollow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT"), lNewResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN2")
        ' The last argument, 5, is the resin line's wastage percent. The wastage assertion below
        ' shows that this percent is carried over to the new resin.
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)
        ' The formula's resin line, as the replace screen lists it, ticked.
        Dim dtLines As New DataTable
        ' Every column is typed Long, so ShouldReplace holds 1 rather than a Boolean, and
        ' ChildFormulaID holds 0.
        For Each sColumn As String In {"FormulaID", "ShouldReplace", "LineProductID", "ChildFormulaID"}
            dtLines.Columns.Add(sColumn, GetType(Long))
        Next
        ' The values follow the column order above: this formula, ticked, its resin line and
        ' ChildFormulaID 0.
        dtLines.Rows.Add(typFormula.ID, 1, lResin, 0)

        ' A True result here, together with the empty message history at the end, means the one
        ' ticked formula was rewritten without any message.
        Assert.True(New clsFormula().ReplaceFormulaProducts(lResin, 0, lNewResin, 0, dtLines.DefaultView, False, False, False, typConnection))

        ' The formula is read fresh from the table rather than through typFormula, so the
        ' assertions see what the replace stored and not the object in memory.
        Dim typRead As cls_FML_Formula = clsFormula.GetFML_Formula(typFormula.ID, typConnection)
        ' Lines with ProductID 0 are dropped and the new resin is sorted first, so the comparison
        ' holds whatever order the lines are stored in. The old resin must be absent from the
        ' result.
        Assert.Equal({lNewResin, lSolvent}, typRead.FormulaLines.Where(Function(l) l.ProductID > 0).Select(Function(l) l.ProductID).OrderBy(Function(l) If(l = lNewResin, 0, 1)).ToArray)
        ' The wastage row is looked up by formula, finished product and the new resin, so a result
        ' of 5 shows that the resin line's wastage followed the product swap.
        Assert.Equal(5D, clsFML_Wastage.GetFML_Wastage(typFormula.ID, lPaint, lNewResin, typConnection).Wastage)
        ' 200 of paint now need 120 of the new resin and 5% over it, and 80 of solvent.
        Dim dicNeeded As Dictionary(Of Long, Decimal) = clsFormula.GetRawMaterialQuantities(lPaint, 200, typFormula.UOMID, typFormula.ID, typConnection)
        ' Worked: 120 × (1 + 5/100) = 126, so the wastage is added on top of the formula quantity
        ' of the new resin.
        Assert.Equal(126D, dicNeeded(lNewResin))
        ' The solvent has no wastage row from the helper, so its 80 is not raised.
        Assert.Equal(80D, dicNeeded(lSolvent))
        ' The old resin is gone from the needs altogether; it is not kept with a zero quantity.
        Assert.False(dicNeeded.ContainsKey(lResin))
        ' Any message raised along the way would land in this history and fail the check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two versions of the same paint formula use the same resin, and the replace has to succeed on
    ''' both of them or on neither.
    ''' </summary>
    <Fact>
    Public Sub RawMaterialReplaceThatCannotSaveOneFormulaSavesNoneOfThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT"), lNewResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN2")
        Dim typOld As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)
        ' Both versions are built by the same helper with the same arguments, so they differ only
        ' in ID and in the flags that the SQL below sets.
        Dim typNew As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)
        ' The older version is the default but switched off while the newer one is active, so it cannot be saved.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_Formula] SET [DefaultEntry] = 1, [Active] = 0 WHERE [ID] = " & typOld.ID))
        Dim dtLines As New DataTable
        For Each sColumn As String In {"FormulaID", "ShouldReplace", "LineProductID", "ChildFormulaID"}
            dtLines.Columns.Add(sColumn, GetType(Long))
        Next
        ' The older version is listed first. Whatever order the rows are handled in, the
        ' assertions below require the newer version to be left unchanged.
        dtLines.Rows.Add(typOld.ID, 1, lResin, 0)
        dtLines.Rows.Add(typNew.ID, 1, lResin, 0)

        ' False is the result of the whole run, not of the first formula alone. No message check
        ' follows this call.
        Assert.False(New clsFormula().ReplaceFormulaProducts(lResin, 0, lNewResin, 0, dtLines.DefaultView, False, False, False, typConnection))

        ' The run is rolled back as a whole: the newer formula keeps its resin too.
        Assert.Contains(lResin, clsFormula.GetFML_Formula(typNew.ID, typConnection).FormulaLines.Select(Function(l) l.ProductID))
        ' Both sides are checked, the old resin still present and the new one absent, so a partly
        ' written line list would fail one of the two assertions.
        Assert.DoesNotContain(lNewResin, clsFormula.GetFML_Formula(typNew.ID, typConnection).FormulaLines.Select(Function(l) l.ProductID))
    End Sub

    <Fact>
    Public Sub RoutingIsSeenChangedAndSavedWithItsNewHours()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG")
        ' The BOM is inserted first because the routing's BOMID needs the ID that the insert
        ' generates.
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 3, .Notes = "Cut, then fix"}
        ' There is one operation: four legs at one fabrication hour, inside a routing budget of
        ' three hours for a batch of one.
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Cut the legs", .ProductID = lLeg, .Quantity = 4, .FabricationHours = 1}}
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))

        ' Read back twice: the copy being edited takes longer cutting and a larger budget.
        Dim typOriginal As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Dim typEdit As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        ' Nothing has been edited yet, so no change is reported. This guards the later True
        ' results against a comparison that always returns True.
        Assert.False(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 2, False, typConnection))
        typEdit.BudgetHours = 4
        typEdit.OperationLines(0).FabricationHours = 1.5
        ' After the two edits, a change is reported with 0 and False here, and with 2 and True on
        ' the next line.
        Assert.True(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 0, False, typConnection))
        ' Order matters: this call with True is what makes the next comparison return False, so
        ' swapping the two lines would fail the test.
        Assert.True(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 2, True, typConnection))
        ' Taken over, the original no longer differs.
        Assert.False(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 2, False, typConnection))

        ' The header budget and the operation hours are both read back below, so one update saves
        ' the header and its operation lines together.
        Assert.True(clsRoutingDetail.UpdateMFG_RoutingDetail(typEdit, typConnection))
        Dim typRead As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Assert.Equal(4.0, typRead.BudgetHours)
        ' CDbl makes the array a Double array, so it compares with the 1.5 literal.
        Assert.Equal({1.5}, typRead.OperationLines.Select(Function(o) CDbl(o.FabricationHours)).ToArray)
        ' No DefaultEntry was set on the routing object, yet after the insert and the update it
        ' reads back as Yes.
        Assert.Equal(YesNoType.Yes, typRead.DefaultEntry)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NightShiftReportsItsHoursOnTheDayAfterItStarts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Nights from Sunday to Thursday, and Fridays only, each reported on the next day.
        Dim typWeek As New cls_Shift With {.Code = "NIGHT", .Name = "NIGHT", .StartTime = #1/1/1900 10:00:00 PM#, .EndTime = #1/1/1900 6:00:00 AM#, .Active = YesNoType.Yes, .SpanMidnightFlag = YesNoType.Yes, .ReportingDateAdjust = 1,
            .SundayFlag = YesNoType.Yes, .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes}
        ' Only FridayFlag is set on this shift; every other day flag keeps its default value.
        Dim typFriday As New cls_Shift With {.Code = "FRINIGHT", .Name = "FRINIGHT", .StartTime = #1/1/1900 10:00:00 PM#, .EndTime = #1/1/1900 6:00:00 AM#, .Active = YesNoType.Yes, .SpanMidnightFlag = YesNoType.Yes, .ReportingDateAdjust = 1,
            .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typWeek, typConnection))
        ' Identity is read straight after each insert, before the next insert replaces it.
        Dim lWeekID As Long = typConnection.dbcConnector.Identity
        Assert.True(clsShift.InsertShift(typFriday, typConnection))
        Dim lFridayID As Long = typConnection.dbcConnector.Identity

        Dim typWeekRead As cls_Shift = clsShift.GetShift(lWeekID, typConnection)
        ' A run of consecutive reporting days is described as a range.
        Assert.Equal("Monday to Friday", clsShift.DescribeShiftReportingDaysOfWeek(typWeekRead, typConnection))
        ' A single reporting day is described with the word "only".
        Assert.Equal("Saturday only", clsShift.DescribeShiftReportingDaysOfWeek(clsShift.GetShift(lFridayID, typConnection), typConnection))
        ' Started on the same days, read with no adjustment it reports on the days it starts.
        typWeek.ReportingDateAdjust = 0
        ' The ID is taken from the Identity read earlier, so that UpdateShift addresses the stored
        ' row.
        typWeek.ID = lWeekID
        Assert.True(clsShift.UpdateShift(typWeek, typConnection))
        ' With no adjustment, the days are listed one by one, comma-separated without spaces, with
        ' Monday first and Sunday last.
        Assert.Equal("Mon,Tue,Wed,Thu,Sun", clsShift.DescribeShiftReportingDaysOfWeek(clsShift.GetShift(lWeekID, typConnection), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchIsHeldBackWhileOneOfItsCardsIsLocked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        ' NewMasterBatch returns the master batch and sets lResin by reference. Its cards include
        ' one of quantity 100, which the SELECT below relies on.
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' The lock type is the NumField1 of the RECORD_LOCK_TYPE parameter for FML_BatchCard. The
        ' same ID is used both to take the lock and to check for it.
        Dim lCardLockID As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.FML_BatchCard, ManageParameters.ReturnTypes.NumField1)
        ' With no lock yet, the check passes and raises no message, as the next line confirms.
        Assert.True(clsMasterBatch.CheckChildBatchLocks(clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection), lCardLockID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Another screen has the 100 card open.
        Dim rowCard As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ID], [BatchNumber] FROM [FML_BatchCard] WHERE [Quantity] = 100").Tables(0).Rows(0)
        ' The lock is taken on the card's ID, with its batch number as the lock text. The master
        ' batch itself stays unlocked.
        Assert.True(clsRecordLock.LockRecord(lCardLockID, CLng(rowCard("ID")), typConnection, rowCard("BatchNumber").ToString))

        ' The master batch is read again so that the check walks its current cards. One locked
        ' card is enough to make the check fail.
        Assert.False(clsMasterBatch.CheckChildBatchLocks(clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection), lCardLockID, typConnection))
        ' The refusal is reported through this message key as well as through the False result.
        Assert.Contains("clsMasterBatch_RecordsLocked", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulasContainerIsSwappedForAnother()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        ' ContainerLines = {} gives the insert an empty line list rather than Nothing.
        Dim typDrum As New cls_FML_Container With {.Code = "D20", .Description = "20 litre drum", .Capacity = 20, .Type = "Drum", .ProductID = FormulaTests.SeedProduct(typConnection, "DRUM20"), .Active = 1, .ContainerLines = {}}
        Dim typPail As New cls_FML_Container With {.Code = "P4", .Description = "4 litre pail", .Capacity = 4, .Type = "Pail", .ProductID = FormulaTests.SeedProduct(typConnection, "PAIL4"), .Active = 1, .ContainerLines = {}}
        Assert.True(clsContainer.InsertFML_Container(typDrum, typConnection))
        Assert.True(clsContainer.InsertFML_Container(typPail, typConnection))
        ' Only the drum is linked, so the formula starts with exactly one container.
        Assert.True(clsFormulaContainer.InsertFML_FormulaContainer(New cls_FML_FormulaContainer With {.FormulaID = typFormula.ID, .ContainerID = typDrum.ID}, typConnection))

        ' The formula's drum, found by the formula, is swapped for the pail.
        Dim typLink As cls_FML_FormulaContainer = clsFormulaContainer.GetFML_FormulaContainer(" WHERE FML_FormulaContainer.FormulaID = " & typFormula.ID, typConnection)
        Assert.Equal(typDrum.ID, typLink.ContainerID)
        typLink.ContainerID = typPail.ID
        ' The link row is updated in place and keeps its ID.
        Assert.True(clsFormulaContainer.UpdateFML_FormulaContainer(typLink, typConnection))

        Assert.Equal(typPail.ID, clsFormulaContainer.GetFML_FormulaContainer(" WHERE FML_FormulaContainer.FormulaID = " & typFormula.ID, typConnection).ContainerID)
        ' There is still one row for the formula, so the swap replaced the link rather than adding
        ' a second one.
        Assert.Equal(1, clsFormulaContainer.GetFormulaContainers(typFormula.ID, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FloorPlanIsRenamedAndSwitchedOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsMFGFloorPlan.InsertMFG_FloorPlan(New cls_MFG_FloorPlan With {.Code = "FP-2", .Description = "Two berth", .SecondDescription = "Rear bed", .Active = 1}, typConnection))
        ' The insert's new ID comes from the connector's Identity and is converted to Long for the
        ' getter.
        Dim typPlan As cls_MFG_FloorPlan = clsMFGFloorPlan.GetMFG_FloorPlan(CLng(typConnection.dbcConnector.Identity), typConnection)

        typPlan.Description = "Two berth, island bed"
        typPlan.Active = 0
        ' The whole object is written back, and SecondDescription, which is not touched here, has
        ' to survive the update.
        Assert.True(clsMFGFloorPlan.UpdateMFG_FloorPlan(typPlan, typConnection))

        Dim typRead As cls_MFG_FloorPlan = clsMFGFloorPlan.GetMFG_FloorPlan(typPlan.ID, typConnection)
        Assert.Equal("Two berth, island bed", typRead.Description)
        Assert.Equal("Rear bed", typRead.SecondDescription)
        Assert.Equal(0, CInt(typRead.Active))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub IssuedPickJobMovesItsPartsToWorkInProgressAndCountsThemOnTheJob()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The job status is the NumField1 of the MFG_JOB_STATUS parameter for Scheduled.
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = FormulaTests.SeedProduct(typConnection, "FRAME"), lTube As Long = FormulaTests.SeedProduct(typConnection, "TUBE")
        ' The tube's first alternative unit row is used as the pick line's unit.
        Dim lTubeUnitID As Long = CLng(dbc.GetDataSet("SELECT [ID] FROM [ProdAltUOM] WHERE [ProductID] = " & lTube).Tables(0).Rows(0)(0))
        Dim typJob As cls_MFG_Job = MfgJobTests.NewJob(lFrame, lTube, lScheduledID)
        ' The job is inserted before the pick because the pick needs the job's ID and number.
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' 100 tubes of lot T1 in bin A01 of a warehouse whose work in progress is bin WIP.
        Dim lBins(1) As Long
        For i As Integer = 0 To 1
            ' A01 is inserted first, so it gets the lower ID and sorts first in the ordered SELECT
            ' below.
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code]) VALUES (@Code)", New Hashtable From {{"@Code", {"A01", "WIP"}(i)}}))
            lBins(i) = dbc.Identity
        Next
        ' The warehouse names the WIP bin as its work-in-progress bin, and that is where the
        ' pick's tubes end up.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description], [WIPBinLocationID]) VALUES ('MAIN', 'Main', @WIP)", New Hashtable From {{"@WIP", lBins(1)}}))
        Dim lWarehouseID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, @WH, 100)", New Hashtable From {{"@ProductID", lTube}, {"@WH", lWarehouseID}}))
        ' Stock is set at two levels, the warehouse total and the lot in its bin, each at 100 for
        ' principal -1.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [Serial_Batch], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, @WH, 'T1', @BinID, 100)",
                                New Hashtable From {{"@ProductID", lTube}, {"@WH", lWarehouseID}, {"@BinID", lBins(0)}}))
        ' The ID of the lot-in-bin row is handed to the pick's lot line, so the pick draws from
        ' this row.
        Dim lBatchBinID As Long = dbc.Identity
        Dim typPick As New cls_MFG_PickJob With {.JobID = typJob.ID, ._JobNumber = typJob.JobNumber, .WarehouseID = lWarehouseID, .PickDate = #3/2/2027#, .PickQty = 10,
                                              .StatusID = CLng(clsPickJobStatusVar.GetValue(eBatchPickJobStatus.Issued, typConnection))}
        typPick.PickJobLines.Add(New cls_MFG_PickJobLine With {.LineNumber = "1", .ProductID = lTube, .ProductUOMID = lTubeUnitID, .Quantity = 40, .SOHQuantity = 40})
        ' The screen's view of what the job still needs: 40 tubes.
        Dim dtOutstanding As New DataTable
        dtOutstanding.Columns.Add("ProductID", GetType(Long))
        dtOutstanding.Columns.Add("Quantity", GetType(Decimal))
        dtOutstanding.Rows.Add(lTube, 40D)
        ' The outstanding view has to be set before the insert. It gives the job's remaining need
        ' for tubes, 40.
        typPick._dtvOutstanding = dtOutstanding.DefaultView
        ' The lot line ties the 40 tubes to lot T1 in bin A01 through the lot-in-bin row's ID.
        typPick.PickJobLines(0).BatchBinLines.Add(New cls_MFG_PickJobBatchBin With {.ProductID = lTube, .SerialBatch = "T1", .BinLocationID = lBins(0), .ProdWHBatchBinID = lBatchBinID, .Quantity = 40, .SOHQuantity = 40})

        ' If the insert fails, the message history is shown as the assertion's message, so the
        ' reason for the refusal appears in the test output.
        Assert.True(New clsPickJob(typConnection).InsertMFG_PickJob(typPick, True, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' 40 tubes leave A01 for work in progress; the job counts its 10 frames picked and has no pick open.
        Dim dtBins As DataTable = dbc.GetDataSet("SELECT [BinLocationID], [SOHQty] FROM [WMS_ProdWHBatchBin] WHERE [ProductID] = " & lTube & " ORDER BY [BinLocationID]").Tables(0)
        ' Worked: 100 − 40 = 60 stays in A01 and 40 arrives in WIP, listed in bin ID order.
        Assert.Equal({60D, 40D}, dtBins.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SOHQty"))).ToArray)
        Dim rowJob As DataRow = dbc.GetDataSet("SELECT [PickedQty], [ActivePickJobID] FROM [MFG_Job] WHERE [ID] = " & typJob.ID).Tables(0).Rows(0)
        ' PickedQty takes the pick's PickQty of 10, not the 40 tubes. ActivePickJobID is back to
        ' 0.
        Assert.Equal({10D, 0D}, {CDec(rowJob("PickedQty")), CDec(rowJob("ActivePickJobID"))})
        Dim dtUsed As DataTable = New clsMFGJobPartsUsed(typConnection).GetJobPartsUsed(typJob.ID).Tables(0)
        ' There is exactly one parts-used row, and it carries lot T1.
        Assert.Equal("T1", Assert.Single(dtUsed.Rows.Cast(Of DataRow)).Item("SerialBatch").ToString)
        ' Two stock transactions carry the pick's ID as their ReferenceID.
        Assert.Equal(2L, CLng(dbc.GetDataSet("SELECT COUNT(*) FROM [WMS_StockTransaction] WHERE [ReferenceID] = " & typPick.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchWithWorkDoneIsRaisedByAnExtraCardAndNoted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' 50 of the 200 card are made.
        Dim lCardID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_BatchCard] WHERE [Quantity] = 200").Tables(0).Rows(0)(0))
        ' The completion row is written by SQL, which gives the card work done without going
        ' through a completion call.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WarehouseID], [WorkCentreID], [ShiftID], [CompletionDate], [EstimatedQty], [ActualQty], [UOMID], [ProductCost], [IsReversed], [ReverseCompletionID], [GradeID], [PackageNumberID], [PackageDetailImportID]) " &
                                                       "VALUES (@CardID, @ProductID, 3, 0, 0, '2027-02-01T11:00:00', 50, 50, 0, 0, 0, 0, 0, 0, 0)",
                                                       New Hashtable From {{"@CardID", lCardID}, {"@ProductID", typMaster.ProductID}}))

        ' Read back with its cards, the master batch is raised to 400.
        Dim typRead As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, True)
        ' This flag comes from the completion inserted above, and it is checked before the
        ' quantity is raised.
        Assert.True(typRead._ChildHasAnyCompletions)
        typRead.Quantity = 400
        ' The master batch's own ID is passed as the third argument. If the update fails, the
        ' message history is shown as the assertion's message.
        Assert.True(clsMasterBatch.UpdateFML_MasterBatch(typRead, Nothing, typRead.ID, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The cards are kept and a third covers the 100 more; the notes say why.
        Dim dtCards As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ID], [Quantity] FROM [FML_BatchCard] WHERE [MasterBatchID] = " & typMaster.ID & " AND [StatusID] <> " & CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID))).Tables(0)
        ' The cards that remain add up to the new quantity of 400.
        Assert.Equal(400D, dtCards.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("Quantity"))))
        ' The card with work done keeps its ID, so it was not cancelled and made again.
        Assert.Contains(lCardID, dtCards.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))))
        Dim typAgain As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection)
        Assert.Equal(400.0, typAgain.Quantity)
        ' EndsWith is used because the regeneration note is added after whatever notes were
        ' already there.
        Assert.EndsWith("Regenerated batch Quantity from 300 to 400", typAgain.Notes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardChangedMovesItsCommitmentAndIsLogged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Entered status ID is used as the card's StatusID.
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' The resin already has 10 committed before the card exists, and that 10 must survive the
        ' change.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty], [MFGCommittedQty]) VALUES (-1, @ProductID, 3, 500, 10)", New Hashtable From {{"@ProductID", lResin}}))
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .EnteredDate = #1/5/2027#}
        ' 120 of resin in kilograms, its stock unit.
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lResin).Tables(0).Rows(0)(0))
        ' With a conversion of 1, the committed amounts below equal the line quantities.
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .UOMID = lKG, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        ' The card gets an empty process-line list rather than Nothing.
        typCard.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))

        ' Read back in full, the card is raised to 250 of paint and 150 of resin.
        Dim typEdit As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(typCard.ID, typConnection, True)
        typEdit.Quantity = 250
        typEdit.BatchLines(0).StdQuantity = 150
        ' As on the insert, Nothing is passed as the second argument. If the update fails, the
        ' message history is shown as the assertion's message.
        Assert.True(clsBatchCard.UpdateFML_BatchCard(typEdit, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal(250.0, clsBatchCard.GetFML_BatchCard(typCard.ID, typConnection).Quantity)
        ' The 120 committed before is given back and the 150 committed: 10 + 150.
        Assert.Equal(160D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)(0)))
        Dim dtHistory As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ActionType] FROM [FML_BatchCardHistory] WHERE [BatchCardID] = " & typCard.ID & " ORDER BY [ID]").Tables(0)
        ' The history holds exactly two rows in ID order: Created from the insert and Updated from
        ' the update.
        Assert.Equal({CInt(eBatchCardHistoryAction.Created), CInt(eBatchCardHistoryAction.Updated)}, dtHistory.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WastageIsAddedAndChangedAndTheCachedListFollowsOnceCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)
        ' The cache is process-wide and keyed by formula ID alone.
        Assert.True(clsFML_Wastage.ClearWastageCache(typConnection))
        ' The Finally block clears the cache again even when an assertion fails, so no stale list
        ' reaches other tests.
        Try
            ' The solvent line takes 2% on its own.
            Assert.True(clsFML_Wastage.InsertFML_Wastage(New cls_FML_Wastage With {.FormulaID = typFormula.ID, .FormulaLineID = typFormula.FormulaLines(2).ID, .FinishedProductID = lPaint, .ProductID = lSolvent, .Wastage = 2}, typConnection))
            ' There are now two wastage lines: the resin's 5 from the formula helper and the
            ' solvent's 2.
            Assert.Equal(2, clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typFormula.ID, typConnection).Count)

            ' The resin goes to 3%: the cached list keeps 5 until the cache is cleared.
            Dim typResin As cls_FML_Wastage = clsFML_Wastage.GetFML_Wastage(typFormula.ID, lPaint, lResin, typConnection)
            typResin.Wastage = 3
            ' The update is written to the table, but the cached list is not refreshed by it.
            Assert.True(clsFML_Wastage.UpdateFML_Wastage(typResin, typConnection))
            Dim dtvCached As DataView = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typFormula.ID, typConnection)
            ' The value is still 5 because the cached view was built before the update.
            Assert.Equal(5D, CDec(dtvCached.Cast(Of DataRowView).Single(Function(r) CLng(r("ProductID")) = lResin)("Wastage")))
            Assert.True(clsFML_Wastage.ClearWastageCache(typConnection))
            dtvCached = clsFML_Wastage.GetFML_WastageLinesForFormula_Cached(typFormula.ID, typConnection)
            ' Once the cache is cleared, the list is rebuilt from the table and shows 3.
            Assert.Equal(3D, CDec(dtvCached.Cast(Of DataRowView).Single(Function(r) CLng(r("ProductID")) = lResin)("Wastage")))
            ' The direct getter reads the table, not the cache.
            Assert.Equal(2D, clsFML_Wastage.GetFML_Wastage(typFormula.ID, lPaint, lSolvent, typConnection).Wastage)
        Finally
            ' The result of the clear is not asserted inside the Finally block.
            clsFML_Wastage.ClearWastageCache(typConnection)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
