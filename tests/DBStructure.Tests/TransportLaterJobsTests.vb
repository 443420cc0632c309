''' <summary>Transport jobs of round five: the devices' pallet counts and the other calls no earlier test runs.</summary>
Public Class TransportLaterJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    Private Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Return String.Join(";", typConnection.dbcConnector.GetDataTable(sSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Public Sub DevicesPalletCountsAreFiledOnceAConsignmentsTransferAndOverwriteTheCountOnFile()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPallet As New cls_TMS_ConsignmentPallet With {.ConsignmentID = 5, .PalletCompanyID = 2, .QtyIn = 10, .PalletTransferNo = "PT1"}
        Assert.True(clsTMS_ConsignmentPallet.InsertTMS_ConsignmentPallet(typPallet, typConnection))
        typPallet = clsTMS_ConsignmentPallet.GetTMS_ConsignmentPallet(" WHERE [PalletTransferNo] = 'PT1'", typConnection)
        typPallet.QtyOut = 4
        Assert.True(clsTMS_ConsignmentPallet.UpdateTMS_ConsignmentPallet(typPallet, typConnection))
        Dim sQueue As String = "INSERT INTO [PDA_ConsignmentPalletQueue] ([PDAUID], [ConsignmentID], [PalletCompanyID], [QtyIn], [QtyOut], [PalletTransferNo], [QtyExchange], [LastUserID]) VALUES (@p0, @p1, 2, @p2, @p3, @p4, 1, 9)"
        Add(typConnection, sQueue, "dev-1", 5, 12, 6, "PT1")
        Add(typConnection, sQueue, "dev-2", 6, 3, 0, "PT2")
        typConnection.chlHandler.UserID = 1
        Dim clsQueue As New clsTMS_ConsignmentPallet
        Dim iComplete As Integer = 0
        AddHandler clsQueue.ProcessingComplete, Sub(oSender, e) iComplete += 1

        clsQueue.ProcessPDAConsignmentPalletQueue(typConnection)

        Assert.Equal("5|12|6|1|PT1;6|3|0|1|PT2", Rows(typConnection, "SELECT [ConsignmentID], [QtyIn], [QtyOut], [QtyExchange], [PalletTransferNo] FROM [TMS_ConsignmentPallet] ORDER BY [ConsignmentID]"))
        Assert.Equal("", Rows(typConnection, "SELECT [ID] FROM [PDA_ConsignmentPalletQueue]"))
        Assert.Equal(1, typConnection.chlHandler.UserID)
        Assert.Equal(1, iComplete)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A driver's diary of the day with the quarter hours from 06:00 to 20:00 marked as work; returns its ID.</summary>
    Private Shared Function AddFourteenHourDiary(typConnection As clsConnectionVars, lDriverID As Long, lTimeZoneID As Long, dteDay As Date) As Long
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = dteDay, .TimeZoneID = lTimeZoneID}
        For iQuarter As Integer = 0 To 95
            typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = dteDay.AddMinutes(15 * iQuarter), .WorkingFlag = If(iQuarter >= 24 AndAlso iQuarter < 80, 1, 0)})
        Next
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
        Return typDiary.ID
    End Function

    <Fact>
    Public Sub EditedDiaryRevalidatesTheDriversDiariesOfTheNextFortnightAndFlagsTheirBreach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim fldReasons As Reflection.FieldInfo = GetType(clsFatigueReasonVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldReasons.SetValue(Nothing, Nothing)
        Try
            Dim lDriverID As Long
            Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
            Dim lStandardID As Long = TestDatabase.AddParam(typConnection, "FATIGUE_SCHEME", "STD", eFatigueScheme.STD)
            Dim lReasonID As Long = TestDatabase.AddParam(typConnection, "FATIGUE_REASON", "MAXWORK", eFatigueReason.OverMaxWorkHours)
            TestDatabase.AddAutoNumber(typConnection, "FATIGUE_RULE", "TMS_FatigueRule", "RuleNo", "R")
            Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
            Dim typEdited As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = #2026-03-02#, .TimeZoneID = lTimeZoneID}
            Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typEdited, typConnection))
            Dim lNextID As Long = AddFourteenHourDiary(typConnection, lDriverID, lTimeZoneID, #2026-03-03#)
            Dim lLaterID As Long = AddFourteenHourDiary(typConnection, lDriverID, lTimeZoneID, #2026-03-20#)

            clsWorkDiary.DoRevalidate(typEdited, typConnection)
            CType(GetType(clsWorkDiary).GetField("_thrReValidate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread).Join()

            ' The next day's breach is on its 18:00 quarter hour (08:00 UTC), the first past twelve hours of work; the diary past the fortnight is not looked at.
            Assert.Equal("1|0;0|0", Rows(typConnection, "SELECT [BreachFlag], [CompBreachFlag] FROM [TMS_WorkDiary] WHERE [ID] IN (" & lNextID & ", " & lLaterID & ") ORDER BY [ID]"))
            Assert.Equal("2026-03-03 08:00|" & lReasonID, Rows(typConnection, "SELECT strftime('%Y-%m-%d %H:%M', [LineTime]), [ReasonID] FROM [TMS_WorkDiaryLine] WHERE [BreachFlag] = 1"))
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
            Dim lStandardID As Long = TestDatabase.AddParam(typConnection, "FATIGUE_SCHEME", "STD", eFatigueScheme.STD)
            Dim lReasonID As Long = TestDatabase.AddParam(typConnection, "FATIGUE_REASON", "MAXWORK", eFatigueReason.OverMaxWorkHours)
            TestDatabase.AddAutoNumber(typConnection, "FATIGUE_RULE", "TMS_FatigueRule", "RuleNo", "R")
            Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
            ' The driver's time comes from the home depot.
            Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name], [TimeZoneID]) VALUES ('BNE', 'Brisbane', @p0)", lTimeZoneID)
            Add(typConnection, "UPDATE [TMS_Driver] SET [DepotID] = @p0 WHERE [ID] = @p1", lDepotID, lDriverID)
            Dim lProposedID As Long = CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, ManageParameters.ReturnTypes.ID))
            Dim lstPlanIDs As New List(Of Long)
            ' The plan being saved, then fourteen hours' driving without a break two days on, and again past the fortnight.
            For Each dteStart As Date In {#3/2/2026 6:00:00 AM#, #3/4/2026 6:00:00 AM#, #3/20/2026 6:00:00 AM#}
                Dim typPlan As New cls_TMS_TripPlan With {.DriverID = lDriverID, .TimeZoneID = lTimeZoneID, ._DriverTimeZoneID = lTimeZoneID, .EstStartDateTime = dteStart, .EstFinishDateTime = dteStart.AddHours(14), .StatusID = lProposedID}
                typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = dteStart, .Location = "Depot", .CompliesFlag = 1, .CompCompliesFlag = 1})
                typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = dteStart.AddHours(14), .Location = "Rockhampton", .CompliesFlag = 1, .CompCompliesFlag = 1})
                Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))
                lstPlanIDs.Add(typPlan.ID)
            Next

            clsTripPlan.DoOtherTripPlanValidation(clsTripPlan.GetTMS_TripPlan(lstPlanIDs(0), typConnection), typConnection)
            CType(GetType(clsTripPlan).GetField("_thrValidateTrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread).Join()

            ' The breach (18:00) is put on the next line after it, the arrival at 20:00 (10:00 UTC).
            Assert.Equal("0|0;1|0;0|0", Rows(typConnection, "SELECT [PlanBreachFlag], [PlanCompBreachFlag] FROM [TMS_TripPlan] ORDER BY [ID]"))
            Assert.Equal(lstPlanIDs(1) & "|2026-03-04 10:00|" & lReasonID, Rows(typConnection, "SELECT [TripPlanID], strftime('%Y-%m-%d %H:%M', [LineTime]), [ReasonID] FROM [TMS_TripPlanEstLine] WHERE [CompliesFlag] = 0"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            fldReasons.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub CorrectedOdometerReadingConfirmsTheLaterReadingsItNowPrecedesAndMovesTheFleetOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "FLEET", "Fleet", "FleetNo", "T")
        Dim lManualID As Long = TestDatabase.AddParam(typConnection, "ODOMETER_READ_TYPE", "MANUAL", 1)
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID}
        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        For Each oReading In {({3, 1600}), ({5, 1500})}
            Assert.True(clsOdometerReading.InsertTMS_OdometerReading(New cls_TMS_OdometerReading With {.FleetID = typFleet.ID, .ReadDate = Today.AddDays(oReading(0)), .IndicatedOdomKms = oReading(1), .ActualOdomKms = oReading(1), .TypeID = lManualID}, typConnection))
        Next
        ' 1500 after 1600 is kept unconfirmed; the 1600 is then found to have been 1400.
        Dim typWrong As cls_TMS_OdometerReading = clsOdometerReading.GetTMS_OdometerReading(" WHERE [ActualOdomKms] = 1600", typConnection)
        typWrong.IndicatedOdomKms = 1400
        typWrong.ActualOdomKms = 1400

        Assert.True(clsOdometerReading.UpdateTMS_OdometerReading(typWrong, typConnection))

        Assert.Equal("1000|1;1400|1;1500|1", Rows(typConnection, "SELECT [ActualOdomKms], [Confirmed] FROM [TMS_OdometerReading] ORDER BY [ReadDate]"))
        Assert.Equal(1500L, clsFleet.GetFleet(typFleet.ID, typConnection).OdometerActual)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
