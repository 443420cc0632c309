Imports DBConnector

''' <summary>Manufacturing's later jobs reached from their own public calls: formula versions, production line groups and cycles, batch card staff and more, on the stand-in database.</summary>
Public Class ManufacturingLaterJobsTests

    <Fact>
    Public Sub FormulaVersionIsMadeDefaultSwitchedOffAndItsPrototypeCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim typFirst As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)
        Dim typSecond As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, FormulaTests.SeedProduct(typConnection, "GLOSS"), lResin, FormulaTests.SeedProduct(typConnection, "WATER"), 0D)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_Formula] SET [IsPrototypeFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", typFirst.ID}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [IsPrototypeFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lResin}}))

        ' The first version is made the default again, and the second, no longer the default, switched off with its procedures.
        Assert.True(clsFormula.MakeFormulaDefault(typFirst.ID, "PAINT", typConnection))
        Assert.Equal(1, clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True).DefaultEntry)
        Assert.Equal(0, clsFormula.GetFML_Formula(typSecond.ID, typConnection, False, True).DefaultEntry)
        Assert.True(clsFormula.SetFormulaActiveFlag(typSecond.ID, "PAINT", 0, False, typConnection))
        Assert.Equal(YesNoType.No, clsFormula.GetFML_Formula(typSecond.ID, typConnection, False, True).Active)
        ' The prototype is cleared on the formula and the products of its lines.
        Assert.True(clsFormula.ClearPrototypeFlag(typFirst, typConnection))
        Assert.Equal(YesNoType.No, clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True).IsPrototypeFlag)
        Assert.Equal(0L, CLng(typConnection.dbcConnector.GetDataSet("SELECT [IsPrototypeFlag] FROM [Product] WHERE [ID] = " & lResin).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A switched-off version can't be the default; the default can't be switched off while the other is active.
        Assert.False(clsFormula.MakeFormulaDefault(typSecond.ID, "PAINT", typConnection))
        Assert.True(clsFormula.SetFormulaActiveFlag(typSecond.ID, "PAINT", 0, True, typConnection))
        Assert.False(clsFormula.SetFormulaActiveFlag(typFirst.ID, "PAINT", 1, False, typConnection))
        Assert.Equal(YesNoType.Yes, clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True).Active)
        Assert.Contains("clsFormula_2", typConnection.chlHandler.GetMessageHistory())
        Assert.Contains("clsFormula_1", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinesCycleTakesANewRevisionAndTheOldOneIsSwitchedBackOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        Dim typCycle As New cls_MFG_ProductionLineCycle With {.ProductLineID = lLineID, .Revision = 1}
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typCycle, typConnection))
        Dim lFirstID As Long = typCycle.ID

        ' Saved again as revision 2: the first is switched off.
        Dim typNext As cls_MFG_ProductionLineCycle = clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(lFirstID, typConnection)
        typNext.Revision = 2
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typNext, typConnection))
        Assert.Equal(typNext.ID, clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(lLineID, 0, typConnection).ID)
        Dim typFirst As cls_MFG_ProductionLineCycle = clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(lLineID, 1, typConnection)
        Assert.Equal(lFirstID, typFirst.ID)
        Assert.Equal(0, CInt(typFirst.Active))

        ' The first is switched back on by itself; the line lists both as active.
        typFirst.Active = YesNoType.Yes
        Assert.True(clsMFG_ProductionLineCycle.UpdateMFG_ProductionLineCycle(typFirst, typConnection))
        Dim lstActive As List(Of cls_MFG_ProductionLineCycle) = clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycleList(" WHERE [ProductLineID] = " & lLineID & " AND [Active] = 1", typConnection)
        Assert.Equal({1, 2}, lstActive.Select(Function(c) CInt(c.Revision)).OrderBy(Function(i) i).ToArray)
        Assert.Equal(0L, clsMFG_ProductionLineCycle.GetMFG_ProductionLineCycle(" WHERE [ProductLineID] = " & lLineID + 1, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinesProductGroupIsAddedAndMovedToAnotherGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        Dim lVansID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "VANS", 0)
        Dim lCampersID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "CAMPERS", 0)
        Assert.True(clsMFG_ProductionLineGroup.InsertMFG_ProductionLineGroup(New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lVansID}, typConnection))
        Dim typGroup As cls_MFG_ProductionLineGroup = clsMFG_ProductionLineGroup.GetMFG_ProductionLineGroup(" WHERE [ProductionLineID] = " & lLineID, typConnection)
        Assert.Equal(CInt(lVansID), typGroup.ProductGroupID)

        typGroup.ProductGroupID = lCampersID
        Assert.True(clsMFG_ProductionLineGroup.UpdateMFG_ProductionLineGroup(typGroup, typConnection))
        Dim typRead As cls_MFG_ProductionLineGroup = clsMFG_ProductionLineGroup.GetMFG_ProductionLineGroup(typGroup.ID, typConnection)
        Assert.Equal(CInt(lCampersID), typRead.ProductGroupID)
        Assert.Equal(CInt(lLineID), typRead.ProductionLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StaffMemberTakenOffAShiftLosesTheShiftsTimeCards()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDay As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 6:00:00 AM#, .EndTime = #1/1/1900 2:00:00 PM#,
                                          .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typDay, typConnection))
        typDay.ID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ProductID], [WorkCentreID], [ShiftID], [CompletionDate], [ActualQty], [UOMID], [IsReversed], [ReverseCompletionID]) VALUES (8, 3, @CentreID, @ShiftID, '2027-01-05T11:00:00', 50, 0, 0, 0)",
                                                       New Hashtable From {{"@CentreID", typCentre.ID}, {"@ShiftID", typDay.ID}}))
        Dim dtvStaff As DataView = ShopFloorTests.StaffGrid()
        dtvStaff.Table.Rows.Add(0, 0, 3, typCentre.ID, typDay.ID, 0, lEmployeeID, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")
        Assert.True(clsFML_BatchCardStaff.SaveWorkCentreStaffDataView(dtvStaff, #1/5/2027#, typCentre.ID, typDay, typConnection))
        Assert.Equal(1, clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection).Count)
        Dim typSaved As cls_FML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typCentre.ID, typDay.ID, typConnection)(0)
        Assert.Equal(typCentre.ID, clsFML_BatchCardStaff.GetFML_BatchCardStaff(typSaved.BatchCardStaffID, typConnection).WorkCentreID)
        ' The day is not locked for time cards.
        Assert.False(clsFML_BatchCardStaff.IsTimeCardRecordLocked(#1/5/2027 6:00:00 AM#, typConnection))

        ' The saved row, as the grid holds it, is taken off once the user confirms.
        dtvStaff.Table.Rows.Clear()
        dtvStaff.Table.Rows.Add(typSaved.ID, typSaved.BatchCardStaffID, 3, typCentre.ID, typDay.ID, 0, lEmployeeID, 0, 0, 0, DBNull.Value, #1/5/2027 6:00:00 AM#, #1/5/2027 2:00:00 PM#, DBNull.Value, DBNull.Value, "Kim Lee", "E07")
        Dim bSaveRequired As Boolean
        Assert.True(clsFML_BatchCardStaff.DeleteStaffFromGrid(dtvStaff, 0, #1/5/2027#, typDay, typConnection, False, bSaveRequired))

        Assert.True(bSaveRequired)
        Assert.Equal(0, dtvStaff.Count)
        Assert.Empty(clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(#1/5/2027 6:00:00 AM#, typCentre.ID, typDay.ID, typConnection))
        Assert.Empty(clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection))
        ' The only message is the question asked before the delete.
        Assert.Contains("frmTouchScreenStaff_1", typConnection.chlHandler.GetMessageHistory())
        Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None))
    End Sub

End Class
