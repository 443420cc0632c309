' Tests for manufacturing formulas, costing, planning, pick jobs and several record classes, each
' run against a fresh connection from TestDatabase.Connect. Each test seeds its own rows, either
' with helpers borrowed from other test classes (FormulaTests, MasterBatchTests, MfgJobTests,
' ProductionLineTests, QATests) or with direct SQL, then calls one or a few library methods and
' checks the returned objects, views or table rows. Several tests read dbc.Identity right after an
' insert to get the new row's ID, so nothing else may insert between that insert and the read.
' Most tests end by requiring an empty message history on the connection's handler, so any message
' the code under test logs fails them. The two tests that expect a user prompt check for that
' exact message instead.
Imports DBConnector

''' <summary>Manufacturing's planning and record lines: pick parts without consumables, cost lists, work centres of master batches and more, on the stand-in database.</summary>
Public Class ManufacturingPlanningAndLineTests

    ''' <summary>
    ''' Builds a formula with one mix heading over two ingredients and two packaging lines, then
    ''' asks for the pick list twice: once with nothing picked, and once after parts-used rows
    ''' record earlier picks.
    ''' </summary>
    <Fact>
    Public Sub PickPartsOfABatchCardLeaveOutItsConsumablePackaging()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' Each SeedProduct call returns the new product's ID. The codes given here are used later
        ' to turn result rows back into readable codes for the asserts.
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        Dim lLabel As Long = FormulaTests.SeedProduct(typConnection, "LABEL"), lTin As Long = FormulaTests.SeedProduct(typConnection, "TIN")
        ' Labels are of a consumable product group (FlagField5), tins of another group.
        Dim lConsumables As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "CONSUMABLE", 0)
        ' AddParam returns the new parameter row's ID, which this update then flags. The label is
        ' put in this flagged group, and the first assert expects the label to be missing from the
        ' pick list.
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [FlagField5] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lConsumables}}))
        ' This second group is left unflagged. The tin, also a packaging line, is therefore
        ' expected to stay in the list, which shows that being packaging alone does not drop a
        ' line.
        Dim lPackaging As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "PACKAGING", 0)
        Assert.True(dbc.ExecSQL("UPDATE [Product] SET [ProductGroupID] = @Group WHERE [ID] = @ID", New Hashtable From {{"@Group", lConsumables}, {"@ID", lLabel}}))
        Assert.True(dbc.ExecSQL("UPDATE [Product] SET [ProductGroupID] = @Group WHERE [ID] = @ID", New Hashtable From {{"@Group", lPackaging}, {"@ID", lTin}}))
        ' The paint's stock unit is used for the formula, every line and the card. No quantity
        ' then needs a unit conversion, and 60, 40 and 100 can be compared directly.
        Dim lKG As Long = CLng(dbc.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0))
        ' 100 of paint: 60 resin and 40 solvent in one mix, packed in a labelled tin.
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        ' The heading has no product. Its ID of 1 is the ParentID of the two ingredient lines,
        ' which groups them under the MixName "Mix", the same name the parts-used rows give below.
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .MixHeading = YesNoType.Yes, .MixName = "Mix"})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lResin, .Quantity = 60, .UOMID = lKG})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 3, .ParentID = 1, .SortingPosition = 3, .ProductID = lSolvent, .Quantity = 40, .UOMID = lKG})
        For Each lPack As Long In {lTin, lLabel}
            ' ID and SortingPosition are worked out from Count before each Add. The tin is added
            ' when three lines exist, so it gets 4; the label then gets 5. ParentProductID ties
            ' both packaging lines to the paint.
            typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = typFormula.FormulaLines.Count + 1, .TopLevel = 1, .SortingPosition = typFormula.FormulaLines.Count + 1, .ProductID = lPack, .ParentProductID = lPaint, .Quantity = 1, .UOMID = lKG, .IsPackaging = YesNoType.Yes})
        Next
        typFormula.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        ' The message history is passed as the failure text, so a False result shows what the
        ' insert logged. The insert fills typFormula.ID, which is used from here on.
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' A card of 100 paint with its formula, as the pick job hands one in.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 100, .FormulaQty = 100, .UOMID = lKG, .FormulaID = typFormula.ID, .WarehouseID = 3,
                                                   .Formula = clsFormula.GetFML_Formula(typFormula.ID, typConnection), .BatchCardMaterials = {}}

        ' The wastage lines are read for the formula, though this test seeds none.
        Dim dtvParts As DataView = clsBatchCard.GetPickJobPartsList(typCard, True, 99, clsFML_Wastage.GetFML_WastageLinesForFormula(typFormula.ID, typConnection), True, typConnection)

        ' Of the five formula lines, three come back: the heading has no product and the
        ' consumable label is dropped. Sorting the codes makes the check independent of row order.
        Assert.Equal({"RESIN", "SOLVENT", "TIN"}, dtvParts.Cast(Of DataRowView).Select(Function(r) clsProduct.GetProduct(typConnection, CLng(r("ProductID"))).Code).OrderBy(Function(s) s).ToArray)
        ' With all 60 resin and 30 of the solvent picked, a pick of 100 leaves out the resin and the labels, and takes the 10 solvent still needed.
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCardPartsUsed] ([BatchCardID], [ProductID], [MixName], [PickedQty]) VALUES (0, @Resin, 'Mix', 60), (0, @Solvent, 'Mix', 30)", New Hashtable From {{"@Resin", lResin}, {"@Solvent", lSolvent}}))
        ' The same card is asked again, this time with different flag and quantity arguments and
        ' with the parts-used rows in place.
        dtvParts = clsBatchCard.GetPickJobPartsList(typCard, False, 100, clsFML_Wastage.GetFML_WastageLinesForFormula(typFormula.ID, typConnection), True, typConnection)
        ' Rows marked Delete = Yes are skipped before the dictionary is built. A part that needs
        ' no further picking may therefore still be in the view and yet not be counted.
        ' ToDictionary would throw if a product code appeared twice among the kept rows.
        Dim dicToPick As Dictionary(Of String, Decimal) = dtvParts.Cast(Of DataRowView).Where(Function(r) CInt(r("Delete")) <> YesNoType.Yes).ToDictionary(Function(r) clsProduct.GetProduct(typConnection, CLng(r("ProductID"))).Code, Function(r) CDec(r("Quantity")))
        Assert.Equal({"SOLVENT", "TIN"}, dicToPick.Keys.OrderBy(Function(s) s).ToArray)
        ' The solvent needs 40 against the 30 already picked, so 40 - 30 = 10 is left. The resin
        ' needs 60 against 60 picked, which leaves 0, so it is not in the dictionary.
        Assert.Equal(10D, dicToPick("SOLVENT"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CostListOfAMadeProductShowsItsFormulaCosts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lTin As Long = FormulaTests.SeedProduct(typConnection, "TIN")
        ' Only the paint is marked as a make item, active and with PrincipalID -1. The resin and
        ' the tin are not, and the single-row assert expects only the paint in the list.
        Assert.True(dbc.ExecSQL("UPDATE [Product] SET [MakeItem] = 1, [PrincipalID] = -1, [Active] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lPaint}}))
        For Each oCost In {New With {.ID = lPaint, .Cost = 4D}, New With {.ID = lResin, .Cost = 2D}, New With {.ID = lTin, .Cost = 0.5D}}
            ' Each product gets one cost row, effective 2026-01-01, with the same value for both
            ' CostPrice and MaterialCost. That date is before the CostDate of 1 March 2027 used
            ' below.
            Assert.True(dbc.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [MaterialCost]) VALUES (@ProductID, '2026-01-01T00:00:00', @Cost, @Cost)", New Hashtable From {{"@ProductID", oCost.ID}, {"@Cost", oCost.Cost}}))
        Next
        ' A base batch of 100 paint takes 60 resin and 100 tins.
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        ' 60 resin for a base of 100 is 0.6 per unit, and 0.6 × 2.00 gives the expected
        ' TheorMaterialCost of 1.2.
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lResin, .Quantity = 60})
        ' As a packaging line, the tin is counted apart from materials. 100 tins for 100 paint is
        ' 1 per unit, and 1 × 0.50 gives TheorPackagingCost 0.5, so TheorTotalCost is 1.2 + 0.5 =
        ' 1.7.
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .TopLevel = 1, .SortingPosition = 2, .ProductID = lTin, .Quantity = 100, .IsPackaging = YesNoType.Yes})
        typFormula.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))

        ' A progress bar and a label are created only to hand to GetProductCosts, which reports
        ' progress on them. Both are disposed when the block ends.
        Using prgProgress As New System.Windows.Forms.ProgressBar, lblProgress As New System.Windows.Forms.Label
            ' All the expected values are exact at three decimals, so NumDigitsRounding = 3 does
            ' not change them.
            Dim dtvCosts As DataView = clsMFG_CostUpdate.GetProductCosts(New cls_MFG_CostUpdateCriteria With {.CostDate = #3/1/2027#, .FormulaMode = True, .NumDigitsRounding = 3}, prgProgress, lblProgress, typConnection)

            Dim rowPaint As DataRowView = Assert.Single(dtvCosts.Cast(Of DataRowView))
            Assert.Equal("PAINT", rowPaint("ProductCode").ToString)
            ' CurrTotalCost is the paint's own cost row of 4, not the 1.7 built up from its
            ' formula.
            Assert.Equal(4D, CDec(rowPaint("CurrTotalCost")))
            Assert.Equal(1.2D, CDec(rowPaint("TheorMaterialCost")))
            Assert.Equal(0.5D, CDec(rowPaint("TheorPackagingCost")))
            Assert.Equal(1.7D, CDec(rowPaint("TheorTotalCost")))
            ' The bar is expected to end full, showing that progress reached its maximum.
            Assert.Equal(prgProgress.Maximum, prgProgress.Value)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkCentresOfAMasterBatchAreItsOwnThenThoseItsCardsArePlannedOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        ' NewMasterBatch returns a master batch that is not yet saved and fills lResin by
        ' reference.
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        ' The formula may also be made on MIX2. The master batch is of the formula on MIX1; its first card is planned on MIX1, the second on MIX2.
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX2", .Description = "Mixing 2", .NoShifts = 1, .HoursDay = 8}
        ' The insert fills typCentre.ID, which the link on the next line needs.
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' Links the first card's formula to the new centre as well. The formula then has two
        ' FML_FMWorkCentre rows.
        Assert.True(clsFMWorkCentre.InsertFML_FMWorkCentre(New cls_FML_FMWorkCentre With {.FormulaID = typMaster.BatchLines(0).FormulaID, .WorkCentreID = typCentre.ID}, typConnection))
        ' Ordering by ID puts the link that existed before the MIX2 insert in row 0 and the MIX2
        ' link in row 1.
        Dim dtCentres As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ID], [WorkCentreID] FROM [FML_FMWorkCentre] ORDER BY [ID]").Tables(0)
        ' The master batch is tied to the row-0 link.
        typMaster.FMWorkCentreID = CLng(dtCentres.Rows(0)("ID"))
        ' Saving the master gives its cards the IDs that the plans below refer to.
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        For i As Integer = 0 To 1
            ' Card i is planned on the work centre of row i, so card 0 goes on MIX1 and card 1 on
            ' MIX2. The master batch needs at least two cards for this loop.
            Assert.True(clsBatchCardPlan.InsertFML_BatchCardPlan(New cls_FML_BatchCardPlan With {.BatchCardID = typMaster.BatchLines(i).ID, .WarehouseID = 3, .WorkCentreID = CLng(dtCentres.Rows(i)("WorkCentreID")),
                                                                                                 .BatchDateTime = #2/1/2027 8:00:00 AM#, .ShiftStartDate = #2/1/2027 8:00:00 AM#, .DurationHours = 1, .Quantity = 100}, typConnection))
        Next

        Dim lstCentres As List(Of cls_FML_FMWorkCentre) = clsFMWorkCentre.GetFMWorkCentresFromMasterBatch(typMaster, typConnection)

        ' The expected list is both link IDs in ID order. MIX1 is reached both through the master
        ' and through card 0, yet it must appear only once.
        Assert.Equal(dtCentres.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToArray, lstCentres.Select(Function(c) c.ID).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CycleLineAndVariantAreAddedToASavedCycleOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        Dim typCycle As New cls_MFG_ProductionLineCycle With {.ProductLineID = lLineID, .Revision = 1}
        ' The save fills typCycle.ID, which the cycle line refers to.
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typCycle, typConnection))

        Assert.True(clsMFG_ProductionLineCycleLine.InsertMFG_ProductionLineCycleLines(New cls_MFG_ProductionLineCycleLine With {.ProductLineCycleID = typCycle.ID, .ProductionLineID = lLineID, .ProductGroupID = 4, .Qty = 3, .Position = 1}, typConnection))
        ' The filter is raw SQL text added to the class's query, which is why it begins with a
        ' space. Assert.Single requires exactly one line for the cycle.
        Dim typLine As cls_MFG_ProductionLineCycleLine = Assert.Single(clsMFG_ProductionLineCycleLine.GetMFG_ProductionLineCycleLinesList(" WHERE [ProductLineCycleID] = " & typCycle.ID, typConnection))
        ' The variant points at the line's ID read back just above.
        Assert.True(clsMFG_ProductionLineCycleVariant.InsertMFG_ProductionLineCycleVariant(New cls_MFG_ProductionLineCycleVariant With {.ProductLineCycleLineID = typLine.ID, .ProductID = 8, .BOMID = 7, .Qty = 3, .Position = 1}, typConnection))

        ' The line object was read before the variant was added, so this checks the value that was
        ' saved, 3.
        Assert.Equal(3, typLine.Qty)
        ' The variant is looked up by its line ID, and BOMID 7 must come back as stored.
        Dim typVariant As cls_MFG_ProductionLineCycleVariant = Assert.Single(clsMFG_ProductionLineCycleVariant.GetMFG_ProductionLineCycleVariantList(" WHERE [ProductLineCycleLineID] = " & typLine.ID, typConnection))
        Assert.Equal(7, typVariant.BOMID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnswerIsReadInItsTimeZoneWithItsSignature()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TimeZone] ([Code], [Description], [TimeZoneID], [Offset], [DSTUsedFlag]) VALUES ('QLD', 'Brisbane', 'E. Australia Standard Time', 10, 0)"))
        ' Identity is read straight after the insert, so it holds the new time zone's ID.
        Dim lZoneID As Long = dbc.Identity
        Dim arrSignature As Byte()
        ' A 4 × 2 bitmap is saved as PNG into memory. The read side has to turn these bytes back
        ' into an image whose width can be checked.
        Using bmpSignature As New System.Drawing.Bitmap(4, 2), stmImage As New IO.MemoryStream
            bmpSignature.Save(stmImage, System.Drawing.Imaging.ImageFormat.Png)
            arrSignature = stmImage.ToArray
        End Using
        ' Answered at 06:00 in Brisbane, kept in UTC.
        Assert.True(dbc.ExecSQL("INSERT INTO [QA_Answer] ([QuestionSetID], [VehicleTypeID], [AnswerTime], [SignatureImage]) VALUES (3, 4, '2026-03-01T20:00:00', @Image)", New Hashtable From {{"@Image", arrSignature}}))

        ' dbc.Identity now returns the answer's ID, because the answer insert is the latest one.
        ' The zone ID is passed in so the stored time can be shifted.
        Dim typAnswer As cls_QA_Answer = clsQA_Answer.GetQA_Answer(lZoneID, " WHERE [ID] = " & dbc.Identity, True, typConnection)

        ' 20:00 UTC on 1 March plus 10 hours crosses midnight and gives 06:00 on 2 March.
        Assert.Equal(#2026-03-02 06:00#, typAnswer.AnswerTime)
        Assert.Equal(3L, typAnswer.QuestionSetID)
        ' A width of 4 shows that the stored bytes were decoded into the same bitmap.
        Assert.Equal(4, typAnswer.SignatureImage.Width)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchSchedulesAreClearedAfterTheUserAgreesAndTheGridReloaded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A master batch scheduled on the day shift, as MasterBatchTests schedules one.
        Dim typShift As New cls_Shift With {.Code = "DAY", .Name = "DAY", .StartTime = #1/1/1900 8:00:00 AM#, .EndTime = #1/1/1900 4:30:00 PM#, .BreakMinutes = 30, .Active = YesNoType.Yes,
            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes}
        ' InsertShift is the last insert before the next call, so the Identity read there is this
        ' shift's ID.
        Assert.True(clsShift.InsertShift(typShift, typConnection))
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin, typConnection.dbcConnector.Identity)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' The planner works at master-batch level. ScheduleType and DatePossibleStart set how and
        ' from when the allocation places the cards.
        Dim typPlanner As New clsMasterBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, typConnection) With {.MasterBatchID = typMaster.ID, .ScheduleType = eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, .DatePossibleStart = #2/1/2027#}
        ' The empty history checked just after the allocation ensures that the only later message
        ' is the prompt.
        Assert.True(typPlanner.AllocateMasterBatchSchedule(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' The user is asked before the schedules go, and answers Yes.
        Assert.True(typPlanner.ClearSchedules(True, typConnection))

        ' The prompt must be the last history entry, with the message code M0001 of
        ' clsMasterBatchPlanning_1.
        Assert.EndsWith("clsMasterBatchPlanning_1: M0001", typConnection.chlHandler.GetMessageHistory().Trim)
        ' Every row in FML_BatchCardPlan is gone, not just some of them.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_BatchCardPlan]").Tables(0).Rows.Count)
        Using grdSchedules As New ICSGrid.XtraDBGrid
            ' Reloading binds a DataView to the grid, and that view must hold no schedules.
            Assert.True(typPlanner.LoadSchedulesToGrid(grdSchedules, typConnection))
            Assert.Equal(0, CType(grdSchedules.DataSource, DataView).Count)
        End Using
        ' Exactly one non-empty history line is allowed, the prompt, so the reload must not log
        ' anything.
        Assert.Equal(1, typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub PlanningBufferHoldsTheUnavailableDaysFromTheStartDayAndTheProductGroupIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three days are made fully unavailable (PercentDayUnavail 100): Sunday 31 January at
        ' midnight, Monday 1 February at 14:00 and Wednesday 3 February at midnight.
        For Each sDay As String In {"2027-01-31T00:00:00", "2027-02-01T14:00:00", "2027-02-03T00:00:00"}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [UnavailableDates] ([WarehouseID], [DateDayUnavail], [WorkCentreID], [ShiftID], [UnavailReasonID], [PercentDayUnavail], [EnteredByID], [LastUserID], [Active], [TypeID], [SenderDepotID], [ReceiverDepotID], [DebtorID], [SenderReceiverID]) VALUES (0, @Day, 0, 0, 0, 100, 0, 0, 1, 1, 0, 0, 0, 0)",
                                                           New Hashtable From {{"@Day", sDay}}))
        Next
        ' The group's code, PAINTS, is what GetProductGroupCode must return for the paint.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_GROUP", "PAINTS", 0)
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [ProductGroupID] = @Group WHERE [ID] = @ID", New Hashtable From {{"@Group", lGroupID}, {"@ID", lPaint}}))
        Dim typPlanner As New clsMasterBatchPlanning(eBatchSchedulingContents.MasterBatchLevel, typConnection)

        ' From Monday 1 February: its afternoon counts, Sunday does not.
        Dim sdBuffer As SortedDictionary(Of Date, List(Of cls_UnavailableDates)) = typPlanner.FillUnavailableDateBuffer(#2/1/2027 9:00:00 AM#, typConnection)

        ' SortedDictionary keeps its keys in ascending order. The keys keep the stored time of
        ' day, so Monday's entry is 14:00, not midnight.
        Assert.Equal({#2/1/2027 2:00:00 PM#, #2/3/2027#}, sdBuffer.Keys.ToArray)
        Dim lFoundGroupID As Long
        ' The code is the return value, and the group's ID comes back through the by-reference
        ' argument.
        Assert.Equal("PAINTS", clsMasterBatchPlanning.GetProductGroupCode(lPaint, lFoundGroupID, typConnection))
        Assert.Equal(lGroupID, lFoundGroupID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PlanningHelpersReadStartDatesAndProceduresAndDropUnsavedPlansFromTheBuffer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        Dim typCard As cls_FML_BatchCard = typMaster.BatchLines(0)

        ' The same start date must be reached from the master batch and from its first card.
        Assert.Equal(#2/1/2027#, clsPlanningCommon.GetScheduledStartDate(typMaster, typConnection))
        Assert.Equal(#2/1/2027#, clsPlanningCommon.GetScheduledStartDate(typCard, typConnection))
        ' A procedure is read once into the buffer, then served from it.
        Dim sdProcedures As SortedDictionary(Of Long, cls_FML_Procedure) = Nothing
        ' sdProcedures starts as Nothing. Assert.Same below requires the first call to hand a
        ' filled buffer back through this argument, so the second call can reuse it.
        Dim typProcedure As cls_FML_Procedure = clsPlanningCommon.GetProcedureFromBuffer(typCard.ProcedureID, sdProcedures, typConnection)
        Assert.Equal(typCard.ProcedureID, typProcedure.ID)
        ' Same checks identity, not equality: the second call returns the cached object rather
        ' than reading it again.
        Assert.Same(typProcedure, clsPlanningCommon.GetProcedureFromBuffer(typCard.ProcedureID, sdProcedures, typConnection))
        ' The buffer's new plan (ID 0) and fixed one (ID -1) of the card go; the saved one (ID 5) stays.
        Dim dtvBuffer As DataView = typConnection.dbcConnector.GetDataView("SELECT * FROM [FML_BatchCardPlan] WHERE 0 = 1")
        For Each lID As Long In {0, -1, 5}
            Dim drwPlan As DataRow = dtvBuffer.Table.NewRow
            drwPlan("ID") = lID
            drwPlan("BatchCardID") = typCard.ID
            dtvBuffer.Table.Rows.Add(drwPlan)
        Next
        ' With the flag False, only the ID 0 row is removed: {0, -1, 5} becomes {-1, 5}.
        clsPlanningCommon.RevertBufferCurrentSchedules(dtvBuffer, False, typConnection, typCard.ID)
        Assert.Equal({-1L, 5L}, dtvBuffer.Cast(Of DataRowView).Select(Function(r) CLng(r("ID"))).ToArray)
        ' With the flag True, the ID -1 row goes too, and only the saved ID 5 remains.
        clsPlanningCommon.RevertBufferCurrentSchedules(dtvBuffer, True, typConnection, typCard.ID)
        Assert.Equal({5L}, dtvBuffer.Cast(Of DataRowView).Select(Function(r) CLng(r("ID"))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkCentreBinAndShiftAreAddedChangedAndRemovedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))

        ' Its materials come from bin A1 of warehouse MAIN and go to A2, later to A3.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('MAIN', 'Main')"))
        ' Identity gives the new warehouse's ID, which each bin row refers to.
        Dim lWarehouseID As Long = dbc.Identity
        Dim lBins As New List(Of Long)
        For Each sBin As String In {"A1", "A2", "A3"}
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES (@Code, @WarehouseID)", New Hashtable From {{"@Code", sBin}, {"@WarehouseID", lWarehouseID}}))
            ' Each bin's ID is taken straight after its own insert, so lBins holds A1, A2 and A3
            ' in that order.
            lBins.Add(dbc.Identity)
        Next
        ' The link runs from A1 (lBins(0)) to A2 (lBins(1)).
        Assert.True(clsWorkCentreBins.InsertMFG_WorkCentreBins(New cls_MFG_WorkCentreBins With {.WorkCentreID = typCentre.ID, .WarehouseID = lWarehouseID, .Ranking = 1, .BinLocationFromID = lBins(0), .BinLocationToID = lBins(1)}, typConnection))
        ' The bin-link insert is the latest one, so Identity gives its ID.
        Dim typBin As cls_MFG_WorkCentreBins = clsWorkCentreBins.GetMFG_WorkCentreBins(dbc.Identity, typConnection)
        ' The read fills _BinLocationFromCode with the bin's code, not just its ID.
        Assert.Equal("A1", typBin._BinLocationFromCode)
        typBin.BinLocationToID = lBins(2)
        Assert.True(clsWorkCentreBins.UpdateMFG_WorkCentreBins(typBin, typConnection))
        ' After the update, the destination code read back must be A3.
        Assert.Equal("A3", clsWorkCentreBins.GetMFG_WorkCentreBins(typBin.ID, typConnection)._BinLocationToCode)
        Assert.True(clsWorkCentreBins.Delete_MFG_WorkCentreBins(typBin.ID, typConnection))
        ' Once the row is deleted, reading it returns an object with ID 0 rather than Nothing.
        Assert.Equal(0L, clsWorkCentreBins.GetMFG_WorkCentreBins(typBin.ID, typConnection).ID)

        Assert.True(clsWorkCentreShift.InsertMFG_WorkCentreShift(New cls_MFG_WorkCentreShift With {.WorkCentreID = typCentre.ID, .ShiftID = 5, .Preference = 1}, typConnection))
        Dim typShift As cls_MFG_WorkCentreShift = clsWorkCentreShift.GetMFG_WorkCentreShift(" WHERE [WorkCentreID] = " & typCentre.ID, typConnection)
        typShift.Preference = 2
        Assert.True(clsWorkCentreShift.UpdateMFG_WorkCentreShift(typShift, typConnection))
        ' The ID filter names the table, and Preference must read back as the updated 2.
        Assert.Equal(2, clsWorkCentreShift.GetMFG_WorkCentreShift(" WHERE [MFG_WorkCentreShift].[ID] = " & typShift.ID, typConnection).Preference)
        Assert.Equal(5L, typShift.ShiftID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProcedureFinishedProductFormulaCostAndProcedureHistoryAreWrittenOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector

        Assert.True(clsProcedureFinProduct.InsertFML_ProcedureFinProduct(New cls_FML_ProcedureFinProduct With {.ProcedureID = 4, .ProductID = 9, .NumberOfPersons = 2, .UnitsPerHour = 100, .UnitsPerShift = 800}, typConnection))
        ' The insert is the latest one, so Identity gives the new row's ID.
        Dim typFinProduct As cls_FML_ProcedureFinProduct = clsProcedureFinProduct.GetFML_ProcedureFinProduct(dbc.Identity, typConnection)
        typFinProduct.UnitsPerHour = 120
        Assert.True(clsProcedureFinProduct.UpdateFML_ProcedureFinProduct(typFinProduct, typConnection))
        ' UnitsPerHour changed from 100 to 120 must be what is stored.
        Assert.Equal(120.0, clsProcedureFinProduct.GetFML_ProcedureFinProduct(typFinProduct.ID, typConnection).UnitsPerHour)
        Assert.Equal(9L, typFinProduct.ProductID)

        Assert.True(clsFormulaCost.InsertFML_FormulaCost(New cls_FML_FormulaCost With {.FormulaID = 4, .CostID = 2, .CostValue = 1.5, .ParentProductID = 9}, typConnection))
        ' The filter is raw SQL text; only the row inserted above has FormulaID 4 here.
        Dim typCost As cls_FML_FormulaCost = clsFormulaCost.GetFML_FormulaCost(" WHERE [FormulaID] = 4", typConnection)
        typCost.CostValue = 1.75
        Assert.True(clsFormulaCost.UpdateFML_FormulaCost(typCost, typConnection))
        ' The ID filter names the table, and the updated 1.75 must read back.
        Assert.Equal(1.75, clsFormulaCost.GetFML_FormulaCost(" WHERE [FML_FormulaCost].[ID] = " & typCost.ID, typConnection).CostValue)

        Assert.True(clsProcedureHistory.InsertFML_ProcedureHistory(New cls_FML_ProcedureHistory With {.ProcedureID = 4, .Action = 2, .UserID = 7, .LogWhen = #3/1/2027 9:30:00 AM#}, typConnection))
        ' Identity gives the history row just inserted. Its ProcedureID and LogWhen must survive
        ' the round trip.
        Dim typHistory As cls_FML_ProcedureHistory = clsProcedureHistory.GetFML_ProcedureHistory(dbc.Identity, typConnection)
        Assert.Equal(4L, typHistory.ProcedureID)
        Assert.Equal(#3/1/2027 9:30:00 AM#, typHistory.LogWhen)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub QALinesAndOptionsAreAddedAndChangedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector

        ' SaveMasterProperty returns the ID of the new master property, which the value line
        ' refers to.
        Assert.True(clsQA_PropertyValueLine.InsertQA_PropertyValueLine(New cls_QA_PropertyValueLine With {.PropertyValueID = 3, .MasterPropertyID = QATests.SaveMasterProperty(typConnection, "Clarity", 1), .LineNo = 1, .ValueText = "Clear", .ValueNumber = 7.5}, typConnection))
        Dim typValueLine As cls_QA_PropertyValueLine = clsQA_PropertyValueLine.GetQA_PropertyValueLine(" WHERE [PropertyValueID] = 3", typConnection)
        typValueLine.ValueText = "Cloudy"
        Assert.True(clsQA_PropertyValueLine.UpdateQA_PropertyValueLine(typValueLine, typConnection))
        ' The ID filter uses the alias PVL, so Where text for this read must use the alias from
        ' the class's query.
        Assert.Equal("Cloudy", clsQA_PropertyValueLine.GetQA_PropertyValueLine(" WHERE PVL.[ID] = " & typValueLine.ID, typConnection).ValueText)
        Assert.Equal(7.5, typValueLine.ValueNumber)

        Assert.True(clsQA_AnswerLine.InsertQA_AnswerLine(New cls_QA_AnswerLine With {.PreTripAnswerID = 6, .LineNo = 1, .QuestionID = 7, .AnswerValue = 1}, typConnection))
        Dim lAnswerLineID As Long = dbc.Identity
        ' The update object is built new, with only the ID carried over. GPSAnswerValue is set
        ' neither here nor in the insert.
        Assert.True(clsQA_AnswerLine.UpdateQA_AnswerLine(New cls_QA_AnswerLine With {.ID = lAnswerLineID, .PreTripAnswerID = 6, .LineNo = 1, .QuestionID = 7, .AnswerValue = 0, .ManualEditFlag = 1}, typConnection))
        Dim rowAnswer As DataRow = dbc.GetDataSet("SELECT [AnswerValue], [ManualEditFlag], [GPSAnswerValue] FROM [QA_AnswerLine] WHERE [ID] = " & lAnswerLineID).Tables(0).Rows(0)
        ' The row must hold the updated AnswerValue of 0 and ManualEditFlag of 1. GPSAnswerValue
        ' reads -1 even though neither object set it.
        Assert.Equal({0L, 1L, -1L}, {CLng(rowAnswer(0)), CLng(rowAnswer(1)), CLng(rowAnswer(2))})

        Assert.True(clsQAQuestionMultipleChoice.InsertQA_QuestionMultipleChoice(New cls_QA_QuestionMultipleChoice With {.QuestionID = 7, .DisplayOrder = 1, .OptionText = "Yes", .CorrectFlag = 1}, typConnection))
        ' Identity gives the new option's ID, and its text and CorrectFlag must read back as
        ' inserted.
        Dim typOption As cls_QA_QuestionMultipleChoice = clsQAQuestionMultipleChoice.GetQA_QuestionMultipleChoice(dbc.Identity, typConnection)
        Assert.Equal("Yes", typOption.OptionText)
        Assert.Equal(1, typOption.CorrectFlag)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchPickJobBatchBinAndFinishedProductAreAddedAndChangedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector

        Assert.True(clsBatchPickJobBatchBin.InsertFML_BatchPickJobBatchBin(New cls_FML_BatchPickJobBatchBin With {.BatchPickJobID = 2, .BatchPickJobLineID = 3, .SerialBatch = "R1", .BinLocationID = 4, .Quantity = 10, .SOHQuantity = 10,
                                                                                                               .UseByDate = #6/1/2027#, .MfgDate = #1/1/2027#}, typConnection))
        ' Only the row inserted above has BatchPickJobID 2 here, so the filter finds it.
        Dim typBatchBin As cls_FML_BatchPickJobBatchBin = clsBatchPickJobBatchBin.GetFML_BatchPickJobBatchBin(" WHERE [FML_BatchPickJobBatchBin].[BatchPickJobID] = 2", typConnection)
        typBatchBin.Quantity = 8
        Assert.True(clsBatchPickJobBatchBin.UpdateFML_BatchPickJobBatchBin(typBatchBin, typConnection))
        ' The quantity is read straight from the table, so the check does not depend on the
        ' class's own read.
        Assert.Equal(8.0, CDbl(dbc.GetDataSet("SELECT [Quantity] FROM [FML_BatchPickJobBatchBin] WHERE [ID] = " & typBatchBin.ID).Tables(0).Rows(0)(0)))
        Assert.Equal("R1", typBatchBin.SerialBatch)

        Assert.True(clsBatchPickJobFinProd.InsertFML_BatchPickJobFinProd(New cls_FML_BatchPickJobFinProd With {.BatchPickJobID = 2, .ProductID = 9, .ProdAltUOMID = 5, .PickQty = 4, .SOHPickQty = 48}, typConnection))
        ' Identity gives the finished-product row's ID for the read.
        Dim typFinProduct As cls_FML_BatchPickJobFinProd = clsBatchPickJobFinProd.GetFML_BatchPickJobFinProd(dbc.Identity, typConnection)
        typFinProduct.PickQty = 5
        Assert.True(clsBatchPickJobFinProd.UpdateFML_BatchPickJobFinProd(typFinProduct, typConnection))
        Assert.Equal(5.0, clsBatchPickJobFinProd.GetFML_BatchPickJobFinProd(typFinProduct.ID, typConnection).PickQty)
        ' SOHPickQty keeps its inserted 48 on the object even after PickQty is changed to 5.
        Assert.Equal(48.0, typFinProduct.SOHPickQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobStepIsAddedAndChangedOnItsOwnAndTheStepsListedByPosition()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        ' NewReleasedJob builds an unsaved job with frame and tube steps and fills lFrame and
        ' lTube by reference.
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' The process class keeps the connection it is built with, so its insert, update and read
        ' take no connection argument.
        Dim clsProcesses As New clsMFGJobProcess(typConnection)
        Dim lScrew As Long = MfgJobTests.SeedProduct(typConnection, "SCREW")

        ' A job step carries its job in BOMID.
        Assert.True(clsProcesses.InsertMFG_JobProcess(New cls_MFG_BOMProcess With {.BOMID = typJob.ID, .ParentID = 1, .ProductID = lScrew, .Quantity = 8, .SOHQuantity = 8, .SortingPosition = 2}))
        Dim lMaxPosition As Long
        ' GetJobProcesses returns a SortedList keyed by sorting position and also fills
        ' lMaxPosition. The key must be the Long 2L to match the keys in the list.
        Dim typScrews As cls_MFG_BOMProcess = CType(clsProcesses.GetJobProcesses(typJob.ID, lMaxPosition)(2L), cls_MFG_BOMProcess)
        typScrews.Quantity = 6
        Assert.True(clsProcesses.UpdateMFG_JobProcess(typScrews))

        Dim slsSteps As SortedList = clsProcesses.GetJobProcesses(typJob.ID, lMaxPosition)
        ' In key order, the job's two original steps come before the screw at position 2.
        Assert.Equal({lFrame, lTube, lScrew}, slsSteps.Values.Cast(Of cls_MFG_BOMProcess).Select(Function(p) p.ProductID).ToArray)
        ' The step at position 2 must now hold the updated quantity, 6.
        Assert.Equal(6.0, CDbl(CType(slsSteps(2L), cls_MFG_BOMProcess).Quantity))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardCompletionIsAddedChangedAndFoundOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT")

        Assert.True(clsBatchCardCompletion.InsertFML_BatchCardCompletion(New cls_FML_BatchCardCompletion With {.BatchCardID = 5, .ProductID = lPaint, .WarehouseID = 3, .EstimatedQty = 200, .ActualQty = 60,
                                                                                                             .CompletionDate = #1/6/2027 10:00:00 AM#, .SerialBatch = "B0001"}, typConnection))
        ' Only the completion inserted above has BatchCardID 5 here. The filter names the table.
        Dim typCompletion As cls_FML_BatchCardCompletion = clsBatchCardCompletion.GetFML_BatchCardCompletion(" WHERE [FML_BatchCardCompletion].[BatchCardID] = 5", typConnection)
        typCompletion.ActualQty = 70
        Assert.True(clsBatchCardCompletion.UpdateFML_BatchCardCompletion(typCompletion, typConnection))

        Dim typRead As cls_FML_BatchCardCompletion = clsBatchCardCompletion.GetFML_BatchCardCompletion(" WHERE [FML_BatchCardCompletion].[ID] = " & typCompletion.ID, typConnection)
        ' ActualQty changed from 60 to 70 must read back, with the serial batch and completion
        ' time unchanged.
        Assert.Equal(70.0, CDbl(typRead.ActualQty))
        Assert.Equal("B0001", typRead.SerialBatch)
        Assert.Equal(#1/6/2027 10:00:00 AM#, typRead.CompletionDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickJobLinesShowTheStockInTheirUnitWithoutTheJobsOwnCommitment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lFrame As Long = MfgJobTests.SeedProduct(typConnection, "FRAME"), lTube As Long = MfgJobTests.SeedProduct(typConnection, "TUBE")
        ' The job's status is the parameter row whose NumField1 holds the Scheduled value.
        Dim typJob As cls_MFG_Job = MfgJobTests.NewJob(lFrame, lTube, clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1))
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' Tubes come in boxes of 4; 10 boxes are to be picked.
        Dim lBox As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "BOX", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [ConversionQty]) VALUES (-1, @Tube, @Box, 4)", New Hashtable From {{"@Tube", lTube}, {"@Box", lBox}}))
        Dim typPick As New cls_MFG_PickJob With {.JobID = typJob.ID, ._JobNumber = typJob.JobNumber, .WarehouseID = 3, .PickDate = #3/2/2027#, .PickQty = 10,
                                              .StatusID = CLng(clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection))}
        ' 10 boxes at 4 tubes each makes 40 in stock units, which is the same 40 that the
        ' commitment table says is the job's own.
        typPick.PickJobLines.Add(New cls_MFG_PickJobLine With {.LineNumber = "1", .ProductID = lTube, .ProductUOMID = dbc.Identity, .Quantity = 10, .SOHQuantity = 40})
        Assert.True(New clsPickJob(typConnection).InsertMFG_PickJob(typPick, False, False, typConnection))
        ' 100 tubes in stock, 40 of them committed to this job and 20 to others.
        Assert.True(dbc.ExecSQL("DELETE FROM [WMS_ProdWH] WHERE [ProductID] = @Tube", New Hashtable From {{"@Tube", lTube}}))
        ' Stock units: 100 on hand. 20 are committed plus 40 committed to manufacturing, and 40 of
        ' those are this job's, which leaves 20 committed elsewhere.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty], [CommittedQty], [MFGCommittedQty]) VALUES (-1, @Tube, 3, 100, 20, 40)", New Hashtable From {{"@Tube", lTube}}))
        ' This table of the job's own commitment, by product and stock quantity, is passed as a
        ' view so that amount can be taken off the committed total.
        Dim dtCommitments As New DataTable
        dtCommitments.Columns.Add("ProductID", GetType(Long))
        dtCommitments.Columns.Add("SOHQuantity", GetType(Decimal))
        dtCommitments.Rows.Add(lTube, 40D)

        Dim dtsLines As DataSet = clsPickJobLine.GetMFG_PickJobLines(typPick.ID, dtCommitments.DefaultView, typConnection)

        ' In boxes: 25 on hand, 5 committed elsewhere, 20 available.
        Dim rowLine As DataRow = Assert.Single(dtsLines.Tables(0).Rows.Cast(Of DataRow))
        ' Dividing by 4 gives 100 / 4 = 25 on hand and 20 / 4 = 5 committed elsewhere, so 25 - 5 =
        ' 20 is available.
        Assert.Equal({25D, 5D, 20D}, {CDec(rowLine("StockSOHQty")), CDec(rowLine("StockCommittedQty")), CDec(rowLine("AvailQty"))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobCompletionLineIsFoundByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [MFG_JobCompleteLine] ([JobID], [CompleteDate], [WarehouseID], [Quantity], [SerialBatch]) VALUES (4, '2027-03-05T15:00:00', 3, 10, 'F1')"))

        ' The insert above is the latest one, so Identity gives the line's ID.
        Dim typLine As cls_MFG_JobCompleteLine = New clsMFGJobCompleteLine(typConnection).GetMFG_JobCompleteLine(dbc.Identity)

        Assert.Equal("F1", typLine.SerialBatch)
        Assert.Equal(10.0, typLine.Quantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewMasterBatchWithACardBelowItsWorkCentresMinimumIsOfferedTheMinimum()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        ' MIX1 makes at least 150 a batch: the card of 100 is too small.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [FML_FMWorkCentre] SET [MinQuantity] = 150"))
        ' The first link's ID is read from the table, then the link is loaded with the read
        ' method.
        Dim lstCentres As New List(Of cls_FML_FMWorkCentre) From {clsFMWorkCentre.GetFML_FMWorkCentre(CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_FMWorkCentre]").Tables(0).Rows(0)(0)), typConnection, True)}
        For Each typCard As cls_FML_BatchCard In typMaster.BatchLines
            ' Each card's FormulaQty is made equal to its Quantity before the check.
            typCard.FormulaQty = typCard.Quantity
        Next
        Dim decNewQuantity As Decimal

        ' The check returns False for the 100 card, and the by-reference decNewQuantity is set to
        ' the minimum it offers.
        Assert.False(clsMasterBatch.CapacityCheckForNewMaster(typMaster, lstCentres, typConnection, decNewQuantity))

        ' The user is told and agrees to a master batch of 150.
        Assert.Equal(150D, decNewQuantity)
        ' The message to the user names the centre and the minimum, 150.
        Assert.Contains("clsBatchCard_13: MIX1, 150", typConnection.chlHandler.GetMessageHistory())
        ' The method must not log an error under its own name, so the only message is the one to
        ' the user.
        Assert.DoesNotContain("CapacityCheckForNewMaster:", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
