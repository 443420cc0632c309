''' <summary>Drivers' fatigue: trip plans and their lines, the fatigue rules and the checks of diaries and plans against them, on the stand-in database.</summary>
Public Class FatigueTests

    ''' <summary>
    ''' The TRIP_PLAN_STATUS rows (NumField1 the status), a time zone ten hours ahead of UTC and a
    ''' driver; returns the time zone's ID. The statuses are
    ''' seeded first, so their IDs are the same in every test (clsTripPlanStatusVar keeps them).
    ''' </summary>
    Friend Shared Function SeedTripPlanning(ByVal typConnection As clsConnectionVars, ByRef lDriverID As Long) As Long
        ' Offset 10 with DSTUsedFlag 0 gives a fixed ten-hour gap, and every UTC time these tests
        ' expect follows it: 06:00 local is stored as 20:00 the day before, and 06:15 as 20:15.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TimeZone] ([Code], [Description], [TimeZoneID], [Offset], [DSTUsedFlag]) VALUES ('QLD', 'Brisbane', 'E. Australia Standard Time', 10, 0)"))
        ' Identity is read straight after this insert and before the driver's insert, so it holds
        ' the time zone row's key; the driver's key is taken the same way below.
        Dim lTimeZoneID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES ('E042', 'Sam Jones')"))
        ' The driver's key leaves through the ByRef argument and the time zone key is the return
        ' value, so one call gives the caller both.
        lDriverID = typConnection.dbcConnector.Identity
        Return lTimeZoneID
    End Function

    ''' <summary>
    ''' Builds an unsaved plan in the driver's local time with two estimated lines, the start at the
    ''' depot and a break five hours later; the Proposed status ID is looked up through the
    ''' connection, not hard-coded.
    ''' </summary>
    Private Shared Function NewTripPlan(ByVal typConnection As clsConnectionVars, ByVal lDriverID As Long, ByVal lTimeZoneID As Long, ByVal dteStart As Date, ByVal dteFinish As Date) As cls_TMS_TripPlan
        Dim typPlan As New cls_TMS_TripPlan With {.DriverID = lDriverID, .TimeZoneID = lTimeZoneID, ._DriverTimeZoneID = lTimeZoneID, .EstStartDateTime = dteStart, .EstFinishDateTime = dteFinish, .Notes = "Brisbane to Rockhampton",
            .StatusID = CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, ManageParameters.ReturnTypes.ID))}
        typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = dteStart, .Location = "Depot"})
        ' BreakLength is in hours, as the rest-end check in TripPlanLinesAreShownInTheDriversTime
        ' shows: 11:00 plus 0.5 gives 11:30.
        typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = dteStart.AddHours(5), .Location = "Gympie", .BreakLength = 0.5})
        Return typPlan
    End Function

    <Fact>
    Public Sub TripPlanIsNumberedKeptInUtcAndAClashingPlanIsRefused()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = SeedTripPlanning(typConnection, lDriverID)
        Dim typPlan As cls_TMS_TripPlan = NewTripPlan(typConnection, lDriverID, lTimeZoneID, #3/2/2026 6:00#, #3/2/2026 18:00#)

        ' The insert writes the plan's number back onto the object it was given; on an empty table
        ' the first number is TP0001.
        Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))
        Assert.Equal("TP0001", typPlan.TripPlanNo)
        ' Read back as stored: 06:00 in Brisbane is 20:00 UTC the day before.
        Dim typRead As cls_TMS_TripPlan = clsTripPlan.GetTMS_TripPlan(typPlan.ID, typConnection, True)
        ' With True the stored value is read without being put back into local time, which is why
        ' the start comes back ten hours earlier.
        Assert.Equal("TP0001", typRead.TripPlanNo)
        Assert.Equal(#3/1/2026 20:00#, typRead.EstStartDateTime)
        Assert.Equal("Brisbane to Rockhampton", typRead.Notes)
        ' Both estimated lines were written by the same insert call as the header.
        Assert.Equal(2L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [TMS_TripPlanEstLine] WHERE [TripPlanID] = " & typPlan.ID).Tables(0).Rows(0)(0)))
        ' An empty message history shows that nothing was reported along the way; every test in
        ' these files ends with this check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A second plan for the same driver starting inside the first is refused, naming the first.
        Assert.False(clsTripPlan.InsertTMS_TripPlan(NewTripPlan(typConnection, lDriverID, lTimeZoneID, #3/2/2026 12:00#, #3/2/2026 20:00#), typConnection))
        ' The second plan runs 12:00 to 20:00, which starts inside TP0001's 06:00 to 18:00, so the
        ' refusal message carries TP0001 after its key.
        Assert.Contains("clsTripPlan_1: TP0001", typConnection.chlHandler.GetMessageHistory())
        ' The refused plan left no header row, so only the first plan remains.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [TMS_TripPlan]").Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub TripPlanActualLinesAreKeptInUtcAndUpdatedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = SeedTripPlanning(typConnection, lDriverID)
        Dim typPlan As cls_TMS_TripPlan = NewTripPlan(typConnection, lDriverID, lTimeZoneID, #3/2/2026 6:00#, #3/2/2026 18:00#)
        Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))
        ' The actual line is given in the driver's local time, 06:15.
        Dim typLine As New cls_TMS_TripPlanActLine With {.TripPlanID = typPlan.ID, .LineTime = #3/2/2026 6:15#, .Location = "Depot", .Odometer = 120500, .Notes = "Left late", .PreTripAnswerID = 9}

        ' Saving with the zone ID stores UTC: 06:15 minus ten hours is 20:15 the previous day,
        ' which the raw read below expects.
        Assert.True(clsTripPlanActLine.SaveTripPlanActLines(New List(Of cls_TMS_TripPlanActLine) From {typLine}, lTimeZoneID, typConnection))
        Dim typRead As cls_TMS_TripPlanActLine = clsTripPlanActLine.GetTMS_TripPlanActLine(" WHERE [TMS_TripPlanActLine].[TripPlanID] = " & typPlan.ID, typConnection, True)
        Assert.Equal(#3/1/2026 20:15#, typRead.LineTime)
        Assert.Equal(120500L, typRead.Odometer)
        Assert.Equal(9L, typRead.PreTripAnswerID)
        ' A line read back raw, with its ID, is saved back raw over itself.
        typRead.Location = "Depot gate"
        ' The trailing True saves the line's values as they stand, so the 20:15 already held in
        ' UTC is expected back unchanged; the line keeps its ID for the save.
        Assert.True(clsTripPlanActLine.SaveTripPlanActLines(New List(Of cls_TMS_TripPlanActLine) From {typRead}, lTimeZoneID, typConnection, True))
        Dim typAgain As cls_TMS_TripPlanActLine = clsTripPlanActLine.GetTMS_TripPlanActLine(" WHERE [TMS_TripPlanActLine].[TripPlanID] = " & typPlan.ID, typConnection, True)
        Assert.Equal("Depot gate", typAgain.Location)
        Assert.Equal(#3/1/2026 20:15#, typAgain.LineTime)
        ' One row in the table shows that the second save updated the line and did not add a new
        ' one.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataSet("SELECT COUNT(*) FROM [TMS_TripPlanActLine]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TripPlanLinesAreShownInTheDriversTime()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = SeedTripPlanning(typConnection, lDriverID)
        Dim typPlan As cls_TMS_TripPlan = NewTripPlan(typConnection, lDriverID, lTimeZoneID, #3/2/2026 6:00#, #3/2/2026 18:00#)
        Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))

        ' Given the zone ID, the lines come back in local time, so the start stored as 20:00 UTC
        ' the day before reads as 06:00 again.
        Dim dtvLines As DataView = clsTripPlanEstLine.GetTripPlanEstLines(typPlan.ID, lTimeZoneID, typConnection)

        Assert.Equal(2, dtvLines.Count)
        ' Row 1 is the second line, the break placed five hours after the 06:00 start.
        Dim typBreak As cls_TMS_TripPlanEstLine = clsTripPlanEstLine.Populate_TMS_TripPlanEstLine(dtvLines, typConnection, 1)
        Assert.Equal(#3/2/2026 11:00#, typBreak.LineTime)
        Assert.Equal("Gympie", typBreak.Location)
        ' The rest ends BreakLength hours after the line time: 11:00 plus 0.5 hours gives 11:30.
        Assert.Equal(#3/2/2026 11:30#, typBreak._EndRestTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DiaryDayOfFourteenHoursWorkBreachesTheTwelveHourMaximum()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = SeedTripPlanning(typConnection, lDriverID)
        ' The standard scheme's ID is read with ReturnTypes.NumField1, and the rule below is tied
        ' to that value.
        Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
        ' Standard hours: in any 24 hours at most 12 of work, and 7 of rest in one unbroken block.
        Dim typRule As New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}
        ' The message history is passed as the failure text, so a refused insert shows the reason.
        Assert.True(clsFatigueRule.InsertTMS_FatigueRule(typRule, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The first rule on an empty table is numbered R0001, so the rule just inserted is found
        ' by that number.
        Dim lRuleID As Long = clsFatigueRule.GetTMS_FatigueRule(" WHERE [RuleNo] = 'R0001'", typConnection).ID
        ' A new diary's grid holds the day's 96 quarter hours; the driver marks 06:00 to 20:00 as work.
        Dim dtvLines As DataView = clsWorkDiaryLine.GetWorkDiaryLines(0, #2026-03-02#, typConnection)
        For Each drvLine As DataRowView In dtvLines
            ' Hours 6 to 19 count as working: 14 hours or 56 quarter hours, which is two hours
            ' over the rule's maximum of 12.
            drvLine("WorkingFlag") = If(CDate(drvLine("LineTime")).Hour >= 6 AndAlso CDate(drvLine("LineTime")).Hour < 20, 1, 0)
        Next

        ' The marked grid is checked for the driver against the standard scheme, in the seeded
        ' time zone, for that day.
        Dim typResult As clsFatigueProcessor.ValidationResults = New clsFatigueProcessor().ValidateWorkDiaryLines(lDriverID, False, dtvLines, eFatigueScheme.STD, lTimeZoneID, #2026-03-02#, typConnection)

        Assert.False(typResult.ValidResult)
        ' Aborted is False, so the check ran to the end and found the breach itself.
        Assert.False(typResult.Aborted)
        Assert.Equal(eFatigueReason.OverMaxWorkHours, typResult.BreachReason)
        ' The quarter hour from 18:00 is the first past twelve hours of work.
        Assert.Equal(#2026-03-02 18:00#, typResult.BreachTime)
        ' The breach names the rule inserted above.
        Assert.Equal(lRuleID, typResult.RuleID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
