' Tests of master batches. NewMasterBatch seeds the PAINT and RESIN products, the resin stock, and
' a formula with its procedure and default work centre. It then builds an unsaved master batch of
' two cards, which each test inserts with InsertFML_MasterBatch as the top-most batch. The tests
' then read back, cancel, confirm, schedule, delete or list the master batch, and check
' FML_MasterBatch, FML_BatchCard, FML_BatchCardPlan and WMS_ProdWH directly. ScheduledMasterBatch
' adds a shift and passes its ID so the work centre prefers it, then runs the planner. Each test
' connects through TestDatabase.Connect, and most end by checking that the message handler
' recorded nothing.
Imports DBConnector

''' <summary>Master batches: a master batch with its batch cards, read back and cancelled, on the stand-in database.</summary>
Public Class MasterBatchTests

    ''' <summary>Inserts a product row with the given code and returns its ID.</summary>
    Private Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        ' The code goes in as both Code and LongDescription, and Identity is read straight after
        ' the insert, so the returned ID belongs to this row. The Assert stops a failed insert
        ' here rather than in a later lookup.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>
    ''' A master batch of 300 PAINT in two batch cards of 200 and 100, numbered M0001 and B0001..,
    ''' entered (or forecast), made by the PAINT formula's procedure on work centre MIX1; sets lResin.
    ''' </summary>
    Friend Shared Function NewMasterBatch(typConnection As clsConnectionVars, ByRef lResin As Long, Optional lShiftID As Long = 0, Optional bForecast As Boolean = False) As cls_FML_MasterBatch
        ' PAINT is the finished product of the formula and of both cards. RESIN is the only
        ' material, and its ID goes back through the ByRef parameter so tests can read its stock
        ' row.
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        lResin = SeedProduct(typConnection, "RESIN")
        ' The resin starts with 500 in stock in warehouse 3, the warehouse the cards use. The
        ' committed quantities the tests check all live on this one WMS_ProdWH row.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 3, 500)", New Hashtable From {{"@ProductID", lResin}}))
        ' The card status follows bForecast just as the master status does below, so a forecast
        ' master gets forecast cards and an entered master gets entered cards.
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(If(bForecast, eBatchCardStatus.Forecast, eBatchCardStatus.Entered), typConnection))
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        ' InsertFML_Formula fills typFormula.ID. The procedure and the work-centre link both need
        ' that ID, so the formula must be inserted first.
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        Dim typProcedure As New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 2}
        ' One finished product line at 100 units an hour. The scheduling tests' three hours for
        ' 300 units come from this rate.
        typProcedure.ProcedureFinProducts.Add(New cls_FML_ProcedureFinProduct With {.ProductID = lPaint, .UnitsPerHour = 100, .UnitsPerShift = 800, .NumberOfPersons = 1})
        Assert.True(clsProcedure.InsertFML_Procedure(typProcedure, typConnection))
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        ' A preferred shift is added only for a positive shift ID. Only ScheduledMasterBatch
        ' passes one, so every other test gets a work centre with no preferred shift.
        If lShiftID > 0 Then typCentre.PreferredShifts.Add(New cls_MFG_WorkCentreShift With {.ShiftID = lShiftID, .Preference = 1})
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Dim typFMWorkCentre As New cls_FML_FMWorkCentre With {.FormulaID = typFormula.ID, .WorkCentreID = typCentre.ID, .IsDefault = YesNoType.Yes}
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(typFMWorkCentre, typConnection))
        ' The master status comes from the MASTER_BATCH_STATUS parameters via NumField1, while the
        ' card status comes from clsBatchCardStatusVar. Tests compare against these same lookups,
        ' not fixed numbers.
        Dim typMaster As New cls_FML_MasterBatch With {.ProductID = lPaint, .Quantity = 300, .ScheduleStartDate = #2/1/2027#, .ScheduleDueDate = #2/5/2027#, .Notes = "For the spring range",
                                                       .StatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", If(bForecast, eMasterBatchStatus.Forecast, eMasterBatchStatus.Entered), ManageParameters.ReturnTypes.NumField1)}
        Dim arrCards As New List(Of cls_FML_BatchCard)
        ' Cards of 200 and 100 add up to the master's 300.
        For Each decQuantity As Decimal In {200D, 100D}
            Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = decQuantity, .StatusID = lEnteredID, .WarehouseID = 3, .ScheduledDate = #2/1/2027#, .EnteredDate = #1/20/2027#,
                                                       .FormulaID = typFormula.ID, .ProcedureID = typProcedure.ID, .FMWorkCentreID = typFMWorkCentre.ID}
            ' Each card's one resin line needs half the card quantity: 200 gives 100 and 100 gives
            ' 50. That is where the 150 committed in the tests comes from.
            typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = decQuantity / 2, .MixName = "Mix", ._SOHConvQty = 1}}
            ' An empty array, not Nothing, so the card carries no procedure lines.
            typCard.BatchProcLines = {}
            arrCards.Add(typCard)
        Next
        ' The cards travel inside the master's BatchLines. Nothing is written until a test calls
        ' InsertFML_MasterBatch.
        typMaster.BatchLines = arrCards.ToArray
        Return typMaster
    End Function

    <Fact>
    Public Sub MasterBatchIsNumberedWithItsBatchCards()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin)

        ' Nothing as the parent, with bThisIsTheTopMostMB set, saves a top-level master batch. The
        ' call writes the cards too and fills ID and BatchNumber on typMaster.
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        Assert.Equal("M0001", typMaster.BatchNumber)
        ' Read straight from the table, so these checks do not depend on GetFML_MasterBatch.
        Dim rowMaster As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [Quantity], [Notes], [ScheduleDueDate], [StatusID] FROM [FML_MasterBatch] WHERE [ID] = " & typMaster.ID).Tables(0).Rows(0)
        Assert.Equal(300.0, CDbl(rowMaster("Quantity")))
        Assert.Equal("For the spring range", rowMaster("Notes").ToString)
        Assert.Equal(#2/5/2027#, CDate(rowMaster("ScheduleDueDate")))
        Assert.Equal(typMaster.StatusID, CLng(rowMaster("StatusID")))
        ' The top-most master batch points at itself (its stored TopMostMasterBatchID stays 0).
        Assert.Equal(typMaster.ID, typMaster.TopMostMasterBatchID)
        ' Ordering by quantity makes the comparison independent of insert order: 100, then 200.
        Dim dtCards As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [Quantity] FROM [FML_BatchCard] WHERE [MasterBatchID] = " & typMaster.ID & " ORDER BY [Quantity]").Tables(0)
        Assert.Equal({100.0, 200.0}, dtCards.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray)
        ' Both cards commit their resin: 100 + 50.
        Assert.Equal(150D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)(0)))
        ' An empty history means the connection's handler recorded no message during the insert.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchIsReadBackWithItsBatchCards()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        ' Called with True, and the cards are then checked through typRead.BatchLines.
        Dim typRead As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, True)

        Assert.Equal("M0001", typRead.BatchNumber)
        Assert.Equal(300.0, typRead.Quantity)
        Assert.Equal("For the spring range", typRead.Notes)
        ' Sorting the quantities makes the check hold whatever order the cards are read in.
        Assert.Equal({100.0, 200.0}, typRead.BatchLines.Select(Function(c) c.Quantity).OrderBy(Function(d) d).ToArray)
        ' Its cards, found through FML_MasterBatchGetSubBatches.
        Dim sIDs As String = ""
        ' sIDs is filled by reference with a comma-separated list. Once sorted, it must match the
        ' cards read above exactly, so no card may be missing or extra.
        Assert.True(clsMasterBatch.GetAllChildBatchCardIDs(typMaster.ID, sIDs, typConnection))
        Assert.Equal(typRead.BatchLines.Select(Function(c) c.ID).OrderBy(Function(l) l).ToArray, sIDs.Split(","c).Select(Function(s) CLng(s)).OrderBy(Function(l) l).ToArray)
        ' With its two cards in place, the test still expects _HasChildren to be False.
        Assert.False(typRead._HasChildren)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CancelledMasterBatchCancelsItsCardsAndReleasesTheirMaterials()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        ' This one call must reach the master and each card: all the checks below read state
        ' written by it.
        Assert.True(clsMasterBatch.CancelMasterBatch(typMaster.ID, 0, typConnection, False))

        Dim typRead As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, True)
        Assert.Equal(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Cancelled, ManageParameters.ReturnTypes.NumField1), typRead.StatusID)
        Dim lCancelledID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Cancelled, typConnection))
        ' Assert.All checks every card, so a single card left in its old status fails the test.
        Assert.All(typRead.BatchLines, Sub(c) Assert.Equal(lCancelledID, c.StatusID))
        ' The 150 committed at insert falls to 0, so both the 100 and the 50 are released.
        Assert.Equal(0D, CDec(typConnection.dbcConnector.GetDataSet("SELECT [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)(0)))
        ' A cancelled master batch cannot be cancelled again.
        Assert.False(clsMasterBatch.CancelMasterBatch(typMaster.ID, 0, typConnection, False))
        ' The history is split on spaces into at most three parts and the last part is kept. The
        ' two leading tokens are skipped, and the rest must be the code clsMasterBatch_4.
        Assert.Equal("clsMasterBatch_4", typConnection.chlHandler.GetMessageHistory().Split({" "c}, 3).Last.Trim)
    End Sub

    <Fact>
    Public Sub CardCancelledBesideOneInProgressLeavesItsMasterBatchOpen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' The 200 card is started; the 100 card is cancelled.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_BatchCard] SET [StatusID] = @InProgress WHERE [MasterBatchID] = @MasterID AND [Quantity] = 200",
                                                       New Hashtable From {{"@InProgress", CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection))}, {"@MasterID", typMaster.ID}}))
        ' Found by quantity alone; among the cards NewMasterBatch made, only one has 100.
        Dim lCardID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_BatchCard] WHERE [Quantity] = 100").Tables(0).Rows(0)(0))

        ' The message history is the assertion's text, so a failed cancel shows what was logged.
        Assert.True(clsBatchCard.CancelBatchCard(lCardID, False, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The master is expected to keep its entered status while its other card is in progress.
        Assert.Equal(typMaster.StatusID, clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection).StatusID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConfirmedForecastMasterBatchIsScheduledAndCommitsItsMaterials()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin, bForecast:=True)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))

        ' Confirms the whole master. The checks below read the master, every card and the resin
        ' stock row afterwards.
        Assert.True(clsMasterBatch.ConfirmMasterBatch(typMaster.ID, typConnection))

        Dim typRead As cls_FML_MasterBatch = clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, True)
        Assert.Equal(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled, ManageParameters.ReturnTypes.NumField1), typRead.StatusID)
        Dim lEnteredID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection))
        ' The cards move to Entered, the status NewMasterBatch gives cards of a non-forecast
        ' batch.
        Assert.All(typRead.BatchLines, Sub(c) Assert.Equal(lEnteredID, c.StatusID))
        ' The resin of both cards (100 + 50) is committed in earnest now, no longer as forecast.
        Dim rowStock As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [FcstMFGCommittedQty], [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)
        Assert.Equal(0D, CDec(rowStock("FcstMFGCommittedQty")))
        Assert.Equal(150D, CDec(rowStock("MFGCommittedQty")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Only a forecast is confirmed.
        Assert.False(clsMasterBatch.ConfirmMasterBatch(typMaster.ID, typConnection))
        ' The second confirm finds the master already Scheduled and fails, and its message code is
        ' the last text in the history.
        Assert.EndsWith("clsMasterBatch_5", typConnection.chlHandler.GetMessageHistory().Trim)
    End Sub

    <Fact>
    Public Sub ForecastCardConfirmedBesideACardThatFailsLeavesTheWholeMasterBatchAForecast()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin, bForecast:=True)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' The 100 card has no multiple-product flag (NULL, as the column allows), so confirming it with the 200 card fails.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_BatchCard] SET [MultipleProdFlag] = NULL WHERE [Quantity] = 100"))
        ' Only the 200 card is confirmed. The 100 card, changed above, is the one expected to make
        ' the confirmation fail.
        Dim lCardID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_BatchCard] WHERE [Quantity] = 200").Tables(0).Rows(0)(0))

        ' Only the 200 card's ID is given, yet the test expects failure caused by its sibling
        ' card, with nothing kept.
        Assert.False(clsBatchCard.ConfirmForecast(lCardID, typConnection))

        ' Nothing is kept: the master batch is still a forecast and the resin is still committed as forecast only.
        Assert.Equal(typMaster.StatusID, clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection).StatusID)
        Dim rowStock As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [FcstMFGCommittedQty], [MFGCommittedQty] FROM [WMS_ProdWH] WHERE [ProductID] = " & lResin).Tables(0).Rows(0)
        ' Both quantities go in one string so a failure shows them together. The forecast
        ' commitment stays 150 (100 + 50) and the real one stays 0.
        Assert.Equal("150 0", CDec(rowStock(0)) & " " & CDec(rowStock(1)))
    End Sub

    ''' <summary>A master batch (NewMasterBatch) whose work centre works a day shift DAY, 8:00-16:30 Monday to Friday, scheduled from Monday 1 February 2027.</summary>
    Private Shared Function ScheduledMasterBatch(typConnection As clsConnectionVars) As cls_FML_MasterBatch
        ' 8:00 to 16:30 is 8.5 hours, less the 30-minute break gives 8 hours. That equals MIX1's
        ' HoursDay, so the 3 hours of work fit in one day's shift.
        Dim typShift As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 8:00:00 AM#, .EndTime = #1/1/1900 4:30:00 PM#, .BreakMinutes = 30, .Active = YesNoType.Yes,
            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        Assert.True(clsShift.InsertShift(typShift, typConnection))
        Dim lResin As Long
        ' Identity is read straight after InsertShift, so it is taken as the new shift's ID and
        ' becomes MIX1's preferred shift. Any insert between the two would pass a different ID.
        Dim typMaster As cls_FML_MasterBatch = NewMasterBatch(typConnection, lResin, typConnection.dbcConnector.Identity)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' The planner works at master batch level and needs MasterBatchID, ScheduleType and
        ' DatePossibleStart set before AllocateMasterBatchSchedule runs.
        Dim typPlanner As New clsMasterBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, typConnection)
        typPlanner.MasterBatchID = typMaster.ID
        typPlanner.ScheduleType = eBatchSchedulingType.PlanOverManyDaysLeaveCurrent
        typPlanner.DatePossibleStart = #2/1/2027#

        ' Writes the FML_BatchCardPlan rows and the master's schedule start that the tests read.
        Assert.True(typPlanner.AllocateMasterBatchSchedule(typConnection))
        Return typMaster
    End Function

    <Fact>
    Public Sub MasterBatchIsScheduledOntoItsWorkCentresShifts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        Dim typMaster As cls_FML_MasterBatch = ScheduledMasterBatch(typConnection)

        ' 300 at 100 an hour: three hours on Monday's shift, from 8:00.
        Dim dtPlans As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [BatchCardID], [BatchDateTime], [DurationHours], [Quantity] FROM [FML_BatchCardPlan] ORDER BY [BatchDateTime]").Tables(0)
        ' Two rows for the two cards; together they must carry all 300 units and 3 hours, compared
        ' to three decimal places.
        Assert.Equal(2, dtPlans.Rows.Count)
        Assert.Equal(300.0, dtPlans.Rows.Cast(Of DataRow).Sum(Function(r) CDbl(r("Quantity"))), 3)
        Assert.Equal(3.0, dtPlans.Rows.Cast(Of DataRow).Sum(Function(r) CDbl(r("DurationHours"))), 3)
        Assert.Equal(#2/1/2027 8:00:00 AM#, CDate(dtPlans.Rows(0)("BatchDateTime")))
        ' The master's ScheduleStartDate moves from the date-only value NewMasterBatch set to the
        ' first plan's start time.
        Assert.Equal(#2/1/2027 8:00:00 AM#, clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection).ScheduleStartDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeletedMasterBatchTakesItsSchedulesAndCardsWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typMaster As cls_FML_MasterBatch = ScheduledMasterBatch(typConnection)

        ' Deleted with the master's current status. The checks below show the delete reaching
        ' plans, cards and commitments.
        Assert.True(clsMasterBatch.DeleteMasterBatch(typMaster.ID, typMaster.StatusID, False, typConnection))

        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [FML_MasterBatch] WHERE [ID] = " & typMaster.ID).Tables(0).Rows.Count)
        ' No filter, so any plan row left anywhere fails the test.
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [FML_BatchCardPlan]").Tables(0).Rows.Count)
        ' Its cards go with it, and the resin they held is free again.
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [FML_BatchCard]").Tables(0).Rows.Count)
        ' SUM over every stock row: all the resin committed at insert must be released.
        Assert.Equal(0D, CDec(dbc.GetDataSet("SELECT SUM([MFGCommittedQty]) FROM [WMS_ProdWH]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchSchedulesAreListedInTheirGrid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typMaster As cls_FML_MasterBatch = ScheduledMasterBatch(typConnection)

        ' Using disposes the grid control once the checks are done.
        Using grdSchedules As New ICSGrid.XtraDBGrid
            Assert.True(clsMasterBatchPlanning.LoadMasterBatchScheduleToGrid(typMaster.ID, grdSchedules, typConnection))

            ' The grid's data source is expected to be a DataView; CType throws if it is anything
            ' else.
            Dim dtvRows As DataView = CType(grdSchedules.DataSource, DataView)
            Assert.Equal(2, dtvRows.Count)
            Dim arrCards As String() = typConnection.dbcConnector.GetDataSet("SELECT [BatchNumber] FROM [FML_BatchCard] WHERE [MasterBatchID] = " & typMaster.ID & " ORDER BY [BatchNumber]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray
            ' Both sides are sorted, so the grid's batch numbers must match the master's cards
            ' exactly, whatever the grid's row order.
            Assert.Equal(arrCards, dtvRows.Cast(Of DataRowView).Select(Function(r) r("BatchNumber").ToString).OrderBy(Function(s) s).ToArray)
            Assert.All(dtvRows.Cast(Of DataRowView), Sub(r)
                                                          Assert.Equal("PAINT", r("ProductCode").ToString)
                                                          Assert.Equal("MIX1", r("WorkCentreCode").ToString)
                                                          Assert.Equal("DAY", r("ShiftCode").ToString)
                                                      End Sub)
            ' The first row in the view's order starts at the shift start.
            Assert.Equal(#2/1/2027 8:00:00 AM#, CDate(dtvRows(0)("BatchDateTime")))
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
