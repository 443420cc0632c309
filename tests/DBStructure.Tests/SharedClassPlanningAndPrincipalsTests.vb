''' <summary>
''' The shared classes: a device's events written into a driver's work diary,
''' planned batches moved to another shift, a group's preferences, principals and their products, each run from
''' its public calls on the stand-in.
''' </summary>
Public Class SharedClassPlanningAndPrincipalsTests

    ''' <summary>
    ''' Runs one SQL statement and returns the key the database reports for the last inserted row.
    ''' Callers that run an UPDATE ignore that return value.
    ''' </summary>
    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        ' Each value is bound to a positional name, @p0, @p1 and so on, in argument order. A
        ' statement may therefore use one name twice, as the product code and description inserts
        ' do with @p0.
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' A failed statement fails the test at once. The connector's last error message is passed
        ' as the assertion text, so the cause is visible without a debugger.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        ' This is read straight after the statement on the same connector, so it belongs to the
        ' row just inserted.
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub ADevicesLogOnIsWrittenIntoTheDriversWorkDiary()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The work diary statuses are kept for the process from the first database that read them.
        Dim fldStatuses = GetType(clsWorkDiaryStatusVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The work diary statuses are held in a static cache, and a view loaded by an earlier test
        ' would still point at that test's database. Clearing it first makes this test read the
        ' statuses it seeds.
        fldStatuses.SetValue(Nothing, Nothing)
        Try
            Dim lDriverID As Long
            ' Seeds the trip-planning data. It returns the time zone's key and hands back the
            ' driver's key through lDriverID, which is why lDriverID is declared without a value
            ' just above.
            Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
            ' The Entered status is fetched by its numeric field, not by key. The diary's StatusID
            ' is later compared against this value, so both must come from the same lookup.
            Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "WORK_DIARY_STATUS", eWorkDiaryStatus.Entered, ManageParameters.ReturnTypes.NumField1)
            ' The depot supplies the time zone. Through the depot the driver's UTC event times are
            ' turned into local diary times.
            Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name], [TimeZoneID]) VALUES ('BNE', 'Brisbane', @p0)", lTimeZoneID)
            ' Links the driver to the depot. Without this link the event has no local time zone to
            ' be placed by.
            Add(typConnection, "UPDATE [TMS_Driver] SET [DepotID] = @p0 WHERE [ID] = @p1", lDepotID, lDriverID)
            ' The fleet row supplies the RegistrationNo that the diary line later shows.
            Dim lFleetID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T1', '123ABC')")
            ' 20:07 UTC is 06:07 in Brisbane the next day: the diary's 06:00 line.
            Dim typEvent As New cls_TMS_DataEvent With {.DriverID = lDriverID, .FleetID = lFleetID, .EventType = eDataEventType.Logon, .StartTime = #3/1/2026 20:07#, .StartLocation = "Depot", .StartOdometer = 120500}

            ' Saving the logon event is what creates the diary and writes its line. No diary row
            ' is inserted directly, so the later reads depend entirely on this call. On failure,
            ' the handler's message history becomes the assertion text.
            Assert.True(clsDataEvent.SaveDataEvent(typEvent, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' The diary is looked up by the local date. Because the logon falls on the next day in
            ' local time, the UTC event lands on the following day's diary.
            Dim typDiary As cls_TMS_WorkDiary = clsWorkDiary.GetTMS_WorkDiary(lDriverID, "", #3/2/2026#, typConnection)
            ' The new diary is given the Entered status.
            Assert.Equal(lEnteredID, typDiary.StatusID)
            ' The diary holds one line per quarter hour of the local day: 24 × 4 = 96 lines,
            ' asserted next.
            Dim dtvLines As DataView = clsWorkDiaryLine.GetWorkDiaryLines(typDiary.ID, typDiary.DiaryDate, typConnection)
            Assert.Equal(96, dtvLines.Count)
            ' Filters the view down to lines marked with the logon's event type. This leaves the
            ' single line that the event wrote.
            dtvLines.RowFilter = "GPSLineType = " & CInt(eDataEventType.Logon)
            Assert.Equal(1, dtvLines.Count)
            ' The 06:07 local logon is rounded down to its quarter, the 06:00 line, and the view
            ' shows that line in local time.
            Assert.Equal(#3/2/2026 6:00#, CDate(dtvLines(0)("LineTime")))
            ' Kept in UTC.
            Assert.Equal(#3/1/2026 20:00#, CDate(typConnection.dbcConnector.GetDataTable("SELECT [LineTime] FROM [TMS_WorkDiaryLine] WHERE [GPSLineType] = @p0", New Hashtable From {{"@p0", CInt(eDataEventType.Logon)}}).Rows(0)(0)))
            ' The line carries the event's location and odometer, the fleet's registration and a
            ' working flag of 1, joined here into one string for a single comparison.
            Assert.Equal("Depot 120500 123ABC 1", dtvLines(0)("Location") & " " & dtvLines(0)("Odometer") & " " & dtvLines(0)("RegistrationNo") & " " & dtvLines(0)("WorkingFlag"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' The cache is cleared again in Finally, so a later test does not reuse statuses read
            ' from this test's database, even if an assertion above fails.
            fldStatuses.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ARestOfThreeQuartersMarksItsLastLineAsTheRestsEnd()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim fldStatuses = GetType(clsWorkDiaryStatusVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The same static status cache is cleared before the test and again in Finally, for the
        ' same reason as in the logon test.
        fldStatuses.SetValue(Nothing, Nothing)
        Try
            Dim lDriverID As Long
            Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
            Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name], [TimeZoneID]) VALUES ('BNE', 'Brisbane', @p0)", lTimeZoneID)
            Add(typConnection, "UPDATE [TMS_Driver] SET [DepotID] = @p0 WHERE [ID] = @p1", lDepotID, lDriverID)
            Dim lFleetID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T1', '123ABC')")
            ' A logon comes first, so the driver already has a diary for that day before the rest
            ' is saved.
            Assert.True(clsDataEvent.SaveDataEvent(New cls_TMS_DataEvent With {.DriverID = lDriverID, .FleetID = lFleetID, .EventType = eDataEventType.Logon, .StartTime = #3/1/2026 20:07#, .StartLocation = "Depot", .StartOdometer = 120500}, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' 06:30 to 07:15 in Brisbane: the 06:30, 06:45 and 07:00 lines are rest.
            Dim typRest As New cls_TMS_DataEvent With {.DriverID = lDriverID, .FleetID = lFleetID, .EventType = eDataEventType.EndRest, .StartTime = #3/1/2026 20:30#, .EndTime = #3/1/2026 21:15#, .StartLocation = "Gympie", .StartOdometer = 120560}

            Assert.True(clsDataEvent.SaveDataEvent(typRest, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' The rest falls on the same local day as the logon, so it is read from that day's
            ' diary.
            Dim typDiary As cls_TMS_WorkDiary = clsWorkDiary.GetTMS_WorkDiary(lDriverID, "", #3/2/2026#, typConnection)
            Dim dtvLines As DataView = clsWorkDiaryLine.GetWorkDiaryLines(typDiary.ID, typDiary.DiaryDate, typConnection)
            ' Only lines carrying the EndRest type are kept. The rest's other lines are not marked
            ' with it.
            dtvLines.RowFilter = "GPSLineType = " & CInt(eDataEventType.EndRest)
            ' Of the three rest lines, 06:30, 06:45 and 07:00, only the last carries the rest-end
            ' type. Exactly one time is expected.
            Assert.Equal({#3/2/2026 7:00#}, dtvLines.Cast(Of DataRowView).Select(Function(r) CDate(r("LineTime"))).ToArray())
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Cleared in Finally, whatever the outcome, so no other test inherits this database's
            ' statuses.
            fldStatuses.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub APlannedBatchIsMovedIntoAnotherDaysShift()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID, lShiftID As Long
        ' Seeds a batch card of 500 on a work centre and shift, handing back their keys through
        ' the two ByRef variables.
        Dim lCardID As Long = PlanningTests.SeedCardOnWorkCentre(typConnection, 500D, lWorkCentreID, lShiftID)
        ' The formula is tied to the card's own product by a subquery, so the batch card's product
        ' has a formula to move with.
        Add(typConnection, "INSERT INTO [FML_Formula] ([Code], [Description], [ProductID]) VALUES ('F1', 'Paint', (SELECT [ProductID] FROM [FML_BatchCard] WHERE [ID] = @p0))", lCardID)
        ' The card's 5 hours are planned on Monday's day shift; the planner moves them to Wednesday's.
        Add(typConnection, "INSERT INTO [FML_BatchCardPlan] ([BatchPlanHeaderID], [DependencyDepth], [BatchCardID], [WarehouseID], [TopMostMasterBatchID], [WorkCentreID], [ShiftID], [BatchDateTime], [ShiftStartDate], [DurationHours], [Quantity], [UOMID]) VALUES (0, 0, @p0, 3, 0, @p1, @p2, @p3, @p3, 5, 500, 0)",
            lCardID, lWorkCentreID, lShiftID, #1/4/2027 8:00:00 AM#)
        ' Builds the row shape that AddRowToBatchDetails reads: the plan's key and card, with the
        ' card's warehouse, formula, product and status. FMWorkCentreID is a constant 0 in every
        ' row.
        Dim dtvPlans As DataView = typConnection.dbcConnector.GetDataView("SELECT P.[ID], P.[BatchCardID], P.[TopMostMasterBatchID], BC.[WarehouseID], BC.[FormulaID], BC.[ProductID], 0 AS [FMWorkCentreID], BC.[StatusID] FROM [FML_BatchCardPlan] AS P INNER JOIN [FML_BatchCard] AS BC ON BC.[ID] = P.[BatchCardID]")
        ' The planning screen hosts the move and takes its wait cursor.
        Using frmHost As New Windows.Forms.Form
            ' The move code takes its application object from the handler. A real form is set here
            ' and disposed by the Using block once the move ends.
            typConnection.chlHandler.ApplicationObject = frmHost
            ' The batch set is created for moving existing plans, not for scheduling new ones.
            Dim typMove As New clsPlanMoveScheduledItems.clsBatchesToMove(eBatchSchedulingContents.MoveExistingPlans, typConnection)

            ' Adds the only plan row, so the move works on exactly one batch.
            Assert.True(typMove.AddRowToBatchDetails(dtvPlans(0), True, typConnection))
            ' The move is checked as possible before it is run, in the same order the planner
            ' uses.
            Assert.True(typMove.CanAnyPartsBeMoved(typConnection))
            ' Moves every added batch to the target day's shift on the same work centre.
            ' ForceIntoSingleShift keeps the whole batch together in one shift.
            Assert.True(typMove.MoveAllBatches(#1/6/2027#, lWorkCentreID, lShiftID, eBatchSchedulingType.ForceIntoSingleShift, typConnection), typConnection.chlHandler.GetMessageHistory())
        End Using

        Dim dtbPlans As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [BatchCardID], [ShiftStartDate], [BatchDateTime], [Quantity] FROM [FML_BatchCardPlan]")
        ' The move replaces the plan rather than adding a second one, so exactly one row remains.
        Assert.Equal(1, dtbPlans.Rows.Count)
        ' The day changes from Monday to Wednesday, but the shift start time of 8:00 stays the
        ' same.
        Assert.Equal(#1/6/2027 8:00:00 AM#, CDate(dtbPlans.Rows(0)("ShiftStartDate")))
        Assert.Equal(#1/6/2027 8:00:00 AM#, CDate(dtbPlans.Rows(0)("BatchDateTime")))
        ' The quantity is compared as a Double to three decimal places, so the column's numeric
        ' type does not affect the check.
        Assert.Equal(500.0, CDbl(dtbPlans.Rows(0)("Quantity")), 3)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AGroupsPreferencesGiveTheirDefaultAndWhetherHiddenOrMandatory()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Adds the AUTO_MANIFEST group name. Its key ties the field rows and preferences below to
        ' that group.
        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "AUTO_MANIFEST", 0)
        ' As the parameter screens do after an edit: the groups are read again.
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        ' Registers both fields under the group through NumField1. Code and Description both take
        ' @p0, so each field is described by its own name.
        For Each sField In {"NUM_DAYS_BEFORE_AUTO_MANIFEST", "UPDATE_CN_DEL_DATE"}
            Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', @p0, @p0, @p1, 1)", sField, lGroupID)
        Next
        ' This field defaults to 3 and is hidden.
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "NUM_DAYS_BEFORE_AUTO_MANIFEST", .DefaultID = 3, .Hide = DBConnector.YesNoType.Yes}, typConnection))
        ' This field defaults to 0 and is mandatory.
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "UPDATE_CN_DEL_DATE", .DefaultID = 0, .Mandatory = DBConnector.YesNoType.Yes}, typConnection))
        ' Reads the whole group's preferences once, by group name. The getters below answer from
        ' what was read here.
        Dim typDefaults As New clsDefaultValueVar(typConnection, "AUTO_MANIFEST")

        ' The stored default comes back as a Long.
        Assert.Equal(3L, typDefaults.GetValue_DefaultValue("NUM_DAYS_BEFORE_AUTO_MANIFEST"))
        ' The Boolean results are joined as text so hidden and mandatory are checked in one
        ' comparison: hidden, not mandatory.
        Assert.Equal("True False", typDefaults.GetValue_HideValue("NUM_DAYS_BEFORE_AUTO_MANIFEST") & " " & typDefaults.GetValue_MandatoryValue("NUM_DAYS_BEFORE_AUTO_MANIFEST"))
        Assert.Equal("False True", typDefaults.GetValue_HideValue("UPDATE_CN_DEL_DATE") & " " & typDefaults.GetValue_MandatoryValue("UPDATE_CN_DEL_DATE"))
        ' A preference the group lacks gives 0 and neither.
        Assert.Equal(0L, typDefaults.GetValue_DefaultValue("CREATE_NUM_DAYS_IN_ADVANCE"))
        ' A preference missing from the group also reads as not hidden.
        Assert.False(typDefaults.GetValue_HideValue("CREATE_NUM_DAYS_IN_ADVANCE"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalIsSavedForItsDebtorFoundByItAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A bare debtor row. Its key is the CustomerID that the principal is saved against.
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D100', 'Acme Foods')")

        ' Free storage days of 7 are the value read back and then changed below.
        Assert.True(clsPrincipal.InsertPrincipal(New cls_WMS_Principal With {.CustomerID = lDebtorID, .FreeStorageDays = 7}, typConnection))
        ' The principal's key is found from the debtor's key, and must be a positive key.
        Dim lPrincipalID As Long = clsPrincipal.GetPrincipalID(lDebtorID, typConnection)
        Assert.True(lPrincipalID > 0)
        ' The reverse lookup, from principal to debtor, returns the same debtor.
        Assert.Equal(lDebtorID, clsPrincipal.GetDebtorID(lPrincipalID, typConnection))
        Assert.True(clsPrincipal.IsExist_Principal(lDebtorID, typConnection))
        ' The principal is also found through the debtor's code.
        Assert.Equal(lPrincipalID, clsPrincipal.GetPrincipal_ByDebtorCode(typConnection, "D100"))
        ' The condition is a raw SQL WHERE clause on debtor columns. The leading space is part of
        ' the text passed in.
        Dim typPrincipal As cls_WMS_Principal = clsPrincipal.GetPrincipalByDebtor(" WHERE [DebtorName] = 'Acme Foods'", typConnection)
        Assert.Equal(lPrincipalID, typPrincipal.ID)
        Assert.Equal(7, typPrincipal.FreeStorageDays)

        ' Only the free storage days change. The rest of the record that was read is saved back as
        ' it stands.
        typPrincipal.FreeStorageDays = 14
        ' Saves the changed record over the existing principal.
        Assert.True(clsPrincipal.UpdatePrincipal(typPrincipal, typConnection))
        ' Reads the principal by its own key with the last argument set to True, and sees the new
        ' value.
        Assert.Equal(14, clsPrincipal.GetPrincipal(typConnection, lPrincipalID, True).FreeStorageDays)
        ' A debtor with no principal, or no code at all, gives none.
        Assert.False(clsPrincipal.IsExist_Principal(lDebtorID + 1, typConnection))
        ' A blank debtor code finds no principal and returns 0.
        Assert.Equal(0L, clsPrincipal.GetPrincipal_ByDebtorCode(typConnection, " "))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APrincipalsIdleProductsAreDeactivatedAndTheRestOnRequest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Principal 4's soap has stock, its rice is on an entered customer order, its salt has neither.
        Dim lEnteredID As Long = TestDatabase.AddParam(typConnection, "CUSTOMER_ORDER_STATUS", "ENTERED", eCustOrdPhysicalStatus.Entered)
        ' Keeps the product keys in insert order: SOAP, RICE, SALT.
        Dim lIDs As New List(Of Long)
        For Each sCode In {"SOAP", "RICE", "SALT"}
            ' All three products belong to principal 4 and start active.
            lIDs.Add(Add(typConnection, "INSERT INTO [Product] ([Code], [LongDescription], [PrincipalID], [Active]) VALUES (@p0, @p0, 4, 1)", sCode))
        Next
        ' Only SOAP has stock on hand, 10 in warehouse 2.
        Add(typConnection, "INSERT INTO [WMS_ProdWH] ([ProductID], [WarehouseID], [PrincipalID], [SOHQty]) VALUES (@p0, 2, 4, 10)", lIDs(0))
        ' The order's status is the ENTERED parameter seeded above. That status is what counts
        ' RICE as in use.
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [PrincipalID], [OperationalStatusID]) VALUES ('CO1', 4, @p0)", lEnteredID)
        ' RICE is the only product on the order.
        Add(typConnection, "INSERT INTO [CustomerOrderLine] ([CustomerOrderID], [ProductID]) VALUES (@p0, @p1)", lOrderID, lIDs(1))
        ' Lists the codes of active products in key order as one comma-separated string, reread
        ' from the database on every call.
        Dim fnActive = Function() String.Join(",", typConnection.dbcConnector.GetDataTable("SELECT [Code] FROM [Product] WHERE [Active] = 1 ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))

        ' Principal 4 has active products, and principal 5 owns none.
        Assert.True(clsPrincipal.HasActiveProducts(4, typConnection))
        Assert.False(clsPrincipal.HasActiveProducts(5, typConnection))
        ' Deactivates only the products with neither stock nor an entered order line. Here that is
        ' SALT alone, leaving SOAP and RICE.
        Assert.True(clsPrincipal.DeactivateInactiveProducts(4, typConnection))
        Assert.Equal("SOAP,RICE", fnActive())
        ' Deactivates the rest of the principal's products regardless of stock or orders, so none
        ' stay active.
        Assert.True(clsPrincipal.DeactivateAllProducts(4, typConnection))
        Assert.Equal("", fnActive())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnExtraChargeIsFoundByCodeIDAndItsInternalPricingCodeAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Each charge's pricing code names its internal pricing code in NumField10: the fuel levy applies to the
        ' minimum charge, and the transport minimum attracts the fuel levy.
        Dim lIDs As New List(Of Long)
        ' Two rounds, one per internal pricing code. The first round, with lIDs still empty,
        ' builds FUEL and the second builds MIN.
        For Each eInternal In {ICS_Enums.eInternalPricingCodes.FuelLevy, ICS_Enums.eInternalPricingCodes.TransportConMin}
            ' The internal pricing code's parameter carries the enum value. GetExtraCharge_ENum
            ' finds the charge through it.
            Dim lInternalID As Long = TestDatabase.AddParam(typConnection, "INTERNAL_PRICING_CODE", eInternal.ToString, eInternal)
            ' The pricing code points at the internal code's key through NumField10.
            Dim lPricingID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField10]) VALUES ('PRICING_CODE', @p0, @p0, @p1)", eInternal.ToString, lInternalID)
            ' FUEL applies to the minimum charge but takes no fuel levy itself. MIN takes the fuel
            ' levy but does not apply to the minimum.
            Dim typCharge As New cls_ExtraCharge With {.Code = If(lIDs.Count = 0, "FUEL", "MIN"), .Description = eInternal.ToString, .PricingCodePID = lPricingID,
                .ApplyToMinimum = If(lIDs.Count = 0, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No), .ApplyFuelLevy = If(lIDs.Count = 0, DBConnector.YesNoType.No, DBConnector.YesNoType.Yes)}
            Assert.True(clsExtraCharge.InsertExtraCharge(typCharge, typConnection))
            lIDs.Add(typCharge.ID)
        Next

        Assert.Equal("FUEL", clsExtraCharge.GetExtraCharge_ENum(ICS_Enums.eInternalPricingCodes.FuelLevy, typConnection).Code)
        ' True because the charge whose internal code is the fuel levy was saved applying to the
        ' minimum.
        Assert.True(clsExtraCharge.Is_FuelLevy_ApplyToMin(typConnection))
        ' True because the transport minimum's charge was saved taking the fuel levy.
        Assert.True(clsExtraCharge.Is_TransportConMin_ApplyFuelLevy(typConnection))
        Assert.Equal(lIDs(1), clsExtraCharge.GetExtraCharge_Code("MIN", typConnection).ID)
        ' The lookup takes a raw WHERE clause and returns only the key.
        Assert.Equal(lIDs(0), clsExtraCharge.GetExtraChargeID(" WHERE [Code] = 'FUEL'", typConnection))
        Assert.True(clsExtraCharge.IsExist_ExtraCharge("FUEL", typConnection))
        ' Passing the charge's own key excludes that record from the check, so its own code is not
        ' a duplicate of itself.
        Assert.False(clsExtraCharge.IsExist_ExtraCharge("FUEL", typConnection, lIDs(0)))

        ' Read by key, changed and saved. GetExtraCharge_Condition then rereads it with a raw
        ' WHERE clause.
        Dim typFuel As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_ID(lIDs(0), typConnection)
        typFuel.Description = "Fuel levy"
        Assert.True(clsExtraCharge.UpdateExtraCharge(typFuel, typConnection))
        ' The key is concatenated into the SQL text, not passed as a parameter.
        Assert.Equal("Fuel levy", clsExtraCharge.GetExtraCharge_Condition(" WHERE [ID] = " & lIDs(0), typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AShiftMadeUnavailableOnADayIsRefusedWithItsReason()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A shift with no date adjustment. Its key is what the unavailable day is recorded
        ' against.
        Dim lShiftID As Long = Add(typConnection, "INSERT INTO [Shift] ([Code], [Name], [ReportingDateAdjust]) VALUES ('DAY', 'Day shift', 0)")
        ' The reason's code and description are what a refused shift reports.
        Dim lReasonID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNAVAILABLE_REASON', 'HOLIDAY', 'Public holiday')")
        ' Builds a fresh but identical record on each call, so the insert and the existence check
        ' do not share one object.
        Dim fnDay = Function() New cls_UnavailableDates With {.WarehouseID = 0, .WorkCentreID = 4, .ShiftID = lShiftID, .UnavailReasonID = lReasonID, .DateDayUnavail = #1/26/2027#, .Active = 1, .TypeID = e_UnavailableDateType.FML}
        ' The day is recorded for warehouse 0, work centre 4 and the new shift only.
        Assert.True(clsUnavailableDates.Insert_UnavailableDates(fnDay(), typConnection))

        Assert.True(clsUnavailableDates.IsExist_UnavailableDate(fnDay(), typConnection))
        Dim sCode As String = "", sText As String = ""
        ' Not available on the recorded day at work centre 4. The reason's code and text come back
        ' through the two ByRef strings.
        Assert.False(clsUnavailableDates.IsShiftAvailable(#1/26/2027#, 0, 4, lShiftID, typConnection, e_UnavailableDateType.FML, sCode, sText))
        ' The code and description from the reason parameter are joined with a space.
        Assert.Equal("HOLIDAY Public holiday", sCode & " " & sText)
        ' The next day has no record, so the same shift is available.
        Assert.True(clsUnavailableDates.IsShiftAvailable(#1/27/2027#, 0, 4, lShiftID, typConnection, e_UnavailableDateType.FML))
        ' A different work centre is not affected by work centre 4's record.
        Assert.True(clsUnavailableDates.IsShiftAvailable(#1/26/2027#, 0, 5, lShiftID, typConnection, e_UnavailableDateType.FML))
        ' With zeros for every filter the count still finds the one record for that day.
        Assert.Equal(1, clsUnavailableDates.Get_UnavailableDateCount(#1/26/2027#, e_UnavailableDateType.FML, 0, 0, 0, 0, typConnection))
        ' The planner's list of every unavailable day: the 26th stops the shift at that work centre only.
        Dim sdUnavailable = clsUnavailableDates.Get_AllUnavailableDates(typConnection)
        ' Receives the key of the matching unavailable day through ByRef.
        Dim lDayID As Long
        ' For work centre 4 this returns False and hands back the key of that day's record.
        Assert.False(clsUnavailableDates.ThisDayUnavailable(#1/26/2027#, 0, 4, New cls_Shift With {.ID = lShiftID}, sdUnavailable, typConnection, lDayID))
        ' The key handed back reads back as that same record.
        Assert.Equal(lDayID, clsUnavailableDates.Get_UnavailableDate(lDayID, typConnection).ID)
        ' For work centre 5 this returns True.
        Assert.True(clsUnavailableDates.ThisDayUnavailable(#1/26/2027#, 0, 5, New cls_Shift With {.ID = lShiftID}, sdUnavailable, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APartysNumbersAreListedByTypeAndItsDefaultPicked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Sender/receiver 7 has a mobile, a default telephone and a fax; sender/receiver 8 a telephone.
        For Each oRow In {New Object() {7, 31, "0400 111 222", 0}, New Object() {7, 32, "02 9999 0000", 1}, New Object() {7, 33, "02 9999 0001", 0}, New Object() {8, 32, "03 8888 0000", 1}}
            ' All rows use the SENDERRECEIVER reference type. Columns 1 to 3 of each array become
            ' the type, number and default flag.
            Add(typConnection, "INSERT INTO [Telephone] ([ReferenceID], [ReferenceType], [TelephoneTypeID], [TelephoneNo], [IsDefault]) VALUES (@p0, @p1, @p2, @p3, @p4)", oRow(0), CInt(ReferenceType.SENDERRECEIVER), oRow(1), oRow(2), oRow(3))
        Next

        ' The three rows of sender/receiver 7 are returned, and sender/receiver 8's row is left
        ' out.
        Assert.Equal(3, clsTelephone.GetTelephone(typConnection, ReferenceType.SENDERRECEIVER, 7).Tables(0).Rows.Count)
        ' Filtering by type leaves only the one row of type 31. Assert.Single fails if there are
        ' more.
        Assert.Equal("0400 111 222", Assert.Single(clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SENDERRECEIVER, 7, 31)).TelephoneNo)
        ' Joins the type-31 and type-32 rows into one array, so the default is picked from a mixed
        ' list.
        Dim typNumbers() As cls_Telephone = clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SENDERRECEIVER, 7, 31).Concat(clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SENDERRECEIVER, 7, 32)).ToArray()
        ' Picks the Telephone-type number flagged as default, which is the type-32 row with
        ' IsDefault 1.
        Assert.Equal("02 9999 0000", clsTelephone.GetDefaultPhoneFax(typNumbers, TelephoneType.Telephone, typConnection))
        ' None of them is the default when none is marked so.
        Assert.Equal("", clsTelephone.GetDefaultPhoneFax(typNumbers.Take(1).ToArray(), TelephoneType.Telephone, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
