' Tests production lines against the database that TestDatabase.Connect opens. Each test seeds
' Param rows for the line, its product groups and stages, then saves a calendar, group list or
' cycle through the production classes and reads rows back to check names, dates, orders, run
' numbers and cancellation. SeedProductionLine and SaveWeekCalendar are Friend, so the rest of the
' test assembly can use them. The schedule test saves that week calendar before its cycle and
' expects the generated dates to follow its two units a day. Each test ends by asserting the
' connection's message history is empty, so an error the code logged fails the test even where the
' call returned True.
Imports DBConnector

''' <summary>Production lines: their calendars, cycles, product groups and the production schedule made from them, on the stand-in database.</summary>
Public Class ProductionLineTests

    ''' <summary>An MFG_PRODUCTION_LINE parameter (NumField1 and NumField2 its daily defaults); returns its ID.</summary>
    Friend Shared Function SeedProductionLine(typConnection As clsConnectionVars, sCode As String) As Long
        ' The code doubles as the description. NumField1 2 and NumField2 1 are the same daily
        ' quantity and stage count that the week calendar gives each period and day.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2]) VALUES ('MFG_PRODUCTION_LINE', @Code, @Code, 2, 1)", New Hashtable From {{"@Code", sCode}}))
        ' Identity is read on the same connector straight after the insert, the way each seed in
        ' these files gets the new row's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A year of the line from 4 January 2027 with one period of five working days (Monday to Friday), two units a day in one stage; saved through SaveCalendar.</summary>
    Friend Shared Function SaveWeekCalendar(typConnection As clsConnectionVars, lLineID As Long) As cls_MFG_ProductionLineYear
        ' The year and its only period both start on Monday 4 January 2027, and NoOfPeriods 1
        ' matches the one-element _Calendar set below.
        Dim typYear As New cls_MFG_ProductionLineYear With {.Name = "2027", .StartDate = #1/4/2027#, .EndDate = #12/31/2027#, .NoOfPeriods = 1, .ProductionLineID = lLineID, .Active = 1, .RevisionNumber = 1}
        Dim typPeriod As New cls_MFG_ProductionLineCalendar With {.PeriodCode = "P01", .PeriodName = "January", .PeriodShortName = "Jan", .PeriodStartDate = #1/4/2027#, .PeriodEndDate = #1/8/2027#, .DefaultDailyQty = 2, .DefaultDailyStages = 1}
        ' Offsets 0 to 4 give 4 to 8 January, Monday to Friday, ending on the period's end date.
        ' No weekend day row is made, so 9 January reads as having no quantity in the first test.
        typPeriod._Day = Enumerable.Range(0, 5).Select(Function(i) New cls_MFG_ProductionLineDay With {.DayDate = #1/4/2027#.AddDays(i), .DefaultDailyQty = 2, .DefaultDailyStages = 1}).ToArray
        typYear._Calendar = {typPeriod}
        ' The object returned is the one built here, not a fresh read, so a caller wanting stored
        ' values must read the year back, as the first test does.
        Assert.True(clsMFGProductionLineYear.SaveCalendar(typYear, typConnection))
        Return typYear
    End Function

    <Fact>
    Public Sub CalendarIsSavedWithItsPeriodsAndWorkingDays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = SeedProductionLine(typConnection, "LINE1")

        SaveWeekCalendar(typConnection, lLineID)

        ' The list method takes a raw WHERE fragment that starts with a space; exactly one year is
        ' expected for the new line.
        Dim lstYears As List(Of cls_MFG_ProductionLineYear) = clsMFGProductionLineYear.GetMFG_ProductionLineYearList(" WHERE [ProductionLineID] = " & lLineID, typConnection)
        Assert.Equal(1, lstYears.Count)
        ' The year is read again by its ID, and the assertions below check the periods found on
        ' that read.
        Dim typRead As cls_MFG_ProductionLineYear = clsMFGProductionLineYear.GetMFG_ProductionLineYear(lstYears(0).ID, typConnection)
        Assert.Equal("2027", typRead.Name)
        Assert.Equal(1, typRead._Calendar.Length)
        Assert.Equal("January", typRead._Calendar(0).PeriodName)
        Assert.Equal(#1/8/2027#, typRead._Calendar(0).PeriodEndDate)
        ' 1 February lies inside the year, which runs to 31 December, but after its only period (4
        ' to 8 January). The False shows the check needs a period covering the date, not just a
        ' year.
        Assert.True(clsMFGProductionLineYear.HasCalendarBeenSetUp(lLineID, #1/4/2027#, typConnection))
        Assert.False(clsMFGProductionLineYear.HasCalendarBeenSetUp(lLineID, #2/1/2027#, typConnection))
        ' 6 January is the Wednesday of the saved week; 9 January is the Saturday after it, with
        ' no day row. The call takes no line ID.
        Assert.True(clsMFGProductionLineDay.DoesDayHaveQuantity(#1/6/2027#, typConnection))
        Assert.False(clsMFGProductionLineDay.DoesDayHaveQuantity(#1/9/2027#, typConnection))
        Assert.True(clsMFGProductionLineYear.IsExist_MFG_ProductionLineYear("2027", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductGroupsOfALineAreReplacedWhenSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = SeedProductionLine(typConnection, "LINE1")
        Dim lVansID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "VANS", 0)
        Dim lCampersID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "CAMPERS", 0)
        ' The first save gives the line VANS only.
        Assert.True(clsMFG_ProductionLineGroup.SaveMFG_ProductionLineGroup(lLineID, New List(Of cls_MFG_ProductionLineGroup) From {
            New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lVansID}}, typConnection))

        ' Saving CAMPERS alone must leave CAMPERS as the line's only group, so a save replaces the
        ' line's list rather than adding to it.
        Assert.True(clsMFG_ProductionLineGroup.SaveMFG_ProductionLineGroup(lLineID, New List(Of cls_MFG_ProductionLineGroup) From {
            New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lCampersID}}, typConnection))

        Dim lstGroups As List(Of cls_MFG_ProductionLineGroup) = clsMFG_ProductionLineGroup.GetMFG_ProductionLineGroupList(" WHERE [ProductionLineID] = " & lLineID, typConnection)
        ' ProductGroupID compares as Integer here, so the Long ID is cast to give both arrays the
        ' same element type.
        Assert.Equal({CInt(lCampersID)}, lstGroups.Select(Function(g) g.ProductGroupID).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' With a group allowed once a line, a list naming CAMPERS twice fails at its second row and the line keeps the groups it had.
        Assert.True(typConnection.dbcConnector.ExecSQL("CREATE UNIQUE INDEX [IX_LineGroup] ON [MFG_ProductionLineGroup] ([ProductionLineID], [ProductGroupID])"))
        ' VANS comes third, after the clashing second CAMPERS, so the unchanged result below also
        ' shows that no row after the failure is kept.
        Assert.False(clsMFG_ProductionLineGroup.SaveMFG_ProductionLineGroup(lLineID, New List(Of cls_MFG_ProductionLineGroup) From {
            New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lCampersID}, New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lCampersID},
            New cls_MFG_ProductionLineGroup With {.ProductionLineID = lLineID, .ProductGroupID = lVansID}}, typConnection))
        lstGroups = clsMFG_ProductionLineGroup.GetMFG_ProductionLineGroupList(" WHERE [ProductionLineID] = " & lLineID, typConnection)
        Assert.Equal({CInt(lCampersID)}, lstGroups.Select(Function(g) g.ProductGroupID).ToArray)
    End Sub

    <Fact>
    Public Sub ScheduleIsGeneratedFromTheLinesCycleAndReTimedWhenRowsAreMoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = SeedProductionLine(typConnection, "LINE1")
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "VANS", 0)
        ' Every generated row is expected to carry this stage's ID as its StatusID.
        Dim lStageID As Long = TestDatabase.AddParam(typConnection, "MFG_PRODUCTION_STAGE", "NEW", 0, 1)
        ' VINs are numbered from the prefix in force on the day.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [DateField1]) VALUES ('VIN_PREFIX', '6T9', 'VIN prefix', 100, 0, '2026-01-01T00:00:00')"))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('VAN', 'Van')"))
        Dim lVanID As Long = typConnection.dbcConnector.Identity
        ' The calendar is saved first; the expected dates below follow its two units a day from 4
        ' January.
        SaveWeekCalendar(typConnection, lLineID)
        ' The line's cycle: three vans.
        Dim typCycle As New cls_MFG_ProductionLineCycle With {.ProductLineID = lLineID, .Revision = 1}
        ' The cycle line's quantity of 3 matches its one variant's 3, and three schedule rows are
        ' expected from it.
        Dim typCycleLine As New cls_MFG_ProductionLineCycleLine With {.ProductionLineID = lLineID, .ProductGroupID = lGroupID, .Qty = 3, .Position = 1}
        typCycleLine.ProductionLineCycleVariants.Add(New cls_MFG_ProductionLineCycleVariant With {.ProductID = lVanID, .BOMID = 7, .Qty = 3, .Position = 1})
        typCycle.ProductionLineCycleLines.Add(typCycleLine)
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typCycle, typConnection))

        ' Generation starts on 4 January 2027, the calendar's first working day.
        Assert.True(New clsMFG_ProductionSchedule().Generate_ProductionSchedule(typConnection, lLineID, #1/4/2027#))

        ' Two a day: Monday takes two vans, Tuesday the third; one run, assembled in order.
        Dim lstSchedule As List(Of cls_MFG_ProductionSchedule) = clsMFG_ProductionSchedule.GetMFG_ProductionScheduleList(" WHERE [ProductionLineID] = " & lLineID & " ORDER BY [AssemblyOrder]", typConnection)
        Assert.Equal({#1/4/2027#, #1/4/2027#, #1/5/2027#}, lstSchedule.Select(Function(s) s.OnLineDate).ToArray)
        Assert.Equal({1, 2, 3}, lstSchedule.Select(Function(s) s.AssemblyOrder).ToArray)
        Assert.Equal(1, lstSchedule.Select(Function(s) s.RunNumber).Distinct.Count)
        ' Three distinct VINs over three rows means each van gets its own number.
        Assert.Equal(3, lstSchedule.Select(Function(s) s.VIN).Distinct.Count)
        Assert.All(lstSchedule, Sub(s) Assert.Equal(lStageID, s.StatusID))
        ' 5 January has the third van. 7 January is a working day of the calendar with no van, so
        ' IsDayScheduled goes by schedule rows, not by working days.
        Assert.True(clsMFG_ProductionSchedule.IsDayScheduled(#1/5/2027#, typConnection))
        Assert.False(clsMFG_ProductionSchedule.IsDayScheduled(#1/7/2027#, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' The planner drops the second van, moves the third up and adds a new one at the end.
        Dim dtaGrid As DataTable = typConnection.dbcConnector.GetDataTable("SELECT *, [AssemblyOrder] AS [RowNumber], @GroupID AS [ProductGroupID] FROM [MFG_ProductionSchedule] WHERE [ProductionLineID] = @LineID", New Hashtable From {{"@GroupID", lGroupID}, {"@LineID", lLineID}})
        Dim drwNew As DataRow = dtaGrid.NewRow
        ' Copying the third van's whole ItemArray gives the new row a value in every column before
        ' its own fields are set.
        drwNew.ItemArray = dtaGrid.Select("[RowNumber] = 3")(0).ItemArray
        ' ID 0 and an empty RunNumber set it apart from the copied van; the checks below expect it
        ' saved as a further row in a run of its own.
        drwNew("ID") = 0
        drwNew("RunNumber") = ""
        drwNew("RowNumber") = 4
        dtaGrid.Rows.Add(drwNew)
        ' The filter leaves RowNumber 2 out of the view, and its ID is passed as removed. The
        ' count of cancelled rows below expects that van to be kept and flagged, not deleted.
        Assert.True(New clsMFG_ProductionSchedule().Update_ProductionSchedule(typConnection, New DataView(dtaGrid, "[RowNumber] <> 2", "", DataViewRowState.CurrentRows), {lstSchedule(1).ID}))

        ' Monday takes the first and third vans in their run; the new one goes on Tuesday in a run of its own with a VIN of its own.
        lstSchedule = clsMFG_ProductionSchedule.GetMFG_ProductionScheduleList(" WHERE [ProductionLineID] = " & lLineID & " AND [IsCancelled] = 0 ORDER BY [OnLineDate], [OnLineSequence]", typConnection)
        Assert.Equal({#1/4/2027#, #1/4/2027#, #1/5/2027#}, lstSchedule.Select(Function(s) s.OnLineDate).ToArray)
        ' The moved third van is expected on line Monday and off line Tuesday, so off-line dates
        ' do not follow on-line dates one to one.
        Assert.Equal({#1/4/2027#, #1/5/2027#, #1/5/2027#}, lstSchedule.Select(Function(s) s.OffLineDate).ToArray)
        ' AssemblyOrder restarts in each run: 1 and 2 in Monday's run, then 1 for the new van's
        ' run.
        Assert.Equal({1, 2, 1}, lstSchedule.Select(Function(s) s.AssemblyOrder).ToArray)
        Assert.NotEqual(lstSchedule(0).RunNumber, lstSchedule(2).RunNumber)
        ' Empty VINs are dropped before counting, so all three live rows must hold distinct,
        ' non-empty VINs.
        Assert.Equal(3, lstSchedule.Select(Function(s) s.VIN).Where(Function(v) v <> "").Distinct.Count)
        Assert.Equal(1, clsMFG_ProductionSchedule.GetMFG_ProductionScheduleList(" WHERE [ProductionLineID] = " & lLineID & " AND [IsCancelled] = 1", typConnection).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A year of the line whose one period runs from dteStart to dteEnd, with no working days; saved through SaveCalendar.</summary>
    Private Shared Sub SaveOnePeriodYear(typConnection As clsConnectionVars, lLineID As Long, dteStart As Date, dteEnd As Date)
        ' EndDate keeps only the date part of dteEnd while PeriodEndDate keeps its time. A year
        ' passed as ending at 11:59:59 PM is therefore stored as ending at that day's midnight.
        Dim typYear As New cls_MFG_ProductionLineYear With {.Name = CStr(dteStart.Year), .StartDate = dteStart, .EndDate = dteEnd.Date, .NoOfPeriods = 1, .ProductionLineID = lLineID, .Active = 1, .RevisionNumber = 1}
        ' An empty day array, not Nothing, gives the period no working days.
        typYear._Calendar = {New cls_MFG_ProductionLineCalendar With {.PeriodCode = "P01", .PeriodName = "Year", .PeriodStartDate = dteStart, .PeriodEndDate = dteEnd, ._Day = New cls_MFG_ProductionLineDay() {}}}
        Assert.True(clsMFGProductionLineYear.SaveCalendar(typYear, typConnection))
    End Sub

    <Fact>
    Public Sub MovingTheEndOfAYearsLastPeriodMovesTheStartOfThatLinesNextYearAlone()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = SeedProductionLine(typConnection, "LINE1")
        Dim lOtherLineID As Long = SeedProductionLine(typConnection, "LINE2")
        SaveOnePeriodYear(typConnection, lLineID, #1/1/2027#, #12/31/2027 11:59:59 PM#)
        SaveOnePeriodYear(typConnection, lLineID, #1/1/2028#, #12/31/2028 11:59:59 PM#)
        ' A 2028 year on a second line shows that the move reaches only the edited line.
        SaveOnePeriodYear(typConnection, lOtherLineID, #1/1/2028#, #12/31/2028 11:59:59 PM#)
        ' Ordering by StartDate puts 2027 at index 0 and 2028 at index 1.
        Dim lstYears As List(Of cls_MFG_ProductionLineYear) = clsMFGProductionLineYear.GetMFG_ProductionLineYearList(" WHERE [ProductionLineID] = " & lLineID & " ORDER BY [StartDate]", typConnection)

        ' The line's 2027 period now ends with 7 January 2028.
        Dim typYear As cls_MFG_ProductionLineYear = clsMFGProductionLineYear.GetMFG_ProductionLineYear(lstYears(0).ID, typConnection)
        ' The previous-value fields record the stored end dates before the edit below changes the
        ' period's end.
        typYear._EndDate_PreviousValue = typYear.EndDate
        typYear._Calendar(0)._PeriodEndDate_PreviousValue = typYear._Calendar(0).PeriodEndDate
        ' The last period now ends a week past the year's own 31 December end.
        typYear._Calendar(0).PeriodEndDate = #1/7/2028 11:59:59 PM#
        Assert.True(clsMFGProductionLineYear.SaveCalendar(typYear, typConnection))

        ' Its 2028 period starts the second after; the other line's 2028 stays as it was.
        Assert.Equal(#1/8/2028#, clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendar_ByYearID(lstYears(1).ID, typConnection)(0).PeriodStartDate)
        Dim lOtherYearID As Long = clsMFGProductionLineYear.GetMFG_ProductionLineYearList(" WHERE [ProductionLineID] = " & lOtherLineID, typConnection)(0).ID
        ' The second line's 2028 period still starts on 1 January.
        Assert.Equal(#1/1/2028#, clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendar_ByYearID(lOtherYearID, typConnection)(0).PeriodStartDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ScheduleWhoseRowsAreAllDeletedHasThemAllCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = SeedProductionLine(typConnection, "LINE1")
        For Each dteOnLine As Date In {#1/4/2027#, #1/5/2027#}
            ' Each row sets only the line and its dates, one row on 4 January and one on 5
            ' January.
            Assert.True(clsMFG_ProductionSchedule.InsertMFG_ProductionSchedule(New cls_MFG_ProductionSchedule With {.ProductionLineID = lLineID, .OnLineDate = dteOnLine, .OffLineDate = dteOnLine, .ScheduleDate = dteOnLine}, typConnection))
        Next
        Dim lIDs() As Long = clsMFG_ProductionSchedule.GetMFG_ProductionScheduleList(" WHERE [ProductionLineID] = " & lLineID, typConnection).Select(Function(s) s.ID).ToArray
        ' This grid has RowNumber but no ProductGroupID column.
        Dim dtaGrid As DataTable = typConnection.dbcConnector.GetDataTable("SELECT *, [AssemblyOrder] AS [RowNumber] FROM [MFG_ProductionSchedule] WHERE [ProductionLineID] = @LineID", New Hashtable From {{"@LineID", lLineID}})

        ' The planner deletes every row, so the grid passes on none.
        Assert.True(New clsMFG_ProductionSchedule().Update_ProductionSchedule(typConnection, New DataView(dtaGrid, "[ID] = 0", "", DataViewRowState.CurrentRows), lIDs))

        ' The filter [ID] = 0 matches neither saved row. An empty view therefore goes in with both
        ' IDs passed as removed, and both rows are expected cancelled.
        Assert.Equal(2, clsMFG_ProductionSchedule.GetMFG_ProductionScheduleList(" WHERE [ProductionLineID] = " & lLineID & " AND [IsCancelled] = 1", typConnection).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
