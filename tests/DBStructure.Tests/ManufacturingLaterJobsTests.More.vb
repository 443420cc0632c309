Imports DBConnector

''' <summary>Manufacturing's later jobs, continued: a raw material replaced in the formulas that use it, on the stand-in database.</summary>
Partial Public Class ManufacturingLaterJobsTests

    <Fact>
    Public Sub RawMaterialIsReplacedInTheFormulaThatUsesItAndItsNeedsFollow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT"), lNewResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN2")
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 5D)
        ' The formula's resin line, as the replace screen lists it, ticked.
        Dim dtLines As New DataTable
        For Each sColumn As String In {"FormulaID", "ShouldReplace", "LineProductID", "ChildFormulaID"}
            dtLines.Columns.Add(sColumn, GetType(Long))
        Next
        dtLines.Rows.Add(typFormula.ID, 1, lResin, 0)

        Assert.True(New clsFormula().ReplaceFormulaProducts(lResin, 0, lNewResin, 0, dtLines.DefaultView, False, False, False, typConnection))

        Dim typRead As cls_FML_Formula = clsFormula.GetFML_Formula(typFormula.ID, typConnection)
        Assert.Equal({lNewResin, lSolvent}, typRead.FormulaLines.Where(Function(l) l.ProductID > 0).Select(Function(l) l.ProductID).OrderBy(Function(l) If(l = lNewResin, 0, 1)).ToArray)
        Assert.Equal(5D, clsFML_Wastage.GetFML_Wastage(typFormula.ID, lPaint, lNewResin, typConnection).Wastage)
        ' 200 of paint now need 120 of the new resin and 5% over it, and 80 of solvent.
        Dim dicNeeded As Dictionary(Of Long, Decimal) = clsFormula.GetRawMaterialQuantities(lPaint, 200, typFormula.UOMID, typFormula.ID, typConnection)
        Assert.Equal(126D, dicNeeded(lNewResin))
        Assert.Equal(80D, dicNeeded(lSolvent))
        Assert.False(dicNeeded.ContainsKey(lResin))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RoutingIsSeenChangedAndSavedWithItsNewHours()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 3, .Notes = "Cut, then fix"}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Cut the legs", .ProductID = lLeg, .Quantity = 4, .FabricationHours = 1}}
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))

        ' Read back twice: the copy being edited takes longer cutting and a larger budget.
        Dim typOriginal As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Dim typEdit As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Assert.False(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 2, False, typConnection))
        typEdit.BudgetHours = 4
        typEdit.OperationLines(0).FabricationHours = 1.5
        Assert.True(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 0, False, typConnection))
        Assert.True(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 2, True, typConnection))
        ' Taken over, the original no longer differs.
        Assert.False(clsRoutingDetail.IsBOMRoutingChanged(typEdit, typOriginal, 2, False, typConnection))

        Assert.True(clsRoutingDetail.UpdateMFG_RoutingDetail(typEdit, typConnection))
        Dim typRead As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Assert.Equal(4.0, typRead.BudgetHours)
        Assert.Equal({1.5}, typRead.OperationLines.Select(Function(o) CDbl(o.FabricationHours)).ToArray)
        Assert.Equal(YesNoType.Yes, typRead.DefaultEntry)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NightShiftReportsItsHoursOnTheDayAfterItStarts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Nights from Sunday to Thursday, and Fridays only, each reported on the next day.
        Dim typWeek As New cls_Shift With {.Code = "NIGHT", .Name = "NIGHT", .StartTime = #1/1/1900 10:00:00 PM#, .EndTime = #1/1/1900 6:00:00 AM#, .Active = YesNoType.Yes, .SpanMidnightFlag = YesNoType.Yes, .ReportingDateAdjust = 1,
            .SundayFlag = YesNoType.Yes, .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes}
        Dim typFriday As New cls_Shift With {.Code = "FRINIGHT", .Name = "FRINIGHT", .StartTime = #1/1/1900 10:00:00 PM#, .EndTime = #1/1/1900 6:00:00 AM#, .Active = YesNoType.Yes, .SpanMidnightFlag = YesNoType.Yes, .ReportingDateAdjust = 1,
            .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typWeek, typConnection))
        Dim lWeekID As Long = typConnection.dbcConnector.Identity
        Assert.True(clsShift.InsertShift(typFriday, typConnection))
        Dim lFridayID As Long = typConnection.dbcConnector.Identity

        Dim typWeekRead As cls_Shift = clsShift.GetShift(lWeekID, typConnection)
        Assert.Equal("Monday to Friday", clsShift.DescribeShiftReportingDaysOfWeek(typWeekRead, typConnection))
        Assert.Equal("Saturday only", clsShift.DescribeShiftReportingDaysOfWeek(clsShift.GetShift(lFridayID, typConnection), typConnection))
        ' Started on the same days, read with no adjustment it reports on the days it starts.
        typWeek.ReportingDateAdjust = 0
        typWeek.ID = lWeekID
        Assert.True(clsShift.UpdateShift(typWeek, typConnection))
        Assert.Equal("Mon,Tue,Wed,Thu,Sun", clsShift.DescribeShiftReportingDaysOfWeek(clsShift.GetShift(lWeekID, typConnection), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchIsHeldBackWhileOneOfItsCardsIsLocked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        Dim lCardLockID As Long = TestDatabase.AddParam(typConnection, "RECORD_LOCK_TYPE", "BATCH_CARD", 0)
        Assert.True(clsMasterBatch.CheckChildBatchLocks(clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection), lCardLockID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Another screen has the 100 card open.
        Dim rowCard As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [ID], [BatchNumber] FROM [FML_BatchCard] WHERE [Quantity] = 100").Tables(0).Rows(0)
        Assert.True(clsRecordLock.LockRecord(lCardLockID, CLng(rowCard("ID")), typConnection, rowCard("BatchNumber").ToString))

        Assert.False(clsMasterBatch.CheckChildBatchLocks(clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection), lCardLockID, typConnection))
        Assert.Contains("clsMasterBatch_RecordsLocked", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulasContainerIsSwappedForAnother()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        Dim typDrum As New cls_FML_Container With {.Code = "D20", .Description = "20 litre drum", .Capacity = 20, .Type = "Drum", .ProductID = FormulaTests.SeedProduct(typConnection, "DRUM20"), .Active = 1, .ContainerLines = {}}
        Dim typPail As New cls_FML_Container With {.Code = "P4", .Description = "4 litre pail", .Capacity = 4, .Type = "Pail", .ProductID = FormulaTests.SeedProduct(typConnection, "PAIL4"), .Active = 1, .ContainerLines = {}}
        Assert.True(clsContainer.InsertFML_Container(typDrum, typConnection))
        Assert.True(clsContainer.InsertFML_Container(typPail, typConnection))
        Assert.True(clsFormulaContainer.InsertFML_FormulaContainer(New cls_FML_FormulaContainer With {.FormulaID = typFormula.ID, .ContainerID = typDrum.ID}, typConnection))

        ' The formula's drum, found by the formula, is swapped for the pail.
        Dim typLink As cls_FML_FormulaContainer = clsFormulaContainer.GetFML_FormulaContainer(" WHERE FML_FormulaContainer.FormulaID = " & typFormula.ID, typConnection)
        Assert.Equal(typDrum.ID, typLink.ContainerID)
        typLink.ContainerID = typPail.ID
        Assert.True(clsFormulaContainer.UpdateFML_FormulaContainer(typLink, typConnection))

        Assert.Equal(typPail.ID, clsFormulaContainer.GetFML_FormulaContainer(" WHERE FML_FormulaContainer.FormulaID = " & typFormula.ID, typConnection).ContainerID)
        Assert.Equal(1, clsFormulaContainer.GetFormulaContainers(typFormula.ID, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FloorPlanIsRenamedAndSwitchedOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsMFGFloorPlan.InsertMFG_FloorPlan(New cls_MFG_FloorPlan With {.Code = "FP-2", .Description = "Two berth", .SecondDescription = "Rear bed", .Active = 1}, typConnection))
        Dim typPlan As cls_MFG_FloorPlan = clsMFGFloorPlan.GetMFG_FloorPlan(CLng(typConnection.dbcConnector.Identity), typConnection)

        typPlan.Description = "Two berth, island bed"
        typPlan.Active = 0
        Assert.True(clsMFGFloorPlan.UpdateMFG_FloorPlan(typPlan, typConnection))

        Dim typRead As cls_MFG_FloorPlan = clsMFGFloorPlan.GetMFG_FloorPlan(typPlan.ID, typConnection)
        Assert.Equal("Two berth, island bed", typRead.Description)
        Assert.Equal("Rear bed", typRead.SecondDescription)
        Assert.Equal(0, CInt(typRead.Active))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
