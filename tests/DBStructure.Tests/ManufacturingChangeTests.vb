' Most tests here change one manufacturing record through its own class's public calls and read it
' back, covering formula versions and prototype flags, production line cycles, groups and calendar
' days, staff and time cards, master batches, cost updates, job colours, QA property sets and
' answers, BOM processes, formula work centres and pick load sequences. Each test opens its own
' connection with TestDatabase.Connect and seeds rows with helpers from FormulaTests,
' ProductionLineTests, MasterBatchTests, MfgJobTests, CostUpdateTests, QATests and ShopFloorTests,
' or with SQL. Several tests also check that a refused call leaves its message key in the
' connection's message history, and most require that history to be empty when nothing is refused.
Imports DBConnector

''' <summary>Manufacturing records changed through their own public calls: formula versions, production line groups and cycles, batch card staff and more, on the stand-in database.</summary>
Partial Public Class ManufacturingChangeTests

    <Fact>
    Public Sub FormulaVersionIsMadeDefaultSwitchedOffAndItsPrototypeCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim typFirst As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)
        Dim typSecond As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, FormulaTests.SeedProduct(typConnection, "GLOSS"), lResin, FormulaTests.SeedProduct(typConnection, "WATER"), 0D)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_Formula] SET [IsPrototypeFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", typFirst.ID}}))
        ' The prototype flag is set by SQL on the first formula and on the resin product, so
        ' ClearPrototypeFlag has something to clear in both places.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [IsPrototypeFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lResin}}))

        ' The first version is made the default again, and the second, no longer the default, switched off with its procedures.
        Assert.True(clsFormula.MakeFormulaDefault(typFirst.ID, "PAINT", typConnection))
        Assert.Equal(1, clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True).DefaultEntry)
        Assert.Equal(0, clsFormula.GetFML_Formula(typSecond.ID, typConnection, False, True).DefaultEntry)
        ' Active is set to 0 with the fourth argument False, and the read below shows Active as
        ' No.
        Assert.True(clsFormula.SetFormulaActiveFlag(typSecond.ID, "PAINT", 0, False, typConnection))
        Assert.Equal(YesNoType.No, clsFormula.GetFML_Formula(typSecond.ID, typConnection, False, True).Active)
        ' The prototype is cleared on the formula and the products of its lines.
        Assert.True(clsFormula.ClearPrototypeFlag(typFirst, typConnection))
        Assert.Equal(YesNoType.No, clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True).IsPrototypeFlag)
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT [IsPrototypeFlag] FROM [Product] WHERE [ID] = " & lResin).Tables(0).Rows(0)(0)))
        ' This check comes before the refused calls below, which add messages to the same history.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A switched-off version can't be the default; the default can't be switched off while the other is active.
        Assert.False(clsFormula.MakeFormulaDefault(typSecond.ID, "PAINT", typConnection))
        ' The same switch-off with the fourth argument True succeeds.
        Assert.True(clsFormula.SetFormulaActiveFlag(typSecond.ID, "PAINT", 0, True, typConnection))
        ' On the default version, 1 with False is refused, and Active stays Yes.
        Assert.False(clsFormula.SetFormulaActiveFlag(typFirst.ID, "PAINT", 1, False, typConnection))
        Assert.Equal(YesNoType.Yes, clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True).Active)
        ' Both refusals left their message keys in the history.
        Assert.Contains("clsFormula_2", typConnection.chlHandler.GetMessageHistory())
        Assert.Contains("clsFormula_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinesCycleTakesANewRevisionAndTheOldOneIsSwitchedBackOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        Dim typCycle As New cls_MFG_ProductionLineCycle With {.ProductLineID = lLineID, .Revision = 1}
        ' The first save fills typCycle.ID.
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typCycle, typConnection))
        Dim lFirstID As Long = typCycle.ID

        ' Saved again as revision 2: the first is switched off.
        Dim typNext As cls_MFG_ProductionLineCycle = clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(lFirstID, typConnection)
        ' Saving the read-back copy as Revision 2 creates the new revision, while the first row
        ' keeps lFirstID.
        typNext.Revision = 2
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typNext, typConnection))
        ' With 0 the getter returns the Revision 2 cycle; with 1, below, it returns the first one.
        Assert.Equal(typNext.ID, clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(lLineID, 0, typConnection).ID)
        Dim typFirst As cls_MFG_ProductionLineCycle = clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(lLineID, 1, typConnection)
        Assert.Equal(lFirstID, typFirst.ID)
        ' Saving the new revision switched the first one off.
        Assert.Equal(0, CInt(typFirst.Active))

        ' The first is switched back on by itself; the line lists both as active.
        typFirst.Active = YesNoType.Yes
        ' Unlike the save above, this update changes only this row and leaves the other revision
        ' active.
        Assert.True(clsMFG_ProductionLineCycle.UpdateMFG_ProductionLineCycle(typFirst, typConnection))
        Dim lstActive As List(Of cls_MFG_ProductionLineCycle) = clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycleList(" WHERE [ProductLineID] = " & lLineID & " AND [Active] = 1", typConnection)
        ' The revisions are sorted, so the check does not depend on list order.
        Assert.Equal({1, 2}, lstActive.Select(Function(c) CInt(c.Revision)).OrderBy(Function(i) i).ToArray)
        ' lLineID + 1 has no cycle here, and the lookup returns an object with ID 0 rather than
        ' Nothing.
        Assert.Equal(0L, clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(" WHERE [ProductLineID] = " & lLineID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinesProductGroupIsAddedAndMovedToAnotherGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        ' AddParam returns the ID of the new PRODUCT_GROUP parameter.
        Dim lVansID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "VANS", 0)
        Dim lCampersID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "CAMPERS", 0)
        Assert.True(clsMFG_ProductionLineGroup.InsertMFG_ProductionLineGroup(New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lVansID}, typConnection))
        ' The group is found by a WHERE clause on the line, which has only this one group row.
        Dim typGroup As cls_MFG_ProductionLineGroup = clsMFG_ProductionLineGroup.GetMFG_ProductionLineGroup(" WHERE [ProductionLineID] = " & lLineID, typConnection)
        Assert.Equal(CInt(lVansID), typGroup.ProductGroupID)

        typGroup.ProductGroupID = lCampersID
        ' The update changes the group and keeps the line, as the reads below show.
        Assert.True(clsMFG_ProductionLineGroup.UpdateMFG_ProductionLineGroup(typGroup, typConnection))
        Dim typRead As cls_MFG_ProductionLineGroup = clsMFG_ProductionLineGroup.GetMFG_ProductionLineGroup(typGroup.ID, typConnection)
        Assert.Equal(CInt(lCampersID), typRead.ProductGroupID)
        Assert.Equal(CInt(lLineID), typRead.ProductionLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StaffMemberTakenOffAShiftLosesTheShiftsTimeCards()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The day shift's hours match the start and end times of the time card saved below.
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#,
                                          .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        ' The ID comes from Identity because the shift object is later passed whole to the save
        ' and delete calls.
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (8, 3, @CentreID, @ShiftID, '2027-01-05T11:00:00', 50, 0, 0, 0)",
                                                       New Hashtable From {{"@CentreID", typCentre.ID}, {"@ShiftID", typDay.ID}}))
        ' StaffGrid supplies the grid's column layout. The values follow it, with 0 in the first
        ' two columns, the row ID and BatchCardStaffID, for a new row.
        Dim dtvStaff As DataView = ShopFloorTests.StaffGrid()
        dtvStaff.Table.Rows.Add(0, 0, 3, typCentre.ID, typDay.ID, 0, lEmployeeID, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")
        ' The single grid row, saved for the day, centre and shift, produces one time card.
        Assert.True(clsFML_BatchCardStaff.SaveWorkCentreStaffDataView(dtvStaff, #1/5/2027#, typCentre.ID, typDay, typConnection))
        Assert.Equal(1, clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection).Count)
        ' The saved employee row is looked up by shift start, centre and shift, and its
        ' BatchCardStaffID leads to the header checked next.
        Dim typSaved As cls_FML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typCentre.ID, typDay.ID, typConnection)(0)
        Assert.Equal(typCentre.ID, clsFML_BatchCardStaff.GetFML_BatchCardStaff(typSaved.BatchCardStaffID, typConnection).WorkCentreID)
        ' The day is not locked for time cards.
        Assert.False(clsFML_BatchCardStaff.IsTimeCardRecordLocked(#1/5/2027 6:00:00 AM#, typConnection))

        ' The saved row, as the grid holds it, is taken off once the user confirms.
        dtvStaff.Table.Rows.Clear()
        ' The row now carries the saved IDs, as the grid would after a reload, so the delete
        ' addresses the stored records.
        dtvStaff.Table.Rows.Add(typSaved.ID, typSaved.BatchCardStaffID, 3, typCentre.ID, typDay.ID, 0, lEmployeeID, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")
        Dim bSaveRequired As Boolean
        ' Row 0 is deleted, and bSaveRequired is set by reference.
        Assert.True(clsFML_BatchCardStaff.DeleteStaffFromGrid(dtvStaff, 0, #1/5/2027#, typDay, typConnection, False, bSaveRequired))

        Assert.True(bSaveRequired)
        ' The row leaves the grid as well as the database: both the employee rows and the time
        ' cards are gone.
        Assert.Equal(0, dtvStaff.Count)
        Assert.Empty(clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typCentre.ID, typDay.ID, typConnection))
        Assert.Empty(clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection))
        ' The only message is the question asked before the delete.
        Assert.Contains("frmTouchScreenStaff_1", typConnection.chlHandler.GetMessageHistory())
        ' Splitting on CrLf leaves a single entry, so nothing else was logged.
        Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub MasterBatchIsChangedAndItsCardsListedForItsGrid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        ' Read back with its cards, it is given a later due date and new notes.
        Dim typRead As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection)
        ' LoadMasterBatchLines fills BatchLines with the master batch's two cards.
        Assert.True(clsMasterBatch.LoadMasterBatchLines(typRead, typConnection))
        Assert.Equal(2, typRead.BatchLines.Length)
        typRead.ScheduleDueDate = #2/12/2027#
        typRead.Notes = "For the spring range, late"
        ' The quantity is unchanged, and the card checks below show that only header fields
        ' changed.
        Assert.True(clsMasterBatch.UpdateFML_MasterBatch(typRead, Nothing, typRead.ID, typConnection))

        Dim typAgain As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection)
        Assert.Equal(#2/12/2027#, typAgain.ScheduleDueDate)
        Assert.Equal("For the spring range, late", typAgain.Notes)
        ' 300 = 100 + 200, the sum of the two cards.
        Assert.Equal(300.0, typAgain.Quantity)
        ' The grid lists the same two cards, 300 between them.
        Dim dtLines As DataTable = clsMasterBatch.GetMasterBatchLines(typMaster.ID, typConnection).Tables(0)
        Assert.Equal({100D, 200D}, dtLines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Quantity"))).OrderBy(Function(d) d).ToArray)
        ' The card IDs in the grid match the loaded BatchLines, so the update neither replaced nor
        ' added any card.
        Assert.Equal(typRead.BatchLines.Select(Function(c) c.ID).OrderBy(Function(l) l).ToArray, dtLines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).OrderBy(Function(l) l).ToArray)
        ' The resin stays committed once: 100 + 50.
        Assert.Equal(150D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProposedCostUpdateIsCommittedLaterAndSetsTheProductCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lProductID As Long
        ' NewCostUpdate fills lProductID by reference and returns an update with one line.
        Dim typUpdate As cls_MFG_CostUpdate = CostUpdateTests.NewCostUpdate(typConnection, lProductID)
        ' A second line, not ticked for the update.
        typUpdate.MFGCostUpdateLines = {typUpdate.MFGCostUpdateLines(0), New cls_MFG_CostUpdateLine With {.ProductID = lProductID, .UpdateFlag = 0, .RecommTotalCost = 9}}
        ' The insert passes False here; the update below passes True.
        Assert.True(clsMFG_CostUpdate.InsertMFG_CostUpdate(typUpdate, False, typConnection))
        Dim lUpdateID As Long = typUpdate.ID

        ' The proposal, read back and given a lower material cost, is committed: it takes its update number.
        Dim typRead As cls_MFG_CostUpdate = clsMFG_CostUpdate.GetMFG_CostUpdate(lUpdateID, typConnection)
        ' The lines are carried over from the inserted object, so the update sees both the ticked
        ' and the unticked line.
        typRead.MFGCostUpdateLines = typUpdate.MFGCostUpdateLines
        typRead.MFGCostUpdateLines(0).RecommMaterialCost = 2.2
        typRead.MFGCostUpdateLines(0).RecommTotalCost = 3
        Assert.True(clsMFG_CostUpdate.UpdateMFG_CostUpdate(typRead, True, typConnection))

        ' Committing keeps the same record ID rather than creating a new record.
        Assert.Equal(lUpdateID, typRead.ID)
        ' The number is set on the passed object as well as stored.
        Assert.Equal("U0001", typRead.UpdateNo)
        Assert.Equal("U0001", clsMFG_CostUpdate.GetMFG_CostUpdate(lUpdateID, typConnection).UpdateNo)
        ' Only one line is stored afterwards; the unticked line is dropped.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [MFG_CostUpdateLine] WHERE [CostUpdateID] = " & lUpdateID).Tables(0).Rows(0)(0)))
        Dim rowCost As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [CostPrice], [MaterialCost] FROM [ProductCost] WHERE [ProductID] = " & lProductID).Tables(0).Rows(0)
        ' The ticked line's recommended costs, 3 in total and 2.2 for material, become the
        ' product's cost, and the unticked line's 9 is not used.
        Assert.Equal(3D, CDec(rowCost("CostPrice")))
        Assert.Equal(2.2D, CDec(rowCost("MaterialCost")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CalendarDayIsChangedOnItsOwnAndCountsItsScheduledUnits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        ProductionLineTests.SaveWeekCalendar(typConnection, lLineID)
        Dim typYear As cls_MFG_ProductionLineYear = clsMFGProductionLineYear.GetMFG_ProductionLineYearList(" WHERE [ProductionLineID] = " & lLineID, typConnection)(0)
        ' The list gives the year's ID, and the year is then read again by ID to get its _Calendar
        ' periods.
        typYear = clsMFGProductionLineYear.GetMFG_ProductionLineYear(typYear.ID, typConnection)
        Dim typPeriod As cls_MFG_ProductionLineCalendar = typYear._Calendar(0)

        ' The period's five stored days, two units each; Wednesday is raised to three on its own.
        Dim dtvDays As DataView = clsMFGProductionLineDay.GetMFG_ProductionLineDay_DataView(typPeriod, typYear, typConnection, 0)
        Assert.Equal({2, 2, 2, 2, 2}, dtvDays.Cast(Of DataRowView).Select(Function(r) CInt(r("DefaultDailyQty"))).ToArray)
        ' The third stored day is the Wednesday, as the DayDate check below confirms.
        Dim typWednesday As cls_MFG_ProductionLineDay = clsMFGProductionLineDay.GetMFG_ProductionLineDay(CLng(dtvDays(2)("ID")), typConnection)
        Assert.Equal(#1/6/2027#, typWednesday.DayDate)
        typWednesday.DefaultDailyQty = 3
        ' The day is updated on its own, outside any save of the year.
        Assert.True(clsMFGProductionLineDay.UpdateMFG_ProductionLineDay(typWednesday, typConnection))
        Assert.Equal(3, clsMFGProductionLineDay.GetMFG_ProductionLineDay(typWednesday.ID, typConnection).DefaultDailyQty)
        ' Saturday is added as a working day of one unit.
        Assert.True(clsMFGProductionLineDay.InsertMFG_ProductionLineDay(New cls_MFG_ProductionLineDay With {.ProductionLineYearID = typYear.ID, .DayDate = #1/9/2027#, .DefaultDailyQty = 1, .DefaultDailyStages = 1}, typConnection))
        ' Date2SQL formats the date for this connector's SQL, so the WHERE clause matches the
        ' stored DayDate.
        Assert.Equal(1, clsMFGProductionLineDay.GetMFG_ProductionLineDay(" WHERE [DayDate] = " & typConnection.dbcConnector.Date2SQL(#1/9/2027#), typConnection).DefaultDailyQty)

        ' One unit goes on the line on Wednesday, and a cancelled one doesn't count.
        For Each iCancelled As Integer In {0, 1}
            ' Two units go on the line on the same day, with IsCancelled 0 and 1 and VINs made
            ' distinct by the same suffix.
            Assert.True(clsMFG_ProductionSchedule.InsertMFG_ProductionSchedule(New cls_MFG_ProductionSchedule With {.ScheduleDate = #1/4/2027#, .VIN = "6T900010" & iCancelled, .RunNumber = "R1",
                .OnLineDate = #1/6/2027#, .OffLineDate = #1/7/2027#, .OnLineSequence = 1, .AssemblyOrder = 1, .ProductionLineID = lLineID, .IsCancelled = iCancelled}, typConnection))
        Next
        ' Get_ScheduledQty fills _ScheduledQty on the day object that is passed in.
        Assert.True(clsMFGProductionLineDay.Get_ScheduledQty(typWednesday, lLineID, typConnection))
        ' The count is 1 because the cancelled unit is left out.
        Assert.Equal(1, typWednesday._ScheduledQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobsColourRecordsAreRebuiltFromItsStepsAndOneSwitchedOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        ' NewReleasedJob fills lFrame and lTube by reference.
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' The tube is colour object 11 in material 5, colour 21; the job's tube step takes the object.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [ProductColourObjectID] = 11, [ProductMaterialID] = 5, [ProductColourID] = 21 WHERE [ID] = @Tube", New Hashtable From {{"@Tube", lTube}}))
        ' The product is loaded fresh after the SQL change, so the check sees the new colour
        ' fields.
        Assert.True(clsMFGJobProcess.CanSubstituteProductColour(typConnection, clsProduct.GetProduct(typConnection, lTube, False, True), True))
        ' A stale record of another colour is there from before.
        Assert.True(clsMFGJobProductColour.InsertMFG_JobProductColour(typConnection, New cls_MFG_JobProductColour With {.JobID = typJob.ID, .ProductColourObjectID = 11, .ProductMaterialID = 5, .ProductColourID = 29}))

        ' The colour records are rebuilt from the job's products, which replaces the stale record.
        Dim dtsColours As DataSet = clsMFGJobProductColour.Generate_JobProductColour_FromJobProducts(typConnection, typJob, False, False)

        Assert.Equal(1, dtsColours.Tables(0).Rows.Count)
        Dim typColour As cls_MFG_JobProductColour = clsMFGJobProductColour.GetMFG_JobProductColour(" WHERE JobID = " & typJob.ID, typConnection)
        Assert.Equal({11L, 5L, 21L}, {CLng(typColour.ProductColourObjectID), CLng(typColour.ProductMaterialID), CLng(typColour.ProductColourID)})
        ' A lookup that finds nothing returns ID 0, so the stale record with colour 29 is gone.
        Assert.Equal(0, clsMFGJobProductColour.GetMFG_JobProductColour(" WHERE JobID = " & typJob.ID & " AND ProductColourID = 29", typConnection).ID)
        ' Switched off on its own, then made active again as a repeated insert does.
        typColour.Active = YesNoType.No
        Assert.True(clsMFGJobProductColour.UpdateMFG_JobProductColour(typColour, typConnection))
        Assert.Equal(0, CInt(clsMFGJobProductColour.GetMFG_JobProductColour(typColour.ID, typConnection).Active))
        ' MakeActive sets Active back to 1 on the stored row.
        Assert.True(clsMFGJobProductColour.MFG_JobProductColour_MakeActive(typConnection, typColour))
        Assert.Equal(1, CInt(clsMFGJobProductColour.GetMFG_JobProductColour(typColour.ID, typConnection).Active))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PropertySetIsChangedAndItsPropertyRenamed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SaveMasterProperty returns the new property's ID.
        Dim lViscosityID As Long = QATests.SaveMasterProperty(typConnection, "Viscosity", 1)
        Dim lDensityID As Long = QATests.SaveMasterProperty(typConnection, "Density", 2)
        Dim typSet As New cls_QA_PropertySet With {.Code = "PAINT", .Description = "Paint properties"}
        typSet.Lines.Add(New cls_QA_PropertySetLine With {.LineNo = 1, .MasterPropertyID = lViscosityID, .DisplayOrder = 1})
        typSet.Lines.Add(New cls_QA_PropertySetLine With {.LineNo = 2, .MasterPropertyID = lDensityID, .DisplayOrder = 2})
        Assert.True(clsQA_PropertySet.InsertQA_PropertySet(typSet, typConnection))

        ' The property is renamed on its own; the set, read back, drops density and takes a new description.
        Dim typViscosity As cls_QA_MasterProperties = clsQAMasterProperties.GetQA_MasterProperties(lViscosityID, typConnection)
        typViscosity.Description = "Viscosity at 20C"
        ' Only the Description changes here; the Property name stays Viscosity.
        Assert.True(clsQAMasterProperties.UpdateQA_MasterProperties(typViscosity, typConnection))
        Dim typRead As cls_QA_PropertySet = clsQA_PropertySet.GetQA_PropertySet(typSet.ID, typConnection)
        typRead.Description = "Paint, viscosity only"
        ' The density line is removed from the list in memory, and the update has to delete it
        ' from the table.
        typRead.Lines.RemoveAll(Function(l) l.MasterPropertyID = lDensityID)
        Assert.True(clsQA_PropertySet.UpdateQA_PropertySet(typRead, typConnection))

        Dim typAgain As cls_QA_PropertySet = clsQA_PropertySet.GetQA_PropertySet(typSet.ID, typConnection)
        Assert.Equal("Paint, viscosity only", typAgain.Description)
        ' _Property shows the Property name, not the renamed Description.
        Assert.Equal({"Viscosity"}, typAgain.Lines.Select(Function(l) l._Property).ToArray)
        Dim typRenamed As cls_QA_MasterProperties = clsQAMasterProperties.GetQA_MasterProperties(lViscosityID, typConnection)
        Assert.Equal("Viscosity at 20C", typRenamed.Description)
        Assert.Equal("Viscosity", typRenamed.Property)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BillOfMaterialsIsRenamedItsComponentChangedAndFoundByTheComponent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' The leg process names process 1 as its parent, and both processes are flagged _IsNew for
        ' the insert.
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        ' This read, taken before any change, is the snapshot the later comparison uses.
        Dim typOld As cls_MFG_BOM = clsBOM.GetMFG_BOM(" WHERE [MFG_BOM].[ID] = " & typBOM.ID, False, typConnection)
        ' With False, a match is reported by BOM name.
        Assert.Equal("TABLE", clsBOMProcess.IsProductInActiveBOM(lLeg, False, typConnection))

        ' The legs go up to six, on the component alone; the BOM read back then differs from the old one.
        Dim typLegs As cls_MFG_BOMProcess = clsBOMProcess.GetMFG_BOMProcess(" WHERE [MFG_BOMProcess].[BOMID] = " & typBOM.ID & " AND [MFG_BOMProcess].[ProductID] = " & lLeg, typConnection)
        typLegs.Quantity = 6
        ' The process row is changed on its own, not through the BOM.
        Assert.True(clsBOMProcess.UpdateMFG_BOMProcess(typLegs, typConnection))
        Dim typNew As cls_MFG_BOM = clsBOM.GetMFG_BOM(" WHERE [MFG_BOM].[ID] = " & typBOM.ID, False, typConnection)
        Assert.True(clsBOM.isBOMChanged(typNew, typOld, typConnection))
        ' The BOM differs from the old snapshot but equals a fresh read.
        Assert.False(clsBOM.isBOMChanged(typNew, clsBOM.GetMFG_BOM(" WHERE [MFG_BOM].[ID] = " & typBOM.ID, False, typConnection), typConnection))
        ' The header's notes are saved alone, then every version is renamed.
        typNew.Notes = "Oak top"
        ' Only the header is saved; the process rows are left as they are.
        Assert.True(clsBOM.UpdateMFG_BOM_Only(typNew, typConnection))
        ' The rename works from the old name, not from an ID.
        Assert.True(clsBOM.UpdateMFG_BOMName("TABLE", "OAK TABLE", typConnection))

        Assert.Equal("OAK TABLE", clsBOM.GetBOMName(typBOM.ID, typConnection))
        Assert.Equal("Oak top", clsBOM.GetBOMHeader(typBOM.ID, typConnection).Notes)
        ' With True, the match is reported as the BOM's ID in string form.
        Assert.Equal(CStr(typBOM.ID), clsBOMProcess.IsProductInActiveBOM(lLeg, True, typConnection))
        ' No BOM uses this product ID, so the result is an empty string.
        Assert.Equal("", clsBOMProcess.IsProductInActiveBOM(lTable + 100, False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardAnswersAreCorrectedAndAnAnswerTakenOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLids As cls_QA_Question = QATests.SaveQuestion(typConnection, "LIDS"), typLabels As cls_QA_Question = QATests.SaveQuestion(typConnection, "LABELS")
        ' The header's reference IDs are plain numbers; the test creates no card, product, centre
        ' or shift rows for them.
        Dim typAnswer As New cls_FML_QAAnswer With {.ReferenceType = eQA_ReferenceType.BatchCardStart, .BatchCardID = 5, .ProductID = 6, .WorkCentreID = 7, .ShiftID = 8, .QuestionSetID = 3, .AnswerDate = #3/2/2027 7:00:00 AM#}
        Assert.True(clsFMLQAAnswer.InsertFML_QAAnswer(typAnswer, typConnection))
        Dim typLidsLine As New cls_FML_QAAnswerLine With {.FML_QAAnswerID = typAnswer.ID, .QuestionID = typLids.ID, .Question = typLids.Question, .AnswerType = 1, .AnswerText = "Yes", .AnswerNumber = 1}
        Dim typLabelsLine As New cls_FML_QAAnswerLine With {.FML_QAAnswerID = typAnswer.ID, .QuestionID = typLabels.ID, .Question = typLabels.Question, .AnswerType = 1, .AnswerText = "Yes", .AnswerNumber = 1}
        Assert.True(clsFMLQAAnswerLine.InsertFML_QAAnswerLine(typLidsLine, typConnection))
        Assert.True(clsFMLQAAnswerLine.InsertFML_QAAnswerLine(typLabelsLine, typConnection))

        ' The answers are taken again later: the lids were not on, and the labels question is taken off.
        typAnswer.AnswerDate = #3/2/2027 9:00:00 AM#
        Assert.True(clsFMLQAAnswer.UpdateFML_QAAnswer(typAnswer, typConnection))
        Dim typRead As cls_FML_QAAnswerLine = clsFMLQAAnswerLine.GetFML_QAAnswerLine(typLidsLine.ID, typConnection)
        typRead.AnswerText = "No"
        typRead.AnswerNumber = 0
        ' The change flag is set together with the new text and number, before the update, which
        ' receives the same later time as the header.
        typRead._IsChanged = YesNoType.Yes
        Assert.True(clsFMLQAAnswerLine.UpdateFML_QAAnswerLine(typRead, #3/2/2027 9:00:00 AM#, typConnection))
        ' This delete takes a condition without the WHERE keyword, unlike the getters in this
        ' file.
        Assert.True(clsFMLQAAnswerLine.DeleteFML_QAAnswerLine("[ID] = " & typLabelsLine.ID, typConnection))

        Assert.Equal(#3/2/2027 9:00:00 AM#, clsFMLQAAnswer.GetFML_QAAnswer(typAnswer.ID, typConnection).AnswerDate)
        Dim lstLines As List(Of cls_FML_QAAnswerLine) = clsFMLQAAnswerLine.GetFML_QAAnswerLines(" WHERE [FML_QAAnswerID] = " & typAnswer.ID, typConnection)
        Assert.Equal({"No"}, lstLines.Select(Function(l) l.AnswerText).ToArray)
        ' Each change is logged as an update: the header's and the lids line's.
        Dim dtLog As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ReferenceID] FROM [UserUpdateLog] WHERE [UserUpdateTypeID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'USER_UPDATE_LOG_TYPE' AND [NumField1] = " & CInt(eUserUpdateType.UpdateSaved) & ") ORDER BY [ID]").Tables(0)
        ' The header comes first and the lids line second, in log ID order, which is the order of
        ' the two updates.
        Assert.Equal({typAnswer.ID, typLidsLine.ID}, dtLog.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulasSecondWorkCentreIsMadeItsDefaultByAChange()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, FormulaTests.SeedProduct(typConnection, "PAINT"), FormulaTests.SeedProduct(typConnection, "RESIN"), FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)
        Dim typMixer As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixer", .NoShifts = 1, .HoursDay = 8}
        Dim typTank As New cls_MFG_WorkCentre With {.Code = "TANK", .Description = "Big tank", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typMixer, typConnection))
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typTank, typConnection))
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typMixer.ID, .MaxQuantity = 500, .IsDefault = YesNoType.Yes}, typConnection))
        ' The mixer is the default with a maximum of 500; the tank is not, with a maximum of 2000.
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typTank.ID, .MaxQuantity = 2000, .IsDefault = YesNoType.No}, typConnection))

        ' The tank's row, read back, takes a larger maximum and becomes the default.
        Dim typTankRow As cls_FML_FMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(" WHERE [FML_FMWorkCentre].[WorkCentreID] = " & typTank.ID, typConnection)
        typTankRow.MaxQuantity = 2500
        typTankRow.IsDefault = YesNoType.Yes
        ' Making the tank the default clears the mixer's flag, as the count below shows.
        Assert.True(clsFMWorkCentre.UpdateFML_FMWorkCentre(typTankRow, typConnection))

        ' GetFMWorkCentreID returns the default row's ID for the formula, and True loads
        ' _WorkCentre.
        Dim typDefault As cls_FML_FMWorkCentre = clsFMWorkCentre.GetFML_FMWorkCentre(clsFMWorkCentre.GetFMWorkCentreID(typFormula.ID, typConnection), typConnection, True)
        Assert.Equal("TANK", typDefault._WorkCentre.Code)
        Assert.Equal(2500.0, typDefault.MaxQuantity)
        ' The count runs across the whole table, so exactly one default row is left.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [FML_FMWorkCentre] WHERE [IsDefault] = 1").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickedQuantityTakenBackComesOffTheLatestLoadsFirst()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two loads of 50 picked for the parts-used line 7, none used yet.
        For iSequence As Integer = 1 To 2
            ' Each load has 50 picked and 50 still unused in Quantity, with none used.
            Assert.True(clsBatchCardLoadSeq.InsertFML_BatchCardLoadSeq(New cls_FML_BatchCardLoadSeq With {.BatchCardPartsUsedID = 7, .Sequence = iSequence, .SeqPickedQty = 50, .Quantity = 50}, typConnection))
        Next

        ' 60 are put back: the second load goes, and 10 come off the first.
        Assert.True(clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(New cls_FML_BatchCardPartsUsed With {.ID = 7, .PickedQty = -60}, typConnection))

        Dim typFirst As cls_FML_BatchCardLoadSeq = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(" WHERE [BatchCardPartsUsedID] = 7 AND [Sequence] = 1", typConnection)
        Dim typSecond As cls_FML_BatchCardLoadSeq = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(" WHERE [BatchCardPartsUsedID] = 7 AND [Sequence] = 2", typConnection)
        ' Worked: 60 taken back = 50 from the second load + 10 from the first, which leaves the
        ' first at 40 picked and 40 unused.
        Assert.Equal({40D, 40D}, {typFirst.SeqPickedQty, typFirst.Quantity})
        Assert.Equal(YesNoType.No, typFirst.ThisLoadComplete)
        Assert.Equal({0D, 0D}, {typSecond.SeqPickedQty, typSecond.Quantity})
        ' The emptied load is marked complete; the first load, with 40 left, is not.
        Assert.Equal(YesNoType.Yes, typSecond.ThisLoadComplete)
        ' 15 more picked go onto the latest load.
        Assert.True(clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(New cls_FML_BatchCardPartsUsed With {.ID = 7, .PickedQty = 15}, typConnection))
        ' The 15 go to the latest load, Sequence 2, even though it had been emptied and marked
        ' complete.
        Assert.Equal(15D, clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(typSecond.ID, typConnection).Quantity)
        ' Part 8's latest load has 40 of its 50 used: of 30 put back, 10 come off it and 20 off the first.
        Assert.True(clsBatchCardLoadSeq.InsertFML_BatchCardLoadSeq(New cls_FML_BatchCardLoadSeq With {.BatchCardPartsUsedID = 8, .Sequence = 1, .SeqPickedQty = 50, .Quantity = 50}, typConnection))
        ' Here Quantity 10 = SeqPickedQty 50 − SeqUsedQty 40.
        Assert.True(clsBatchCardLoadSeq.InsertFML_BatchCardLoadSeq(New cls_FML_BatchCardLoadSeq With {.BatchCardPartsUsedID = 8, .Sequence = 2, .SeqPickedQty = 50, .SeqUsedQty = 40, .Quantity = 10}, typConnection))
        ' Worked: only the unused 10 come off the latest load, which brings its picked down to its
        ' used 40, and the other 20 come off the first load, 50 → 30.
        Assert.True(clsBatchCardLoadSeq.SavePickedQtyAlterIntoSequence(New cls_FML_BatchCardPartsUsed With {.ID = 8, .PickedQty = -30}, typConnection))
        typFirst = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(" WHERE [BatchCardPartsUsedID] = 8 AND [Sequence] = 1", typConnection)
        typSecond = clsBatchCardLoadSeq.GetFML_BatchCardLoadSeq(" WHERE [BatchCardPartsUsedID] = 8 AND [Sequence] = 2", typConnection)
        Assert.Equal({40D, 0D}, {typSecond.SeqPickedQty, typSecond.Quantity})
        Assert.Equal({30D, 30D}, {typFirst.SeqPickedQty, typFirst.Quantity})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
