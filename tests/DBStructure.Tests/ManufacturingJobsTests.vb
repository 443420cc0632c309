' Exercises smaller manufacturing data classes one at a time against a database opened per test.
' The classes cover parameter-backed status lists, batch card packages, products and history,
' planning advance days, production line cycles and calendars, formula products, routing
' operations, and job operations and process summaries. Each test connects, seeds rows directly or
' through helpers in other test classes, calls the class under test and reads the result back. It
' then checks that the connection's handler logged no message. Shared caches of lists and
' preferences are cleared by reflection so values loaded from another test's database are not
' reused.
Imports DBConnector

''' <summary>Manufacturing's smaller parts on their own: status lists, batch card packages and history, advance days, production line cycles and calendars, job process summaries, on the stand-in database.</summary>
Public Class ManufacturingJobsTests

    ''' <summary>The Var classes keep their parameter list in a Shared view loaded from the first database a process uses; each test has a database of its own.</summary>
    Friend Shared Sub ForgetCachedLists(ParamArray arrTypes() As Type)
        ' Each type passed must declare a non-public Shared field named _dtvView. Otherwise
        ' GetField returns Nothing and the SetValue call throws a NullReferenceException.
        For Each typType As Type In arrTypes
            typType.GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub StatusListsOfManufacturingGiveTheirRowsBothWays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The lists are cleared before use so they load from this database. They are cleared again
        ' in the Finally, so that a later test in the same process does not get this test's rows
        ' even when an assertion here fails.
        ForgetCachedLists(GetType(clsMasterBatchStatusVar), GetType(clsRoutingOperationTypeVar), GetType(clsMFGCostUpdateColumVar))
        Try
            ' The master batch statuses are the schema's own rows.
            Dim lScheduledID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = 'MASTER_BATCH_STATUS' AND [Code] = 'SCHEDULED'").Tables(0).Rows(0)(0))
            Dim lCommentID As Long = clsParamVar.GetID(typConnection, "ROUTING_OPERATION_TYPE", eRoutingOperationType.FreeComment, ManageParameters.ReturnTypes.NumField1)
            ' The test adds a MFG_COST_UPDATE_COLUMNS row itself, with code NONE and the Undefined
            ' enum value as its number, so both lookup directions have a row to find.
            Dim lColumnID As Long = TestDatabase.AddParam(typConnection, "MFG_COST_UPDATE_COLUMNS", "NONE", eMFGCostUpdateColumn.Undefined)

            ' ReturnTypes selects what GetValue hands back for an enum value: the code here, and
            ' the row ID as a string next. GetEnumValue goes the other way, from row ID to enum.
            ' These are the "both ways" of the test's name.
            Assert.Equal("CANCELLED", clsMasterBatchStatusVar.GetValue(eMasterBatchStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.Code))
            Assert.Equal(CStr(lScheduledID), clsMasterBatchStatusVar.GetValue(eMasterBatchStatus.Scheduled, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal(eMasterBatchStatus.Scheduled, clsMasterBatchStatusVar.GetEnumValue(lScheduledID, typConnection))
            ' Called without a ReturnTypes argument, GetValue is expected to give the row's
            ' description text.
            Assert.Equal("Free comment", clsRoutingOperationTypeVar.GetValue(eRoutingOperationType.FreeComment, typConnection))
            Assert.Equal(eRoutingOperationType.FreeComment, clsRoutingOperationTypeVar.GetEnumValue(lCommentID, typConnection))
            Assert.Equal(CStr(lColumnID), clsMFGCostUpdateColumVar.GetValue(eMFGCostUpdateColumn.Undefined, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal(eMFGCostUpdateColumn.Undefined, clsMFGCostUpdateColumVar.GetEnumValue(lColumnID, typConnection))
            ' A status the list lacks gives nothing.
            Assert.Equal("", clsMasterBatchStatusVar.GetValue(CType(99, eMasterBatchStatus), typConnection))
            ' Any message raised by the lookups lands in the handler's history, so an empty
            ' history means none was raised.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetCachedLists(GetType(clsMasterBatchStatusVar), GetType(clsRoutingOperationTypeVar), GetType(clsMFGCostUpdateColumVar))
        End Try
    End Sub

    <Fact>
    Public Sub BatchCardPackageIsKeptAndMovedToAnotherPackageNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' Batch card 12, package 3 and package number 40 are plain numbers. Nothing else is seeded
        ' for them.
        Assert.True(clsBatchCardPackage.InsertFML_BatchCardPackage(New cls_FML_BatchCardPackage With {.BatchCardID = 12, .PackageID = 3, .PackageNumberID = 40}, typConnection))
        ' This Get overload takes a WHERE clause written with a leading space. The later read uses
        ' the overload that takes an ID.
        Dim typRead As cls_FML_BatchCardPackage = clsBatchCardPackage.GetFML_BatchCardPackage(" WHERE [BatchCardID] = 12", typConnection)
        Assert.Equal(40L, typRead.PackageNumberID)
        typRead.PackageNumberID = 41
        Assert.True(clsBatchCardPackage.UpdateFML_BatchCardPackage(typRead, typConnection))

        ' Reading back by ID checks two things: the update wrote the new package number, and it
        ' left the batch card and package columns unchanged.
        Dim typAgain As cls_FML_BatchCardPackage = clsBatchCardPackage.GetFML_BatchCardPackage(typRead.ID, typConnection)
        Assert.Equal(41L, typAgain.PackageNumberID)
        Assert.Equal(3L, typAgain.PackageID)
        Assert.Equal(12L, typAgain.BatchCardID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardHistoryIsLoggedReadAndCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' The short insert takes the card, the action and a flag, and stamps the time itself, as
        ' the check against Today expects. The full insert keeps the LogWhen it is given.
        Assert.True(clsBatchCardHistory.InsertBatchCardHistory(25, eBatchCardHistoryAction.Created, False, typConnection))
        Assert.True(clsBatchCardHistory.InsertFML_BatchCardHistory(New cls_FML_BatchCardHistory With {.BatchCardID = 25, .ActionType = eBatchCardHistoryAction.Updated, .LogWhen = #3/2/2027 10:30#}, typConnection))

        ' The enum is written into the WHERE clause as its integer value.
        Dim typCreated As cls_FML_BatchCardHistory = clsBatchCardHistory.GetFML_BatchCardHistory(" WHERE [BatchCardID] = 25 AND [ActionType] = " & CInt(eBatchCardHistoryAction.Created), typConnection)
        Assert.True(typCreated.ID > 0)
        ' Only the date part is compared, so the check does not depend on the time of day the row
        ' was stamped.
        Assert.Equal(Today, typCreated.LogWhen.Date)
        Dim typUpdated As cls_FML_BatchCardHistory = clsBatchCardHistory.GetFML_BatchCardHistory(" WHERE [BatchCardID] = 25 AND [ActionType] = " & CInt(eBatchCardHistoryAction.Updated), typConnection)
        typUpdated.ActionType = eBatchCardHistoryAction.Completed
        Assert.True(clsBatchCardHistory.UpdateFML_BatchCardHistory(typUpdated, typConnection))

        ' The explicit LogWhen must survive the update that changed the action to Completed.
        Dim typRead As cls_FML_BatchCardHistory = clsBatchCardHistory.GetFML_BatchCardHistory(typUpdated.ID, typConnection)
        Assert.Equal(eBatchCardHistoryAction.Completed, typRead.ActionType)
        Assert.Equal(#3/2/2027 10:30#, typRead.LogWhen)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AdvanceDaysOfAProductGroupComeFromThePlanningPreferencesAndTheQATestInterval()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A PRODUCTION_PLANNING preference group is added. The loop then gives it one preference
        ' per product kind, with the day count held in DefaultID: 3 for FP and 2 for BL.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "PRODUCTION_PLANNING", 0)
        For Each kvp As KeyValuePair(Of String, Integer) In {New KeyValuePair(Of String, Integer)("FP_ADVANCE_DAYS", 3), New KeyValuePair(Of String, Integer)("BL_ADVANCE_DAYS", 2)}
            TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_FIELDS", kvp.Key, 0)
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, @FieldName, @Days)",
                                                           New Hashtable From {{"@GroupID", lGroupID}, {"@FieldName", kvp.Key}, {"@Days", kvp.Value}}))
        Next
        ' Reset is called after the group row is added so the group name list is read again from
        ' this database.
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        ' The planning preferences are kept for the process from the first database that read them.
        GetType(clsBatchPlanAdvanceDays).GetField("_typProdPlanDefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)

        Dim clsAdvance As New clsBatchPlanAdvanceDays(typConnection)

        ' The test expects the code to be trimmed and matched without regard to case. FG is served
        ' by the FP_ADVANCE_DAYS preference, so " fg " gives 3. PW has no preference and gives 0.
        Assert.Equal(3, clsAdvance.GetAdvanceDays(" fg ", typConnection))
        Assert.Equal(2, clsAdvance.GetAdvanceDays("BL", typConnection))
        Assert.Equal(0, clsAdvance.GetAdvanceDays("PW", typConnection))
        Assert.Equal("Finished Goods", clsAdvance.DescribeAdvanceDays("FG", typConnection))
        Assert.Equal("Pre Packaged items", clsAdvance.DescribeAdvanceDays("WIP", typConnection))
        ' A longer QA test interval overrides the finished goods' days.
        Dim typBatch As New clsMasterBatchPlanning.clsBatchesToPlan With {.bIsFinishedGoods = True, .iQATestInterval = 5}
        ' With a QA interval of 5 against the finished goods' 3 days, 5 is taken and the
        ' description names the QA test interval. Once the interval drops to 1, the 3 days win and
        ' the description names despatch preparation.
        Assert.Equal(5, clsAdvance.GetAdvanceDays(typBatch, typConnection))
        Assert.Equal("Finished Goods Quality Assurance test interval", clsAdvance.DescribeAdvanceDays(typBatch, typConnection))
        typBatch.iQATestInterval = 1
        Assert.Equal(3, clsAdvance.GetAdvanceDays(typBatch, typConnection))
        Assert.Equal("Finished Goods Despatch preparation", clsAdvance.DescribeAdvanceDays(typBatch, typConnection))
        ' A blend takes its own days whatever else it is.
        typBatch.bIsBlend = True
        ' The batch is still flagged as finished goods with a QA interval of 1, yet the blend's 2
        ' days replace the 3. The larger value does not decide here.
        Assert.Equal(2, clsAdvance.GetAdvanceDays(typBatch, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CycleLinesAndVariantsOfALineAreReadAndChangedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SeedProductionLine comes from ProductionLineTests. The cycle below is built as one
        ' object, with a cycle line and its variant nested in it.
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        Dim typCycle As New cls_MFG_ProductionLineCycle With {.ProductLineID = lLineID, .Revision = 1}
        Dim typCycleLine As New cls_MFG_ProductionLineCycleLine With {.ProductionLineID = lLineID, .ProductGroupID = 4, .Qty = 3, .Position = 1}
        typCycleLine.ProductionLineCycleVariants.Add(New cls_MFG_ProductionLineCycleVariant With {.ProductID = 8, .BOMID = 7, .Qty = 3, .Position = 1})
        typCycle.ProductionLineCycleLines.Add(typCycleLine)
        ' One save call is expected to write the cycle, its line and the line's variant. The reads
        ' below find the line by the production line ID and the variant by the saved line's ID.
        Assert.True(clsMFG_ProductionLineCycle.SaveMFG_ProductionLineCycle(typCycle, typConnection))

        ' Assert.Single also fails the test if the save wrote the cycle line more than once.
        Dim typLine As cls_MFG_ProductionLineCycleLine = Assert.Single(clsMFG_ProductionLineCycleLine.GetMFG_ProductionLineCycleLinesList(" WHERE [ProductionLineID] = " & lLineID, typConnection))
        typLine.Qty = 5
        Assert.True(clsMFG_ProductionLineCycleLine.UpdateMFG_ProductionLineCycleLines(typLine, typConnection))
        ' Variants are found through ProductLineCycleLineID, which must carry the saved line's ID.
        Dim typVariant As cls_MFG_ProductionLineCycleVariant = Assert.Single(clsMFG_ProductionLineCycleVariant.GetMFG_ProductionLineCycleVariantList(" WHERE [ProductLineCycleLineID] = " & typLine.ID, typConnection))
        Assert.Equal(8, typVariant.ProductID)
        typVariant.Qty = 5
        Assert.True(clsMFG_ProductionLineCycleVariant.UpdateMFG_ProductionLineCycleVariant(typVariant, typConnection))

        ' Each row is read back through another overload. This confirms that each update changed
        ' its own row to 5.
        Assert.Equal(5, clsMFG_ProductionLineCycleLine.GetMFG_ProductionLineCycleLines(" WHERE [ID] = " & typLine.ID, typConnection).Qty)
        Assert.Equal(5, clsMFG_ProductionLineCycleVariant.GetMFG_ProductionLineCycleVariant(typVariant.ID, typConnection).Qty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CalendarPeriodIsChangedOnItsOwnAndItsCodeKeptUnique()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        ' SaveWeekCalendar, from ProductionLineTests, is relied on to create exactly one period
        ' coded P01, as Assert.Single demands.
        ProductionLineTests.SaveWeekCalendar(typConnection, lLineID)
        Dim typPeriod As cls_MFG_ProductionLineCalendar = Assert.Single(clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendarList(" WHERE [PeriodCode] = 'P01'", typConnection))

        typPeriod.DefaultDailyStages = 2
        Assert.True(clsMFGProductionLineCalendar.UpdateMFG_ProductionLineCalendar(typPeriod, typConnection))

        Assert.Equal(2, clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendar(typPeriod.ID, typConnection).DefaultDailyStages)
        ' Asked by the production line's ID, Get_DefaultDailyStages returns a Decimal that
        ' reflects the period's updated 2.
        Assert.Equal(2D, clsMFGProductionLineCalendar.Get_DefaultDailyStages(lLineID, typConnection))
        ' The code check looks for P01 among all periods. When an ID is passed, that row is left
        ' out, so a period being edited does not clash with its own code.
        Assert.True(clsMFGProductionLineCalendar.IsExist_MFG_ProductionLineCalendar("P01", typConnection))
        Assert.False(clsMFGProductionLineCalendar.IsExist_MFG_ProductionLineCalendar("P01", typConnection, typPeriod.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FinishedProductsOfABatchCardAreKeptOneByOneAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both products hang on batch card 9, but no card row is inserted.
        ' PopulateFinishedProducts is given a card object holding just that ID.
        Assert.True(clsBatchCardProduct.InsertFML_BatchCardProduct(New cls_FML_BatchCardProduct With {.BatchCardID = 9, .ProductID = 31, .EstimatedQty = 100, .SOHEstimatedQty = 100}, typConnection))
        Assert.True(clsBatchCardProduct.InsertFML_BatchCardProduct(New cls_FML_BatchCardProduct With {.BatchCardID = 9, .ProductID = 32, .EstimatedQty = 50, .SOHEstimatedQty = 50}, typConnection))
        Dim typCard As New cls_FML_BatchCard With {.ID = 9}
        clsBatchCardProduct.PopulateFinishedProducts(typCard, typConnection)
        Dim typGrey As cls_FML_BatchCardProduct = typCard.FinishedProducts.Single(Function(p) p.ProductID = 32)
        typGrey.SOHCompletedQty = 48

        ' Only the SOH completed quantity of product 32 is changed before the update.
        Assert.True(clsBatchCardProduct.UpdateFML_BatchCardProduct(typGrey, typConnection))

        Dim typRead As New cls_FML_BatchCard With {.ID = 9}
        clsBatchCardProduct.PopulateFinishedProducts(typRead, typConnection)
        ' The order of FinishedProducts is not relied on; the IDs are sorted before comparing.
        Assert.Equal({31L, 32L}, typRead.FinishedProducts.Select(Function(p) p.ProductID).OrderBy(Function(l) l).ToArray)
        Assert.Equal(48D, typRead.FinishedProducts.Single(Function(p) p.ProductID = 32).SOHCompletedQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulaIsFoundByTheProductItMakes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT")
        ' SavePaintFormula, from FormulaTests, saves a paint formula made from resin and solvent.
        ' Its final argument here is 0.
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, FormulaTests.SeedProduct(typConnection, "RESIN"), FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)

        Dim typProduct As cls_FML_FormulaProduct = clsFormulaProduct.GetFML_FormulaProduct(" WHERE [FML_FormulaProduct].[ProductID] = " & lPaint, typConnection)

        Assert.Equal(typFormula.ID, typProduct.FormulaID)
        Assert.Equal(1, typProduct.IsDefault)
        ' For a product with no formula, the test expects an object with FormulaID 0 rather than
        ' Nothing, so reading FormulaID does not throw.
        Assert.Equal(0L, clsFormulaProduct.GetFML_FormulaProduct(" WHERE [FML_FormulaProduct].[ProductID] = " & (lPaint + 100), typConnection).FormulaID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RoutingOperationIsReadOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = 5, .BatchSize = 1, .BudgetHours = 3}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Cut the legs", .ProductID = 7, .Quantity = 4, .SetupHours = 0.5, .FabricationHours = 1},
                                     New cls_MFG_RoutingOperation With {.OperationNo = 20, .OperationDesc = "Fix the top", .FabricationHours = 1.5}}
        ' The routing and both operation lines are inserted in one call. The insert is expected to
        ' set typRouting.ID, which is compared further on.
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))
        ' Operation 20 is located by its number in the table rather than through the objects' IDs.
        Dim lOperationID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [MFG_RoutingOperation] WHERE [OperationNo] = 20").Tables(0).Rows(0)(0))

        Dim typOperation As cls_MFG_RoutingOperation = clsRoutingOperation.GetRoutingOperationLine(lOperationID, typConnection)

        Assert.Equal("Fix the top", typOperation.OperationDesc)
        Assert.Equal(1.5, typOperation.FabricationHours)
        ' The operation must carry its parent routing's ID, which the insert set.
        Assert.Equal(typRouting.ID, typOperation.RoutingDetailID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobProcessSummaryTotalsTheStockOfEachPart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        ' NewReleasedJob returns the frame and tube product IDs through its two ByRef arguments.
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))

        ' The summary comes back as a DataSet, and its first table holds one row per part.
        Dim dtSummary As DataTable = New clsMFGJobProcess(typConnection).GetJobProcessSummary(typJob.ID).Tables(0)

        ' The frame is the job's top level and is left out; the tubes are bought in, not made.
        Dim rowTube As DataRow = Assert.Single(dtSummary.Rows.Cast(Of DataRow))
        Assert.Equal("TUBE", rowTube("ProcessCode").ToString)
        Assert.Equal(0, CInt(rowTube("IsMakeItem")))
        ' The tube's stock quantity is expected to total 4.
        Assert.Equal(4D, CDec(rowTube("SOHQuantity")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub JobIsReadBackWithItsOperations()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Scheduled status is looked up here because NewJob, unlike NewReleasedJob, takes the
        ' frame, the tube and a status ID, and leaves the insert to the test.
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lTube As Long = MfgJobTests.SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = MfgJobTests.NewJob(MfgJobTests.SeedProduct(typConnection, "FRAME"), lTube, lScheduledID)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))

        Dim typRead As New cls_MFG_Job With {.ID = typJob.ID}
        ' The job object holds just the ID, so the operations it is filled with come from the
        ' database, not from the inserted object.
        Call New clsMFGJobOperation(typConnection).PopulateOperationalLines(typRead)

        Dim typOperation As cls_MFG_JobOperation = Assert.Single(typRead.OperationLines)
        Assert.Equal("Cut", typOperation.OperationDesc)
        Assert.Equal(lTube, typOperation.ProductID)
        Assert.Equal(2.0, CDbl(typOperation.FabricationHours))
        ' The ID one past the job's has no operations and gives an empty list, not Nothing.
        Assert.Equal(0, New clsMFGJobOperation(typConnection).GetMFGJobOperationLines(typJob.ID + 1).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
