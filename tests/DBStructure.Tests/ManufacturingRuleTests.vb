' Exercises manufacturing library routines directly against the database returned by
' TestDatabase.Connect. Each test seeds rows through helpers in other test classes (FormulaTests,
' QATests, ProductionLineTests, MfgJobTests, PlanningTests, ManufacturingPlanningAndLineTests). It
' then calls one routine and reads the result back, through the library or through raw SQL.
' Results are compared as joined strings, so one assertion checks several fields and their order.
' Most tests finish by requiring an empty message history on the connection's handler, meaning the
' routine raised no messages. Several tests read rows without a filter and take the first one, so
' they rely on each Connect holding only what the test itself seeds.
Imports DBConnector

''' <summary>Manufacturing's rules: work centre minimums, formula and procedure versions, chassis, property sets, calendar periods, completions, questions, time card locks and more, on the stand-in database.</summary>
Public Class ManufacturingRuleTests

    <Fact>
    Public Sub SubBatchBelowItsWorkCentresMinimumIsFoundWhenItsParentIsAboveIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Filled by the helper with the base product's ID, so the assertion can name which card
        ' was forced.
        Dim lBase As Long
        ' 200 of paint takes 100 of base; the paint itself is above MIX2's 150.
        Dim lstForced As List(Of clsBatchCard.clsForceBatchQty) = ManufacturingPlanningAndLineTests.CheckNewPaintMasterCapacity(typConnection, 200, lBase)

        ' The base card of 100 is found below MIX2's 150 and forced up to it.
        Assert.NotNull(lstForced)
        ' Each forced entry becomes "ProductID NewQTY", with the quantity rounded to a whole
        ' number. The string must equal exactly one entry: the base raised from 100 to 150. The
        ' 200 of paint is already above the minimum, so it must not appear.
        Assert.Equal(lBase & " 150", String.Join(";", lstForced.Select(Function(f) f.ProductID & " " & f.NewQTY.ToString("0"))))
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' The message text carries the work centre code, its minimum and the card's quantity, both
        ' with three decimals, plus an empty field between them. The history is passed as the
        ' failure message, so a mismatch prints everything that was raised.
        Assert.True(sHistory.Contains("clsBatchCard_13: MIX2, 150.000, , 100.000"), sHistory)
        ' Multiline lets ^ match at every line start, so this counts entries that begin with a
        ' "yyyy-MM-dd HH:mm:ss " timestamp. A count of one means the base card's message was the
        ' only one raised.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(sHistory, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d ", Text.RegularExpressions.RegexOptions.Multiline).Count)
    End Sub

    <Fact>
    Public Sub FormulaWhoseSubFormulaHasNoLinesYetKeepsItsOtherLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lBase As Long = FormulaTests.SeedProduct(typConnection, "BASE"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' The paint's stock unit is reused for both formulas and their lines, so units match
        ' throughout.
        Dim lKG As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0))
        ' The base formula is saved before its lines are entered.
        Dim typBase As New cls_FML_Formula With {.Code = "BASE", .Description = "Base", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        ' The base formula gets its product but no FormulaLines, which is the empty sub-formula
        ' case under test.
        typBase.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lBase, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typBase, False, typConnection))
        Dim typPaint As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100, .UOMID = lKG}
        ' The base formula's ID is read after its insert, so the link from this line points at the
        ' saved row.
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .SortingPosition = 1, .ProductID = lBase, .Quantity = 50, .UOMID = lKG, .OtherFormulaID = typBase.ID})
        typPaint.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .SortingPosition = 2, .ProductID = lResin, .Quantity = 50, .UOMID = lKG})
        typPaint.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lPaint, .IsDefault = 1})
        Assert.True(clsFormula.InsertFML_Formula(typPaint, False, typConnection))

        Dim typRead As cls_FML_Formula = clsFormula.GetFML_Formula(typPaint.ID, typConnection)

        ' Both lines must come back in sorting order: base, then resin. Neither the line that
        ' points to the empty sub-formula nor the line after it may be lost.
        Assert.Equal(lBase & " " & lResin, String.Join(" ", typRead.FormulaLines.Select(Function(l) l.ProductID)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoicedMarineOrderTakesItsChassisWithTheFirstMarineLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The status IDs are looked up from the enum values, so the chassis row's StatusID can be
        ' compared with them before and after.
        Dim lInStockID As Long = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.InStock, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoicedID As Long = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.Invoice, ManageParameters.ReturnTypes.NumField1)
        ' Boats are of a marine product type (FlagField2).
        Dim lMarine As Long = TestDatabase.AddParam(typConnection, "PRODUCT_TYPE", "MARINE", 0)
        Dim lRope As Long = FormulaTests.SeedProduct(typConnection, "ROPE"), lBoat As Long = FormulaTests.SeedProduct(typConnection, "BOAT")
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [FlagField2] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lMarine}}))
        ' Only the boat is given the marine type; the rope keeps the type it was seeded with.
        Assert.True(dbc.ExecSQL("UPDATE [Product] SET [ProductTypeID] = @Type WHERE [ID] = @ID", New Hashtable From {{"@Type", lMarine}, {"@ID", lBoat}}))
        Dim typChassis As New cls_MFG_Chassis With {.Code = "CH-001", .Description = "Tandem chassis", .Active = 1, .StatusID = lInStockID}
        Assert.True(clsMFGChassis.InsertMFG_Chassis(typChassis, typConnection))
        ' This is the only chassis row, so the first row of an unfiltered query is this chassis.
        Dim lChassisID As Long = CLng(dbc.GetDataSet("SELECT [ID] FROM [MFG_Chassis]").Tables(0).Rows(0)(0))
        Dim typOrder As New cls_SalesOrder With {.NumField1 = lChassisID, .LastUserID = 1,
            .SalesOrderLines = {New cls_SalesOrderLine With {.ID = 6, .ProductID = lRope}, New cls_SalesOrderLine With {.ID = 7, .ProductID = lBoat}}}
        ' Chassis statuses and product types are cached for the process.
        Dim hstTypes As Hashtable = CType(GetType(clsProduct_Cached).GetField("_hstProductType_byProduct", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Hashtable)
        ' Reflection reaches a non-public shared Hashtable. Clearing it makes the product type
        ' lookup see the UPDATE above instead of a type cached earlier in the process.
        hstTypes.Clear()
        ' Drops the cached CHASSIS_STATUS params so the status IDs come from this test's database.
        clsParamVar.Reset(typConnection, "CHASSIS_STATUS")
        Try
            Assert.True(clsMFGChassis.UpdateChassisFromSalesOrder(typOrder, True, False, typConnection))
        Finally
            hstTypes.Clear()
            clsParamVar.Reset(typConnection, "CHASSIS_STATUS")
        End Try

        Dim drwChassis As DataRow = dbc.GetDataSet("SELECT [StatusID], [ProductID], [SalesOrderLineID] FROM [MFG_Chassis]").Tables(0).Rows(0)
        Assert.Equal(lInvoicedID & " " & lBoat & " 7", drwChassis(0).ToString & " " & drwChassis(1).ToString & " " & drwChassis(2).ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PropertySetLineIsAddedAndChangedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lViscosityID As Long = QATests.SaveMasterProperty(typConnection, "Viscosity", 1)
        Dim lDensityID As Long = QATests.SaveMasterProperty(typConnection, "Density", 2)
        Dim typSet As New cls_QA_PropertySet With {.Code = "PAINT", .Description = "Paint properties"}
        typSet.Lines.Add(New cls_QA_PropertySetLine With {.LineNo = 1, .MasterPropertyID = lViscosityID, .DisplayOrder = 1})
        Assert.True(clsQA_PropertySet.InsertQA_PropertySet(typSet, typConnection))

        Assert.True(clsQA_PropertySetLine.InsertQA_PropertySetLine(New cls_QA_PropertySetLine With {.PropertySetID = typSet.ID, .LineNo = 2, .MasterPropertyID = lDensityID, .DisplayOrder = 2}, typConnection))
        ' The lookup takes a raw WHERE clause built by concatenating the set ID and line number.
        Dim typDensity As cls_QA_PropertySetLine = clsQA_PropertySetLine.GetQA_PropertySetLine(" WHERE [PropertySetID] = " & typSet.ID & " AND [LineNo] = 2", typConnection)
        Assert.Equal(lDensityID, typDensity.MasterPropertyID)
        typDensity.DisplayOrder = 3
        Assert.True(clsQA_PropertySetLine.UpdateQA_PropertySetLine(typDensity, typConnection))

        Assert.Equal("1:1 2:3", String.Join(" ", clsQA_PropertySet.GetQA_PropertySet(typSet.ID, typConnection).Lines.Select(Function(l) l.LineNo & ":" & l.DisplayOrder)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CalendarPeriodIsAddedToAYearOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = ProductionLineTests.SeedProductionLine(typConnection, "LINE1")
        ProductionLineTests.SaveWeekCalendar(typConnection, lLineID)
        ' Assert.Single fails unless the seeded calendar has exactly one P01 period. The new
        ' period is added to that period's year.
        Dim lYearID As Long = Assert.Single(clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendarList(" WHERE [PeriodCode] = 'P01'", typConnection)).ProductionLineYearID

        Assert.True(clsMFGProductionLineCalendar.InsertMFG_ProductionLineCalendar(New cls_MFG_ProductionLineCalendar With {.ProductionLineYearID = lYearID, .PeriodCode = "P99", .PeriodName = "Extra",
            .PeriodStartDate = #2/1/2027#, .PeriodEndDate = #2/28/2027#, .DefaultDailyQty = 4, .DefaultDailyStages = 1}, typConnection))

        ' Single throws unless exactly one P99 period comes back for the year.
        Dim typExtra As cls_MFG_ProductionLineCalendar = clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendar_ByYearID(lYearID, typConnection).Single(Function(c) c.PeriodCode = "P99")
        ' Checks the name, the end date and the daily quantity of the added period.
        Assert.Equal("Extra 2027-02-28 4", typExtra.PeriodName & " " & typExtra.PeriodEndDate.ToString("yyyy-MM-dd") & " " & typExtra.DefaultDailyQty)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub StaffEmployeeAndJobStepAreFoundByTheirIDs()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typStaff As New cls_FML_BatchCardStaffEmployee With {.BatchCardStaffID = 5, .EmployeeID = 9, .StartDateTime = #1/5/2027 6:00:00 AM#, .EndDateTime = #1/5/2027 2:00:00 PM#}
        Assert.True(clsFML_BatchCardStaffEmployee.InsertFML_BatchCardStaffEmployee(typStaff, typConnection))
        ' Filled by NewReleasedJob; only the tube's ID is used here.
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' Inserting the job writes its process rows, and the tube's step is found by its product.
        Dim lStepID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [MFG_JobProcess] WHERE [ProductID] = " & lTube).Tables(0).Rows(0)(0))
        Dim lStaffID As Long = CLng(typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [FML_BatchCardStaffEmployee]").Tables(0).Rows(0)(0))

        Dim typFound As cls_FML_BatchCardStaffEmployee = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployee(lStaffID, typConnection)
        ' The 2 PM end time must come back as 14:00 in 24-hour format, along with both IDs.
        Assert.Equal("5 9 14:00", typFound.BatchCardStaffID & " " & typFound.EmployeeID & " " & typFound.EndDateTime.ToString("HH:mm"))
        ' The job step is read into a BOM process object, whose BOMID holds the job's ID.
        Dim typStep As cls_MFG_BOMProcess = New clsMFGJobProcess(typConnection).GetMFG_JobProcess(lStepID)
        Assert.Equal(typJob.ID & " " & lTube, typStep.BOMID & " " & typStep.ProductID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FinalCompletionOfAJobAllocatesWhatIsOutstandingOfItsSubstitutions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Of a job of 10, a substitution (type 1) of 5 has 2 allocated; a type 3 variance is not shared out.
        Dim typJob As New cls_MFG_Job With {.Quantity = 10, .VarianceLines = {
            New cls_MFG_JobVariance With {.ID = 1, .VariationType = 1, .ProductID = 4, .NewProductID = 5, .Quantity = 5, .AmountAllocated = 2},
            New cls_MFG_JobVariance With {.ID = 2, .VariationType = 3, .ProductID = 6, .Quantity = 1}}}

        ' Called with 10 and 10 for a job of 10, which is the final completion case. For the
        ' substitution, 5 minus the 2 already allocated leaves 3 outstanding, and all 3 are
        ' allocated now.
        Dim dtbAllocation As DataTable = New clsMFGJob(typConnection).PopulateDtsVarAllocate(typJob, 10, 10).Tables(0)

        ' Only the type 1 line may appear; the type 3 variance gives no row.
        Dim drwLine As DataRow = Assert.Single(dtbAllocation.Rows.Cast(Of DataRow))
        ' The expected value "1 5 3 3" is the ID, the new product, 3 outstanding and 3 allocated.
        Assert.Equal("1 5 3 3", drwLine("ID").ToString & " " & drwLine("NewProductID").ToString & " " & CDec(drwLine("Outstanding")).ToString("0") & " " & CDec(drwLine("ThisAllocation")).ToString("0"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PartCompletionOfAJobAllocatesItsShareOfASubstitutionOfTheWholeLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Of a job of 10 frames needing 4 tubes each, a substitution (type 1) of the whole 40 tubes; 5 frames are completed.
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        typJob.VarianceLines = {New cls_MFG_JobVariance With {.ID = 1, .VariationType = 1, .ProductID = lTube, .Quantity = 40}}

        ' 5 of the job's 10 frames are completed. The share of the 40-tube substitution is 40 × 5
        ' / 10 = 20.
        Dim dtbAllocation As DataTable = New clsMFGJob(typConnection).PopulateDtsVarAllocate(typJob, 5, 5).Tables(0)

        Dim drwLine As DataRow = Assert.Single(dtbAllocation.Rows.Cast(Of DataRow))
        ' A DBNull allocation is turned into "" so that a missing value fails the comparison
        ' instead of throwing in CDec.
        Assert.Equal("20", If(IsDBNull(drwLine("ThisAllocation")), "", CDec(drwLine("ThisAllocation")).ToString("0")))
        ' The routine also writes the allocation back onto the job's variance line.
        Assert.Equal(20.0, typJob.VarianceLines(0).AmountAllocated)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub QuestionOfASetLineIsFoundByItsSetAndLineNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLids As cls_QA_Question = QATests.SaveQuestion(typConnection, "LIDS")
        Dim typLabels As cls_QA_Question = QATests.SaveQuestion(typConnection, "LABELS")
        Dim typSet As New cls_QA_QuestionSet With {.Code = "PRETRIP", .Description = "Pre-trip", .ReferenceTypeID = eQA_ReferenceType.WorkCentreShiftStart}
        typSet.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 1, .QuestionID = typLids.ID})
        typSet.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 2, .QuestionID = typLabels.ID})
        ' The set is saved with both lines in one call.
        Assert.True(clsQA_QuestionSet.InsertQA_QuestionSet(typSet, typConnection))

        ' The clause a device's pre-trip answer is matched with (clsDataEvent.PopulatePreTripAnswers).
        Dim typLine As cls_QA_QuestionSetLine = clsQA_QuestionSetLine.GetQA_QuestionSetLine(" WHERE [QuestionSetID] = " & CStr(typSet.ID) & " AND [LineNo] = 2", typConnection)

        Assert.Equal(typLabels.ID, typLine.QuestionID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProcedureLinesAreTakenOntoABatchCardInLineOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        ' Line type IDs are resolved from the enum values, so the procedure lines use this
        ' database's parameter rows.
        Dim lProductType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection, ManageParameters.ReturnTypes.ID))
        Dim lFreeCommentType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection, ManageParameters.ReturnTypes.ID))
        Dim typProcedure As New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 2}
        typProcedure.ProcedureLines = {New cls_FML_ProcedureLine With {.LineNumber = 1, .LineTypeID = lProductType, .ProductID = lResin, .Quantity = 60},
                                       New cls_FML_ProcedureLine With {.LineNumber = 2, .LineTypeID = lFreeCommentType, .Description = "Check the colour"}}
        Assert.True(clsProcedure.InsertFML_Procedure(typProcedure, typConnection))

        Dim arrLines() As cls_FML_BatchCardProcLine = clsBatchCardProcLine.GetBatchCardProcLines(typProcedure.ID, typConnection)

        ' The lines come back in line number order. The product line has an empty description,
        ' which leaves the trailing space. The comment line has product 0 and quantity 0 because
        ' neither is set on it.
        Assert.Equal({"1 " & lResin & " 60 ", "2 0 0 Check the colour"}, arrLines.Select(Function(l) l.LineNumber & " " & l.ProductID & " " & l.Quantity & " " & l.Description).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TimeCardLockOfAWorkCentreShiftIsTheShiftsDayAndNamesIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The lock type's ID is looked up in the RECORD_LOCK_TYPE params so the lock's RefTypeID
        ' can be compared with it.
        Dim lLockType As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 189, ManageParameters.ReturnTypes.NumField1)
        ' Filled by GetLockDetails with the text that names the lock.
        Dim sReference As String = ""

        ' The shift is asked for at 10 PM on 5 January.
        Dim typLock As cls_RecordLock = clsFML_BatchCardStaff.GetLockDetails(#1/5/2027 10:00:00 PM#, New cls_MFG_WorkCentre With {.ID = 4, .Code = "MIX1"}, New cls_Shift With {.ID = 2, .Code = "NIGHT"}, typConnection, sReference)

        ' The lock holds the lock type, work centre 4 as ReferenceID and shift 2 as ReferenceID_2.
        ' Its date is 2027-01-05 at 00:00, so the 10 PM time of day is dropped.
        Assert.Equal(lLockType & " 4 2 2027-01-05 00:00", typLock.RefTypeID & " " & typLock.ReferenceID & " " & typLock.ReferenceID_2 & " " & typLock.ReferenceDate.ToString("yyyy-MM-dd HH:mm"))
        ' Only the start of the text is fixed: the work centre code, then the shift code. The
        ' start time that follows is not checked.
        Assert.StartsWith("MIX1, Shift NIGHT starting ", sReference)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnswerLinesOfAPreTripAnswerAreSavedUnderIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the answer's ID is set; no answer row is saved here, and the lines just carry this
        ' ID.
        Dim typAnswer As New cls_QA_Answer With {.ID = 12}
        typAnswer.AnswerLines.Add(New cls_QA_AnswerLine With {.LineNo = 1, .QuestionID = 5, .AnswerValue = 1})
        typAnswer.AnswerLines.Add(New cls_QA_AnswerLine With {.LineNo = 2, .QuestionID = 6, .AnswerValue = 0, .GPSAnswerValue = 1})

        ' The caller saves the answer and its lines in one transaction.
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsQA_AnswerLine.SavePreTripAnswerLines(typAnswer, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())

        Dim dtLines As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [PreTripAnswerID], [QuestionID], [AnswerValue], [GPSAnswerValue] FROM [QA_AnswerLine] ORDER BY [LineNo]").Tables(0)
        Assert.Equal({"12 5 1 -1", "12 6 0 1"}, dtLines.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PropertyValuesAreListedByClauseWithTheirLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lViscosityID As Long = QATests.SaveMasterProperty(typConnection, "Viscosity", 1)
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        For Each lProduct As Long In {lResin, lSolvent}
            Dim typValue As New cls_QA_PropertyValue With {.ProductID = lProduct}
            ' The value is 400 plus the product ID, so each product's line can be told apart by
            ' its number.
            typValue.Lines.Add(New cls_QA_PropertyValueLine With {.LineNo = 1, .MasterPropertyID = lViscosityID, .ValueNumber = 400 + lProduct, .ValueText = "cP"})
            Assert.True(clsQA_PropertyValue.SaveQAPropertyValue(typValue, typConnection))
        Next

        ' The clause is appended to the query, so only the solvent's value and its lines are
        ' listed.
        Dim lstValues As List(Of cls_QA_PropertyValue) = clsQA_PropertyValue.GetQA_PropertyValues(" WHERE [ProductID] = " & lSolvent, typConnection)

        Dim typSolvent As cls_QA_PropertyValue = Assert.Single(lstValues)
        ' The single line returned must hold the solvent's number, not the resin's.
        Assert.Equal(400 + lSolvent, CLng(Assert.Single(typSolvent.Lines).ValueNumber))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardPlanIsDeletedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        Dim lCardID As Long = PlanningTests.SeedCardOnWorkCentre(typConnection, 1000D, lWorkCentreID, lShiftID)
        ' Two plans are saved for the same card, at 8:00 and 13:00 on 4 January.
        For Each iHour As Integer In {8, 13}
            Assert.True(clsBatchCardPlan.InsertFML_BatchCardPlan(New cls_FML_BatchCardPlan With {.BatchCardID = lCardID, .WarehouseID = 3, .WorkCentreID = lWorkCentreID, .ShiftID = lShiftID,
                                                                 .BatchDateTime = #1/4/2027#.AddHours(iHour), .ShiftStartDate = #1/4/2027#, .DurationHours = 1, .Quantity = 100}, typConnection))
        Next
        ' The plan to delete is picked out by its hour.
        Dim typFirst As cls_FML_BatchCardPlan = clsBatchCardPlan.GetFML_BatchCardPlans(lCardID, typConnection).Single(Function(p) p.BatchDateTime.Hour = 8)

        Assert.True(clsBatchCardPlan.Delete_FML_BatchCardPlan(typFirst, typConnection))

        ' Only the 13:00 plan may remain, so the delete removed the plan it was given and not the
        ' card's other plans.
        Assert.Equal(13, Assert.Single(clsBatchCardPlan.GetFML_BatchCardPlans(lCardID, typConnection)).BatchDateTime.Hour)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewVersionOfAFormulaRetiresTheOldWithItsProcedureAndTakesItsProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT")
        Dim typOld As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typOld, False, typConnection))
        ' The old formula gets a procedure so the test can check that it is retired too.
        Assert.True(clsProcedure.InsertFML_Procedure(New cls_FML_Procedure With {.FormulaID = typOld.ID, .Hours = 1}, typConnection))
        ' The product is pointed at the old formula so the test can check that it moves to the new
        ' one.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [FormulaID] = @F WHERE [ID] = @P", New Hashtable From {{"@F", typOld.ID}, {"@P", lPaint}}))

        ' _OriginalID names the formula being replaced, and _MakeOldInactive asks for it to be
        ' retired on insert.
        Dim typNew As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint, version 2", .DefaultEntry = 1, .BaseQty = 100, ._OriginalID = typOld.ID, ._MakeOldInactive = True}
        Assert.True(clsFormula.InsertFML_Formula(typNew, False, typConnection))

        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The old formula must be both inactive and no longer the default entry.
        Assert.Equal("0 0", String.Join(" ", dbc.GetDataSet("SELECT [Active], [DefaultEntry] FROM [FML_Formula] WHERE [ID] = " & typOld.ID).Tables(0).Rows(0).ItemArray))
        Assert.Equal(0L, CLng(dbc.GetDataSet("SELECT [Active] FROM [FML_Procedure] WHERE [FormulaID] = " & typOld.ID).Tables(0).Rows(0)(0)))
        ' The product must now point to the new formula's ID.
        Assert.Equal(typNew.ID, CLng(dbc.GetDataSet("SELECT [FormulaID] FROM [Product] WHERE [ID] = " & lPaint).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NewIssueOfAProcedureAndNewRoutingRetireTheOldOnes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        Dim typFirst As New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 1}
        Assert.True(clsProcedure.InsertFML_Procedure(typFirst, typConnection))
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' The single top-level process is flagged _IsNew so that InsertMFG_BOM saves it with the
        ' BOM.
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        Dim typOldRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 3}
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typOldRouting, typConnection))

        ' The second issue names the first as its original, and the routing below does the same.
        Assert.True(clsProcedure.InsertFML_Procedure(New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 2, ._OriginalID = typFirst.ID, ._MakeOldInactive = True}, typConnection))
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 2, ._OriginalID = typOldRouting.ID, ._MakeOldInactive = True}, typConnection))

        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' Ordered by ID, the old row comes first, so "0 1" means the old row was retired and the
        ' new one is active.
        Assert.Equal("0 1", String.Join(" ", dbc.GetDataSet("SELECT [Active] FROM [FML_Procedure] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Assert.Equal("0 1", String.Join(" ", dbc.GetDataSet("SELECT [Active] FROM [MFG_RoutingDetail] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' The only messages are the two questions whether the new issue and the new routing are the defaults.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' The group captures the first token after each timestamp. Exactly two entries may appear,
        ' first the procedure's and then the routing's.
        Assert.Equal({"clsProcedure_1", "clsRoutingDetail_1"}, Text.RegularExpressions.Regex.Matches(sHistory, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d (\S+)", Text.RegularExpressions.RegexOptions.Multiline).Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value.Trim()).ToArray)
    End Sub

End Class
