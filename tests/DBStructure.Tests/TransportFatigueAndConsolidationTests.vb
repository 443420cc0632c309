''' <summary>Transport jobs on the stand-in database: the fatigue processor's trip plan, long hours and driver rankings, and a pre-delivery confirmation refused on a locked manifest.</summary>
Public Class TransportFatigueAndConsolidationTests

    ''' <summary>
    ''' The fatigue processor keeps its rules and scheme IDs, and the break types their rows, in
    ''' Shared lists loaded from the first database that reads them; each test has its own.
    ''' </summary>
    Private Shared Sub ForgetFatigueCaches()
        ' Each rule list is emptied in place. The fields are private and Shared, so reflection
        ' with NonPublic and Static is the only way to reach them from a test.
        For Each sList As String In {"_lstStdFatigueRules", "_lstBFMFatigueRules", "_lstCompanySTDRules", "_lstCompanyBFMRules"}
            CType(GetType(clsFatigueProcessor).GetField(sList, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of cls_TMS_FatigueRule)).Clear()
        Next
        ' The standard scheme's ID is set back to zero, so an ID read from another test's database
        ' is not reused.
        GetType(clsFatigueProcessor).GetField("_lSTDSchemeID", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0L)
        ' The break types' view is dropped, so the next read builds it from the current database.
        GetType(clsTripPlanBreakTypeVar).GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Trip planning as FatigueTests seeds it, both schemes, a night from 22:00 to 06:00 and one rule; returns the time zone's ID.</summary>
    Private Shared Function SeedFatigue(ByVal typConnection As clsConnectionVars, ByRef lDriverID As Long, ByVal eScheme As eFatigueScheme, ByVal typRule As cls_TMS_FatigueRule) As Long
        ' The caches are forgotten before anything is seeded, so nothing the setup reads can come
        ' from an earlier test.
        ForgetFatigueCaches()
        ' SeedTripPlanning fills lDriverID by reference and returns the time zone's ID, which this
        ' function passes on to its caller.
        Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
        Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
        Dim lBFMID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.BFM, ManageParameters.ReturnTypes.NumField1)
        ' Night work runs from 22:00 to 06:00 and night rest from 22:00 to 08:00; the long-hours
        ' test relies on the night-work start to count its night hour.
        Assert.True(clsFatigueSetup.Save_TMS_FatigueSetup(New cls_TMS_FatigueSetup With {.StartNightWorkHour = #10:00:00 PM#, .FinishNightWorkHour = #6:00:00 AM#, .StartNightRestHour = #10:00:00 PM#, .FinishNightRestHour = #8:00:00 AM#}, typConnection))
        ' The rule is tied to one scheme only, the one the test names, using the scheme IDs looked
        ' up above.
        typRule.FatigueSchemeID = If(eScheme = eFatigueScheme.STD, lStandardID, lBFMID)
        ' The rule is inserted last so it goes in with its FatigueSchemeID already set.
        Assert.True(clsFatigueRule.InsertTMS_FatigueRule(typRule, typConnection))
        Return lTimeZoneID
    End Function

    ''' <summary>A diary day of the driver's, working (in the diary's local time) from dteFrom for the given hours, one line a quarter hour.</summary>
    Private Shared Sub AddWorkedDiary(ByVal typConnection As clsConnectionVars, ByVal lDriverID As Long, ByVal lTimeZoneID As Long, ByVal dteFrom As Date, ByVal decHours As Decimal)
        ' The diary is dated on the start day even when its lines run past midnight. For example,
        ' 65 hours from 03:00 stays on one diary although it covers nearly three days.
        Dim typDiary As New cls_TMS_WorkDiary With {.DriverID = lDriverID, .DiaryDate = dteFrom.Date, .TimeZoneID = lTimeZoneID}
        ' Four lines to the hour, the first at dteFrom. Three hours from 20:00 gives twelve lines,
        ' 20:00 to 22:45, whose last quarter ends at 23:00. Forty-four hours gives 176 lines.
        For i As Integer = 0 To CInt(decHours * 4) - 1
            typDiary.DiaryLines.Add(New cls_TMS_WorkDiaryLine With {.LineTime = dteFrom.AddMinutes(15 * i), .Location = "Road", .WorkingFlag = 1})
        Next
        Assert.True(clsWorkDiary.InsertTMS_WorkDiary(typDiary, typConnection))
    End Sub

    <Fact>
    Public Sub GeneratedTripPlanPutsARestIntoALongTripAndEveryLineComplies()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Try
            Dim lDriverID As Long
            ' In any 24 hours at most 12 may be worked, with at least 7 hours of rest taken in one
            ' block of at least 7.
            Dim lTimeZoneID As Long = SeedFatigue(typConnection, lDriverID, eFatigueScheme.STD, New cls_TMS_FatigueRule With {.TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7})
            Dim typResults As clsFatigueProcessor.FatigueProcessorResults = Nothing
            Dim objProcessor As New clsFatigueProcessor
            ' The test reads typResults straight after GenerateTripPlan returns, so it relies on
            ' the event being raised before that call returns.
            AddHandler objProcessor.TripPlanGenerated, Sub(sender, e) typResults = e

            ' Sixteen hours from 06:00 with no history: at most twelve may be worked.
            objProcessor.GenerateTripPlan(#3/2/2026 6:00:00 AM#, lDriverID, False, 16, eFatigueScheme.STD, "Brisbane", "Rockhampton", lTimeZoneID, lTimeZoneID, 0, typConnection)

            ' The plan traced: work from 06:00 to 18:00 uses the twelve allowed; a twelve-hour
            ' night rest runs to 06:00 next day; the four hours left end at 10:00, making the
            ' sixteen. The rest line has no location, hence two spaces before its Yes. "d HH:mm"
            ' shows the day of the month and the 24-hour time.
            Assert.False(typResults.HasAborted)
            ' Twelve hours' work, the night's rest from 18:00 to 06:00, and the four hours left; each line shows "Yes" as it complies.
            Assert.Equal("2 06:00 Journey start 0 Brisbane Yes;2 18:00 Night rest 12  Yes;3 10:00 Destination 0 Rockhampton Yes",
                         String.Join(";", typResults.ResultsView.Cast(Of DataRowView).Select(Function(r) CDate(r("LineTime")).ToString("d HH:mm") & " " & String.Join(" ", r("BreakTypeDesc"), r("BreakLength"), r("Location"), r("ComplyDesc")))))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Forgotten again even when an assertion fails, so no later test picks up this
            ' database's rules or scheme IDs.
            ForgetFatigueCaches()
        End Try
    End Sub

    <Fact>
    Public Sub RestBlocksDaysApartAreNotConsecutiveDays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Try
            Dim lDriverID As Long
            ' In any seven days, 14 hours of rest in 7-hour blocks, two of them on consecutive days.
            Dim lTimeZoneID As Long = SeedFatigue(typConnection, lDriverID, eFatigueScheme.STD, New cls_TMS_FatigueRule With {.TimePeriod = 168, .MaxWork = 200, .MinTotalRest = 14, .MinRestBlockLength = 7, .MinConsecutiveDays = 2})
            ' The week before the 9th is worked but for two 7-hour rests, from 20:00 on the 3rd and on the 6th.
            AddWorkedDiary(typConnection, lDriverID, lTimeZoneID, #3/2/2026#, 44)
            ' The first diary, 44 hours from midnight, ends at 20:00 the next day; this one starts
            ' 7 hours later at 03:00. Its 65 hours end at 20:00, and the next diary starts 7 hours
            ' after that.
            AddWorkedDiary(typConnection, lDriverID, lTimeZoneID, #3/4/2026 3:00:00 AM#, 65)
            AddWorkedDiary(typConnection, lDriverID, lTimeZoneID, #3/7/2026 3:00:00 AM#, 45)
            ' The lines are read as a DataView, and it is this view, not the stored rows, that the
            ' validation below is given.
            Dim dtvLines As DataView = clsWorkDiaryLine.GetWorkDiaryLines(0, #3/9/2026#, typConnection)
            For Each drvLine As DataRowView In dtvLines
                ' Only the view's rows change. Every line before noon becomes working and every
                ' line from noon on becomes not working, so the validation reads these flags and
                ' not the ones the diaries were saved with.
                drvLine("WorkingFlag") = If(CDate(drvLine("LineTime")).Hour < 12, 1, 0)
            Next

            ' The lines are validated under the standard scheme, whose only rule is the seven-day
            ' one seeded above, for the check date.
            Dim typResult As clsFatigueProcessor.ValidationResults = New clsFatigueProcessor().ValidateWorkDiaryLines(lDriverID, False, dtvLines, eFatigueScheme.STD, lTimeZoneID, #3/9/2026#, typConnection)

            Assert.False(typResult.ValidResult)
            ' The breach must be NotConsecutive, not a shortfall of total rest or block length, so
            ' this test fails if a different check trips first.
            Assert.Equal(eFatigueReason.NotConsecutive, typResult.BreachReason)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetFatigueCaches()
        End Try
    End Sub

    <Fact>
    Public Sub DriversLongHoursAreSummedPerDayWithTheNightHours()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Try
            Dim lDriverID As Long
            ' This rule sets MaxLongHours, as the long-hours summary needs, and is tied to the BFM
            ' scheme.
            Dim lTimeZoneID As Long = SeedFatigue(typConnection, lDriverID, eFatigueScheme.BFM, New cls_TMS_FatigueRule With {.TimePeriod = 168, .MaxWork = 72, .MaxLongHours = 36, .MinTotalRest = 24, .MinRestBlockLength = 7})
            ' Three hours from 20:00 on the 5th, the last of them night work.
            AddWorkedDiary(typConnection, lDriverID, lTimeZoneID, #3/5/2026 8:00:00 PM#, 3)

            ' One entry per day over the seven days back. The twelve lines from 20:00 to 22:45
            ' make three work hours on one day. The hour from 22:00 falls inside the night-work
            ' window that opens at 22:00, so that day counts one night hour, and every other day
            ' is 0/0. "0.##" drops trailing zeros.
            Dim lstDays As List(Of clsFatigueProcessor.cls_LongHour) = New clsFatigueProcessor().GetDriverLongHours(lDriverID, #3/9/2026#, lTimeZoneID, lTimeZoneID, typConnection)

            ' Seven days back from the 9th: the 2nd is day 0, the 5th day 3.
            Assert.Equal("0/0;0/0;0/0;3/1;0/0;0/0;0/0", String.Join(";", lstDays.Select(Function(d) d.WorkHours.ToString("0.##") & "/" & d.NightHours.ToString("0.##"))))
            ' The summary raises no message even though no day breaches the rule.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetFatigueCaches()
        End Try
    End Sub

    <Fact>
    Public Sub RestedDriverRanksAboveOneWhoWorkedTheDayBefore()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Try
            Dim lWorkedID As Long
            ' This driver, made by the seeding, gets the diary below; the second driver has no
            ' diary at all.
            Dim lTimeZoneID As Long = SeedFatigue(typConnection, lWorkedID, eFatigueScheme.BFM, New cls_TMS_FatigueRule With {.TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7})
            Dim lRestedID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES ('E043', 'Kim Lee')")
            ' Eight hours from 14:00 give lines up to 21:45, so this driver's work ends at 22:00
            ' on the day before the trip.
            AddWorkedDiary(typConnection, lWorkedID, lTimeZoneID, #3/1/2026 2:00:00 PM#, 8)
            Dim typResults As clsFatigueProcessor.DriverRankingResults = Nothing
            Dim objProcessor As New clsFatigueProcessor
            ' As with the trip plan, the rankings arrive through an event that the test expects to
            ' be raised before GenerateDriverRankings returns.
            AddHandler objProcessor.DriverRankingsGenerated, Sub(sender, e) typResults = e

            ' A ten-hour trip from 06:00 Brisbane time (20:00 UTC the day before).
            objProcessor.GenerateDriverRankings(New Dictionary(Of Long, Long) From {{lWorkedID, lTimeZoneID}, {lRestedID, lTimeZoneID}}, #3/1/2026 8:00:00 PM#, 10, typConnection)

            ' The rested driver's 17 follows from the rule: 24 hours less the 7-hour rest block
            ' leaves 17 that may be worked. A lower value ranks below it, so the driver who worked
            ' comes second at 16.75.
            Assert.False(typResults.HasAborted)
            ' Rested, the driver may work 17 hours (24 less 7 of rest) from the start; the other's rest ended at 05:45.
            Assert.Equal(16.75D, typResults.DriverRankings(lWorkedID).Ranking)
            Assert.Equal(17D, typResults.DriverRankings(lRestedID).Ranking)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetFatigueCaches()
        End Try
    End Sub

    <Fact>
    Public Sub ConfirmationOutsideALockedManifestIsRefusedNamingItsHolderAndLeavesTheManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", CInt(clsPreDeliveryConfirmation.enumResult.DateConfirmed), ManageParameters.ReturnTypes.NumField1)
        Dim lManifestID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Manifest] ([BulkSlipPrintNeededFlag]) VALUES (0)")
        Dim lConsignmentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Instructions], [DeliveryDate]) VALUES ('CN000001', '', @p0)", #3/9/2026#)
        Dim lOrderID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [ConsignmentID], [DeliveryDate]) VALUES ('SO1', '00', @p0, @p1)", lConsignmentID, #3/9/2026#)
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ManifestFleetID], [ConsignmentID], [ManifestType]) VALUES (@p0, 2, @p1, @p2)", lManifestID, lConsignmentID, CInt(e_ManifestType.Pickup))
        ' Anna has the manifest open; Ben confirms a date after its run.
        typConnection.chlHandler.UserID = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('anna', 'Anna')")
        ' The lock is taken while the handler carries the first user's ID, so the record lock
        ' belongs to that user.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.Manifest, lManifestID, typConnection))
        ' The handler switches to a second user before saving, so the save meets a lock held by
        ' someone else.
        typConnection.chlHandler.UserID = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ben', 'Ben')")
        Dim typConfirmation As New cls_TMS_PreDeliveryConfirmation With {.SenderReceiverID = 3, .ManifestID = lManifestID, ._ManifestNumber = "M1", .ManifestStartDate = #3/10/2026#, .ManifestFinishDate = #3/14/2026#, .BookedWith = "Jo", .Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)}
        typConfirmation.Lines.Add(New cls_TMS_PreDeliveryConfirmationLine With {.ReferenceTableTypeID = clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder, .ReferenceTableID = lOrderID, ._ConsignmentNumber = "CN000001",
                                                                                ._ConsignmentID = lConsignmentID, .ConfirmResultID = lConfirmedID, .ConfirmedDeliveryDate = #3/20/2026#, .Notes = "", .AttemptNumber = 1})

        ' The confirmed date again falls after the manifest's finish, but with the manifest locked
        ' the save is refused outright.
        Assert.False(clsPreDeliveryConfirmation.InsertOrUpdate_PreDeliveryConfirmation(typConfirmation, typConnection))

        ' As in the declined case, the manifest line, the absence of a confirmation row and the
        ' order's date are each checked, so a partial save would show here.
        Assert.Equal("1", TransportManifestJobsTests.Rows(typConnection, "SELECT COUNT(*) FROM [TMS_ManifestLine]"))
        Assert.Equal("0", TransportManifestJobsTests.Rows(typConnection, "SELECT COUNT(*) FROM [TMS_PreDeliveryConfirmation]"))
        Assert.Equal("2026-03-09", TransportManifestJobsTests.Rows(typConnection, "SELECT strftime('%Y-%m-%d', [DeliveryDate]) FROM [CustomerOrder]"))
        ' The refusal, naming the manifest and its holder, is all the handler kept: no question is asked.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory().Trim()
        Assert.Single(sHistory.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The refusal carries code _3, while the declined case's question is _1. The single
        ' history entry therefore shows the lock check ends the save before any question is
        ' raised.
        Assert.EndsWith("clsPreDeliveryConfirmation_3: M1, Anna", sHistory)
    End Sub

    ''' <summary>An open parent and a ready consignment of two items for receiver 21, the consignment added onto the parent; returns the second item's ID.</summary>
    Private Shared Function ConsolidateOntoOpenParent(ByVal typConnection As clsConnectionVars, ByRef typParent As cls_TMS_Consignment, ByRef typChild As cls_TMS_Consignment, ByRef lstParents As List(Of clsConsolidatedConsignmentFunction.ParentInfo)) As Long
        ' The open parent is marked IsConsolidatedParent and shares receiver 21 with the child,
        ' but has no lines of its own.
        typParent = New cls_TMS_Consignment With {.Consignment_Number = "CN-P", ._UseSuppliedConsignmentNo = True, .Consignment_Date = #3/2/2026#, .IsConsolidatedParent = DBConnector.YesNoType.Yes, .ReceiverID = 21}
        Assert.True(clsConsignment.InsertConsignment(typParent, typConnection))
        typChild = New cls_TMS_Consignment With {.Consignment_Number = "CN000001", ._UseSuppliedConsignmentNo = True, .Consignment_Date = #3/2/2026#, .Consignment_Reference = "PO77", .SenderName = "Acme", .ReceiverID = 21}
        ' One line of two items, 40 in weight, which the parent is to copy with its items.
        typChild.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 2, .Weight = 40}}
        Assert.True(clsConsignment.InsertConsignment(typChild, typConnection))
        ' Both items are inserted in one statement, so Identity gives the second row's ID. The
        ' caller relies on the first item's ID being one less.
        Dim lSecondItemID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items], [Weight], [Barcode]) VALUES (@p0, 1, 1, 20, 'CN000001-1'), (@p0, 2, 1, 20, 'CN000001-2')", typChild.ConsignmentLines(0).ID)
        ' Naming the parent in ConsolidatedParentID sends the child onto that existing parent
        ' instead of having a new one made.
        Dim typReceiver As New clsConsolidatedConsignmentFunction.ReceiverInfo With {.ReceiverID = 21, .ReceiverName = "Bolt", .ConsolidatedParentID = typParent.ID}
        typReceiver.ChildIDs.Add(typChild.ID)
        ' lstParents is ByRef and filled by the call. Callers that do not need it pass Nothing,
        ' and the list is then discarded.
        Assert.True(clsConsolidatedConsignmentFunction.CreateConsolidatedConsignments(New Dictionary(Of Long, clsConsolidatedConsignmentFunction.ReceiverInfo) From {{21, typReceiver}}, typConnection, lstParents), typConnection.chlHandler.GetMessageHistory())
        Return lSecondItemID
    End Function

    <Fact>
    Public Sub ReadyConsignmentIsAddedOntoItsReceiversOpenParentWithItsLineAndItems()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TransportJobsTests.ClearStatusLists()
        Try
            ' The parent is expected to take these two statuses once a child is added onto it.
            Dim lFinEnteredID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered, ManageParameters.ReturnTypes.NumField1)
            Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
            Dim typParent As cls_TMS_Consignment = Nothing, typChild As cls_TMS_Consignment = Nothing
            Dim lstParents As List(Of clsConsolidatedConsignmentFunction.ParentInfo) = Nothing

            Dim lSecondItemID As Long = ConsolidateOntoOpenParent(typConnection, typParent, typChild, lstParents)

            ' The only parent reported is the existing one, so no consolidated number was
            ' generated.
            Assert.Equal("CN-P", Assert.Single(lstParents).Number)
            Assert.Equal("1|" & typParent.ID, TransportManifestJobsTests.Rows(typConnection, "SELECT [IsConsolidatedChild], [ConsolidatedParentID] FROM [TMS_Consignment] WHERE [ID] = " & typChild.ID))
            ' The parent is also marked as a zero-cost consignment.
            Assert.Equal(String.Join("|", lFinEnteredID, lConfirmedID, 1), TransportManifestJobsTests.Rows(typConnection, "SELECT [FinancialStatusID], [PhysicalStatusID], [ZeroCostConsignment] FROM [TMS_Consignment] WHERE [ID] = " & typParent.ID))
            ' The parent line's reference is the child's reference and the line number joined by "
            ' - ", giving PO77 - 1. Its description is built as in the new-parent test, and
            ' ConsignmentChildID points back at the child.
            Assert.Equal("PO77 - 1|Cartons-Acme|" & typChild.ID, TransportManifestJobsTests.Rows(typConnection, "SELECT [Reference], [Description], [ConsignmentChildID] FROM [TMS_ConsignmentLine] WHERE [ConsignmentID] = " & typParent.ID))
            ' The parent's items point at the child's.
            Assert.Equal("1|" & (lSecondItemID - 1) & ";2|" & lSecondItemID, TransportManifestJobsTests.Rows(typConnection, "SELECT I.[ItemNo], I.[ChildCNItemLineID] FROM [TMS_CNItemLine] I JOIN [TMS_ConsignmentLine] L ON L.[ID] = I.[ConsignmentLineID] WHERE L.[ConsignmentID] = " & typParent.ID & " ORDER BY I.[ItemNo]"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

    <Fact>
    Public Sub ChildsEditedLineIsCarriedOntoItsParentWhenSaved()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TransportJobsTests.ClearStatusLists()
        Try
            Dim typParent As cls_TMS_Consignment = Nothing, typChild As cls_TMS_Consignment = Nothing
            ' Nothing can be passed for the ByRef list; the parents it would return are simply not
            ' kept.
            ConsolidateOntoOpenParent(typConnection, typParent, typChild, Nothing)
            Dim typEdited As cls_TMS_Consignment = clsConsignment.GetConsignment(typChild.ID, typConnection)
            ' The lines are read separately and set on the object, so UpdateConsignment has the
            ' child's lines to save along with the edit.
            typEdited.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typChild.ID, typConnection)

            typEdited.ConsignmentLines(0).Weight = 55
            typEdited.ConsignmentLines(0).Description = "Crates"
            ' The failure message is the handler's history, as in the consolidation calls.
            Assert.True(clsConsignment.UpdateConsignment(typEdited, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' The parent's line takes the new description, with the sender name appended again,
            ' and the new weight. The subquery shows it still has its two items, so the line is
            ' changed in place rather than rebuilt without items.
            Assert.Equal("Crates-Acme|55|2", TransportManifestJobsTests.Rows(typConnection, "SELECT L.[Description], L.[Weight], (SELECT COUNT(*) FROM [TMS_CNItemLine] I WHERE I.[ConsignmentLineID] = L.[ID]) FROM [TMS_ConsignmentLine] L WHERE L.[ConsignmentID] = " & typParent.ID))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

    <Fact>
    Public Sub SecondConsignmentAddedOntoAParentNumbersItsItemsAfterTheParentsItems()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TransportJobsTests.ClearStatusLists()
        Try
            Dim typParent As cls_TMS_Consignment = Nothing, typChild As cls_TMS_Consignment = Nothing
            ConsolidateOntoOpenParent(typConnection, typParent, typChild, Nothing)
            Dim typSecond As New cls_TMS_Consignment With {.Consignment_Number = "CN000002", ._UseSuppliedConsignmentNo = True, .Consignment_Date = #3/2/2026#, .Consignment_Reference = "PO78", .SenderName = "Acme", .ReceiverID = 21}
            typSecond.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 2, .Weight = 40}}
            Assert.True(clsConsignment.InsertConsignment(typSecond, typConnection))
            ' The second child's own items are numbered 1 and 2, the same as the first child's, so
            ' the parent cannot copy ItemNo as it stands.
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items], [Weight], [Barcode]) VALUES (@p0, 1, 1, 20, 'CN000002-1'), (@p0, 2, 1, 20, 'CN000002-2')", typSecond.ConsignmentLines(0).ID)
            Dim typReceiver As New clsConsolidatedConsignmentFunction.ReceiverInfo With {.ReceiverID = 21, .ReceiverName = "Bolt", .ConsolidatedParentID = typParent.ID}
            typReceiver.ChildIDs.Add(typSecond.ID)

            ' Adding onto the same parent again must renumber the new items to follow the ones
            ' already there, without touching the first child's items.
            Assert.True(clsConsolidatedConsignmentFunction.CreateConsolidatedConsignments(New Dictionary(Of Long, clsConsolidatedConsignmentFunction.ReceiverInfo) From {{21, typReceiver}}, typConnection, Nothing), typConnection.chlHandler.GetMessageHistory())

            ' The parent's items 1 and 2 are the first child's; the second child's follow as 3 and 4.
            Assert.Equal("1;2;3;4", TransportManifestJobsTests.Rows(typConnection, "SELECT I.[ItemNo] FROM [TMS_CNItemLine] I JOIN [TMS_ConsignmentLine] L ON L.[ID] = I.[ConsignmentLineID] WHERE L.[ConsignmentID] = " & typParent.ID & " ORDER BY I.[ItemNo]"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

    <Fact>
    Public Sub ChildsAddedAndRemovedLinesAreCarriedOntoItsParentWhenSaved()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TransportJobsTests.ClearStatusLists()
        Try
            Dim typParent As cls_TMS_Consignment = Nothing, typChild As cls_TMS_Consignment = Nothing
            ConsolidateOntoOpenParent(typConnection, typParent, typChild, Nothing)
            ' One row per parent line in line order: its number, its description and a comma list
            ' of its item numbers. For example, 1|Cartons-Acme|1,2.
            Dim sParentLines As String = "SELECT L.[LineNumber], L.[Description], (SELECT GROUP_CONCAT(I.[ItemNo], ',') FROM [TMS_CNItemLine] I WHERE I.[ConsignmentLineID] = L.[ID]) FROM [TMS_ConsignmentLine] L WHERE L.[ConsignmentID] = " & typParent.ID & " ORDER BY L.[LineNumber]"
            ' A line of one item is added to the child: the parent gets it once, as its line 2, with item 3.
            Dim typEdited As cls_TMS_Consignment = clsConsignment.GetConsignment(typChild.ID, typConnection)
            typEdited.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typChild.ID, typConnection)
            Dim typAdded As New cls_TMS_ConsignmentLine With {.Description = "Drum", .Items = 1, .Weight = 10}
            ' The new line brings its own item, numbered 3 to follow the child's items 1 and 2.
            typAdded.CNItemLines.Add(New cls_TMS_CNItemLine With {.ItemNo = 3, .Items = 1, .Weight = 10, .Barcode = "CN000001-3"})
            ' ConsignmentLines is an array, so the new line is appended with Concat and ToArray
            ' rather than Add.
            typEdited.ConsignmentLines = typEdited.ConsignmentLines.Concat({typAdded}).ToArray()
            Assert.True(clsConsignment.UpdateConsignment(typEdited, typConnection), typConnection.chlHandler.GetMessageHistory())
            Assert.Equal("1|Cartons-Acme|1,2;2|Drum-Acme|3", TransportManifestJobsTests.Rows(typConnection, sParentLines))

            ' The line is taken off the child again: the parent loses it too.
            typEdited = clsConsignment.GetConsignment(typChild.ID, typConnection)
            typEdited.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typChild.ID, typConnection)
            ' The removed line's ID goes in DeletedLines and the line is also dropped from
            ' ConsignmentLines. The update is given both, the ID to delete and the lines to keep.
            typEdited.DeletedLines = {typEdited.ConsignmentLines(1).ID}
            typEdited.ConsignmentLines = {typEdited.ConsignmentLines(0)}
            Assert.True(clsConsignment.UpdateConsignment(typEdited, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' Deleting the child's line also deletes the parent's copy and its item, leaving the
            ' parent as it was after consolidation.
            Assert.Equal("1|Cartons-Acme|1,2", TransportManifestJobsTests.Rows(typConnection, sParentLines))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

    <Fact>
    Public Sub ReportCountsTheRowsItsMainCriteriaLeaves()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each sOrderNo As String In {"SO1", "SO2", "PO3"}
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES (@p0, '00')", sOrderNo)
        Next
        ' The builder has one view, aliased O, and one searchable field, aliased Order, over
        ' CustomerOrder.
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Orders", .Description = "Customer orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "CustomerOrder", .ViewAlias = "O", .ViewOrder = 1, .JoinType = cls_DWZ_Builder_View.eJoinType.None})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1, .IncludeInSearch = DBConnector.YesNoType.Yes})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Sales orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        ' The main criterion matches orders whose Order value starts with SO.
        typReport.ReportCriteria.Add(New cls_DWZ_Report_Criteria(typConnection) With {.FieldAlias = "Order", .SearchTypeEnum = cls_DWZ_Report_Criteria.enumSearchType.StartsWith, .SearchString = "SO", .IsMainCriteria = DBConnector.YesNoType.Yes})
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        ' The report is read back from the database, so the count below uses the saved criteria,
        ' not the object built above.
        Dim typRead As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(typReport.ID, typConnection)

        ' The screen gives the criteria its field's type, which is not stored with it.
        Dim typMain As cls_DWZ_Report_Criteria = typRead.GetMainCriteria()
        Assert.Equal("SO", typMain.SearchString)
        typMain.SqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.nVarChar

        ' SO1 and SO2 start with SO and PO3 does not, so two rows are counted.
        Assert.Equal(2L, typRead.GetRecordCount())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormLoadsTheReportAndBuilderItIsDesignedOver()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Orders", .Description = "Customer orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "CustomerOrder", .ViewAlias = "O", .ViewOrder = 1, .JoinType = cls_DWZ_Builder_View.eJoinType.None})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Sales orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        Dim objForms As New clsDWZ_Form(typConnection)
        Dim typForm As New cls_DWZ_Form With {.DWZBuilderID = typBuilder.ID, .DWZReportID = typReport.ID}

        ' Each load reads its record by the ID on the form and puts it on the form, as _DWZReport
        ' and _DWZBuilder.
        Assert.True(objForms.LoadDWZReport(typForm))
        Assert.True(objForms.LoadDWZBuilder(typForm))

        Assert.Equal("Sales orders", typForm._DWZReport.Name)
        Assert.Equal("O", Assert.Single(typForm._DWZBuilder.Views).ViewAlias)
        ' A form over no report has nothing to load.
        Assert.False(objForms.LoadDWZReport(New cls_DWZ_Form))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UploadedSubcontractorInvoiceRowIsFoundByItsSubcontractorsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typRow As New cls_TMS_SubcontractorInvoiceUpload With {.SubcontractorCode = "TRK01", .InvoiceNo = "INV-77", .Charges = 300D, .ConsignmentNo = "CN000001", .ManifestNo = "M00001"}

        Assert.True(clsTMS_SubcontractorInvoiceUpload.InsertTMS_SubcontractorInvoiceUpload(typRow, typConnection))

        Dim typRead As cls_TMS_SubcontractorInvoiceUpload = clsTMS_SubcontractorInvoiceUpload.GetTMS_SubcontractorInvoiceUpload(" WHERE [InvoiceNo] = 'INV-77'", typConnection)
        Assert.Equal(300D, typRead.Charges)
        ' With no ID given, any row with the code counts as existing.
        Assert.True(clsTMS_SubcontractorInvoiceUpload.IsExist_TMS_SubcontractorInvoiceUpload("TRK01", typConnection))
        ' The third argument leaves out the row with that ID. The only row with the code is the
        ' one just saved, so nothing else exists.
        Assert.False(clsTMS_SubcontractorInvoiceUpload.IsExist_TMS_SubcontractorInvoiceUpload("TRK01", typConnection, typRead.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentItemIsSavedAndEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typItem As New cls_TMS_CNItemLine With {.ConsignmentLineID = 4, .ItemNo = 1, .Items = 1, .Weight = 20, .Barcode = "CN000001-1"}
        Assert.True(clsCNItemLine.InsertTMS_CNItemLine(typItem, typConnection))
        Dim typRead As cls_TMS_CNItemLine = clsCNItemLine.GetTMS_CNItemLine(" WHERE [Barcode] = 'CN000001-1'", typConnection)

        typRead.Weight = 25
        ' The row is updated by the ID it was read with, so the table still holds a single row
        ' with the new weight.
        Assert.True(clsCNItemLine.UpdateTMS_CNItemLine(typRead, typConnection))

        Assert.Equal("4|25", TransportManifestJobsTests.Rows(typConnection, "SELECT [ConsignmentLineID], [Weight] FROM [TMS_CNItemLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WebBatchLineIsSavedAndMovedToAnotherConsignment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsCNWebBatchLine.InsertTMS_CNWebBatchLine(New cls_TMS_CNWebBatchLine With {.TMS_CNWebBatchID = 3, .ConsignmentID = 7}, typConnection))
        Dim typRead As cls_TMS_CNWebBatchLine = clsCNWebBatchLine.GetTMS_CNWebBatchLine(" WHERE [TMS_CNWebBatchID] = 3", typConnection)

        typRead.ConsignmentID = 8
        ' The update keeps the batch and changes only the consignment, as the final row shows.
        Assert.True(clsCNWebBatchLine.UpdateTMS_CNWebBatchLine(typRead, typConnection))

        Assert.Equal("3|8", TransportManifestJobsTests.Rows(typConnection, "SELECT [TMS_CNWebBatchID], [ConsignmentID] FROM [TMS_CNWebBatchLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FleetLinkLineIsSavedAndMovedToAnotherVehicle()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsFleetLinkLine.InsertFleetLinkLine(New cls_FleetLinkLine With {.FleetLinkID = 2, .FleetID = 5}, typConnection))
        Dim typRead As cls_FleetLinkLine = clsFleetLinkLine.GetFleetLinkLine(" WHERE [FleetLinkID] = 2", typConnection)

        typRead.FleetID = 6
        ' The line stays on its link and moves to vehicle 6.
        Assert.True(clsFleetLinkLine.UpdateFleetLinkLine(typRead, typConnection))

        Assert.Equal("2|6", TransportManifestJobsTests.Rows(typConnection, "SELECT [FleetLinkID], [FleetID] FROM [FleetLinkLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PalletLoadLineIsSavedAndMovedToAnotherPackage()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lOrderLineID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID]) VALUES (31)")
        Assert.True(clsPalletLoadLine.InsertWMS_PalletLoadLine(New cls_WMS_PalletLoadLine With {.PalletLoadID = 2, .PackageID = 5, .SalesOrderLineID = lOrderLineID}, typConnection))
        Dim typRead As cls_WMS_PalletLoadLine = clsPalletLoadLine.GetWMS_PalletLoadLine(" WHERE [PalletLoadID] = 2", typConnection)
        ' _SalesOrderID is not set on the inserted object. It comes back on read from the order
        ' line the row points at, the one seeded above.
        Assert.Equal(31L, typRead._SalesOrderID)

        typRead.PackageID = 6
        Assert.True(clsPalletLoadLine.UpdateWMS_PalletLoadLine(typRead, typConnection))

        Assert.Equal("2|6|" & lOrderLineID, TransportManifestJobsTests.Rows(typConnection, "SELECT [PalletLoadID], [PackageID], [SalesOrderLineID] FROM [WMS_PalletLoadLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestExtraCostIsSavedAndRepriced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTMS_ManifestExtraCost.InsertTMS_ManifestExtraCost(New cls_TMS_ManifestExtraCost With {.ManifestID = 4, .ChargeID = 2, .Description = "Tolls", .Quantity = 2, .Rate = 15, .Total = 30}, typConnection))
        Dim typRead As cls_TMS_ManifestExtraCost = clsTMS_ManifestExtraCost.GetTMS_ManifestExtraCost(" WHERE [ManifestID] = 4", typConnection)
        Assert.Equal("Tolls", typRead.Description)

        typRead.Rate = 20
        typRead.Total = 40
        ' The update stores the Total it is given; the test sets it to Quantity times Rate itself,
        ' 2 × 20 = 40.
        Assert.True(clsTMS_ManifestExtraCost.UpdateTMS_ManifestExtraCost(typRead, typConnection))

        Assert.Equal("Tolls|20|40", TransportManifestJobsTests.Rows(typConnection, "SELECT [Description], [Rate], [Total] FROM [TMS_ManifestExtraCost]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RegisterHeaderAndItsInvoiceLineAreSavedAndEdited()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typHeader As New cls_WELNEVIKRegisterHeader With {.RegisterNo = "R0001", .DebtorID = 3, .DateFrom = #3/1/2026#, .DateTo = #3/31/2026#, .TotalAmount = 120, .Notes = ""}
        Assert.True(clsWELNEVIKRegisterHeader.InsertWELNEVIKRegisterHeader(typHeader, typConnection))
        Dim typRead As cls_WELNEVIKRegisterHeader = clsWELNEVIKRegisterHeader.GetWELNEVIKRegisterHeader(" WHERE [RegisterNo] = 'R0001'", typConnection)
        typRead.Notes = "March"
        ' Only the notes change; the final check shows the register number and debtor kept.
        Assert.True(clsWELNEVIKRegisterHeader.UpdateWELNEVIKRegisterHeader(typRead, typConnection))
        Assert.True(clsWELNEVIKRegisterDetail.InsertWELNEVIKRegisterDetail(New cls_WELNEVIKRegisterDetail With {.WELNEVIKRegisterHeaderID = typRead.ID, .InvoiceID = 11}, typConnection))
        Dim typLine As cls_WELNEVIKRegisterDetail = clsWELNEVIKRegisterDetail.GetWELNEVIKRegisterDetail(" WHERE [WELNEVIKRegisterHeaderID] = " & typRead.ID, typConnection)

        typLine.InvoiceID = 12
        ' The detail line keeps its header and moves to invoice 12.
        Assert.True(clsWELNEVIKRegisterDetail.UpdateWELNEVIKRegisterDetail(typLine, typConnection))

        Assert.Equal("R0001|March|3", TransportManifestJobsTests.Rows(typConnection, "SELECT [RegisterNo], [Notes], [DebtorID] FROM [WELNEVIKRegisterHeader]"))
        Assert.Equal(typRead.ID & "|12", TransportManifestJobsTests.Rows(typConnection, "SELECT [WELNEVIKRegisterHeaderID], [InvoiceID] FROM [WELNEVIKRegisterDetail]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DefaultDebtorOfASenderAndReceiverIsSavedAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTMS_DefaultDebtor.InsertTMS_DefaultDebtor(New cls_TMS_DefaultDebtor With {.SenderID = 3, .ReceiverID = 4, .DebtorID = 9, .Active = DBConnector.YesNoType.Yes}, typConnection))
        Dim typRead As cls_TMS_DefaultDebtor = clsTMS_DefaultDebtor.GetTMS_DefaultDebtor(" WHERE [SenderID] = 3", False, typConnection)
        Assert.Equal(9L, typRead.DebtorID)

        typRead.DebtorID = 10
        ' Only the debtor changes; the sender and receiver pair the row is keyed by stays.
        Assert.True(clsTMS_DefaultDebtor.UpdateTMS_DefaultDebtor(typRead, typConnection))

        Assert.Equal("3|4|10", TransportManifestJobsTests.Rows(typConnection, "SELECT [SenderID], [ReceiverID], [DebtorID] FROM [TMS_DefaultDebtor]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CustomersRouteIsFoundWithItsCustomerAndACustomerIsAddedAndMoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lNorthID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [PickupDeliveryArea] ([Code], [Description]) VALUES ('NTH', 'North')")
        Dim lSouthID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [PickupDeliveryArea] ([Code], [Description]) VALUES ('STH', 'South')")
        Dim lZoneID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [ChargeZone] ([Code], [Description]) VALUES ('Z1', 'Zone one')")
        Dim typRoute As New cls_AreaToArea With {.SenderAreaID = lNorthID, .ReceiverAreaID = lSouthID, .ChargeZoneID = lZoneID, .NumberKMs = 120, .NumberHours = 3, .Customers = New List(Of cls_AreaToAreaCustomer) From {New cls_AreaToAreaCustomer With {.DebtorID = 57}}}
        ' The route is saved with its customer list, which comes back with it when found below.
        Assert.True(clsAreaToArea.InsertAreaToArea(typRoute, typConnection))

        ' The route is found through one of its customers' debtor IDs. The read fills
        ' _ReceiverAreaCode from the receiver's area, STH.
        Dim typFound As cls_AreaToArea = clsAreaToArea.GetAreaToAreaCustomer(" WHERE [DebtorID] = 57", typConnection)
        Assert.Equal(typRoute.ID, typFound.ID)
        Assert.Equal("STH", typFound._ReceiverAreaCode)
        Assert.Equal(57L, Assert.Single(typFound.Customers).DebtorID)

        Assert.True(clsAreaToAreaCustomer.InsertAreaToAreaCustomer(New cls_AreaToAreaCustomer With {.AreaToAreaID = typRoute.ID, .DebtorID = 58}, typConnection))
        Dim lCustomerID As Long = CLng(TransportManifestJobsTests.Rows(typConnection, "SELECT [ID] FROM [AreaToAreaCustomer] WHERE [DebtorID] = 58"))
        ' The ID is read back by query, and a new object with that ID is enough for the update to
        ' move the customer from debtor 58 to 59.
        Assert.True(clsAreaToAreaCustomer.UpdateAreaToAreaCustomer(New cls_AreaToAreaCustomer With {.ID = lCustomerID, .AreaToAreaID = typRoute.ID, .DebtorID = 59}, typConnection))
        Assert.Equal("57;59", TransportManifestJobsTests.Rows(typConnection, "SELECT [DebtorID] FROM [AreaToAreaCustomer] WHERE [AreaToAreaID] = " & typRoute.ID & " ORDER BY [DebtorID]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentCostKeepsTheTotalGivenUnlessSavedWithTheDatabasesTotal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCost As New cls_TMS_ConsignmentCost With {.ConsignmentID = 5, .ShippingCost = 100, .LinehaulCost = 50, .Forwarding_OnforwardingReference = ""}
        ' The total is the sum of the cost parts set on the object, 100 + 50 = 150.
        Assert.Equal(150D, typCost.CalculateTotalCost())
        Assert.True(clsConsignmentCost.InsertTMS_ConsignmentCost(typCost, typConnection))
        Assert.Equal(150.0, clsConsignmentCost.GetTMS_ConsignmentCost(5, False, typConnection).TotalCost)

        ' A local leg added: the plain update keeps the total on the object, the other sums the stored costs.
        typCost.LocalCost = 25
        ' The plain update stores the object's TotalCost as it stands, so adding a LocalCost of 25
        ' leaves the stored total at 150.
        Assert.True(clsConsignmentCost.UpdateTMS_ConsignmentCost(typCost, False, typConnection))
        Assert.Equal("25|150", TransportManifestJobsTests.Rows(typConnection, "SELECT [LocalCost], [TotalCost] FROM [TMS_ConsignmentCost]"))
        ' This update sums the stored costs, 100 + 50 + 25 = 175, and writes that as the total.
        Assert.True(clsConsignmentCost.UpdateTMS_ConsignmentCost_WithTotal(typCost, False, typConnection))
        Assert.Equal(175.0, clsConsignmentCost.GetTMS_ConsignmentCost(5, False, typConnection).TotalCost)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickupRequestLineIsSavedAndEdited()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The object is built over the connection, so its methods take no connection argument.
        Dim objLines As New clsCNPickupRequestLine(typConnection)
        Assert.True(objLines.InsertTMS_CNPickupRequestLine(New cls_TMS_ConsignmentLine With {.ConsignmentID = 3, .LineNumber = 1, .Reference = "", .Description = "Cartons", .Items = 2, .Weight = 40}))
        Dim typRead As cls_TMS_ConsignmentLine = objLines.GetTMS_CNPickupRequestLine(" WHERE [TMS_CNPickupRequestLine].[ConsignmentID] = 3")
        Assert.Equal("Cartons", typRead.Description)

        typRead.Items = 3
        ' The update is matched by the ID read back, changing only the item count.
        Assert.True(objLines.UpdateTMS_CNPickupRequestLine(typRead))

        Assert.Equal("3|Cartons|3", TransportManifestJobsTests.Rows(typConnection, "SELECT [ConsignmentID], [Description], [Items] FROM [TMS_CNPickupRequestLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RunsPostcodeManifestRunAndPreTripAnswerAreSavedAndEdited()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDeliveryRunPostCode.InsertDeliveryRunPostCode(New cls_DeliveryRunPostCode With {.DeliveryRunID = 2, .PostCode = "4000", .Suburb = "Brisbane"}, typConnection))
        ' Each ID is read back by query and passed in a fresh object, so every update below is
        ' matched by ID alone.
        Dim lPostCodeID As Long = CLng(TransportManifestJobsTests.Rows(typConnection, "SELECT [ID] FROM [DeliveryRunPostCode]"))
        Assert.True(clsDeliveryRunPostCode.UpdateDeliveryRunPostCode(New cls_DeliveryRunPostCode With {.ID = lPostCodeID, .DeliveryRunID = 2, .PostCode = "4006", .Suburb = "Fortitude Valley"}, typConnection))
        Assert.True(clsTMS_ManifestDeliveryRun.InsertTMS_ManifestDeliveryRun(New cls_TMS_ManifestDeliveryRun With {.ManifestID = 4, .DeliveryRunID = 2}, typConnection))
        Dim lRunID As Long = CLng(TransportManifestJobsTests.Rows(typConnection, "SELECT [ID] FROM [TMS_ManifestDeliveryRun]"))
        ' The manifest's run moves from run 2 to run 3 while the manifest ID stays 4.
        Assert.True(clsTMS_ManifestDeliveryRun.UpdateTMS_ManifestDeliveryRun(New cls_TMS_ManifestDeliveryRun With {.ID = lRunID, .ManifestID = 4, .DeliveryRunID = 3}, typConnection))
        Assert.True(clsPreTripAnswerLine.InsertTMS_PreTripAnswerLine(New cls_TMS_PreTripAnswerLine With {.PreTripAnswerID = 6, .LineNo = 1, .QuestionID = 7, .AnswerValue = 1}, typConnection))
        Dim lAnswerID As Long = CLng(TransportManifestJobsTests.Rows(typConnection, "SELECT [ID] FROM [TMS_PreTripAnswerLine]"))
        ' Only the answer changes, from 1 to 0; the question and the answer set stay.
        Assert.True(clsPreTripAnswerLine.UpdateTMS_PreTripAnswerLine(New cls_TMS_PreTripAnswerLine With {.ID = lAnswerID, .PreTripAnswerID = 6, .LineNo = 1, .QuestionID = 7, .AnswerValue = 0}, typConnection))

        Assert.Equal("2|4006|Fortitude Valley", TransportManifestJobsTests.Rows(typConnection, "SELECT [DeliveryRunID], [PostCode], [Suburb] FROM [DeliveryRunPostCode]"))
        Assert.Equal("4|3", TransportManifestJobsTests.Rows(typConnection, "SELECT [ManifestID], [DeliveryRunID] FROM [TMS_ManifestDeliveryRun]"))
        Assert.Equal("6|7|0", TransportManifestJobsTests.Rows(typConnection, "SELECT [PreTripAnswerID], [QuestionID], [AnswerValue] FROM [TMS_PreTripAnswerLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SubcontractorZoneLineIsSavedAndMovedToAnotherDepot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTMS_SubcontractorZoneLine.InsertTMS_SubcontractorZoneLine(New cls_TMS_SubcontractorZoneLine With {.SubcontractorZoneID = 2, .PostCodeID = 40, .DepotCode = "BNE"}, typConnection))
        Dim typRead As cls_TMS_SubcontractorZoneLine = clsTMS_SubcontractorZoneLine.GetTMS_SubcontractorZoneLine(" WHERE [SubcontractorZoneID] = 2", typConnection)

        typRead.DepotCode = "ROK"
        ' Only the depot code changes; the zone and postcode stay.
        Assert.True(clsTMS_SubcontractorZoneLine.UpdateTMS_SubcontractorZoneLine(typRead, typConnection))

        Assert.Equal("2|40|ROK", TransportManifestJobsTests.Rows(typConnection, "SELECT [SubcontractorZoneID], [PostCodeID], [DepotCode] FROM [TMS_SubcontractorZoneLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RegistersFileHasALineForEachConsignmentOfItsInvoices()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sConsignment As String = "INSERT INTO [TMS_Consignment] ([Consignment_Number], [InvoiceID], [SubTotal], [ExtraCharges], [Tax], [Total]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)"
        ' Two consignments are on invoice 11 and one on invoice 12; only the first has extra
        ' charges and tax.
        TransportManifestJobsTests.Add(typConnection, sConsignment, "CN000001", 11, 100D, 15D, 11.5D, 126.5D)
        TransportManifestJobsTests.Add(typConnection, sConsignment, "CN000002", 11, 50D, 0D, 0D, 50D)
        TransportManifestJobsTests.Add(typConnection, sConsignment, "CN000003", 12, 70D, 0D, 7D, 77D)
        ' The register's detail names only invoice 11, so the consignment on invoice 12 must not
        ' get a line.
        Dim typHeader As New cls_WELNEVIKRegisterHeader With {.Detail = {New cls_WELNEVIKRegisterDetail With {.InvoiceID = 11}}, .WELNEVIK = New cls_WELNEVIK_File}
        typHeader.WELNEVIK.Header = {New cls_WELNEVIK_Header With {.InvoiceNo = "INV11", .InvoiceDate = #3/9/2026#, .TotalNetAmount = 165D, .TotalTaxAmount = 11.5D, .TotalGrossAmount = 176.5D, ._InvoiceID = 11}}

        ' The lines are built from the database first; GenerateWELNEVIKFile then writes the
        ' content and the export file name from the register number.
        Assert.True(clsWELNEVIKRegister.Build_WELNEVIKFile_Lines(typHeader, typConnection))
        Assert.True(clsWELNEVIK.GenerateWELNEVIKFile(typHeader.WELNEVIK, "R0001", typConnection))

        ' The invoice's line, then one for each of its consignments (net with extra charges; taxed "S", free "F").
        Assert.Equal("WELNEVIK_R0001.txt", typHeader.WELNEVIK.Filename_ForExport)
        Dim sLines() As String = typHeader.WELNEVIK.FileContent.ToString.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' One line for the invoice plus one for each of its two consignments.
        Assert.Equal(3, sLines.Length)
        ' The invoice line carries the header's totals as whole cents, zero-padded: 165.00 net as
        ' 16500, 176.50 gross as 17650, 11.50 tax as 1150.
        Assert.Equal("NTAU01INV11     20260309000000000016500AUD000000000017650000000000001150", sLines(0))
        ' The net is the subtotal plus extra charges, 100 + 15 = 115.00, written as 11500. Tax is
        ' charged, so the code is S, and the gross 126.50 is written as 12650.
        Assert.Equal("NPAU01INV11     20260309CN000001   Z000000000000011500S 1000000000012650AUD", sLines(1))
        ' No tax, so the code is F, and net and gross are both 50.00, written as 5000.
        Assert.Equal("NPAU01INV11     20260309CN000002   Z000000000000005000F 1000000000005000AUD", sLines(2))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChangingABuilderOrReportWarnsOfTheReportsAndFormsOverItAndAFormIsDeletedOnceConfirmed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Orders", .Description = "Customer orders"}
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Sales orders", .Description = "Open", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        ' The form's layout is kept through OleDb, which the stand-in has not; its row is seeded.
        Dim lFormID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [DWZ_Form] ([Name], [Description], [Code], [DWZReportID], [TypeID], [ReportItemID], [Active], [DesignFilterString]) VALUES ('Docket', 'Delivery docket', 'DOCKET', @p0, 1, 9, 1, '')", typReport.ID)
        Dim objCommon As New clsDWZ_Common(typConnection)

        ' Each warning names what may break and is answered with its default, Yes.
        Assert.True(objCommon.WarnBuilderChanges(typBuilder.ID))
        Assert.True(objCommon.WarnReportChanges(typReport.ID))
        Assert.True(objCommon.DeleteDWZForm(lFormID))

        Assert.Equal("0", TransportManifestJobsTests.Rows(typConnection, "SELECT COUNT(*) FROM [DWZ_Form]"))
        ' This history splits on CR LF, where the confirmation tests split on line feed alone.
        Dim sHistory() As String = typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, sHistory.Length)
        ' The builder's warning lists both the report over it and the form over that report.
        Assert.EndsWith("clsDWZ_Builder_1: Name: Sales orders, Desc: Open, Name: Docket, Desc: Delivery docket", sHistory(0))
        ' The report's warning lists only the form over it, and the entries come in the order the
        ' calls were made.
        Assert.EndsWith("clsDWZ_Report_1: Name: Docket, Desc: Delivery docket", sHistory(1))
        Assert.EndsWith("clsDWZ_Form_1", sHistory(2))
    End Sub

    <Fact>
    Public Sub PalletLoadSavedWithItsLinesCountsItsPallets()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' NumPallets is seeded as zero so the count below can only come from the save.
        Dim lLoadID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo], [EnteredDate], [NumPallets]) VALUES ('PL00001', @p0, 0)", #3/2/2026#)
        Dim typLoad As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(lLoadID, typConnection)
        typLoad.CustomerID = 8
        For Each lPackageID As Long In {5, 6}
            typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PalletLoadID = lLoadID, .PackageID = lPackageID})
        Next

        ' The save writes the two new lines and sets NumPallets from them; the failure message is
        ' the handler's history.
        Assert.True(clsPalletLoad.UpdateWMS_PalletLoad(typLoad, Nothing, Nothing, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The customer is stored, and NumPallets is 2, one per line saved with the load.
        Assert.Equal("PL00001|8|2", TransportManifestJobsTests.Rows(typConnection, "SELECT [LoadNo], [CustomerID], [NumPallets] FROM [WMS_PalletLoad]"))
        Assert.Equal("5;6", TransportManifestJobsTests.Rows(typConnection, "SELECT [PackageID] FROM [WMS_PalletLoadLine] WHERE [PalletLoadID] = " & lLoadID & " ORDER BY [PackageID]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
