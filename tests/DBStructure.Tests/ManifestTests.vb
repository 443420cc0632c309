''' <summary>Transport manifests and delivery runs: runs found by postcode on their days of the delivery cycle, the database functions manifests read, on the stand-in database.</summary>
Public Class ManifestTests

    ''' <summary>A manifest with the subcontractor's cost and the date it was last updated; returns its ID.</summary>
    Private Shared Function SeedManifest(ByVal typConnection As clsConnectionVars, ByVal sNumber As String, ByVal decCost As Decimal, ByVal dteUpdated As Date) As Long
        ' The cost goes into SubcontractorCost, the amount the cost analysis later shares among
        ' the consignments on this manifest. LastUpdated is the date the since-a-date search
        ' compares against.
        Dim colParameters As New Hashtable From {{"@Number", sNumber}, {"@Cost", decCost}, {"@Updated", dteUpdated}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [SubcontractorCost], [LastUpdated]) VALUES (@Number, @Cost, @Updated)", colParameters))
        ' Identity is read straight after the insert and before any other statement on the
        ' connection, so it is the new manifest's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A consignment with its revenue before tax and its cost weight, on one line of iItems items (an item line each); returns its ID.</summary>
    Private Shared Function SeedConsignment(ByVal typConnection As clsConnectionVars, ByVal sNumber As String, ByVal decSubTotal As Decimal, ByVal decExtra As Decimal, ByVal decCostWeight As Decimal, ByVal iItems As Integer, ByVal dteUpdated As Date, Optional ByRef lFirstItemID As Long = 0) As Long
        ' Every insert below goes through this one connector, so each Identity read belongs to the
        ' insert just before it.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' One Hashtable serves both inserts. @Items and @Weight therefore set the consignment's
        ' totals and its single line alike, so the line's CostWeight always equals the
        ' consignment's TotalCostWeight.
        Dim colParameters As New Hashtable From {{"@Number", sNumber}, {"@SubTotal", decSubTotal}, {"@Extra", decExtra}, {"@Weight", decCostWeight}, {"@Items", iItems}, {"@Updated", dteUpdated}}
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [SubTotal], [ExtraCharges], [TotalCostWeight], [TotalItems], [LastUpdated]) VALUES (@Number, @SubTotal, @Extra, @Weight, @Items, @Updated)", colParameters))
        Dim lConsignmentID As Long = dbc.Identity
        ' The consignment ID is known only after the first insert. Hashtable.Add throws on a
        ' duplicate key, so it is added exactly once, before the line insert that needs it.
        colParameters.Add("@ConsignmentID", lConsignmentID)
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [CostWeight]) VALUES (@ConsignmentID, @Items, @Weight)", colParameters))
        Dim lLineID As Long = dbc.Identity
        ' Each item becomes its own item line, numbered 1 to iItems with one item each. With
        ' iItems 0 the loop does not run, and lFirstItemID keeps whatever the caller passed in.
        For iItem As Integer = 1 To iItems
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items]) VALUES (@LineID, @ItemNo, 1)", New Hashtable From {{"@LineID", lLineID}, {"@ItemNo", iItem}}))
            ' Only the first item's ID is handed back, so a test can put part of a consignment on
            ' a manifest, as the second manifest does with A.
            If iItem = 1 Then lFirstItemID = dbc.Identity
        Next
        Return lConsignmentID
    End Function

    ''' <summary>Puts a consignment (lItemID 0) or one of its items on a manifest.</summary>
    Private Shared Sub SeedManifestLine(ByVal typConnection As clsConnectionVars, ByVal lManifestID As Long, ByVal lConsignmentID As Long, Optional ByVal lItemID As Long = 0)
        ' An lItemID of 0 stores a line for the whole consignment; any other value puts only that
        ' item line on the manifest.
        Dim colParameters As New Hashtable From {{"@ManifestID", lManifestID}, {"@ConsignmentID", lConsignmentID}, {"@ItemID", lItemID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (@ManifestID, @ConsignmentID, @ItemID)", colParameters))
    End Sub

    ''' <summary>
    ''' Runs a query that must return exactly one row and gives back its first column as a Decimal.
    ''' Assert.Single fails the test on zero or several rows, so each lookup also checks there is
    ''' only one matching cost row.
    ''' </summary>
    Private Shared Function Value(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal colParameters As Hashtable) As Decimal
        Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, colParameters)
        Return CDec(Assert.Single(dsData.Tables(0).Rows.Cast(Of DataRow)())(0))
    End Function

    <Fact>
    Public Sub CostAnalysisSharesEachManifestsCostByWeightAndEachConsignmentsRevenueByCost()
        ' Each test opens its own connection, so the seeded rows below are all the data the
        ' analysis sees.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lItemID As Long
        ' Consignment A: revenue 400 + 100, cost weight 300 over two items; B: revenue 1000, cost weight 700.
        Dim lAID As Long = SeedConsignment(typConnection, "CNA", 400D, 100D, 300D, 2, #1/5/2026#, lItemID)
        ' B has a single item, so a manifest line for it with no item ID carries all of it.
        Dim lBID As Long = SeedConsignment(typConnection, "CNB", 1000D, 0D, 700D, 1, #1/5/2026#)
        ' C never gets a manifest line; its only trace on manifest 1 is the stale cost row added
        ' below.
        Dim lCID As Long = SeedConsignment(typConnection, "CNC", 800D, 0D, 500D, 1, #1/5/2026#)
        ' Manifest 1 (cost 1000) carries A and B whole, and still holds a cost row for C, which has left it.
        Dim lFirstID As Long = SeedManifest(typConnection, "M1", 1000D, #1/5/2026#)
        SeedManifestLine(typConnection, lFirstID, lAID)
        SeedManifestLine(typConnection, lFirstID, lBID)
        ' This cost row of 99 has no matching manifest line, and the analysis is expected to
        ' delete it.
        Assert.True(clsTMS_ManifestConsignmentCost.InsertTMS_ManifestConsignmentCost(New cls_TMS_ManifestConsignmentCost With {.ManifestID = lFirstID, .ConsignmentID = lCID, .Cost = 99}, typConnection))
        ' Manifest 2 (cost 200) carries one of A's two items.
        Dim lSecondID As Long = SeedManifest(typConnection, "M2", 200D, #1/5/2026#)
        ' lItemID is A's first item, so manifest 2 carries one of A's two items.
        SeedManifestLine(typConnection, lSecondID, lAID, lItemID)

        ' ProcessDataAnalysis recomputes every cost row and returns them as a DataView; the
        ' assertions then read the stored results back from the tables.
        Dim dvResult As DataView = clsTMS_ManifestConsignmentCost.ProcessDataAnalysis(typConnection)

        ' A on both manifests and B; C's cost row is deleted and left out.
        Assert.Equal(3, dvResult.Count)
        ' Manifest 1's 1000 goes 30 : 70 by weight; A's manifest 2 leg is its whole 200.
        Dim sCost As String = "SELECT [Cost] FROM [TMS_ManifestConsignmentCost] WHERE [ManifestID] = @ManifestID AND [ConsignmentID] = @ConsignmentID"
        ' A's share is 1000 × 300 / (300 + 700) = 300.
        Assert.Equal(300D, Value(typConnection, sCost, New Hashtable From {{"@ManifestID", lFirstID}, {"@ConsignmentID", lAID}}))
        Assert.Equal(700D, Value(typConnection, sCost, New Hashtable From {{"@ManifestID", lFirstID}, {"@ConsignmentID", lBID}}))
        ' A is the only consignment on manifest 2, so it takes all 200, even though only one of
        ' its two items travels there.
        Assert.Equal(200D, Value(typConnection, sCost, New Hashtable From {{"@ManifestID", lSecondID}, {"@ConsignmentID", lAID}}))
        ' The stale row for C must be gone, not just zeroed, so the count of its rows must be 0.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ManifestConsignmentCost] WHERE [ConsignmentID] = @ID", New Hashtable From {{"@ID", lCID}}).Tables(0).Rows.Count)
        Dim sTotalCost As String = "SELECT [TotalCost] FROM [TMS_Consignment] WHERE [ID] = @ID"
        ' A consignment's TotalCost is the sum of its legs: A is 300 + 200 = 500, and B has one
        ' leg of 700.
        Assert.Equal(500D, Value(typConnection, sTotalCost, New Hashtable From {{"@ID", lAID}}))
        Assert.Equal(700D, Value(typConnection, sTotalCost, New Hashtable From {{"@ID", lBID}}))
        ' A's legs cost 300 and 200: manifest 1 takes 60% of A's 500, manifest 2 40% of the 250 its one item brings.
        Dim sRevenue As String = "SELECT [TotalRevenue] FROM [TMS_Manifest] WHERE [ID] = @ID"
        ' A's revenue is 400 + 100 = 500. Manifest 1 gets 60% of it, 300, plus B's whole 1000,
        ' giving 1300. Manifest 2 gets 40% of the 250 that half of A's items bring, giving 100.
        Assert.Equal(1300D, Value(typConnection, sRevenue, New Hashtable From {{"@ID", lFirstID}}))
        Assert.Equal(100D, Value(typConnection, sRevenue, New Hashtable From {{"@ID", lSecondID}}))
        ' An empty message history means nothing was logged as an error during the analysis.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CostAnalysisUnderACommaCultureWritesAFractionalCostWhole()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The thread's culture is saved so the Finally block can restore it, and later tests on
        ' this thread do not run under German formatting.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 100.25D formats as "100,25". This test checks that the stored cost still
        ' keeps its fraction under that culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' One consignment alone on a manifest that cost 100.25.
            Dim lAID As Long = SeedConsignment(typConnection, "CNA", 500D, 0D, 300D, 1, #1/5/2026#)
            ' A is alone on this manifest, so it takes the whole 100.25 as its cost.
            Dim lManifestID As Long = SeedManifest(typConnection, "M1", 100.25D, #1/5/2026#)
            SeedManifestLine(typConnection, lManifestID, lAID)

            Assert.NotNull(clsTMS_ManifestConsignmentCost.ProcessDataAnalysis(typConnection))

            ' The cost row must hold exactly 100.25, not a rounded or scaled value.
            Assert.Equal(100.25D, Value(typConnection, "SELECT [Cost] FROM [TMS_ManifestConsignmentCost] WHERE [ManifestID] = @ID", New Hashtable From {{"@ID", lManifestID}}))
            Assert.Equal(100.25D, Value(typConnection, "SELECT [TotalCost] FROM [TMS_Consignment] WHERE [ID] = @ID", New Hashtable From {{"@ID", lAID}}))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' This runs even when an assertion fails, so the culture is always put back.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try
    End Sub

    <Fact>
    Public Sub CostAnalysisSinceADateTakesTheManifestsTheChangesTouch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A was last updated on 10 March, after the 1 March cutoff; everything else here dates
        ' from 5 January.
        Dim lAID As Long = SeedConsignment(typConnection, "CNA", 500D, 0D, 300D, 1, #3/10/2026#)
        Dim lBID As Long = SeedConsignment(typConnection, "CNB", 1000D, 0D, 700D, 1, #1/5/2026#)
        Dim lCID As Long = SeedConsignment(typConnection, "CNC", 800D, 0D, 500D, 1, #1/5/2026#)
        Dim lFirstID As Long = SeedManifest(typConnection, "M1", 1000D, #1/5/2026#)
        Dim lSecondID As Long = SeedManifest(typConnection, "M2", 200D, #1/5/2026#)
        Dim lThirdID As Long = SeedManifest(typConnection, "M3", 300D, #1/5/2026#)
        ' A, changed in March, is on manifests 1 and 2; manifest 2 also carries B; manifest 3 only C.
        SeedManifestLine(typConnection, lFirstID, lAID)
        SeedManifestLine(typConnection, lSecondID, lAID)
        SeedManifestLine(typConnection, lSecondID, lBID)
        SeedManifestLine(typConnection, lThirdID, lCID)

        ' The result is keyed by manifest ID, and each key holds the cost entries for every
        ' consignment on that manifest.
        Dim dicManifests As Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost)) = clsTMS_Manifest.GetDataAnalysisManifests(True, typConnection, #3/1/2026#)

        ' Manifests 1 and 2 are chosen only because A changed after the cutoff, since their own
        ' LastUpdated is in January. Manifest 3 and C are both older and are left out.
        Assert.Equal({lFirstID, lSecondID}, dicManifests.Keys.OrderBy(Function(l) l).ToArray())
        ' Manifest 2 is taken whole, so B appears with A even though B itself did not change.
        Assert.Equal({lAID, lBID}, dicManifests(lSecondID).Select(Function(typCost) typCost.ConsignmentID).OrderBy(Function(l) l).ToArray())
        Dim typB As cls_TMS_ManifestConsignmentCost = dicManifests(lSecondID).First(Function(typCost) typCost.ConsignmentID = lBID)
        ' No cost row was seeded for B on manifest 2, and it comes back marked "ADDED".
        Assert.Equal("ADDED", typB._Status)
        ' B's revenue is its SubTotal of 1000 plus ExtraCharges of 0; the 200 below is manifest
        ' 2's own cost.
        Assert.Equal(1000D, typB._ConsignmentRevenue)
        Assert.Equal(200D, typB._SubcontractorCost)
        ' B's manifest line has no item ID, so all of its items count as manifested.
        Assert.Equal(DBConnector.YesNoType.Yes, typB._AllItemsManifested)
        Assert.Equal("M2", typB._ManifestNumber)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeliveryRunIsFoundByPostcodeWithTheNextDayItGoes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A one-week delivery cycle from Monday 2 March 2026; the run goes on its days 2 and 4 (Wednesday and Friday).
        Assert.True(clsDelivCycleSetup.InsertTMS_DelivCycleSetup(New cls_TMS_DelivCycleSetup With {.StartDate = #3/2/2026#, .NumCycleWeeks = 1}, typConnection))
        Dim typRun As New cls_DeliveryRun With {.Code = "NTH", .Description = "North side"}
        ' Offset 2 falls on Wednesday 4 March and offset 4 on Friday 6 March, and each repeats a
        ' week later.
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 2})
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 4})
        typRun.DeliveryRunPostCodes.Add(New cls_DeliveryRunPostCode With {.PostCode = "4000", .Suburb = "BRISBANE"})
        Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))

        ' The search date is Thursday 5 March. Wednesday has passed that week, so Friday 6 March
        ' is expected as the next date.
        Dim typFound As cls_DeliveryRun = clsDeliveryRun.GetDeliveryRunFromPostcode("4000", "BRISBANE", typConnection, #3/5/2026#)

        ' The run found by postcode and suburb must be the one just inserted, whose ID was set by
        ' InsertDeliveryRun.
        Assert.Equal(typRun.ID, typFound.ID)
        Assert.Equal("North side", typFound.Description)
        Assert.Equal(#3/6/2026#, typFound._NextAvailDate)
        ' From Saturday the next day it goes is Wednesday.
        Assert.Equal(#3/11/2026#, clsDeliveryRun.GetNextAvailScheduleDate(typRun.ID, #3/7/2026#, typConnection))
        ' A postcode it does not serve finds none.
        Assert.Equal(0L, clsDeliveryRun.GetDeliveryRunFromPostcode("4101", "", typConnection, #3/5/2026#).ID)
        ' Neither the lookups nor the miss on 4101 should log an error.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ActivitiesPutOnAManifestAddUpToItsDuration()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A cost of 0 is enough here; only the manifest's ID matters to its activities.
        Dim lManifestID As Long = SeedManifest(typConnection, "M1", 0D, #1/5/2026#)
        ' A 45-minute load and a 1 hour 30 minute unload, as the first and second stops.
        Dim typLoad As New cls_TMS_ManifestActivity With {.Description = "Load", .DurationMinute = 45, ._ManifestID = lManifestID, ._OrderPosition = 1}
        ' 1 hour 30 minutes is 90 minutes, and with the load's 45 that makes 135 minutes.
        Dim typUnload As New cls_TMS_ManifestActivity With {.Description = "Unload", .DurationHour = 1, .DurationMinute = 30, ._ManifestID = lManifestID, ._OrderPosition = 2}

        ' The message history is passed as the assertion message, so a failed save shows what was
        ' logged.
        Assert.True(clsManifestActivity.SaveManifestActivity(typLoad, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.True(clsManifestActivity.SaveManifestActivity(typUnload, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' 135 minutes is 2 hours 15 minutes, written as "2:15".
        Assert.Equal("2:15", clsManifestActivity.FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes(lManifestID, typConnection))
        Assert.Equal("Unload", clsManifestActivity.GetTMS_ManifestActivity(typUnload.ID, typConnection).Description)
        ' Saving an activity also writes a TMS_ManifestLine row pointing at it. Ordering by
        ' OrderPosition must give load then unload.
        Dim dsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ManifestActivityID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ID ORDER BY [OrderPosition]", New Hashtable From {{"@ID", lManifestID}})
        Assert.Equal({typLoad.ID, typUnload.ID}, dsLines.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CLng(r(0))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeliveryRunEditedInAnotherLanguageKeepsItsNameAndShowsItsDays()
        ' The cycle setup below is built only in memory and is passed to the grid query later.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A one-week cycle from Monday 2 March 2026 that runs on weekdays.
        Dim typSetup As New cls_TMS_DelivCycleSetup With {.StartDate = #3/2/2026#, .NumCycleWeeks = 1, .Monday_Valid = DBConnector.YesNoType.Yes, .Tuesday_Valid = DBConnector.YesNoType.Yes,
            .Wednesday_Valid = DBConnector.YesNoType.Yes, .Thursday_Valid = DBConnector.YesNoType.Yes, .Friday_valid = DBConnector.YesNoType.Yes}
        Dim typRun As New cls_DeliveryRun With {.Code = "NTH", .Description = "North side"}
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 2})
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 4})
        ' The run is first stored while the current language is still the first one, with offsets
        ' 2 and 4.
        Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))

        ' Edited in the second language: renamed there, and now going on day 1 only.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typRun.Code = "NRD"
        typRun.Description = "Nordseite"
        typRun.DeliveryRunDays.Clear()
        ' Clearing the list before adding day 1 means the update must replace offsets 2 and 4, not
        ' add to them.
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 1, .StartTime = #3/2/2026 7:30:00 AM#})
        ' The first update in language 2 creates the translation row.
        Assert.True(clsDeliveryRun.UpdateDeliveryRun(typRun, typConnection), typConnection.chlHandler.GetMessageHistory())
        typRun.Description = "Nord"
        ' The second update must change that same row, and the Assert.Single below fails if
        ' another row was added.
        Assert.True(clsDeliveryRun.UpdateDeliveryRun(typRun, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The run's own description stays "North side" after both edits in language 2.
        Assert.Equal("North side", clsDeliveryRun.GetDeliveryRun(typRun.ID, typConnection).Description)
        Assert.True(clsDeliveryRun_ML.IsExist_DeliveryRun_ML(typRun.ID, 2, typConnection))
        ' The filter is built by joining the numeric run ID into the SQL text, and exactly one
        ' translation row must match it.
        Dim rTranslation As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable(clsDeliveryRun_ML.GetSQL_DeliveryRun_ML(" WHERE [DeliveryRunID] = " & typRun.ID, typConnection)).Rows.Cast(Of DataRow)())
        Assert.Equal("Nord", rTranslation("Description"))
        ' The cycle's schedule marks the one day the run now goes, with its start time.
        Dim dvGrid As DataView = clsDeliveryRunDay.GetDeliveryRunGridData(typSetup, typRun.ID, typConnection)
        ' Five weekdays are valid in the one-week cycle, and the grid has one row for each.
        Assert.Equal(5, dvGrid.Count)
        ' Only the offset 1 row is selected, which shows the update dropped days 2 and 4.
        Dim rSelected As DataRowView = Assert.Single(dvGrid.Cast(Of DataRowView)().Where(Function(r) CInt(r("Selected")) = DBConnector.YesNoType.Yes))
        Assert.Equal(1, CInt(rSelected("OffsetDays")))
        ' The day's start time is kept through the update and shown in the grid.
        Assert.Equal(#3/2/2026 7:30:00 AM#, CDate(rSelected("StartTime")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestKeepsItsDriversTimesAndExtraCosts()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')"))
        Dim lDepotID As Long = dbc.Identity
        ' AddParam returns the new parameter's ID; the code "HR" comes back later as the extra
        ' cost's _UOMCode.
        Dim lHourID As Long = TestDatabase.AddParam(typConnection, "UOM", "HR", 0)
        ' ApplyFuelLevy is set on the charge itself, and the last assertion reads it back through
        ' the manifest's extra cost.
        Dim typToll As New cls_TMS_ExtraCost With {.Code = "TOLL", .Description = "Road toll", .GLAccountID = 61, .ApplyFuelLevy = DBConnector.YesNoType.Yes}
        Assert.True(clsExtraCost.InsertTMS_ExtraCost(typToll, typConnection))
        ' The charge's ID is looked up by its code after the insert, which returns only success or
        ' failure.
        Dim lTollID As Long = clsExtraCost.GetTMS_ExtraCostID(" WHERE [Code] = 'TOLL'", typConnection)
        Dim typWait As New cls_TMS_ExtraCost With {.Code = "WAIT", .Description = "Waiting time", .GLAccountID = 62}
        Assert.True(clsExtraCost.InsertTMS_ExtraCost(typWait, typConnection))
        Dim lWaitID As Long = clsExtraCost.GetTMS_ExtraCostID(" WHERE [Code] = 'WAIT'", typConnection)
        Dim typManifest As New cls_TMS_Manifest With {.FromDepotID = lDepotID, .ToDepotID = lDepotID, .FromLocationType = e_LocationType.Depot, .ToLocationType = e_LocationType.Depot}
        clsTMS_Manifest.PopulateFromDepot(typManifest, typConnection)
        ' Totals are given directly, not computed here: 2 × 7.5 = 15, and below, 1.5 × 60 = 90.
        typManifest.ManifestExtraCosts.Add(New cls_TMS_ManifestExtraCost With {.ChargeID = lTollID, .Description = "M5 toll", .Quantity = 2, .Rate = 7.5, .Total = 15})
        typManifest.ManifestExtraCosts.Add(New cls_TMS_ManifestExtraCost With {.ChargeID = lWaitID, .UOMID = lHourID, .Description = "Held at dock", .Quantity = 1.5, .Rate = 60, .Total = 90})
        ' Two drivers, the first one in charge; the times of the run as planned, listed in their row order.
        For Each sDriver As String In {"Sam Jones", "Ali Khan"}
            ' The driver's name fills both EmployeeNo and Name, and Identity is read before the
            ' next insert.
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES (@Name, @Name)", New Hashtable From {{"@Name", sDriver}}))
            ' Only Sam Jones has MainDriver set to 1, so exactly one driver is in charge.
            typManifest.ManifestDriver.Add(New cls_TMS_ManifestDriver With {.DriverID = dbc.Identity, .MainDriver = If(sDriver = "Sam Jones", 1, 0)})
        Next
        Dim lLoadID As Long = TestDatabase.AddParam(typConnection, "MANIFEST_TIME_TYPE", "LOAD", 0)
        Dim lTravelID As Long = TestDatabase.AddParam(typConnection, "MANIFEST_TIME_TYPE", "TRAVEL", 0)
        ' Travel is added first but has RowOrder 2, and load comes second with RowOrder 1.
        typManifest.ManifestTimes.Add(New cls_TMS_ManifestTimes With {.TypeID = lTravelID, .EstStartTime = #3/2/2026 9:00:00 AM#, .EstEndTime = #3/2/2026 1:00:00 PM#, .RowOrder = 2})
        typManifest.ManifestTimes.Add(New cls_TMS_ManifestTimes With {.TypeID = lLoadID, .EstStartTime = #3/2/2026 8:00:00 AM#, .EstEndTime = #3/2/2026 9:00:00 AM#, .RowOrder = 1})

        ' A single insert is expected to store the manifest together with its extra costs, drivers
        ' and times.
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim lstDrivers As List(Of cls_TMS_ManifestDriver) = clsTMS_ManifestDriver.GetManifestDrivers(typManifest.ID, typConnection)
        Assert.Equal(2, lstDrivers.Count)
        Assert.Equal("Sam Jones", clsTMS_ManifestDriver.GetManifestDriver(typManifest.ID, typConnection).Tables(0).Select("MainDriver = 1").Single()("Name"))
        ' Load comes back before travel, so the times are read in RowOrder, not in the order they
        ' were added.
        Assert.Equal({lLoadID, lTravelID}, clsTMS_ManifestTimes.GetAllManifestTimes(typManifest.ID, typConnection).Select(Function(t) t.TypeID).ToArray())
        ' Index 1 is the travel row, which ends at 1 PM.
        Assert.Equal(#3/2/2026 1:00:00 PM#, clsTMS_ManifestTimes.GetAllManifestTimes(typManifest.ID, typConnection)(1).EstEndTime)
        Dim dtsCosts As DataSet = clsTMS_ManifestExtraCost.GetManifestExtraCosts(typManifest.ID, typConnection)
        Assert.Equal(2, dtsCosts.Tables(0).Rows.Count)
        ' The filter names TMS_ManifestExtraCost in full, and the row comes back with the charge's
        ' code filled in.
        Dim typWaiting As cls_TMS_ManifestExtraCost = clsTMS_ManifestExtraCost.GetTMS_ManifestExtraCost(" WHERE [TMS_ManifestExtraCost].[ChargeID] = " & lWaitID, typConnection)
        Assert.Equal("WAIT", typWaiting._ChargeCode)
        Assert.Equal("HR", typWaiting._UOMCode)
        Assert.Equal(90.0, typWaiting.Total)
        Assert.Equal(DBConnector.YesNoType.Yes, clsTMS_ManifestExtraCost.GetTMS_ManifestExtraCost(" WHERE [TMS_ManifestExtraCost].[ChargeID] = " & lTollID, typConnection)._ApplyFuelLevy)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub VehicleTypeEditedInAnotherLanguageIsReadInEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Names are shown in the user's language (SYS_PREFERENCES LANGCOMBO).
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        Assert.True(clsVehicleType.InsertTMS_VehicleType(New cls_TMS_VehicleType With {.Code = "RIGID", .Description = "Rigid truck", .Tyres = 6, .KGCapacity = 8000}, typConnection))
        Dim typType As cls_TMS_VehicleType = clsVehicleType.GetTMS_VehicleType(" WHERE [Code] = 'RIGID'", typConnection)

        ' From here on, the edit is saved in language 2.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typType.Code = "STARR"
        typType.Description = "Starrer LKW"
        typType.KGCapacity = 9000
        Assert.True(clsVehicleType.UpdateTMS_VehicleType(typType, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Reading the type back in language 2 returns the translated description and the new
        ' capacity.
        Dim typRead As cls_TMS_VehicleType = clsVehicleType.GetTMS_VehicleType(typType.ID, typConnection)
        Assert.Equal("Starrer LKW", typRead.Description)
        Assert.Equal(9000.0, typRead.KGCapacity)
        Assert.True(clsVehicleType_ML.IsExist_TMS_VehicleType_ML(typType.ID, 2, typConnection))
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' Back in language 1, the original description is returned.
        Assert.Equal("Rigid truck", clsVehicleType.GetTMS_VehicleType(typType.ID, typConnection).Description)
        ' With an excluded ID of 0, "RIGID" is found, so the base code was not renamed by the edit
        ' in language 2.
        Assert.True(clsVehicleType.IsExist_TMS_VehicleType("RIGID", 0, typConnection))
        ' When the type's own ID is excluded, no other "RIGID" is found, so the duplicate check
        ' ignores the record being edited.
        Assert.False(clsVehicleType.IsExist_TMS_VehicleType("RIGID", typType.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
