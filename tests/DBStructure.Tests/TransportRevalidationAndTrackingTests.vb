''' <summary>Transport jobs on the stand-in database: devices' pallet counts, revalidated diaries and trip plans, odometer corrections, manifest lines and fleet totals, GPS matching, SMS requests, trip plans sharing a manifest and the report designer's query.</summary>
Partial Public Class TransportRevalidationAndTrackingTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        ' For example, passing a manifest ID and then a fleet ID binds @p0 to the manifest and @p1
        ' to the fleet; with no values the table stays empty.
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The null-conditional gives Nothing as the failure message when the connector holds no
        ' exception.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Runs a SELECT and flattens it, with fields joined by "|" and rows by ";". An empty result
    ''' gives "", and a DBNull field prints as nothing, so a null between two fields shows as "||".
    ''' </summary>
    Private Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Dim dtbRows As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)
        ' The SQL goes into the failure message so that a bad query names itself.
        Assert.True(dtbRows IsNot Nothing, sSQL & " " & typConnection.dbcConnector.GetErrorException()?.Message)
        Return String.Join(";", dtbRows.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>
    ''' Files two queued device counts: one for consignment 5 with transfer PT1, which already has a
    ''' record, and one for consignment 6 with PT2, which has none.
    ''' </summary>
    <Fact>
    Public Sub DevicesPalletCountsAreFiledOnceAConsignmentsTransferAndOverwriteTheCountOnFile()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPallet As New cls_TMS_ConsignmentPallet With {.ConsignmentID = 5, .PalletCompanyID = 2, .QtyIn = 10, .PalletTransferNo = "PT1"}
        Assert.True(clsTMS_ConsignmentPallet.InsertTMS_ConsignmentPallet(typPallet, typConnection))
        ' The record is read again by its transfer number, which is how the inserted row's ID is
        ' found for the update.
        typPallet = clsTMS_ConsignmentPallet.GetTMS_ConsignmentPallet(" WHERE [PalletTransferNo] = 'PT1'", typConnection)
        typPallet.QtyOut = 4
        Assert.True(clsTMS_ConsignmentPallet.UpdateTMS_ConsignmentPallet(typPallet, typConnection))
        ' Every queued row shares PalletCompanyID 2, QtyExchange 1 and LastUserID 9; the other
        ' fields are bound on each call.
        Dim sQueue As String = "INSERT INTO [PDA_ConsignmentPalletQueue] ([PDAUID], [ConsignmentID], [PalletCompanyID], [QtyIn], [QtyOut], [PalletTransferNo], [QtyExchange], [LastUserID]) VALUES (@p0, @p1, 2, @p2, @p3, @p4, 1, 9)"
        ' The first device's 12 in and 6 out land on consignment 5's PT1 record; the expected 12,
        ' not 10 + 12 = 22, shows the count on file is overwritten, not added to.
        Add(typConnection, sQueue, "dev-1", 5, 12, 6, "PT1")
        Add(typConnection, sQueue, "dev-2", 6, 3, 0, "PT2")
        ' The user is set to 1 before processing, while the queued rows carry user 9; the check
        ' below expects 1 again afterwards.
        typConnection.chlHandler.UserID = 1
        Dim clsQueue As New clsTMS_ConsignmentPallet
        Dim iComplete As Integer = 0
        ' Counts the ProcessingComplete events; one is expected for the whole run over two rows.
        AddHandler clsQueue.ProcessingComplete, Sub(oSender, e) iComplete += 1

        clsQueue.ProcessPDAConsignmentPalletQueue(typConnection)

        ' Ordered by consignment: the updated PT1 record, then a new record for consignment 6
        ' built from the second queued row.
        Assert.Equal("5|12|6|1|PT1;6|3|0|1|PT2", Rows(typConnection, "SELECT [ConsignmentID], [QtyIn], [QtyOut], [QtyExchange], [PalletTransferNo] FROM [TMS_ConsignmentPallet] ORDER BY [ConsignmentID]"))
        ' The queue is expected to be empty once it has been processed.
        Assert.Equal("", Rows(typConnection, "SELECT [ID] FROM [PDA_ConsignmentPalletQueue]"))
        Assert.Equal(1, typConnection.chlHandler.UserID)
        Assert.Equal(1, iComplete)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A driver's diary of the day with the quarter hours from 06:00 to 20:00 marked as work; returns its ID.</summary>
    Private Shared Function AddFourteenHourDiary(typConnection As clsConnectionVars, lDriverID As Long, lTimeZoneID As Long, dteDay As Date) As Long
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = dteDay, .TimeZoneID = lTimeZoneID}
        ' Quarter 0 is midnight and quarter 95 is 23:45, giving 96 lines for the day.
        For iQuarter As Integer = 0 To 95
            ' Quarters 24 to 79 make 56 quarters, from 24 × 15 = 360 minutes (06:00) up to 80 × 15
            ' = 1200 minutes (20:00): fourteen hours of work.
            typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = dteDay.AddMinutes(15 * iQuarter), .WorkingFlag = If(iQuarter >= 24 AndAlso iQuarter < 80, 1, 0)})
        Next
        ' The insert fills in typDiary.ID, which is the value returned.
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        Return typDiary.ID
    End Function

    ''' <summary>
    ''' Edits one diary and checks that the revalidation it starts reaches the driver's diaries
    ''' within the next fortnight and no further.
    ''' </summary>
    <Fact>
    Public Sub EditedDiaryRevalidatesTheDriversDiariesOfTheNextFortnightAndFlagsTheirBreach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' _dtvView is a Shared field of the reason class; it is set to Nothing here and again in
        ' Finally, so a value held from one test's database is not used with another's.
        Dim fldReasons As Reflection.FieldInfo = GetType(clsFatigueReasonVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldReasons.SetValue(Nothing, Nothing)
        Try
            Dim lDriverID As Long
            ' SeedTripPlanning returns the time zone's ID and fills in lDriverID through its ByRef
            ' argument.
            Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
            ' GetID looks up the parameter by the enum value kept in its NumField1 and returns the
            ' parameter's ID.
            Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
            Dim lReasonID As Long = clsParamVar.GetID(typConnection, "FATIGUE_REASON", eFatigueReason.OverMaxWorkHours, ManageParameters.ReturnTypes.NumField1)
            ' The only rule: in 24 hours at most 12 of work, with MinTotalRest and
            ' MinRestBlockLength both 7.
            Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
            ' The edited diary has no lines; it is only the starting point from which the
            ' following diaries are revalidated.
            Dim typEdited As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = #2026-03-02#, .TimeZoneID = lTimeZoneID}
            Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typEdited, typConnection))
            ' One diary falls on the day after the edited one, inside the fortnight; the other
            ' falls eighteen days on, outside it.
            Dim lNextID As Long = AddFourteenHourDiary(typConnection, lDriverID, lTimeZoneID, #2026-03-03#)
            Dim lLaterID As Long = AddFourteenHourDiary(typConnection, lDriverID, lTimeZoneID, #2026-03-20#)

            clsWorkDiary.DoRevalidate(typEdited, typConnection)
            ' DoRevalidate does its work on a thread kept in the private Shared _thrReValidate;
            ' Join waits for it, or else the checks below would race it.
            CType(GetType(clsWorkDiary).GetField("_thrReValidate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread).Join()

            ' The next day's breach is on its 18:00 quarter hour (08:00 UTC), the first past twelve hours of work; the diary past the fortnight is not looked at.
            Assert.Equal("1|0;0|0", Rows(typConnection, "SELECT [BreachFlag], [CompBreachFlag] FROM [TMS_WorkDiary] WHERE [ID] IN (" & lNextID & ", " & lLaterID & ") ORDER BY [ID]"))
            ' LineTime is kept in UTC and formatted with SQLite's strftime; exactly one line
            ' across both diaries is flagged, and it carries the OverMaxWorkHours reason's ID.
            Assert.Equal("2026-03-03 08:00|" & lReasonID, Rows(typConnection, "SELECT strftime('%Y-%m-%d %H:%M', [LineTime]), [ReasonID] FROM [TMS_WorkDiaryLine] WHERE [BreachFlag] = 1"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            fldReasons.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub RevalidatedDiaryThatNowKeepsTheRulesLosesItsEarlierBreachFlags()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim fldReasons As Reflection.FieldInfo = GetType(clsFatigueReasonVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldReasons.SetValue(Nothing, Nothing)
        Try
            Dim lDriverID As Long
            Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
            Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
            Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
            Dim typEdited As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = #2026-03-02#, .TimeZoneID = lTimeZoneID}
            Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typEdited, typConnection))
            ' The next day's diary has fourteen hours of work, flagged as a breach; the driver then corrects it to eight.
            Dim lNextID As Long = AddFourteenHourDiary(typConnection, lDriverID, lTimeZoneID, #2026-03-03#)
            ' Both breach flags are set by hand, as an earlier validation of the fourteen hours
            ' would have left them.
            Add(typConnection, "UPDATE [TMS_WorkDiary] SET [BreachFlag] = 1, [CompBreachFlag] = 1 WHERE [ID] = @p0", lNextID)
            ' The previous test shows 08:00 UTC as 18:00 local, so 04:00 UTC is 14:00 local;
            ' clearing work from there leaves 06:00 to 14:00, which is eight hours.
            Add(typConnection, "UPDATE [TMS_WorkDiaryLine] SET [WorkingFlag] = 0 WHERE [WorkDiaryID] = @p0 AND [LineTime] >= '2026-03-03 04:00'", lNextID)

            clsWorkDiary.DoRevalidate(typEdited, typConnection)
            ' This waits for the background revalidation in the same way as the previous test.
            CType(GetType(clsWorkDiary).GetField("_thrReValidate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread).Join()

            ' Both flags back at 0 show that revalidation clears flags as well as setting them.
            Assert.Equal("0|0", Rows(typConnection, "SELECT [BreachFlag], [CompBreachFlag] FROM [TMS_WorkDiary] WHERE [ID] = " & lNextID))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            fldReasons.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub SavedTripPlanRevalidatesTheDriversProposedTripsOfTheNextFortnight()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim fldReasons As Reflection.FieldInfo = GetType(clsFatigueReasonVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldReasons.SetValue(Nothing, Nothing)
        Try
            Dim lDriverID As Long
            Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
            Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
            Dim lReasonID As Long = clsParamVar.GetID(typConnection, "FATIGUE_REASON", eFatigueReason.OverMaxWorkHours, ManageParameters.ReturnTypes.NumField1)
            Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
            ' The driver's time comes from the home depot.
            Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name], [TimeZoneID]) VALUES ('BNE', 'Brisbane', @p0)", lTimeZoneID)
            Add(typConnection, "UPDATE [TMS_Driver] SET [DepotID] = @p0 WHERE [ID] = @p1", lDepotID, lDriverID)
            ' GetValue with ReturnTypes.ID gives the Proposed status's parameter ID, which every
            ' plan is saved with.
            Dim lProposedID As Long = CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, ManageParameters.ReturnTypes.ID))
            Dim lstPlanIDs As New List(Of Long)
            ' The plan being saved, then fourteen hours' driving without a break two days on, and again past the fortnight.
            For Each dteStart As Date In {#3/2/2026 6:00:00 AM#, #3/4/2026 6:00:00 AM#, #3/20/2026 6:00:00 AM#}
                ' Each plan runs fourteen hours, from 06:00 to 20:00 local, two hours past the
                ' rule's twelve.
                Dim typPlan As New cls_TMS_TripPlan With {.DriverID = lDriverID, .TimeZoneID = lTimeZoneID, ._DriverTimeZoneID = lTimeZoneID, .EstStartDateTime = dteStart, .EstFinishDateTime = dteStart.AddHours(14), .StatusID = lProposedID}
                ' Both lines start out complying, so any 0 found afterwards was set by the
                ' validation.
                typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = dteStart, .Location = "Depot", .CompliesFlag = 1, .CompCompliesFlag = 1})
                typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = dteStart.AddHours(14), .Location = "Rockhampton", .CompliesFlag = 1, .CompCompliesFlag = 1})
                Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))
                lstPlanIDs.Add(typPlan.ID)
            Next

            clsTripPlan.DoOtherTripPlanValidation(clsTripPlan.GetTMS_TripPlan(lstPlanIDs(0), typConnection), typConnection)
            ' Validation starts from the first plan as read back from the database and runs on the
            ' thread kept in _thrValidateTrips, which is joined before checking.
            CType(GetType(clsTripPlan).GetField("_thrValidateTrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread).Join()

            ' The breach (18:00) is put on the next line after it, the arrival at 20:00 (10:00 UTC).
            Assert.Equal("0|0;1|0;0|0", Rows(typConnection, "SELECT [PlanBreachFlag], [PlanCompBreachFlag] FROM [TMS_TripPlan] ORDER BY [ID]"))
            ' Only one line in all three plans is left not complying, on the second plan, and it
            ' carries the OverMaxWorkHours reason's ID.
            Assert.Equal(lstPlanIDs(1) & "|2026-03-04 10:00|" & lReasonID, Rows(typConnection, "SELECT [TripPlanID], strftime('%Y-%m-%d %H:%M', [LineTime]), [ReasonID] FROM [TMS_TripPlanEstLine] WHERE [CompliesFlag] = 0"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            fldReasons.SetValue(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Corrects an odometer reading that was too high and checks that the readings after it become
    ''' confirmed and that the vehicle takes the latest one.
    ''' </summary>
    <Fact>
    Public Sub CorrectedOdometerReadingConfirmsTheLaterReadingsItNowPrecedesAndMovesTheFleetOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The OdometerInstall type is used for the vehicle and for both readings.
        Dim lManualID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID}
        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        ' Each pair gives days from today and kilometres: 1600 three days on, then 1500 five days
        ' on.
        For Each oReading In {({3, 1600}), ({5, 1500})}
            Assert.True(clsOdometerReading.InsertTMS_OdometerReading(New cls_TMS_OdometerReading With {.FleetID = typFleet.ID, .ReadDate = Today.AddDays(oReading(0)), .IndicatedOdomKms = oReading(1), .ActualOdomKms = oReading(1), .TypeID = lManualID}, typConnection))
        Next
        ' 1500 after 1600 is kept unconfirmed; the 1600 is then found to have been 1400.
        Dim typWrong As cls_TMS_OdometerReading = clsOdometerReading.GetTMS_OdometerReading(" WHERE [ActualOdomKms] = 1600", typConnection)
        ' Indicated and actual both go to 1400, so the readings now climb 1000, 1400, 1500.
        typWrong.IndicatedOdomKms = 1400
        typWrong.ActualOdomKms = 1400

        Assert.True(clsOdometerReading.UpdateTMS_OdometerReading(typWrong, typConnection))

        ' Three rows come back though only two were inserted, so the 1000 row comes from the
        ' vehicle's insert; after the update every reading is confirmed.
        Assert.Equal("1000|1;1400|1;1500|1", Rows(typConnection, "SELECT [ActualOdomKms], [Confirmed] FROM [TMS_OdometerReading] ORDER BY [ReadDate]"))
        ' The vehicle's actual odometer takes the latest reading, 1500.
        Assert.Equal(1500L, clsFleet.GetFleet(typFleet.ID, typConnection).OdometerActual)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A line on manifest 5 for an item with the barcode, in the tracking status given; returns its ID.</summary>
    Private Shared Function AddManifestLine(typConnection As clsConnectionVars, sBarcode As String, lStatusID As Long) As Long
        ' Each line gets its own item line holding the barcode; the manifest line ties it to
        ' consignment 1 on manifest 5.
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ItemNo], [Items], [Barcode]) VALUES (1, 1, @p0)", sBarcode)
        Return Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [LineStatusID]) VALUES (5, 1, @p0, @p1)", lItemID, lStatusID)
    End Function

    <Fact>
    Public Sub ManifestLinesAreMarkedNotifiedOnlyFromScheduledAndTakeTheirGPSStatusAndChargeMethod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' TRACKING_STATUS keeps its number in NumField1: 1 and 15 may be notified, 4 is notified, 2 has gone on.
        Dim lstStatusIDs As List(Of Long) = {1, 15, 4, 2}.Select(Function(i) clsParamVar.GetID(typConnection, "TRACKING_STATUS", i, ManageParameters.ReturnTypes.NumField1)).ToList()
        ' Lines are made with the statuses at indexes 0, 1 and 3, which hold numbers 1, 15 and 2;
        ' index 2, number 4, is kept as the status expected after the call.
        Dim lstLineIDs As List(Of Long) = {0, 1, 3}.Select(Function(i) AddManifestLine(typConnection, "CN1-" & i, lstStatusIDs(i))).ToList()

        ' The first two lines move to status 4's ID; the third, at status 2, is left as it was.
        Assert.True(clsManifestLine.SetLineToNotified(lstLineIDs, typConnection))
        ' The first line gets GPS status 7 and an arrival time; the second gets status 8 with no
        ' time, which stays null and prints empty below.
        Assert.True(clsManifestLine.UpdateGPSStatus(lstLineIDs(0), 7, #3/2/2026 10:30:00 AM#, typConnection))
        Assert.True(clsManifestLine.UpdateGPSStatus(lstLineIDs(1), 8, Nothing, typConnection))
        ' Only the first two lines take calculation method 3; the third keeps 0.
        Assert.True(clsManifestLine.UpdateLocalManifestCalculationMethod(lstLineIDs.Take(2).ToList(), 3, typConnection))

        Assert.Equal(String.Join(";", {lstStatusIDs(2) & "|7|2026-03-02 10:30|3", lstStatusIDs(2) & "|8||3", lstStatusIDs(3) & "|0||0"}),
                     Rows(typConnection, "SELECT [LineStatusID], [GPSStatusID], strftime('%Y-%m-%d %H:%M', [ActualArrivalTime]), [LocalManifestCalculationMethodID] FROM [TMS_ManifestLine] ORDER BY [ID]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestHasAnUnscannedLineOfAStatusUntilEachItemOfItIsScannedOnIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Status IDs 40 and 41 are used as raw numbers: two lines at 40 and one at 41.
        AddManifestLine(typConnection, "CN1-1", 40)
        AddManifestLine(typConnection, "CN1-2", 40)
        AddManifestLine(typConnection, "CN1-3", 41)
        Dim sScan As String = "INSERT INTO [BarcodeScanLog] ([Barcode], [ManifestID]) VALUES (@p0, @p1)"
        Add(typConnection, sScan, "CN1-1", 5)
        ' CN1-2's scan is on manifest 6, so it does not count for manifest 5.
        Add(typConnection, sScan, "CN1-2", 6)

        ' The result is True while CN1-2, at status 40, has no scan on manifest 5.
        Assert.True(clsManifestLine.NotDeliveredNotScanned(5, 40, typConnection))
        Add(typConnection, sScan, "CN1-2", 5)
        ' It turns False once that scan exists; CN1-3 is still unscanned but sits at status 41, so
        ' it does not count for status 40.
        Assert.False(clsManifestLine.NotDeliveredNotScanned(5, 40, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestFleetTotalsTakeALineOnAndOffByItsItemOrItsConsignmentsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Starting totals: weight 100, cubic 1, items 2, pallets 1, pallet spaces 1, consignments
        ' 1.
        Dim lFleetRowID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestFleet] ([ManifestID], [FleetID], [Weight], [Cubic], [Items], [Pallets], [PalletSpaces], [Consignments]) VALUES (5, 3, 100, 1, 2, 1, 1, 1)")
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ItemNo], [Items], [Weight], [Cubic], [Pallets], [PalletSpaces]) VALUES (1, 3, 40, 0.5, 1, 1)")
        Dim lItemLineID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (5, 1, @p0)", lItemID)
        ' A consignment manifested whole counts its two lines.
        Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [Weight], [Cubic], [Pallets], [PalletSpaces]) VALUES (2, 1, 10, 0.25, 0, 0), (2, 4, 20, 0.25, 2, 2)")
        ' With CNItemLineID 0 the line carries consignment 2 whole, and the expected sums below
        ' take its figures from both of that consignment's lines.
        Dim lWholeLineID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (5, 2, 0)")
        Dim sTotals As String = "SELECT [Weight], [Cubic], [Items], [Pallets], [PalletSpaces], [Consignments] FROM [TMS_ManifestFleet]"

        Assert.True(clsTMS_ManifestFleet.AddTrackingToManifestFleet(lFleetRowID, lItemLineID, typConnection))
        Assert.True(clsTMS_ManifestFleet.AddTrackingToManifestFleet(lFleetRowID, lWholeLineID, typConnection))
        ' Weight 100 + 40 + 30 = 170, cubic 1 + 0.5 + 0.5 = 2, items 2 + 3 + 5 = 10, pallets and
        ' spaces 1 + 1 + 2 = 4, consignments 1 + 1 + 1 = 3.
        Assert.Equal("170|2|10|4|4|3", Rows(typConnection, sTotals))
        Assert.True(clsTMS_ManifestFleet.RemoveTrackingFromManifestFleet(lFleetRowID, lItemLineID, typConnection))
        ' Taking the item line off subtracts its 40, 0.5, 3 items, 1 pallet, 1 space and one
        ' consignment, which gives 130, 1.5, 7, 3, 3, 2.
        Assert.Equal("130|1.5|7|3|3|2", Rows(typConnection, sTotals))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TodaysManifestLinesAreSentToTheTrackingSystemAndRecordsOfLinesGoneAreDropped()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The vehicle has GPS unit U77 on GPS system 2, which the check below expects copied into
        ' the tracking record.
        Dim lFleetID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [GPSUnit], [GPSSystemID]) VALUES ('T01', 'ABC123', 'U77', 2)")
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered]) VALUES ('M001', @p0)", Today)
        Add(typConnection, "INSERT INTO [TMS_ManifestFleet] ([ManifestID], [FleetID]) VALUES (@p0, @p1)", lManifestID, lFleetID)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN001')")
        ' The manifest is dated today and its line last moved five minutes ago, which makes it a
        ' line the match below sends.
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [OrderPosition], [LastMovementDate]) VALUES (@p0, @p1, 1, @p2)", lManifestID, lConsignmentID, Now.AddMinutes(-5))
        ' A record whose manifest line has since been deleted.
        Add(typConnection, "INSERT INTO [TMS_GPSConsignment] ([GPSConsignmentID], [GPSUnitID], [ICSUnitID], [ICSTrackingID], [ICSJobFound], [ICSGPSRequest]) VALUES ('CN000', 'U70', 'U70', 999, 1, 'add')")

        ' The match is called with an empty string as its first argument.
        Assert.True(clsGPSConsignment.Match_TMS_GPSConsignment("", typConnection))

        ' Ordered by ID: the old record stays active but is marked not found with a delete
        ' request, while CN001 is added with the manifest line's ID as its tracking ID, found,
        ' active and with no delete request.
        Assert.Equal("CN000|999|0|1|delete;CN001|" & lLineID & "|1|1|", Rows(typConnection, "SELECT [GPSConsignmentID], [ICSTrackingID], [ICSJobFound], [Active], CASE WHEN [ICSGPSRequest] = 'delete' THEN 'delete' ELSE '' END FROM [TMS_GPSConsignment] ORDER BY [ID]"))
        Assert.Equal(lManifestID & "|" & lFleetID & "|2|U77|U77", Rows(typConnection, "SELECT [ICSManifestID], [ICSFleetID], [ICSGPSSystemID], [ICSUnitID], [GPSUnitID] FROM [TMS_GPSConsignment] WHERE [GPSConsignmentID] = 'CN001'"))
        ' DeleteOldGPSConsignment then removes the old record and leaves CN001 alone.
        clsGPSConsignment.DeleteOldGPSConsignment(typConnection)
        Assert.Equal("CN001", Rows(typConnection, "SELECT [GPSConsignmentID] FROM [TMS_GPSConsignment]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TwoLinesOfOneConsignmentKeepTheirOneTrackingRecordFromRunToRun()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFleetID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [GPSUnit], [GPSSystemID]) VALUES ('T01', 'ABC123', 'U77', 2)")
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered]) VALUES ('M001', @p0)", Today)
        Add(typConnection, "INSERT INTO [TMS_ManifestFleet] ([ManifestID], [FleetID]) VALUES (@p0, @p1)", lManifestID, lFleetID)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN001')")
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [OrderPosition], [LastMovementDate]) VALUES (@p0, @p1, 1, @p2)", lManifestID, lConsignmentID, Now.AddMinutes(-5))
        ' Both lines are on the same consignment and manifest, at order positions 1 and 2.
        Dim lSecondLineID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [OrderPosition], [LastMovementDate]) VALUES (@p0, @p1, 2, @p2)", lManifestID, lConsignmentID, Now.AddMinutes(-5))

        Assert.True(clsGPSConsignment.Match_TMS_GPSConsignment("", typConnection))
        ' A second run shows the record survives from run to run; its return value is not checked.
        clsGPSConsignment.Match_TMS_GPSConsignment("", typConnection)

        ' There is a single record, and it takes the second line's ID as its tracking ID.
        Assert.Equal("CN001|" & lSecondLineID, Rows(typConnection, "SELECT [GPSConsignmentID], [ICSTrackingID] FROM [TMS_GPSConsignment]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DesignersQueryIsBuiltFromItsViewsAndFieldsAndRunsWithItsFilterAndSorting()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBrisbaneID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('BNE', 'Brisbane')")
        Dim lSydneyID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')")
        For Each oDriver In {({"Ann", lBrisbaneID}), ({"Bob", lSydneyID}), ({"Cid", lBrisbaneID})}
            ' @p0 fills both EmployeeNo and Name; the first and third drivers are on the Brisbane
            ' depot and the second on Sydney.
            Add(typConnection, "INSERT INTO [TMS_Driver] ([EmployeeNo], [Name], [DepotID]) VALUES (@p0, @p0, @p1)", oDriver(0), oDriver(1))
        Next
        ' The designer's tree: each view a top node, its columns below it.
        Dim dicNodes As New Dictionary(Of String, Windows.Forms.TreeNode)
        For Each sView As String In {"TMS_Driver", "TMS_Depot"}
            Dim nodView As New Windows.Forms.TreeNode(sView)
            For Each sColumn As String In {"Name", "EmployeeNo", "Code"}
                dicNodes(sView & "." & sColumn) = nodView.Nodes.Add(sColumn)
                ' Each node's Tag carries nodeExtraInfo with the nVarChar type, and AddField is
                ' handed these nodes.
                dicNodes(sView & "." & sColumn).Tag = New cls_DWZ_Builder.nodeExtraInfo With {.SQLDataType = cls_DWZ_Builder_Field.enumSQLDataType.nVarChar}
            Next
        Next
        Dim typBuilder As New cls_DWZ_Builder(typConnection)
        Dim typDrivers As cls_DWZ_Builder_View = typBuilder.AddView("TMS_Driver")
        ' The drivers' view is added first and is joined to nothing.
        typDrivers.JoinType = cls_DWZ_Builder_View.eJoinType.None
        Dim typDepots As cls_DWZ_Builder_View = typBuilder.AddView("TMS_Depot")
        With typDepots
            .JoinType = cls_DWZ_Builder_View.eJoinType.LeftJoin
            .JoinToDBObject = typDrivers
            ' The depots are left-joined on depot ID = driver DepotID, with JoinToViewID 1 and
            ' JoinToDBObject pointing at the drivers' view.
            .JoinToViewID = 1
            .JoinFromField = "ID"
            .JoinToField = "DepotID"
        End With

        For Each sField As String In {"TMS_Driver.Name", "TMS_Driver.EmployeeNo", "TMS_Depot.Name", "TMS_Depot.Code"}
            Assert.True(typBuilder.AddField(dicNodes(sField)))
        Next
        ' Adding the same column a second time is refused.
        Assert.False(typBuilder.AddField(dicNodes("TMS_Driver.Name")))
        ' Removing the driver's EmployeeNo leaves three fields: the driver's Name, the depot's
        ' Name and the depot's Code.
        Assert.True(typBuilder.RemoveField(dicNodes("TMS_Driver.EmployeeNo")))
        ' The depot's name takes an alias of its own; depots sort by name descending, then drivers by name.
        Dim typDepotName As cls_DWZ_Builder_Field = typBuilder.GetFieldUsingAlias("Name1")
        typDepotName.SortBy = DBConnector.YesNoType.Yes
        typDepotName.SortOrder = 1
        typDepotName.SortAscending = DBConnector.YesNoType.No
        With typBuilder.GetFieldUsingAlias("Name")
            .SortBy = DBConnector.YesNoType.Yes
            .SortOrder = 2
            .SortAscending = DBConnector.YesNoType.Yes
        End With
        ' The filter is on Code; no depot is MEL, so no row drops out.
        typBuilder.sqlFilterString = "[Code] <> 'MEL'"

        ' The default search field is the driver's Name, under the alias "Name".
        Assert.Equal("Name", typBuilder.GetDefaultSearchField().FieldAlias)
        ' Rows sort by depot name descending, so Sydney comes first, and within Brisbane by driver
        ' name ascending, so Ann comes before Cid.
        Assert.Equal("Bob|Sydney|SYD;Ann|Brisbane|BNE;Cid|Brisbane|BNE", Rows(typConnection, typBuilder.SQLString(True, True)))
        ' Without the drivers the depots' view leads the query alone.
        Assert.True(typBuilder.RemoveView(typDrivers))
        ' The drivers' fields go with their view, and the depot fields keep their aliases, Name1
        ' and Code.
        Assert.Equal({"Name1", "Code"}, typBuilder.Fields.Select(Function(f) f.FieldAlias).ToArray())
        ' The sort on Name1 descending still applies, giving Sydney and then Brisbane, one row per
        ' depot.
        Assert.Equal("Sydney|SYD;Brisbane|BNE", Rows(typConnection, typBuilder.SQLString(True, True)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreDeliveryBookingAndConfirmationQueueAnSmsToTheReceiversMobile()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A mobile telephone type parameter is added; the templates and the receiver's number both
        ' use its ID.
        Dim lMobileTypeID As Long = TestDatabase.AddParam(typConnection, "TELEPHONE_TYPE", "MOBILE", 2)
        Dim lstTypeIDs As New List(Of Long)
        For Each eType As EnumEmailAndExportType In {EnumEmailAndExportType.ConsignPreDelivery, EnumEmailAndExportType.PreDeliveryConfirmation}
            lstTypeIDs.Add(clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eType, ManageParameters.ReturnTypes.NumField1))
            ' There is one template per mailing type, keyed by that type's parameter ID and sent
            ' to the receiver's mobile; the message text is not checked.
            Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = eType.ToString, .TemplateForID = lstTypeIDs.Last, .ReceiverTelephoneTypeID = lMobileTypeID, .Message = "Delivery on <<DATE>>"}, typConnection))
        Next
        Dim lReceiverID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES ('BOLT', 'Bolt Traders')")
        ' This is the receiver's default mobile number, referenced under the SENDERRECEIVER type
        ' as an integer.
        Add(typConnection, "INSERT INTO [Telephone] ([TelephoneTypeID], [ReferenceID], [ReferenceType], [TelephoneNo], [IsDefault]) VALUES (@p0, @p1, @p2, '0400 111 222', 1)", lMobileTypeID, lReceiverID, CInt(ReferenceType.SENDERRECEIVER))

        ' Records 11 and 12 are never saved; each request is expected to log an SMS under its type
        ' and the record's ID.
        Assert.True(clsCNPreDelivery.SMSConfirmationRequest(typConnection, New cls_TMS_CNPreDelivery With {.ID = 11, .SenderReceiverID = lReceiverID}, True))
        Assert.True(clsPreDeliveryConfirmation.SMSConfirmationRequest(typConnection, New cls_TMS_PreDeliveryConfirmation With {.ID = 12, .SenderReceiverID = lReceiverID}, True))

        ' Ordered by ID: the pre-delivery request is logged under its type with document 11, then
        ' the confirmation under its type with document 12.
        Assert.Equal(lstTypeIDs(0) & "|11;" & lstTypeIDs(1) & "|12", Rows(typConnection, "SELECT [DocumentTypeID], [DocumentID] FROM [SMSLog] ORDER BY [ID]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestAlreadyOnAnotherTripPlanIsFoundWithThatTripsLocalStart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
        Dim lstPlanIDs As New List(Of Long)
        For Each lToManifestID As Long In {5, 6}
            ' Two two-hour plans for the same driver, one on manifest 5 and one on manifest 6.
            Dim typPlan As New cls_TMS_TripPlan With {.DriverID = lDriverID, .TimeZoneID = lTimeZoneID, ._DriverTimeZoneID = lTimeZoneID, .ToManifestID = lToManifestID, .EstStartDateTime = #3/2/2026 6:00:00 AM#, .EstFinishDateTime = #3/2/2026 8:00:00 AM#}
            ' Each plan is moved on by as many days as there are plans already saved, so the
            ' second falls one day later.
            typPlan.EstStartDateTime = typPlan.EstStartDateTime.AddDays(lstPlanIDs.Count)
            typPlan.EstFinishDateTime = typPlan.EstFinishDateTime.AddDays(lstPlanIDs.Count)
            Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))
            lstPlanIDs.Add(typPlan.ID)
        Next

        ' Looks up manifest 5 leaving out the second plan's ID, and finds the first plan.
        Dim typOther As cls_TMS_TripPlan = clsTripPlan.GetManifestTripDetails(5, lstPlanIDs(1), typConnection)

        Assert.Equal(lstPlanIDs(0), typOther.ID)
        Assert.Equal("TP0001", typOther.TripPlanNo)
        ' The start comes back as the local time the plan was saved with.
        Assert.Equal(#3/2/2026 6:00:00 AM#, typOther.EstStartDateTime)
        ' Leaving out the first plan, the only one on manifest 5, gives an empty record with ID 0.
        Assert.Equal(0L, clsTripPlan.GetManifestTripDetails(5, lstPlanIDs(0), typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportAndThenItsBuilderAreDeletedWithWhatTheyHoldOnceEachIsConfirmed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A builder with one view and one field, saved before the report that uses it.
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The report refers to the builder by ID, has one criterion on the field alias Order, and
        ' has a task schedule of the data wizard report type.
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        typReport.ReportCriteria.Add(New cls_DWZ_Report_Criteria(typConnection) With {.FieldAlias = "Order", .SearchString = "SO"})
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        Dim clsCommon As New clsDWZ_Common(typConnection)

        ' No form shows the report, so only the delete itself is asked (and answered Yes); then the builder is free.
        Assert.True(clsCommon.DeleteDWZReport(typReport.ID))
        Assert.True(clsCommon.DeleteDWZBuilder(typBuilder.ID))

        ' Five counts in one row show that the reports, criteria, builders, views and fields are
        ' all gone.
        Assert.Equal("0|0|0|0|0", Rows(typConnection, "SELECT (SELECT COUNT(*) FROM [DWZ_Report]), (SELECT COUNT(*) FROM [DWZ_Report_Criteria]), (SELECT COUNT(*) FROM [DWZ_Builder]), (SELECT COUNT(*) FROM [DWZ_Builder_View]), (SELECT COUNT(*) FROM [DWZ_Builder_Field])"))
        ' Each history line loses its first 20 characters, leaving the message key: one
        ' confirmation for the report, then one for the builder, in that order.
        Assert.Equal({"clsDWZ_Report_2", "clsDWZ_Builder_2"}, typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.None).Select(Function(s) s.Substring(20)).ToArray())
    End Sub

End Class
