' Plans batch cards onto work centre shifts through clsBatchPlanning and related helpers.
' SeedCardOnWorkCentre builds a weekday day shift, a work centre that prefers it, the formula and
' procedure rows that give 100 units an hour, and an Entered card. LoadSchedules reads the
' centre's stored plans into a DataView, and NewMasterBatchPlanner hands that view to a planner,
' which adds its new plans to the view's table for the tests to read back. Other tests cover
' merging plans, sub-batch due dates, tidying a shift's plan, the multiple-difference helper and
' which statuses allow scheduling.
Imports DBConnector

''' <summary>Planning batch cards onto a work centre's shifts (clsBatchPlanning), on the stand-in database.</summary>
Public Class PlanningTests

    ''' <summary>
    ''' A weekday day shift of 8 working hours (8:00 to 16:30 less 30 minutes) on work centre MIX1,
    ''' formula 1's only work centre, and a batch card of decQuantity PAINT made at 100 an hour.
    ''' Returns the card's ID and sets the work centre's and shift's IDs.
    ''' </summary>
    Friend Shared Function SeedCardOnWorkCentre(typConnection As clsConnectionVars, decQuantity As Decimal, ByRef lWorkCentreID As Long, ByRef lShiftID As Long) As Long
        ' The schema holds the batch card statuses.
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))

        ' 8:00 to 16:30 less the 30-minute break leaves the 8 working hours the planning tests
        ' count on, matching the work centre's HoursDay of 8; only the Monday to Friday flags are
        ' set.
        Dim typShift As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 8:00:00 AM#, .EndTime = #1/1/1900 4:30:00 PM#, .BreakMinutes = 30, .Active = YesNoType.Yes,
            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typShift, typConnection))
        ' Identity is read straight after the insert, before anything else is inserted, so it is
        ' the new shift's ID, which the work centre's preferred shift below needs.
        lShiftID = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        ' Preference 1 makes this shift the centre's first choice; it is the only shift the centre
        ' is given.
        typCentre.PreferredShifts.Add(New cls_MFG_WorkCentreShift With {.ShiftID = lShiftID, .Preference = 1})
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' The insert fills in the object's ID, which goes back to the caller through
        ' lWorkCentreID.
        lWorkCentreID = typCentre.ID

        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PAINT', 'Paint')"))
        Dim lProductID As Long = typConnection.dbcConnector.Identity
        ' Ties formula 1 to this work centre as an active default, so it is the centre found for
        ' cards of formula 1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_FMWorkCentre] ([FormulaID], [WorkCentreID], [MinQuantity], [MaxQuantity], [DefaultQuantity], [Active], [Lastupdated], [LastUserID], [IsDefault], [CapacityUOMID]) VALUES (1, @WorkCentreID, 0, 0, 0, 1, '2027-01-01T00:00:00', 0, 1, 0)",
                                                       New Hashtable From {{"@WorkCentreID", lWorkCentreID}}))
        ' At 100 units an hour a 1000-unit card needs 10 hours, and 800 units fill one 8-hour
        ' shift; the planner tests' durations and quantities follow from these two figures.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_ProcedureFinProduct] ([ProcedureID], [ProductID], [LabourHours], [OverheadHours], [NumberOfPersons], [UnitsPerHour], [UnitsPerShift]) VALUES (1, @ProductID, 0, 0, 1, 100, 800)",
                                                       New Hashtable From {{"@ProductID", lProductID}}))
        ' The card starts in status Entered, which allows scheduling, and is scheduled for the
        ' same Monday the planner may start on.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lProductID, .FormulaID = 1, .ProcedureID = 1, .Quantity = decQuantity, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #1/4/2027#, .EnteredDate = #1/1/2027#}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('RESIN', 'Resin')"))
        ' Identity here is the RESIN product just inserted, so the card's single line uses resin;
        ' BatchProcLines is set to an empty array rather than left unset.
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = typConnection.dbcConnector.Identity, .StdQuantity = 100, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' Inserted as a top-most card with no parent; the insert fills in typCard.ID, which the
        ' function returns.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        Return typCard.ID
    End Function

    ''' <summary>The plans the master batch planner hands in: the work centre's FML_BatchCardPlan rows.</summary>
    Private Shared Function LoadSchedules(typConnection As clsConnectionVars, lWorkCentreID As Long) As DataView
        ' The view's table is the one the planner adds its new plans to, so tests read the
        ' planner's output from dtvSchedules.Table.
        Return typConnection.dbcConnector.GetDataView("SELECT * FROM [FML_BatchCardPlan] WHERE [WorkCentreID] = " & lWorkCentreID)
    End Function

    ''' <summary>A planner set up the way clsMasterBatchPlanning sets one up for each card.</summary>
    Private Shared Function NewMasterBatchPlanner(typConnection As clsConnectionVars, lBatchCardID As Long, dtvSchedules As DataView) As clsBatchPlanning
        ' Plans at master batch level over as many days as needed, leaving the plans already in
        ' CurrentSchedules in place and filling the time around them.
        Dim typPlanner As New clsBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, typConnection)
        typPlanner.CurrentSchedules = dtvSchedules
        ' With the write buffer on, new plans are added to the view's table rather than saved,
        ' which is why the first test finds its rows there with ID 0.
        typPlanner._UseWriteFileBuffer = True
        typPlanner.BatchCardID = lBatchCardID
        ' Planning may start on Monday, the card's scheduled date.
        typPlanner.DatePossibleStart = #1/4/2027#
        Return typPlanner
    End Function

    <Fact>
    Public Sub BatchCardIsPlannedAfterTheShiftsLoadAndSplitOverDays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        Dim lCardID As Long = SeedCardOnWorkCentre(typConnection, 1000D, lWorkCentreID, lShiftID)
        ' Monday's shift already holds 2 hours of another card.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_BatchCardPlan] ([BatchCardID], [WorkCentreID], [ShiftID], [BatchDateTime], [ShiftStartDate], [DurationHours], [Quantity]) VALUES (99, @WorkCentreID, @ShiftID, '2027-01-04T08:00:00', '2027-01-04T08:00:00', 2, 200)",
                                                       New Hashtable From {{"@WorkCentreID", lWorkCentreID}, {"@ShiftID", lShiftID}}))
        Dim dtvSchedules As DataView = LoadSchedules(typConnection, lWorkCentreID)
        Dim typPlanner As clsBatchPlanning = NewMasterBatchPlanner(typConnection, lCardID, dtvSchedules)

        Dim decBalance As Decimal = 0
        ' decBalance comes back as the quantity left unplanned, negative when short; 0 here means
        ' all 1000 units were placed.
        Assert.True(typPlanner.FindBatchSchedule(typConnection, decBalance))

        ' 10 hours: the 6 left on Monday after the plan there, the other 4 on Tuesday morning.
        Assert.Equal(0D, decBalance)
        ' Monday starts at 10:00 because card 99 already holds 8:00 to 10:00.
        Assert.Equal({#1/4/2027 10:00:00 AM#, #1/5/2027 8:00:00 AM#}, typPlanner.PlannedStartDates.ToArray())
        Assert.Equal({6D, 4D}, typPlanner.PlannedDuration.ToArray())
        ' Sorted by BatchDateTime, so row 0 is Monday's 600 units and row 1 Tuesday's 400, each
        ' 100 units per planned hour.
        Dim drwNew() As DataRow = dtvSchedules.Table.Select("BatchCardID = " & lCardID, "BatchDateTime")
        Assert.Equal(2, drwNew.Length)
        Assert.Equal(600.0, CDbl(drwNew(0)("Quantity")), 3)
        Assert.Equal(400.0, CDbl(drwNew(1)("Quantity")), 3)
        ' ID 0 shows Monday's row sits only in the buffer and has no database key yet.
        Assert.Equal(0L, CLng(drwNew(0)("ID")))
        ' Planning warnings and errors go to ErrorsEncountered, so an empty message history means
        ' nothing was logged through the connection's handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UnavailableDayIsSkippedWithAWarning()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        Dim lCardID As Long = SeedCardOnWorkCentre(typConnection, 1000D, lWorkCentreID, lShiftID)
        ' Tuesday is closed for the whole warehouse.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [UnavailableDates] ([WarehouseID], [DateDayUnavail], [WorkCentreID], [ShiftID], [UnavailReasonID], [PercentDayUnavail], [EnteredByID], [LastUserID], [Active], [TypeID], [SenderDepotID], [ReceiverDepotID], [DebtorID], [SenderReceiverID]) VALUES (0, '2027-01-05T00:00:00', 0, 0, 0, 100, 0, 0, 1, 1, 0, 0, 0, 0)"))
        ' With no earlier plan, Monday takes a full 8 hours, 800 of the 1000 units.
        Dim typPlanner As clsBatchPlanning = NewMasterBatchPlanner(typConnection, lCardID, LoadSchedules(typConnection, lWorkCentreID))

        ' Passing the literal 0D discards any balance handed back; only the return value is
        ' checked.
        Assert.True(typPlanner.FindBatchSchedule(typConnection, 0D))

        ' Tuesday is skipped whole, so the last 200 units take 2 hours from Wednesday's 8:00 shift
        ' start.
        Assert.Equal({#1/4/2027 8:00:00 AM#, #1/6/2027 8:00:00 AM#}, typPlanner.PlannedStartDates.ToArray())
        Assert.Equal({8D, 2D}, typPlanner.PlannedDuration.ToArray())
        ' The skipped day is reported as a warning naming the work centre and shift codes, and
        ' planning still succeeds.
        Assert.Contains(typPlanner.ErrorsEncountered.Cast(Of String), Function(s) s.StartsWith("WARN: Work Centre MIX1 shift DAY is unavailable"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CardThatCannotBeReadyInTimeIsNotPlanned()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        Dim lCardID As Long = SeedCardOnWorkCentre(typConnection, 1000D, lWorkCentreID, lShiftID)
        Dim dtvSchedules As DataView = LoadSchedules(typConnection, lWorkCentreID)
        Dim typPlanner As clsBatchPlanning = NewMasterBatchPlanner(typConnection, lCardID, dtvSchedules)
        ' Ready by 18:00 Monday falls after Monday's shift ends at 16:30 but before Tuesday's
        ' begins, so only 800 units can be made in time.
        typPlanner.DateMustBeReady = #1/4/2027 6:00:00 PM#

        Dim decBalance As Decimal = 0
        ' False means the card is left unplanned altogether rather than partly planned.
        Assert.False(typPlanner.FindBatchSchedule(typConnection, decBalance))

        ' Monday's 8 hours make 800; the 200 left would end Tuesday, too late. Nothing stays in the buffer.
        Assert.Equal(-200D, Math.Round(decBalance, 3))
        Assert.Equal(0, dtvSchedules.Table.Select("BatchCardID = " & lCardID).Length)
        ' B0001 is the batch number the inserted card receives, and the error names the card by
        ' it.
        Assert.Contains(typPlanner.ErrorsEncountered.Cast(Of String), Function(s) s.StartsWith("ERROR: Batch Card B0001 not scheduled"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DifferenceFromAMultipleIsToTheNearestWholeMultiple()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The distance to the nearest whole multiple of 500: 1050 is 50 above 1000 and 980 is 20
        ' below 1000, and both come back positive.
        Assert.Equal(50D, clsBatchPlanning.GetMultipleOfDifference(1050, 500, typConnection))
        Assert.Equal(20D, clsBatchPlanning.GetMultipleOfDifference(980, 500, typConnection))
        ' An exact multiple gives 0, and a multiple of 0 gives 0 for 1234.
        Assert.Equal(0D, clsBatchPlanning.GetMultipleOfDifference(1500, 500, typConnection))
        Assert.Equal(0D, clsBatchPlanning.GetMultipleOfDifference(1234, 0, typConnection))
    End Sub

    <Fact>
    Public Sub PlanOnTheSameShiftDayIsMergedAndReadWithItsShiftStartButNotMergedWithItself()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        Dim lCardID As Long = SeedCardOnWorkCentre(typConnection, 1000D, lWorkCentreID, lShiftID)
        ' ShiftStartDate is given as the day alone, with 200 units over 2 hours.
        Dim typPlan As New cls_FML_BatchCardPlan With {.BatchCardID = lCardID, .WarehouseID = 3, .WorkCentreID = lWorkCentreID, .ShiftID = lShiftID,
                                                      .BatchDateTime = #1/4/2027 8:00:00 AM#, .ShiftStartDate = #1/4/2027#, .DurationHours = 2, .Quantity = 200}
        Assert.True(clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(typPlan, typConnection))

        ' A second plan the same day on the same shift adds to the first.
        Assert.True(clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(New cls_FML_BatchCardPlan With {.BatchCardID = lCardID, .WarehouseID = 3, .WorkCentreID = lWorkCentreID, .ShiftID = lShiftID,
                                                                                                     .BatchDateTime = #1/4/2027 1:00:00 PM#, .ShiftStartDate = #1/4/2027#, .DurationHours = 1, .Quantity = 100}, typConnection))

        Dim lstPlans As List(Of cls_FML_BatchCardPlan) = clsBatchCardPlan.GetFML_BatchCardPlans(lCardID, typConnection)
        ' Both plans share card, work centre, shift and shift day, so they leave one row of 200 +
        ' 100 = 300 units over 2 + 1 = 3 hours.
        Assert.Equal(1, lstPlans.Count)
        Assert.Equal(300.0, lstPlans(0).Quantity)
        Assert.Equal(3.0, lstPlans(0).DurationHours)
        ' The shift start is the shift's start time on that day.
        Assert.Equal(#1/4/2027 8:00:00 AM#, lstPlans(0).ShiftStartDate)
        Assert.True(clsBatchCardPlan.ExistFML_BatchCardPlan(typPlan, typConnection))
        ' The card cut from 1000 to the 300 planned needs no change to its plans.
        Assert.True(clsBatchCard.CheckScheduledQuantities(New cls_FML_BatchCard With {.ID = lCardID, .Quantity = 300, ._OldQuantity = 1000}, typConnection))

        ' The stored plan cut to 150 over 1.5 hours on its own day and shift is saved as that, not added to itself.
        Dim typEdited As cls_FML_BatchCardPlan = clsBatchCardPlan.GetFML_BatchCardPlan(lstPlans(0).ID, typConnection)
        typEdited.Quantity = 150
        typEdited.DurationHours = 1.5
        ' The edited plan carries its stored ID, and the single row must then read 150, not 300 +
        ' 150 = 450.
        Assert.True(clsBatchCardPlan.InsertOrMergeFML_BatchCardPlan(typEdited, typConnection))
        lstPlans = clsBatchCardPlan.GetFML_BatchCardPlans(lCardID, typConnection)
        Assert.Equal(150.0, Assert.Single(lstPlans).Quantity)
        Assert.Equal(1.5, lstPlans(0).DurationHours)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SubBatchIsDueWhenItsParentIsScheduledToStart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The master batch's due date falls later than the parent's scheduled start, so the
        ' assertion below tells the two apart.
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_MasterBatch] ([BatchNumber], [ScheduleDueDate]) VALUES ('M0001', '2027-01-20T00:00:00')"))
        Dim lMasterID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [MasterBatchID], [ScheduledDate]) VALUES ('B0001', @MasterID, '2027-01-11T08:00:00')", New Hashtable From {{"@MasterID", lMasterID}}))
        Dim lParentID As Long = dbc.Identity
        ' The child names the parent both as its parent and as its top-most card.
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCard] ([BatchNumber], [MasterBatchID], [ParentBatchCardID], [TopMostBatchCardID]) VALUES ('B0002', @MasterID, @ParentID, @ParentID)",
                                New Hashtable From {{"@MasterID", lMasterID}, {"@ParentID", lParentID}}))
        Dim lChildID As Long = dbc.Identity

        ' Called with the parent's ID; the child's EstDueDate becomes the parent's ScheduledDate
        ' of 8:00 that Monday, not the master batch's due date.
        Assert.True(clsBatchCardPlan.UpdateBatchCardWithEstimatedDueDate(typConnection, lParentID))

        Assert.Equal(#1/11/2027 8:00:00 AM#, CDate(dbc.GetDataSet("SELECT [EstDueDate] FROM [FML_BatchCard] WHERE [ID] = " & lChildID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ShiftPlanIsLaidBackToBackFromTheShiftStart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lWorkCentreID, lShiftID As Long
        Dim lFirstID As Long = SeedCardOnWorkCentre(typConnection, 1000D, lWorkCentreID, lShiftID)
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_Formula] ([Code], [ProductID]) VALUES ('F1', (SELECT [ProductID] FROM [FML_BatchCard] WHERE [ID] = @CardID))", New Hashtable From {{"@CardID", lFirstID}}))
        Dim typSecond As cls_FML_BatchCard = clsBatchCard.GetFML_BatchCard(lFirstID, typConnection)
        ' Clearing the ID makes the insert create a second card from the first card's copied
        ' fields.
        typSecond.ID = 0
        ' The copy gets its own single batch line, on the card's own product, and empty procedure
        ' lines.
        typSecond.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = typSecond.ProductID, .StdQuantity = 100, .MixName = "Mix", ._SOHConvQty = 1}}
        typSecond.BatchProcLines = {}
        Assert.True(clsBatchCard.InsertFML_BatchCard(typSecond, Nothing, typConnection, bIsTopMostBC:=True))
        Dim lSecondID As Long = typSecond.ID
        ' Monday's plan has the first card at 11:00 for 2 hours and the second at 8:00 for 3.
        For Each oPlan In {New With {.CardID = lFirstID, .Time = #1/4/2027 11:00:00 AM#, .Hours = 2}, New With {.CardID = lSecondID, .Time = #1/4/2027 8:00:00 AM#, .Hours = 3}}
            ' Each plan is inserted as given on Monday's shift starting 8:00, leaving the first
            ' card behind the second.
            Assert.True(clsBatchCardPlan.InsertFML_BatchCardPlan(New cls_FML_BatchCardPlan With {.BatchCardID = oPlan.CardID, .WarehouseID = 3, .WorkCentreID = lWorkCentreID, .ShiftID = lShiftID,
                                                                                             .BatchDateTime = oPlan.Time, .ShiftStartDate = #1/4/2027 8:00:00 AM#, .DurationHours = oPlan.Hours, .Quantity = 100}, typConnection))
        Next
        Dim typTidy As New clsShiftPlanning

        ' Tidies Monday's plans for this work centre and shift, passing the day itself.
        Assert.True(typTidy.TidyShiftPlan(#1/4/2027#, lWorkCentreID, lShiftID, typConnection))

        ' In card order from the shift's start: the first card at 8:00, the second after it at 10:00.
        Assert.Equal(2L, typTidy.NumberChanges)
        Assert.Equal(#1/4/2027 8:00:00 AM#, clsBatchCardPlan.GetFML_BatchCardPlans(lFirstID, typConnection)(0).BatchDateTime)
        Assert.Equal(#1/4/2027 10:00:00 AM#, clsBatchCardPlan.GetFML_BatchCardPlans(lSecondID, typConnection)(0).BatchDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub OnlyCardsNotFinishedNorStartedOnCanBeScheduled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Looks each status's ID up from the schema, so the checks run against the stored status
        ' IDs.
        Dim StatusID = Function(eStatus As eBatchCardStatus) CLng(clsBatchCardStatusVar.GetValue(eStatus, typConnection, ManageParameters.ReturnTypes.ID))
        Dim bInProduction As Boolean

        ' Entered allows scheduling and is not in production when the second argument is 0.
        Assert.True(clsPlanningCommon.CanStatusAllowScheduling(StatusID(eBatchCardStatus.Entered), 0, typConnection, bInProduction))
        Assert.False(bInProduction)
        ' In progress: until the first completion.
        Assert.True(clsPlanningCommon.CanStatusAllowScheduling(StatusID(eBatchCardStatus.InProgress), 0, typConnection))
        ' The same InProgress status stops allowing scheduling once 20 is passed as the second
        ' argument, and is then reported as in production.
        Assert.False(clsPlanningCommon.CanStatusAllowScheduling(StatusID(eBatchCardStatus.InProgress), 20, typConnection, bInProduction))
        Assert.True(bInProduction)
        ' Completed does not allow scheduling and is reported as in production.
        Assert.False(clsPlanningCommon.CanStatusAllowScheduling(StatusID(eBatchCardStatus.Completed), 0, typConnection, bInProduction))
        Assert.True(bInProduction)
        ' A card with only a Cancelled status set cannot be scheduled.
        Assert.False(clsPlanningCommon.CanBatchCardBeScheduled(New cls_FML_BatchCard With {.StatusID = StatusID(eBatchCardStatus.Cancelled)}, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
