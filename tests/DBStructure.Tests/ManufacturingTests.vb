' Checks the manufacturing save and read paths against a connection from TestDatabase.Connect:
' each test seeds the rows it needs, saves objects through the shared cls* methods, reads them
' back and compares values. Each test except RoutingDefaultMovesOnlyBetweenActiveRoutings ends by
' requiring an empty message history on the connection's handler; that test instead checks that
' its last logged message carries a particular key. SaveWeekdayShift and SeedProduct insert a row
' and return dbcConnector.Identity straight after it, so the ID belongs to that insert. Formula
' and bill-of-materials lines are built with temporary IDs 1, 2, 3 linked through ParentID, and
' the tests check that the stored children point at the parent's ID after the save. Two tests run
' saves under the de-DE culture so that fractional values must survive a comma decimal separator.
Imports DBConnector

''' <summary>Manufacturing: shifts, work centres, formulas, bills of materials, on the stand-in database.</summary>
Public Class ManufacturingTests

    ''' <summary>Saves a weekday shift (Monday to Friday) from dtStart to dtEnd and returns its ID.</summary>
    Private Shared Function SaveWeekdayShift(typConnection As clsConnectionVars, sCode As String, dtStart As Date, dtEnd As Date, iBreakMinutes As Integer) As Long
        ' SpanMidnightFlag compares only the time of day, so the carrier date in the literals
        ' plays no part. NIGHT runs 22:00 to 06:00: 06:00 < 22:00 gives Yes. DAY runs 08:00 to
        ' 16:30: 16:30 is not earlier than 08:00, so it gives No. Equal start and end times also
        ' give No. Only Monday to Friday are flagged, so Saturday and Sunday shifts never start.
        Dim typShift As New cls_Shift With {.Code = sCode, .Name = sCode, .StartTime = dtStart, .EndTime = dtEnd, .BreakMinutes = iBreakMinutes,
            .MondayFlag = YesNoType.Yes, .TuesdayFlag = YesNoType.Yes, .WednesdayFlag = YesNoType.Yes, .ThursdayFlag = YesNoType.Yes, .FridayFlag = YesNoType.Yes,
            .SpanMidnightFlag = If(dtEnd.TimeOfDay < dtStart.TimeOfDay, YesNoType.Yes, YesNoType.No)}
        ' The assert stops the calling test at once if the insert reports failure, so a returned
        ' ID always belongs to a saved shift.
        Assert.True(clsShift.InsertShift(typShift, typConnection))
        ' Identity is read right after InsertShift, before any other statement, so it is the ID of
        ' the shift just written.
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SavedShiftsAreFoundByTheTimeTheyRun()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDayID As Long = SaveWeekdayShift(typConnection, "DAY", #1/1/1900 8:00:00 AM#, #1/1/1900 4:30:00 PM#, 30)
        Dim lNightID As Long = SaveWeekdayShift(typConnection, "NIGHT", #1/1/1900 10:00:00 PM#, #1/1/1900 6:00:00 AM#, 30)

        Dim typNight As cls_Shift = clsShift.GetShift(lNightID, typConnection)
        ' The day passed in is a Tuesday.
        clsShift.SetShiftActualStartFinishTimes(typNight, #1/5/2027#, typConnection)

        Assert.Equal("NIGHT", typNight.Code)
        ' 22:00 to 06:00 is 8 hours = 480 minutes, minus the 30-minute break = 450. The day shift
        ' would give 8.5 hours = 510 minutes, minus 30 = 480.
        Assert.Equal(450, clsShift.GetShiftWorkMinutes(typNight, typConnection))
        ' Wednesday 10:00 is the day shift; Monday 23:30, Tuesday 22:00 (a day that also ends Monday's night), Wednesday 03:00 and Saturday 03:00 (after Friday night) the night shift.
        Assert.Equal(lDayID, clsShift.GetShiftFromDateTime(#1/6/2027 10:00:00 AM#, typConnection).ID)
        Assert.Equal(lNightID, clsShift.GetShiftFromDateTime(#1/4/2027 11:30:00 PM#, typConnection).ID)
        Assert.Equal(lNightID, clsShift.GetShiftFromDateTime(#1/5/2027 10:00:00 PM#, typConnection).ID)
        ' 03:00 on Wednesday is matched by the night shift that began on Tuesday at 22:00. An
        ' early-morning time therefore belongs to the previous day's shift when that shift spans
        ' midnight.
        Assert.Equal(lNightID, clsShift.GetShiftFromDateTime(#1/6/2027 3:00:00 AM#, typConnection).ID)
        ' Saturday has no flag, yet 03:00 still matches, because that shift started on Friday,
        ' which is flagged.
        Assert.Equal(lNightID, clsShift.GetShiftFromDateTime(#1/9/2027 3:00:00 AM#, typConnection).ID)
        ' No shift runs on Sunday morning, nor on Saturday night.
        Assert.Equal(0L, clsShift.GetShiftFromDateTime(#1/10/2027 10:00:00 AM#, typConnection).ID)
        ' Saturday 23:00 would start a new night shift on a day whose flag is not set.
        Assert.Equal(0L, clsShift.GetShiftFromDateTime(#1/9/2027 11:00:00 PM#, typConnection).ID)
        ' The night shift runs on Monday 23:30 and Saturday 03:00, not on Saturday 23:00 nor Monday 03:00 (no Sunday night).
        Dim typNightShift As cls_Shift = clsShift.GetShift(lNightID, typConnection)
        ' Select maps each moment, in order, to the result of DoesShiftRunAtThisTime, and ToArray
        ' lets Assert.Equal compare the results element by element. Monday 03:00 is False because
        ' it would belong to a Sunday night shift.
        Assert.Equal({True, True, False, False}, {#1/4/2027 11:30:00 PM#, #1/9/2027 3:00:00 AM#, #1/9/2027 11:00:00 PM#, #1/4/2027 3:00:00 AM#}.Select(Function(dt) clsShift.DoesShiftRunAtThisTime(typNightShift, dt, typConnection)).ToArray)
        ' The second argument is an ID to leave out of the search. "DAY" is found when only the
        ' night shift's ID is excluded.
        Assert.True(clsShift.IsExist_Shift("DAY", lNightID, typConnection))
        ' Excluding the day shift's own ID leaves no other row coded "DAY", so a record does not
        ' clash with itself.
        Assert.False(clsShift.IsExist_Shift("DAY", lDayID, typConnection))
        ' An empty history means none of the calls above logged a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedWorkCentreIsFoundWithItsPreferredShifts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDayID As Long = SaveWeekdayShift(typConnection, "DAY", #1/1/1900 8:00:00 AM#, #1/1/1900 4:30:00 PM#, 30)
        Dim lNightID As Long = SaveWeekdayShift(typConnection, "NIGHT", #1/1/1900 10:00:00 PM#, #1/1/1900 6:00:00 AM#, 30)
        ' NoShifts 1 and HoursDay 7.5 describe one shift a day; DirectHour is a fractional rate
        ' that must round-trip unchanged.
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 7.5, .DirectHour = 42.5}
        ' Only the day shift is attached, with preference 1; the night shift is deliberately left
        ' out for the negative check below.
        typCentre.PreferredShifts.Add(New cls_MFG_WorkCentreShift With {.ShiftID = lDayID, .Preference = 1})

        ' The insert fills typCentre.ID, which the read and the existence checks below rely on.
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        Dim typRead As cls_MFG_WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typCentre.ID, typConnection)

        Assert.Equal("Mixing", typRead.Description)
        Assert.Equal(42.5, typRead.DirectHour)
        ' The read fills _OrigDirectHour with the same value as DirectHour.
        Assert.Equal(42.5, typRead._OrigDirectHour)
        Dim bPreferred As Boolean = False
        ' This overload takes the read object and returns the preference through the ByRef
        ' bPreferred. It is True here because the day shift was saved with preference 1.
        Assert.True(clsWorkCentre.IsExist_ShiftInWorkCentre(typRead, lDayID, typConnection, bPreferred))
        Assert.True(bPreferred)
        ' This overload takes the centre's ID; the night shift was never linked, so it is not
        ' found.
        Assert.False(clsWorkCentre.IsExist_ShiftInWorkCentre(typCentre.ID, lNightID, typConnection))
        ' An excluded ID of 0 searches every work centre, so the code is found.
        Assert.True(clsWorkCentre.IsExist_MFG_WorkCentre("MIX1", 0, typConnection))
        ' Excluding the centre's own ID leaves no other "MIX1".
        Assert.False(clsWorkCentre.IsExist_MFG_WorkCentre("MIX1", typCentre.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Inserts a product row with the given code and returns its ID.</summary>
    Private Shared Function SeedProduct(typConnection As clsConnectionVars, sCode As String) As Long
        ' The code is written to both Code and LongDescription through one parameter, so a
        ' product's description equals its code in later checks.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        ' Identity is read straight after the insert, so it is the new product's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SavedFormulaKeepsItsLinesAndNewVersionsTakeTheDefault()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRaw1 As Long = SeedProduct(typConnection, "RAW1")
        Dim lRaw2 As Long = SeedProduct(typConnection, "RAW2")
        Dim lFinished As Long = SeedProduct(typConnection, "FIN")
        ' BaseQty 100 matches the component quantities below, 60 + 40 = 100.
        Dim typFirst As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        typFirst.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .MixHeading = YesNoType.Yes, .MixName = "Mix"})
        typFirst.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lRaw1, .Quantity = 60})
        typFirst.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 3, .ParentID = 1, .SortingPosition = 3, .ProductID = lRaw2, .Quantity = 40})
        ' IsDefault 1 marks the formula as the default for the finished product, checked against
        ' Product.FormulaID below.
        typFirst.FormulaProducts.Add(New cls_FML_FormulaProduct With {.ProductID = lFinished, .IsDefault = 1})

        Assert.True(clsFormula.InsertFML_Formula(typFirst, False, typConnection))
        ' Same code "PAINT" with DefaultEntry 1 again. The assertions show it is saved as version
        ' 2 and takes the default away from version 1.
        Dim typSecond As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint v2", .DefaultEntry = 1, .BaseQty = 100}
        typSecond.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lRaw1, .Quantity = 100})
        Assert.True(clsFormula.InsertFML_Formula(typSecond, False, typConnection))

        Dim typFirstRead As cls_FML_Formula = clsFormula.GetFML_Formula(typFirst.ID, typConnection, False, True)
        Dim typSecondRead As cls_FML_Formula = clsFormula.GetFML_Formula(typSecond.ID, typConnection, False, True)
        Assert.Equal(1, typFirstRead.Version)
        Assert.Equal(2, typSecondRead.Version)
        ' The first formula lost its default when the second, also marked default, was saved.
        Assert.Equal(0, typFirstRead.DefaultEntry)
        Assert.Equal(1, typSecondRead.DefaultEntry)
        ' The lines under the heading point at the heading's stored ID; the finished product now uses the formula.
        Dim dtLines As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [ParentID] FROM [FML_FormulaLine] WHERE [FormulaID] = " & typFirst.ID & " AND [ProductID] > 0").Tables(0)
        Assert.Equal(2, dtLines.Rows.Count)
        ' After the save, FormulaLines(0).ID holds the heading's stored ID, and the component's
        ' ParentID must equal it rather than the temporary 1.
        Assert.Equal(typFirst.FormulaLines(0).ID, CLng(dtLines.Rows(1)("ParentID")))
        ' The second formula has no formula products, so the finished product still points at the
        ' first formula.
        Assert.Equal(typFirst.ID, CLng(typConnection.dbcConnector.GetDataSet("SELECT [FormulaID] FROM [Product] WHERE [ID] = " & lFinished).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedBillOfMaterialsIsTheProductsDefaultWithItsComponents()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = SeedProduct(typConnection, "TABLE")
        Dim lLeg As Long = SeedProduct(typConnection, "LEG")
        Dim lTop As Long = SeedProduct(typConnection, "TOP")
        ' The first bill of materials for TABLE, marked as default.
        Dim typFirst As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' The top row, ID 1, is the product being built. The two component rows hang under it
        ' through ParentID 1, which is only the temporary ID in this array.
        typFirst.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                              New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True},
                              New cls_MFG_BOMProcess With {.ID = 3, .ParentID = 1, .SortingPosition = 3, .ProductID = lTop, .Quantity = 1, ._IsNew = True}}

        Assert.True(clsBOM.InsertMFG_BOM(typFirst, typConnection))
        Dim typSecond As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        ' A second bill for the same product with DefaultEntry 1 and no processes. The assertions
        ' show it becomes version 2 and the product's default.
        Assert.True(clsBOM.InsertMFG_BOM(typSecond, typConnection))

        Assert.Equal(2, clsBOM.GetBOMHeader(typSecond.ID, typConnection).Version)
        Assert.Equal(typSecond.ID, clsBOM.GetDefaultBOMID(lTable, typConnection))
        ' Saving the second default clears the flag on the first.
        Assert.Equal(0, clsBOM.GetBOMHeader(typFirst.ID, typConnection).DefaultEntry)
        ' The first bill still has its own three rows; the new version does not take them.
        Dim arrProcesses() As cls_MFG_BOMProcess = clsBOMProcess.GetBOMProcesses(typFirst.ID, typConnection)
        Assert.Equal(3, arrProcesses.Length)
        ' The components hang under the stored ID of the top row.
        Dim typLeg As cls_MFG_BOMProcess = arrProcesses.Single(Function(p) p.ProductID = lLeg)
        ' Processes(0).ID is read after the save, so ParentID must match the top row's stored ID
        ' rather than the temporary 1.
        Assert.Equal(typFirst.Processes(0).ID, typLeg.ParentID)
        ' 4D compares as a decimal, the type Quantity is checked against here.
        Assert.Equal(4D, typLeg.Quantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SavedProcedureIsIssuedWithItsLinesFinishedProductsAndHistory()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long = SeedProduct(typConnection, "RESIN")
        Dim lPaint As Long = SeedProduct(typConnection, "PAINT")
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        ' The formula needs an ID before the procedure can refer to it; it is saved with no lines.
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FML_StdComment] ([Code], [Description], [BlockText], [Active]) VALUES ('STIR', 'Stir well', 'Stir for ten minutes', 1)"))
        ' Identity right after the insert gives the standard comment's ID for the second procedure
        ' line.
        Dim lCommentID As Long = typConnection.dbcConnector.Identity
        ' A line's type is the ID of its PROCEDURE_LINE_TYPE parameter.
        Dim lProductType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection, ManageParameters.ReturnTypes.ID))
        Dim lStdCommentType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection, ManageParameters.ReturnTypes.ID))
        Dim lFreeCommentType As Long = CLng(clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection, ManageParameters.ReturnTypes.ID))
        Dim typProcedure As New cls_FML_Procedure With {.FormulaID = typFormula.ID, .Hours = 2, .Notes = "Mix in the big tank"}
        ' Each line fills only the fields its type uses: a product and quantity, a standard
        ' comment's ID, or its own description and block text.
        typProcedure.ProcedureLines = {New cls_FML_ProcedureLine With {.LineNumber = 1, .LineTypeID = lProductType, .ProductID = lResin, .Quantity = 60},
                                       New cls_FML_ProcedureLine With {.LineNumber = 2, .LineTypeID = lStdCommentType, .CommentID = lCommentID},
                                       New cls_FML_ProcedureLine With {.LineNumber = 3, .LineTypeID = lFreeCommentType, .Description = "Check the colour", .BlockText = "Against the standard card"}}
        ' UnitsPerHour 100 is checked on the stored finished-product row below.
        typProcedure.ProcedureFinProducts.Add(New cls_FML_ProcedureFinProduct With {.ProductID = lPaint, .UnitsPerHour = 100, .NumberOfPersons = 2})

        Assert.True(clsProcedure.InsertFML_Procedure(typProcedure, typConnection))
        Dim typRead As cls_FML_Procedure = clsProcedure.GetFML_Procedure(typProcedure.ID, typConnection)

        ' The first procedure of a formula is issue 1 and its default.
        Assert.Equal(1, typRead.IssueNo)
        Assert.Equal(YesNoType.Yes, typRead.DefaultEntry)
        ' The read also loads the linked formula, so its code is available.
        Assert.Equal("PAINT", typRead.Formula.Code)
        ' Each line shows what its type points at: the product, the standard comment or its own text.
        Dim arrLines() As cls_FML_ProcedureLine = clsProcedureLine.GetProcedureLinesStruct(typProcedure.ID, typConnection)
        ' The product line shows the product code. The standard-comment line shows the comment's
        ' code. The free comment has no code and gives an empty string.
        Assert.Equal({"RESIN", "STIR", ""}, arrLines.Select(Function(l) l._ReferenceCode).ToArray)
        ' The product line gives "RESIN" because SeedProduct stored the code as the description.
        ' The other two lines give the comment's description and the line's own text.
        Assert.Equal({"RESIN", "Stir well", "Check the colour"}, arrLines.Select(Function(l) l._ReferenceDesc).ToArray)
        ' A product line has no block text. The standard-comment line takes its block text from
        ' the comment row, and the free comment keeps its own.
        Assert.Equal({"", "Stir for ten minutes", "Against the standard card"}, arrLines.Select(Function(l) l._DisplayBlockText).ToArray)
        ' The filter is passed as a ready " WHERE ..." clause with the ID appended as text.
        Assert.Equal(100.0, clsProcedureFinProduct.GetFML_ProcedureFinProduct(" WHERE [ProcedureID] = " & typProcedure.ID, typConnection).UnitsPerHour)
        ' Inserting the procedure also writes a history row whose action is InsertedManual.
        Assert.Equal(CInt(eHistoryAction.InsertedManual), clsProcedureHistory.GetFML_ProcedureHistory(" WHERE [ProcedureID] = " & typProcedure.ID, typConnection).Action)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RoutingOfABillOfMaterialsIsCopiedWithItsNewVersion()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = SeedProduct(typConnection, "TABLE")
        Dim lLeg As Long = SeedProduct(typConnection, "LEG")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True},
                            New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .SortingPosition = 2, .ProductID = lLeg, .Quantity = 4, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        ' The routing is tied to the bill through BOMID; operations 10 and 20 are read back in
        ' that order.
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 3, .Notes = "Cut, then fix"}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Cut the legs", .ProductID = lLeg, .Quantity = 4, .SetupHours = 0.5, .FabricationHours = 1},
                                     New cls_MFG_RoutingOperation With {.OperationNo = 20, .OperationDesc = "Fix the top", .FabricationHours = 1.5}}

        Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))
        Dim typRead As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Assert.Equal(1, typRead.IssueNo)
        Assert.Equal({"Cut the legs", "Fix the top"}, typRead.OperationLines.Select(Function(o) o.OperationDesc).ToArray)
        ' As the first routing of the product's default bill, it becomes the product's default
        ' routing.
        Assert.Equal(typRouting.ID, clsRoutingDetail.GetProductDefaultRoutingID(lTable, typConnection))

        ' A new version of the BOM takes a copy of its routing.
        Dim lNewBOMID As Long = New clsBOM().CopyBOM(typBOM.ID, True, False, False, typConnection)
        Assert.NotEqual(0L, lNewBOMID)
        Assert.NotEqual(typBOM.ID, lNewBOMID)
        Assert.Equal(2, clsBOM.GetBOMHeader(lNewBOMID, typConnection).Version)
        ' After the copy the product's default routing is a different row, and the next lines
        ' check it belongs to the new bill.
        Dim lNewRoutingID As Long = clsRoutingDetail.GetProductDefaultRoutingID(lTable, typConnection)
        Assert.NotEqual(typRouting.ID, lNewRoutingID)
        Dim typCopy As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(lNewRoutingID, typConnection)
        Assert.Equal(lNewBOMID, typCopy.BOMID)
        ' The copy keeps the operation descriptions, in the same order.
        Assert.Equal({"Cut the legs", "Fix the top"}, typCopy.OperationLines.Select(Function(o) o.OperationDesc).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RoutingWithFractionalHoursIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = SeedProduct(typConnection, "TABLE")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        ' BudgetHours 2.5 and the operation's 0.5 and 1.5 are fractional values, so they would be
        ' written as "2,5", "0,5" and "1,5" if formatted with the current culture.
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 2.5}
        typRouting.OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Assemble", .SetupHours = 0.5, .FabricationHours = 1.5}}
        ' The culture is kept so it can be restored; it is set per thread.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as the decimal separator, so the save must not rely on the current
        ' culture's number formatting.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, typConnection))
        Finally
            ' Finally restores the culture even when the assert throws, so other code on this
            ' thread is unaffected.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' The read runs after the culture is restored, so only the save is exercised under de-DE.
        Dim typRead As cls_MFG_RoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(typRouting.ID, typConnection)
        Assert.Equal(2.5, typRead.BudgetHours)
        Assert.Equal({0.5}, typRead.OperationLines.Select(Function(o) o.SetupHours).ToArray)
        Assert.Equal({1.5}, typRead.OperationLines.Select(Function(o) o.FabricationHours).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RoutingDefaultMovesOnlyBetweenActiveRoutings()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTable As Long = SeedProduct(typConnection, "TABLE")
        Dim typBOM As New cls_MFG_BOM With {.Name = "TABLE", .ProductID = lTable, .DefaultEntry = 1}
        typBOM.Processes = {New cls_MFG_BOMProcess With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lTable, .Quantity = 1, ._IsNew = True}}
        Assert.True(clsBOM.InsertMFG_BOM(typBOM, typConnection))
        Dim arrRoutings(1) As cls_MFG_RoutingDetail
        For i As Integer = 0 To 1
            ' BudgetHours becomes 3 and then 4, and the notes are picked by index so each routing
            ' can be told apart by its Notes.
            arrRoutings(i) = New cls_MFG_RoutingDetail With {.BOMID = typBOM.ID, .BatchSize = 1, .BudgetHours = 3 + i, .Notes = {"By hand", "On the line"}(i)}
            arrRoutings(i).OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .OperationDesc = "Assemble", .FabricationHours = 1}}
            Assert.True(clsRoutingDetail.InsertMFG_RoutingDetail(arrRoutings(i), typConnection))
        Next

        ' The second routing, "On the line", becomes the bill's default.
        Assert.True(clsRoutingDetail.MakeRoutingDefault(arrRoutings(1).ID, typBOM.ID, typConnection))

        Assert.Equal("On the line", clsRoutingDetail.GetMFG_RoutingDetailDefault(typConnection, typBOM.ID).Notes)
        ' The default is not switched off while another routing is active; the other one is.
        Assert.False(clsRoutingDetail.SetRoutingActiveFlag(arrRoutings(1).ID, typBOM.ID, 1, False, typConnection))
        ' Trim drops trailing whitespace so EndsWith can match the key of the last logged message.
        Assert.EndsWith("clsRoutingDetail_2", typConnection.chlHandler.GetMessageHistory().Trim)
        ' The non-default routing can be switched off while the default stays active.
        Assert.True(clsRoutingDetail.SetRoutingActiveFlag(arrRoutings(0).ID, typBOM.ID, 0, False, typConnection))
        ' An inactive routing cannot become the default.
        Assert.False(clsRoutingDetail.MakeRoutingDefault(arrRoutings(0).ID, typBOM.ID, typConnection))
        Assert.EndsWith("clsRoutingDetail_3", typConnection.chlHandler.GetMessageHistory().Trim)
        ' The failed call left the default unchanged.
        Assert.Equal("On the line", clsRoutingDetail.GetMFG_RoutingDetailDefault(typConnection, typBOM.ID).Notes)
    End Sub

    <Fact>
    Public Sub UpdatedWorkCentreKeepsItsNewBinRanges()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' The description is changed in memory only; the update below must store it.
        typCentre.Description = "Mixing hall"
        ' The bins A01 to A09 of warehouse MAIN feed the work centre.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code]) VALUES ('MAIN')"))
        ' Each Identity is read straight after its insert: the warehouse here, then the two bins.
        Dim lWarehouseID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A01', @WarehouseID)", New Hashtable From {{"@WarehouseID", lWarehouseID}}))
        Dim lFromID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code], [WarehouseID]) VALUES ('A09', @WarehouseID)", New Hashtable From {{"@WarehouseID", lWarehouseID}}))
        Dim lToID As Long = typConnection.dbcConnector.Identity
        ' One range from bin A01 to bin A09 of warehouse MAIN, ranking 1, is added before the
        ' update, so the update must insert the new bin row.
        typCentre.BinLocations.Add(New cls_MFG_WorkCentreBins With {.WarehouseID = lWarehouseID, .Ranking = 1, .BinLocationFromID = lFromID, .BinLocationToID = lToID})

        Assert.True(clsWorkCentre.UpdateMFG_WorkCentre(typCentre, typConnection))

        Assert.Equal("Mixing hall", clsWorkCentre.GetMFG_WorkCentre(typCentre.ID, typConnection).Description)
        Dim typBins As cls_MFG_WorkCentreBins = clsWorkCentreBins.GetMFG_WorkCentreBins(" WHERE [WorkCentreID] = " & typCentre.ID, typConnection)
        ' The bin row was stored by UpdateMFG_WorkCentre, since the centre had no bins when it was
        ' inserted.
        Assert.Equal(lToID, typBins.BinLocationToID)
        ' The read fills the bin and warehouse codes from their IDs.
        Assert.Equal("A01", typBins._BinLocationFromCode)
        Assert.Equal("MAIN", typBins._WarehouseCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WorkCentreWithFractionalRatesIsSavedAndUpdatedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' DirectHour, HoursDay and EfficiencyPercent are fractional, so both the insert and the
        ' update run under a comma decimal separator.
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 7.5, .DirectHour = 42.5, .EfficiencyPercent = 87.5D}
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
            ' OverheadPerc is set only before the update, so its value checks the update path;
            ' DirectHour checks the insert.
            typCentre.OverheadPerc = 12.5
            Assert.True(clsWorkCentre.UpdateMFG_WorkCentre(typCentre, typConnection))
        Finally
            ' Restored in Finally, so a failing assert does not leave de-DE on the thread.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        Dim typRead As cls_MFG_WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typCentre.ID, typConnection)
        Assert.Equal(42.5, typRead.DirectHour)
        Assert.Equal(12.5, typRead.OverheadPerc)
        ' 87.5D compares as a decimal.
        Assert.Equal(87.5D, typRead.EfficiencyPercent)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ContainerIsSavedWithItsPartsAndListedForAFormula()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDrum As Long = SeedProduct(typConnection, "DRUM20")
        Dim lLid As Long = SeedProduct(typConnection, "LID")
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))
        ' Capacity 20; ProductID links the container to the drum product and Active is 1.
        Dim typContainer As New cls_FML_Container With {.Code = "D20", .Description = "20 litre drum", .Capacity = 20, .Type = "Drum", .ProductID = lDrum, .Active = 1}
        ' One part line: one LID per container.
        typContainer.ContainerLines = {New cls_FML_ContainerLine With {.ProductID = lLid, .Quantity = 1}}

        Assert.True(clsContainer.InsertFML_Container(typContainer, typConnection))
        ' The link row ties the formula to the container; it is what GetFormulaContainers lists
        ' below.
        Assert.True(clsFormulaContainer.InsertFML_FormulaContainer(New cls_FML_FormulaContainer With {.FormulaID = typFormula.ID, .ContainerID = typContainer.ID}, typConnection))

        ' The read returns ContainerLines filled, as the checks on length and product below show.
        Dim typRead As cls_FML_Container = clsContainer.GetFML_Container(typContainer.ID, typConnection, True)
        Assert.Equal(20D, typRead.Capacity)
        Assert.Equal(1, typRead.ContainerLines.Length)
        Assert.Equal(lLid, typRead.ContainerLines(0).ProductID)
        ' An excluded ID of 0 searches every container, so the code is found.
        Assert.True(clsContainer.IsExist_FML_ContainerCode("D20", 0, typConnection))
        ' One link was saved, so one row is listed for the formula.
        Dim dtContainers As DataTable = clsFormulaContainer.GetFormulaContainers(typFormula.ID, typConnection).Tables(0)
        Assert.Equal(1, dtContainers.Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormulaIsReadWithItsLinesAtTheirCurrentCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRaw1 As Long = SeedProduct(typConnection, "RAW1")
        Dim lRaw2 As Long = SeedProduct(typConnection, "RAW2")
        ' RAW1 gets three costs: 1.5 from the earliest effective date, 1.75 from a later one, and
        ' 9 from a date far in the future. RAW2 gets none.
        For Each oCost In {New With {.ProductID = lRaw1, .Date = #1/1/2020#, .Cost = 1.5D}, New With {.ProductID = lRaw1, .Date = #1/1/2021#, .Cost = 1.75D}, New With {.ProductID = lRaw1, .Date = #1/1/2099#, .Cost = 9D}}
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice]) VALUES (@ProductID, @Date, @Cost)",
                                                           New Hashtable From {{"@ProductID", oCost.ProductID}, {"@Date", oCost.Date}, {"@Cost", oCost.Cost}}))
        Next
        Dim typFormula As New cls_FML_Formula With {.Code = "PAINT", .Description = "Paint", .DefaultEntry = 1, .BaseQty = 100}
        ' Both lines are top level with no heading, so each product line is read back directly.
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 1, .TopLevel = 1, .SortingPosition = 1, .ProductID = lRaw1, .Quantity = 60})
        typFormula.FormulaLines.Add(New cls_FML_FormulaLine With {.ID = 2, .TopLevel = 1, .SortingPosition = 2, .ProductID = lRaw2, .Quantity = 40})
        Assert.True(clsFormula.InsertFML_Formula(typFormula, False, typConnection))

        ' This overload is called without the extra flags; the read still returns product codes
        ' and unit costs on the lines.
        Dim typRead As cls_FML_Formula = clsFormula.GetFML_Formula(typFormula.ID, typConnection)

        Assert.Equal(2, typRead.FormulaLines.Count)
        Dim typRaw1 As cls_FML_FormulaLine = typRead.FormulaLines.Single(Function(l) l.ProductID = lRaw1)
        ' CDec makes the comparison decimal to decimal, whatever numeric type Quantity has.
        Assert.Equal(60D, CDec(typRaw1.Quantity))
        Assert.Equal("RAW1", typRaw1._ProductCode)
        ' The cost in force today: the 2021 one, not the one to come; none for a product without costs.
        Assert.Equal(1.75D, typRaw1._UnitCost)
        ' RAW2 has no cost rows, so its unit cost reads as 0.
        Assert.Equal(0D, typRead.FormulaLines.Single(Function(l) l.ProductID = lRaw2)._UnitCost)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
