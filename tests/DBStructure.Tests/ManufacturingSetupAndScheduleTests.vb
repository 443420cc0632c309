' Checks manufacturing set-up and scheduling through each area's public shared calls, working
' against the database that TestDatabase.Connect opens. Each test seeds rows with the same insert
' calls, or with raw SQL where no call exists. It then changes them through update, status or copy
' calls and reads them back to compare stored values. Seed helpers from FormulaTests, MfgJobTests
' and MasterBatchTests supply products and parent records. Most tests end by checking that the
' connection's message handler recorded nothing, so any warning or error raised through it fails
' the test.
Imports DBConnector

''' <summary>Manufacturing's set-up and schedules reached from their own public calls: shifts changed and placed in time, procedure and BOM versions, production units, question sets, master batches and calendar years, on the stand-in database.</summary>
Public Class ManufacturingSetupAndScheduleTests

    ''' <summary>Saves a Monday to Friday shift and returns it as read back.</summary>
    Private Shared Function SaveWeekdayShift(typConnection As clsConnectionVars, sCode As String, dtStart As Date, dtEnd As Date) As cls_Shift
        ' SpanMidnightFlag is worked out from the times of day alone. The night shift's 06:00 end
        ' is earlier than its 22:00 start, so it gets Yes; the day shift's 16:30 end is later than
        ' 08:00, so it gets No. The 30-minute break is what later turns an 8-hour night run into
        ' 7.5 work hours.
        Dim typShift As New cls_Shift With {.Code = sCode, .Name = sCode, .StartTime = dtStart, .EndTime = dtEnd, .BreakMinutes = 30, .Active = YesNoType.Yes,
            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes,
            .SpanMidnightFlag = If(dtEnd.TimeOfDay < dtStart.TimeOfDay, YesNoType.Yes, YesNoType.No)}
        Assert.True(clsShift.InsertShift(typShift, typConnection))
        ' The new row's ID is taken from the connector's Identity right after the insert, so no
        ' other insert may come between the two calls. The object returned is the one read from
        ' the database, not typShift.
        Return clsShift.GetShift(CLng(typConnection.dbcConnector.Identity), typConnection)
    End Function

    <Fact>
    Public Sub ShiftIsChangedToWeekendsAndTheInactiveOneLeftOutOfTheList()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' DAY is kept and changed. OLD is made only to be switched off, so the list read later can
        ' show that inactive shifts are left out.
        Dim typDay As cls_Shift = SaveWeekdayShift(typConnection, "DAY", #1/1/1900 8:00:00 AM#, #1/1/1900 4:30:00 PM#)
        Dim typOld As cls_Shift = SaveWeekdayShift(typConnection, "OLD", #1/1/1900 9:00:00 AM#, #1/1/1900 5:00:00 PM#)
        Assert.Equal("Monday to Friday", clsShift.DescribeShiftStartDaysOfWeek(typDay, typConnection))

        ' Not yet in any schedule, so the change is written without asking.
        Assert.False(clsShift.ExistShiftInSchedules(typDay.ID, typConnection))
        ' Every weekday flag is cleared and both weekend flags are set, so the shift starts on
        ' Saturday and Sunday only.
        typDay.MondayFlag = YesNoType.No : typDay.TuesdayFlag = YesNoType.No : typDay.WednesdayFlag = YesNoType.No : typDay.ThursdayFlag = YesNoType.No : typDay.FridayFlag = YesNoType.No
        typDay.SaturdayFlag = YesNoType.Yes : typDay.SundayFlag = YesNoType.Yes
        Assert.True(clsShift.UpdateShift(typDay, typConnection))
        typOld.Active = YesNoType.No
        Assert.True(clsShift.UpdateShift(typOld, typConnection))

        Dim sdShifts As SortedDictionary(Of Long, cls_Shift) = clsShift.GetAllShifts(typConnection)
        ' Comparing the whole key array, rather than just looking for DAY, also proves that OLD is
        ' absent. It relies on the connection's database holding no other active shift.
        Assert.Equal({typDay.ID}, sdShifts.Keys.ToArray)
        Assert.Equal("Weekends only", clsShift.DescribeShiftStartDaysOfWeek(sdShifts(typDay.ID), typConnection))
        ' The dated checks pick a Saturday, expected True, and a Wednesday, expected False, one on
        ' each side of the new flags.
        Assert.True(clsShift.DoesShiftRunOnDayOfWeek(sdShifts(typDay.ID), #1/9/2027#, typConnection))
        Assert.False(clsShift.DoesShiftRunOnDayOfWeek(sdShifts(typDay.ID), #1/6/2027#, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub NightShiftPlacesATimeInTheRunThatHoldsIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNight As cls_Shift = SaveWeekdayShift(typConnection, "NIGHT", #1/1/1900 10:00:00 PM#, #1/1/1900 6:00:00 AM#)

        ' Its hours are taken on a dated copy, as the planner does.
        Dim typDated As cls_Shift = typNight.Clone(typConnection)
        ' The Tuesday is set on the copy. GetShiftWorkHours then measures 22:00 to 06:00 the next
        ' morning, 8 hours, less the 30-minute break, giving 7.5.
        clsShift.SetShiftActualStartFinishTimes(typDated, #1/5/2027#, typConnection)
        Assert.Equal(7.5, clsShift.GetShiftWorkHours(typDated, typConnection))
        ' Wednesday 03:00 belongs to Tuesday night's run; Tuesday 23:00 to its own night.
        Assert.Equal(#1/5/2027 10:00:00 PM#, clsShift.GetShiftActualStartDateTime(typNight, #1/6/2027 3:00:00 AM#, typConnection))
        Assert.Equal(#1/5/2027 10:00:00 PM#, clsShift.GetShiftActualStartDateTime(typNight, #1/5/2027 11:00:00 PM#, typConnection))
        ' A date alone is the run's starting date.
        Dim bWithin As Boolean = True
        ' bWithin starts True so that the False assertion proves the call wrote it. With the last
        ' argument True, Friday midnight is taken as the starting date and Friday's 22:00 run is
        ' returned. Midnight itself falls before that run, which is why bWithin comes back False.
        Assert.Equal(#1/8/2027 10:00:00 PM#, clsShift.GetShiftActualStartDateTime(typNight, #1/8/2027#, typConnection, bWithin, True))
        Assert.False(bWithin)
        ' Saturday finishes Friday night's run; on Sunday no run starts or finishes.
        Assert.True(clsShift.DoesShiftRunOnDayOfWeek(typNight, #1/9/2027#, typConnection, True))
        Assert.False(clsShift.DoesShiftRunOnDayOfWeek(typNight, #1/10/2027#, typConnection, True))
        ' An early arrival is moved to the start, a late clock-off back to the end, within the allowed hours.
        Dim bCoerced As Boolean
        ' The 1 and 2 bound how far outside the shift a time may lie and still be moved. 21:30 is
        ' half an hour early and goes to 22:00. 07:00 is an hour past the 06:00 finish and goes
        ' back to it. 09:00 is three hours late, beyond either bound, so it is returned as given.
        ' bCoerced is reused, so its False after the third call shows each call sets it afresh.
        Assert.Equal(#1/5/2027 10:00:00 PM#, clsShift.CoerceIntoShiftTime(typNight, #1/5/2027 9:30:00 PM#, 1, 2, typConnection, bCoerced))
        Assert.True(bCoerced)
        Assert.Equal(#1/6/2027 6:00:00 AM#, clsShift.CoerceIntoShiftTime(typNight, #1/6/2027 7:00:00 AM#, 1, 2, typConnection, bCoerced))
        Assert.True(bCoerced)
        Assert.Equal(#1/6/2027 9:00:00 AM#, clsShift.CoerceIntoShiftTime(typNight, #1/6/2027 9:00:00 AM#, 1, 2, typConnection, bCoerced))
        Assert.False(bCoerced)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProcedureIsCopiedAsTheNextIssueAndTheDefaultMovedBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)
        ' The procedure line type is looked up as a parameter row ID, so the line carries this
        ' database's ID for a product line.
        Dim lProductType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection, ManageParameters.ReturnTypes.ID))
        Dim typFirst As New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 2, .Notes = "Mix in the big tank"}
        typFirst.ProcedureLines = {New cls_FML_ProcedureLine With {.LineNumber = 1, .LineTypeID = lProductType, .ProductID = lResin, .Quantity = 60}}
        Assert.True(clsProcedure.InsertFML_Procedure(typFirst, typConnection))
        ' GetLargestIssue is asked with only FormulaID set. After one issue it is expected to give
        ' 2, the number the next issue would take, which is the IssueNo the copy is later found
        ' under.
        Assert.Equal(2, clsProcedure.GetLargestIssue(New cls_FML_Procedure With {.FormulaID = typFormula.ID}, typConnection))

        ' Copied from the first, the second issue is the formula's default, with the first one's lines.
        Assert.True(clsProcedure.CopyProcedure(New cls_FML_Formula With {.ID = typFormula.ID, ._ExistProcedureID = typFirst.ID}, typConnection))
        ' The copy is found by formula and issue 2 rather than by ID, because CopyProcedure is
        ' only checked for True.
        Dim typCopy As cls_FML_Procedure = clsProcedure.GetFML_Procedure(" WHERE [FormulaID] = " & typFormula.ID & " AND [IssueNo] = 2", typConnection)
        Assert.Equal(YesNoType.Yes, typCopy.DefaultEntry)
        Assert.Equal("Mix in the big tank", typCopy.Notes)
        ' Reading the lines' product codes shows the copy got the first issue's single RESIN line.
        Assert.Equal({"RESIN"}, clsProcedureLine.GetProcedureLinesStruct(typCopy.ID, typConnection).Select(Function(l) l._ReferenceCode).ToArray)

        ' The first, no longer the default, is switched off with new notes, then back on and made the default again.
        Dim typOld As cls_FML_Procedure = clsProcedure.GetFML_Procedure(typFirst.ID, typConnection)
        typOld.DefaultEntry = YesNoType.No : typOld.Active = YesNoType.No : typOld.Notes = "Retired"
        ' This update clears the first issue's default and active flags and changes its notes. The
        ' later read of the default checks that these notes survive the reactivation and default
        ' calls.
        Assert.True(clsProcedure.UpdateFML_Procedure(typOld, typConnection))
        Assert.Equal(YesNoType.No, clsProcedure.GetFML_Procedure(typFirst.ID, typConnection).Active)
        ' SetProcedureActiveFlag turns the first issue back on by its ID and formula.
        ' MakeProcedureDefault then moves the default to it, after which the copy is expected to
        ' have lost the default.
        Assert.True(clsProcedure.SetProcedureActiveFlag(typFirst.ID, typFormula.ID, 0, True, typConnection))
        Assert.True(clsProcedure.MakeProcedureDefault(typFirst.ID, typFormula.ID, typConnection))
        ' The cache is process-wide, keyed by clause: another test's database may have filled it for the same formula ID.
        clsProcedure.ClearProcedureCache(typConnection)
        Try
            ' The cache was cleared just before, so this read has to go to this connection's
            ' database and return the first issue, which is now the default.
            Dim typDefault As cls_FML_Procedure = clsProcedure.GetFML_Procedure_Cached("WHERE FormulaID = " & typFormula.ID & " AND DefaultEntry = 1", typConnection, False)
            Assert.Equal(typFirst.ID, typDefault.ID)
            Assert.Equal("Retired", typDefault.Notes)
            Assert.Equal(YesNoType.No, clsProcedure.GetFML_Procedure(typCopy.ID, typConnection).DefaultEntry)
        Finally
            ' Clearing again in Finally keeps this test's entry from being served to a later test
            ' that uses the same clause, even when an assertion above fails.
            clsProcedure.ClearProcedureCache(typConnection)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BillOfMaterialsVersionIsMadeDefaultSwitchedOffAndFoundForItsProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lChair As Long = FormulaTests.SeedProduct(typConnection, "CHAIR")
        ' Both versions are inserted with DefaultEntry 1 under the same name and product. The
        ' assertions that follow expect the second to be the latest one found.
        Dim typFirst As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        Assert.True(clsBOM.InsertMFG_BOM(typFirst, typConnection))
        Dim typSecond As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        Assert.True(clsBOM.InsertMFG_BOM(typSecond, typConnection))
        ' After two versions, the expected 3 is the number a third version would take.
        Assert.Equal(3, clsBOM.GetLargestVersion(New cls_MFG_BOM With {.ProductID = lTable}, typConnection))
        ' Right after the inserts, the second, newer version is the one returned.
        Assert.Equal(typSecond.ID, clsBOM.GetLatestBOMID(lTable, typConnection))

        ' The first version is made the default again and the second switched off.
        Assert.True(clsBOM.MakeBOMDefault(typFirst.ID, lTable, typConnection))
        Assert.True(clsBOM.SetBOMActiveFlag(typSecond.ID, lTable, 0, False, typConnection))
        ' With the default moved back and the second version switched off, the first is now
        ' returned. Passing False as the third argument is expected to return the switched-off
        ' second version instead.
        Assert.Equal(typFirst.ID, clsBOM.GetLatestBOMID(lTable, typConnection))
        Assert.Equal(typSecond.ID, clsBOM.GetLatestBOMID(lTable, typConnection, False))
        ' Choosing the product loads its default; an active BOM already loaded stays; the switched-off one has no later version.
        Assert.Equal(typFirst.ID, clsBOM.GetActiveBOMID_Version(0, lTable, typConnection))
        Assert.Equal(typFirst.ID, clsBOM.GetActiveBOMID_Version(typFirst.ID, lTable, typConnection))
        Assert.Equal(0L, clsBOM.GetActiveBOMID_Version(typSecond.ID, lTable, typConnection))
        ' The name belongs to the table; another product may not take it.
        Assert.Equal("TABLE", clsBOM.GetBOMName(typFirst.ID, typConnection))
        ' IsExistMFG_BOM is expected to report a clash only when the name is held by another
        ' product's BOM. TABLE under its own product is not a clash; checked against CHAIR, it is.
        Assert.False(clsBOM.IsExistMFG_BOM("TABLE", lTable, 0, typConnection))
        Assert.True(clsBOM.IsExistMFG_BOM("TABLE", lChair, 0, typConnection))
        ' Nothing refers to the first version yet, so it is reported as unused.
        Assert.False(clsBOM.hasBOMBeenUsed(typFirst.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductionUnitIsScheduledUnderAUniqueVINAndCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE")
        Dim typUnit As New cls_MFG_ProductionSchedule With {.ScheduleDate = #1/4/2027#, .VIN = "6T9000101", .ProductID = lTable, .RunNumber = "R1", .OnLineDate = #1/5/2027#, .OffLineDate = #1/7/2027#,
            .OnLineSequence = 1, .AssemblyOrder = 1, .ProductionLineID = 3}
        Assert.True(clsMFG_ProductionSchedule.InsertMFG_ProductionSchedule(typUnit, typConnection))
        ' The unit is read back by its VIN, and its generated ID is taken from that read.
        Dim typRead As cls_MFG_ProductionSchedule = clsMFG_ProductionSchedule.GetMFG_ProductionSchedule(" WHERE [VIN] = '6T9000101'", typConnection)
        Assert.True(typRead.ID > 0)

        ' The VIN is taken by this unit alone.
        Assert.True(clsMFG_ProductionSchedule.IsExist_MFG_ProductionSchedule("6T9000101", typConnection))
        ' Passing the unit's own ID leaves it out of the check, so a unit being edited does not
        ' clash with its own VIN.
        Assert.False(clsMFG_ProductionSchedule.IsExist_MFG_ProductionSchedule("6T9000101", typConnection, typRead.ID))
        ' Moved back a day, then cancelled: its VIN is free again.
        typRead.OnLineDate = #1/6/2027#
        typRead.IsCancelled = 1
        ' OnLineDate and IsCancelled change in one update. The reads below show that the other
        ' fields, such as RunNumber and ProductID, are kept.
        Assert.True(clsMFG_ProductionSchedule.UpdateMFG_ProductionSchedule(typRead, typConnection))
        Dim typAgain As cls_MFG_ProductionSchedule = clsMFG_ProductionSchedule.GetMFG_ProductionSchedule(typRead.ID, typConnection)
        Assert.Equal(#1/6/2027#, typAgain.OnLineDate)
        Assert.Equal("R1", typAgain.RunNumber)
        Assert.Equal(lTable, typAgain.ProductID)
        ' With the unit cancelled, the VIN lookup no longer finds it, so a cancelled unit does not
        ' hold its VIN.
        Assert.False(clsMFG_ProductionSchedule.IsExist_MFG_ProductionSchedule("6T9000101", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ActiveWorkCentresAreListedWithTheirPreferredShifts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typDay As cls_Shift = SaveWeekdayShift(typConnection, "DAY", #1/1/1900 8:00:00 AM#, #1/1/1900 4:30:00 PM#)
        Dim typMixing As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 7.5, .Active = YesNoType.Yes}
        ' Preferred shifts are carried on the centre object and written by the same insert.
        typMixing.PreferredShifts.Add(New cls_MFG_WorkCentreShift With {.ShiftID = typDay.ID, .Preference = 1})
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typMixing, typConnection))
        ' OLD is inactive and has no shifts, so the Active = 1 filter below must leave it out for
        ' Assert.Single to pass.
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(New cls_MFG_WorkCentre With {.Code = "OLD", .Description = "Old mill", .Active = YesNoType.No}, typConnection))

        Dim typCentre As cls_MFG_WorkCentre = Assert.Single(clsWorkCentre.GetMFG_AllWorkCentres(" WHERE Active = 1 ", typConnection))
        Assert.Equal("MIX1", typCentre.Code)
        ' The preferred shift read back with the centre is the DAY shift saved by the helper.
        Assert.Equal(typDay.ID, Assert.Single(typCentre.PreferredShifts).ShiftID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProductsLabTestIsSwappedForAnother()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' Two lab tests are added as QAPL parameter rows, and their IDs are what the product's lab
        ' test row points at.
        Dim lViscosityTestID As Long = TestDatabase.AddParam(typConnection, "QAPL", "VISC", 0)
        Dim lColourTestID As Long = TestDatabase.AddParam(typConnection, "QAPL", "COLOUR", 0)
        Assert.True(clsQA_ProductLabTest.InsertQA_ProductLabTest(New cls_QA_ProductLabTest With {.ProductID = lResin, .LabTestID = lViscosityTestID}, typConnection))

        Dim typTest As cls_QA_ProductLabTest = clsQA_ProductLabTest.GetQA_ProductLabTest(" WHERE [ProductID] = " & lResin, typConnection)
        ' The row is read back by product and its lab test is swapped in place, so it keeps its
        ' own ID.
        typTest.LabTestID = lColourTestID
        Assert.True(clsQA_ProductLabTest.UpdateQA_ProductLabTest(typTest, typConnection))

        Assert.Equal(lColourTestID, clsQA_ProductLabTest.GetQA_ProductLabTest(typTest.ID, typConnection).LabTestID)
        ' Assert.Single on the detail rows proves the update replaced the viscosity link rather
        ' than adding a second one. The Code column shows which parameter is now linked.
        Assert.Equal("COLOUR", Assert.Single(clsQA_ProductLabTest.GetProductLabTestDetail(lResin, typConnection).Tables(0).Rows.Cast(Of DataRow))("Code").ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChassisIsInStockOnlyUnderTheInStockStatus()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Status IDs are looked up from the CHASSIS_STATUS parameters by enum member, so the
        ' chassis rows carry this database's IDs.
        Dim lInStockID As Long = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.InStock, ManageParameters.ReturnTypes.NumField1)
        Dim lOnOrderID As Long = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.OnOrder, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsMFGChassis.InsertMFG_Chassis(New cls_MFG_Chassis With {.Code = "CH-001", .Description = "Tandem chassis", .Active = 1, .StatusID = lInStockID}, typConnection))
        Assert.True(clsMFGChassis.InsertMFG_Chassis(New cls_MFG_Chassis With {.Code = "CH-002", .Description = "Single axle", .Active = 1, .StatusID = lOnOrderID}, typConnection))

        ' Only CH-001 carries the in-stock status. CH-002 is on order and CH-404 was never saved,
        ' and both give False.
        Assert.True(clsMFGChassis.IsChassisInStock("CH-001", typConnection))
        Assert.False(clsMFGChassis.IsChassisInStock("CH-002", typConnection))
        Assert.False(clsMFGChassis.IsChassisInStock("CH-404", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub QuestionSetIsChangedFreelyUntilAnsweredThenOnlyOnceConfirmed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLids As New cls_QA_Question With {.Code = "LIDS", .Question = "LIDS?", .AnswerType = 1, .AnswerRequiredFlag = YesNoType.Yes}
        Assert.True(clsQA_Question.InsertQA_Question(typLids, typConnection))
        Dim typLabels As New cls_QA_Question With {.Code = "LABELS", .Question = "LABELS?", .AnswerType = 1, .AnswerRequiredFlag = YesNoType.Yes}
        Assert.True(clsQA_Question.InsertQA_Question(typLabels, typConnection))
        ' START is saved first as the type's default, so that saving START2 as default later can
        ' be seen taking the flag from it.
        Dim typOther As New cls_QA_QuestionSet With {.Code = "START", .Description = "Start of shift", .ReferenceTypeID = eQA_ReferenceType.WorkCentreShiftStart, .IsDefaultForType = True}
        Assert.True(clsQA_QuestionSet.InsertQA_QuestionSet(typOther, typConnection))
        Dim typSet As New cls_QA_QuestionSet With {.Code = "START2", .Description = "Start of shift, long", .ReferenceTypeID = eQA_ReferenceType.WorkCentreShiftStart}
        ' The lines are added to the set before its insert and are written with it.
        typSet.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 1, .QuestionID = typLids.ID})
        typSet.Lines.Add(New cls_QA_QuestionSetLine With {.LineNo = 2, .QuestionID = typLabels.ID})
        Assert.True(clsQA_QuestionSet.InsertQA_QuestionSet(typSet, typConnection))

        ' Not yet used, so it is changed without asking: the labels question goes and it becomes the type's default.
        Dim typEdit As cls_QA_QuestionSet = clsQA_QuestionSet.GetQA_QuestionSet(typSet.ID, typConnection)
        ' With no answers yet, the check returns True and records nothing in the handler, as the
        ' history check further down relies on.
        Assert.True(clsQA_QuestionSet.QuestionSetUsedAllowChanges(typEdit, typConnection))
        typEdit.Description = "Start of shift"
        typEdit.IsDefaultForType = True
        ' The set's screen hands over the questions left in its grid.
        typEdit.Lines = New List(Of cls_QA_QuestionSetLine) From {New cls_QA_QuestionSetLine With {.LineNo = 1, .QuestionID = typLids.ID}}
        ' The update replaces the set's lines with the list given, so only LIDS remains. Setting
        ' IsDefaultForType here clears the flag on START, the other set of the same reference
        ' type.
        Assert.True(clsQA_QuestionSet.UpdateQA_QuestionSet(typEdit, typConnection))
        Assert.Equal({"LIDS?"}, clsQA_QuestionSet.GetQA_QuestionSetQuestions(typSet.ID, typConnection).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Question").ToString).ToArray)
        Assert.True(clsQA_QuestionSet.GetQA_QuestionSet(typSet.ID, typConnection).IsDefaultForType)
        Assert.False(clsQA_QuestionSet.GetQA_QuestionSet(typOther.ID, typConnection).IsDefaultForType)
        ' Checking the history here, before the answer row exists, means the messages found below
        ' can only come from the second check.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Once a batch card's answers use it, a change is asked about first, naming where it is used.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_QAAnswer] ([QuestionSetID], [BatchCardID]) VALUES (@SetID, 5)", New Hashtable From {{"@SetID", typSet.ID}}))
        ' The check still returns True, but only after a message through the handler. The
        ' message's key and the name of the table where the set is used are asserted, in place of
        ' an empty history.
        Assert.True(clsQA_QuestionSet.QuestionSetUsedAllowChanges(typEdit, typConnection))
        Assert.Contains("clsQA_QuestionSet_1", typConnection.chlHandler.GetMessageHistory())
        Assert.Contains("Quality Assurance Answers", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MasterBatchAndItsCardsMoveToAnotherStatusAndStartDate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        ' The master is inserted as the top-most master batch, with Nothing as its second
        ' argument. The checks below expect this insert to create two batch cards under it.
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector

        ' The three changes run in order: the master's status, its cards' status, then the
        ' schedule date. The date change moves the master's start date and each card's start and
        ' end dates.
        Assert.True(clsMasterBatch.ChangeStatus(typMaster.ID, eMasterBatchStatus.Scheduled, typConnection))
        Assert.True(clsMasterBatch.ChangeStatusOnSubBatchCards(typMaster.ID, eBatchCardStatus.Updated, typConnection))
        Assert.True(clsMasterBatch.ChangeSchedDateOnSubBatchCards(typMaster, #2/8/2027#, typConnection))

        ' The master's stored StatusID is compared with the parameter row looked up for the
        ' Scheduled member.
        Assert.Equal(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Scheduled, ManageParameters.ReturnTypes.NumField1), clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection).StatusID)
        Assert.Equal(#2/8/2027#, clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection).ScheduleStartDate)
        ' The cards are read with raw SQL by MasterBatchID, so every card is checked and not just
        ' one.
        Dim dtCards As DataTable = dbc.GetDataSet("SELECT [StatusID], [ScheduledDate], [ScheduledEndDate] FROM [FML_BatchCard] WHERE [MasterBatchID] = " & typMaster.ID).Tables(0)
        Assert.Equal(2, dtCards.Rows.Count)
        Dim lUpdatedID As Long = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Updated, typConnection, ManageParameters.ReturnTypes.ID))
        ' Both dates on each card are expected to equal the new date, so a card's end date does
        ' not keep an earlier value.
        Assert.All(dtCards.Rows.Cast(Of DataRow), Sub(r)
                                                      Assert.Equal(lUpdatedID, CLng(r("StatusID")))
                                                      Assert.Equal(#2/8/2027#, CDate(r("ScheduledDate")))
                                                      Assert.Equal(#2/8/2027#, CDate(r("ScheduledEndDate")))
                                                  End Sub)
        ' Nothing is made yet; a completion of one card counts, a reversed one does not.
        Assert.False(clsMasterBatch.AnyChildrenHaveCompletions(typMaster.ID, typConnection))
        ' MIN of the card IDs picks one card to attach completions to.
        Dim lCardID As Long = CLng(dbc.GetDataSet("SELECT MIN([ID]) FROM [FML_BatchCard] WHERE [MasterBatchID] = " & typMaster.ID).Tables(0).Rows(0)(0))
        ' A reversed completion is inserted first and must not count. Only the later unreversed
        ' completion turns the check True.
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ActualQty], [IsReversed]) VALUES (@CardID, 50, 1)", New Hashtable From {{"@CardID", lCardID}}))
        Assert.False(clsMasterBatch.AnyChildrenHaveCompletions(typMaster.ID, typConnection))
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchCardCompletion] ([BatchCardID], [ActualQty], [IsReversed]) VALUES (@CardID, 50, 0)", New Hashtable From {{"@CardID", lCardID}}))
        Assert.True(clsMasterBatch.AnyChildrenHaveCompletions(typMaster.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BillOfMaterialsSavedAgainTakesItsNewComponentsAndACopyOfAChosenRouting()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = FormulaTests.SeedProduct(typConnection, "TABLE"), lLeg As Long = FormulaTests.SeedProduct(typConnection, "LEG"), lSteelLeg As Long = FormulaTests.SeedProduct(typConnection, "STEELLEG")
        Dim typFirst As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' Process IDs 1 and 2 are set by hand so that the leg line can name the table line as its
        ' ParentID. Both lines carry _IsNew True.
        typFirst.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                              New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typFirst, typConnection))
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typFirst.ID, .BatchSize = 1, .BudgetHours = 3, .Notes = "Cut, then fix"}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Cut the legs", .ProductID = lLeg, .Quantity = 4, .FabricationHours = 1}}
        ' The routing belongs to the first version only and has one cutting operation for four
        ' legs.
        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))
        Dim typSecond As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        Assert.True(clsBOM.InsertMFG_BOM(typSecond, typConnection))
        ' The second version has no routing yet, so the expected next issue is 1.
        Assert.Equal(1, clsRoutingDetail.GetLargestIssue(New cls_MFG_RoutingDetail With {.BOMID = typSecond.ID}, typConnection))

        ' The second version is saved with steel legs, taking a copy of the first one's routing.
        Dim typEdit As cls_MFG_BOM = clsBOM.GetBOMHeader(typSecond.ID, typConnection)
        ' The same hand-set IDs are reused for the new tree, with STEELLEG in place of LEG.
        typEdit.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                             New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lSteelLeg, .Quantity = 4, ._IsNew = True}}
        ' _CopyRouting together with _ExistRoutingID names the routing that the update copies onto
        ' this version.
        typEdit._CopyRouting = True
        typEdit._ExistRoutingID = typRouting.ID
        Assert.True(clsBOM.UpdateMFG_BOM(typEdit, False, typConnection))

        ' Finding STEELLEG among the saved processes shows the new tree was written.
        Assert.Contains(lSteelLeg, clsBOMProcess.GetBOMProcesses(typSecond.ID, typConnection).Select(Function(p) p.ProductID))
        Dim typCopy As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(" WHERE [BOMID] = " & typSecond.ID, typConnection)
        Assert.Equal("Cut, then fix", typCopy.Notes)
        ' The copy starts at issue 1 on the second version, and after it the next issue for that
        ' version is 2.
        Assert.Equal(1, typCopy.IssueNo)
        Assert.Equal({"Cut the legs"}, clsRoutingDetail.GetMFG_RoutingDetail(typCopy.ID, typConnection).OperationLines.Select(Function(o) o.OperationDesc).ToArray)
        Assert.Equal(2, clsRoutingDetail.GetLargestIssue(New cls_MFG_RoutingDetail With {.BOMID = typSecond.ID}, typConnection))
        ' Saving again leaves the version's DefaultEntry at 1.
        Assert.Equal(1, clsBOM.GetBOMHeader(typSecond.ID, typConnection).DefaultEntry)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GeneratedPickJobIsTheJobsActiveOneAndItsQuantityChangedWithoutIssuing()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The job and pick statuses come from parameter rows, so their IDs match this database.
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", ICS_Enums.MFG_JOB_STATUS.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lFrame As Long = MfgJobTests.SeedProduct(typConnection, "FRAME"), lTube As Long = MfgJobTests.SeedProduct(typConnection, "TUBE")
        Dim typJob As cls_MFG_Job = MfgJobTests.NewJob(lFrame, lTube, lScheduledID)
        Assert.True(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))
        ' The single pick line asks for 40 tubes with 40 on hand, and PickQty starts at 10.
        Dim typPick As New cls_MFG_PickJob With {.JobID = typJob.ID, ._JobNumber = typJob.JobNumber, .WarehouseID = 3, .PickDate = #3/2/2027#, .PickQty = 10,
                                              .StatusID = CLng(clsPickJobStatusVar.GetValue(eBatchPickJobStatus.PickGenerated, typConnection))}
        typPick.PickJobLines.Add(New cls_MFG_PickJobLine With {.LineNumber = "1", .ProductID = lTube, .Quantity = 40, .SOHQuantity = 40})
        Dim clsPick As New clsPickJob(typConnection)
        Assert.True(clsPick.InsertMFG_PickJob(typPick, False, False, typConnection))

        Assert.True(clsPick.JobHasActivePickJob(typJob.ID, typConnection))
        ' An ID one past the job's finds no pick job, which shows the check is tied to the job it
        ' is given.
        Assert.False(clsPick.JobHasActivePickJob(typJob.ID + 1, typConnection))

        ' Only 30 tubes are to be picked after all; saved without issuing any stock.
        Dim typEdit As cls_MFG_PickJob = clsPick.GetMFG_PickJob(typPick.ID)
        ' The lines are loaded by their own call before PickJobLines(0) is used. The update then
        ' takes the line from 40 to 30 and PickQty from 10 to 8.
        Assert.True(clsPickJobLine.PopulatePickJobLines(typEdit, typConnection))
        typEdit.PickJobLines(0).Quantity = 30
        typEdit.PickQty = 8
        Assert.True(clsPick.UpdateMFG_PickJob(typEdit, False, False, typConnection))

        Dim typRead As cls_MFG_PickJob = clsPick.GetMFG_PickJob(typPick.ID)
        ' PickQty is converted to Decimal before the comparison, so the check matches 8D whatever
        ' numeric type the field has.
        Assert.Equal(8D, CDec(typRead.PickQty))
        Assert.True(clsPickJobLine.PopulatePickJobLines(typRead, typConnection))
        Assert.Equal(30.0, Assert.Single(typRead.PickJobLines).Quantity)
        ' Changing the quantities leaves the job's pick job active.
        Assert.True(clsPick.JobHasActivePickJob(typJob.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CalendarYearIsCheckedForOverlapOnItsLineAndRenamedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsMFGProductionLineYear.InsertMFG_ProductionLineYear(New cls_MFG_ProductionLineYear With {.Name = "2027", .StartDate = #1/4/2027#, .EndDate = #12/31/2027#, .NoOfPeriods = 1, .ProductionLineID = 5, .Active = 1, .RevisionNumber = 1}, typConnection))
        Dim typYear As cls_MFG_ProductionLineYear = Assert.Single(clsMFGProductionLineYear.GetMFG_ProductionLineYearList(" WHERE [ProductionLineID] = 5", typConnection))

        ' A year running into it on the same line overlaps it; the next year, another line's year and the year itself do not.
        Assert.Equal(typYear.ID, clsMFGProductionLineYear.CheckOverLapID(New cls_MFG_ProductionLineYear With {.StartDate = #7/1/2027#, .EndDate = #6/30/2028#, .ProductionLineID = 5}, typConnection))
        Assert.Equal(0L, clsMFGProductionLineYear.CheckOverLapID(New cls_MFG_ProductionLineYear With {.StartDate = #1/1/2028#, .EndDate = #12/31/2028#, .ProductionLineID = 5}, typConnection))
        Assert.Equal(0L, clsMFGProductionLineYear.CheckOverLapID(New cls_MFG_ProductionLineYear With {.StartDate = #7/1/2027#, .EndDate = #6/30/2028#, .ProductionLineID = 6}, typConnection))
        ' Passing the saved year itself gives 0, so its own row is not counted against it.
        Assert.Equal(0L, clsMFGProductionLineYear.CheckOverLapID(typYear, typConnection))

        typYear.Name = "FY2027"
        ' Only the name is changed, and the end date read back shows that the update kept the
        ' dates.
        Assert.True(clsMFGProductionLineYear.UpdateMFG_ProductionLineYear(typYear, typConnection))
        Dim typRead As cls_MFG_ProductionLineYear = clsMFGProductionLineYear.GetMFG_ProductionLineYear(typYear.ID, typConnection)
        Assert.Equal("FY2027", typRead.Name)
        Assert.Equal(#12/31/2027#, typRead.EndDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub
End Class
