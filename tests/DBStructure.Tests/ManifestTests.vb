''' <summary>Transport manifests and delivery runs: runs found by postcode on their days of the delivery cycle, the database functions manifests read, on the stand-in database.</summary>
Public Class ManifestTests

    ''' <summary>A manifest with the subcontractor's cost and the date it was last updated; returns its ID.</summary>
    Private Shared Function SeedManifest(ByVal typConnection As clsConnectionVars, ByVal sNumber As String, ByVal decCost As Decimal, ByVal dteUpdated As Date) As Long
        Dim colParameters As New Hashtable From {{"@Number", sNumber}, {"@Cost", decCost}, {"@Updated", dteUpdated}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [SubcontractorCost], [LastUpdated]) VALUES (@Number, @Cost, @Updated)", colParameters))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A consignment with its revenue before tax and its cost weight, on one line of iItems items (an item line each); returns its ID.</summary>
    Private Shared Function SeedConsignment(ByVal typConnection As clsConnectionVars, ByVal sNumber As String, ByVal decSubTotal As Decimal, ByVal decExtra As Decimal, ByVal decCostWeight As Decimal, ByVal iItems As Integer, ByVal dteUpdated As Date, Optional ByRef lFirstItemID As Long = 0) As Long
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim colParameters As New Hashtable From {{"@Number", sNumber}, {"@SubTotal", decSubTotal}, {"@Extra", decExtra}, {"@Weight", decCostWeight}, {"@Items", iItems}, {"@Updated", dteUpdated}}
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [SubTotal], [ExtraCharges], [TotalCostWeight], [TotalItems], [LastUpdated]) VALUES (@Number, @SubTotal, @Extra, @Weight, @Items, @Updated)", colParameters))
        Dim lConsignmentID As Long = dbc.Identity
        colParameters.Add("@ConsignmentID", lConsignmentID)
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [CostWeight]) VALUES (@ConsignmentID, @Items, @Weight)", colParameters))
        Dim lLineID As Long = dbc.Identity
        For iItem As Integer = 1 To iItems
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items]) VALUES (@LineID, @ItemNo, 1)", New Hashtable From {{"@LineID", lLineID}, {"@ItemNo", iItem}}))
            If iItem = 1 Then lFirstItemID = dbc.Identity
        Next
        Return lConsignmentID
    End Function

    ''' <summary>Puts a consignment (lItemID 0) or one of its items on a manifest.</summary>
    Private Shared Sub SeedManifestLine(ByVal typConnection As clsConnectionVars, ByVal lManifestID As Long, ByVal lConsignmentID As Long, Optional ByVal lItemID As Long = 0)
        Dim colParameters As New Hashtable From {{"@ManifestID", lManifestID}, {"@ConsignmentID", lConsignmentID}, {"@ItemID", lItemID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (@ManifestID, @ConsignmentID, @ItemID)", colParameters))
    End Sub

    Private Shared Function Value(ByVal typConnection As clsConnectionVars, ByVal sSQL As String, ByVal colParameters As Hashtable) As Decimal
        Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, colParameters)
        Return CDec(Assert.Single(dsData.Tables(0).Rows.Cast(Of DataRow)())(0))
    End Function

    <Fact>
    Public Sub CostAnalysisSharesEachManifestsCostByWeightAndEachConsignmentsRevenueByCost()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lItemID As Long
        ' Consignment A: revenue 400 + 100, cost weight 300 over two items; B: revenue 1000, cost weight 700.
        Dim lAID As Long = SeedConsignment(typConnection, "CNA", 400D, 100D, 300D, 2, #1/5/2026#, lItemID)
        Dim lBID As Long = SeedConsignment(typConnection, "CNB", 1000D, 0D, 700D, 1, #1/5/2026#)
        Dim lCID As Long = SeedConsignment(typConnection, "CNC", 800D, 0D, 500D, 1, #1/5/2026#)
        ' Manifest 1 (cost 1000) carries A and B whole, and still holds a cost row for C, which has left it.
        Dim lFirstID As Long = SeedManifest(typConnection, "M1", 1000D, #1/5/2026#)
        SeedManifestLine(typConnection, lFirstID, lAID)
        SeedManifestLine(typConnection, lFirstID, lBID)
        Assert.True(clsTMS_ManifestConsignmentCost.InsertTMS_ManifestConsignmentCost(New cls_TMS_ManifestConsignmentCost With {.ManifestID = lFirstID, .ConsignmentID = lCID, .Cost = 99}, typConnection))
        ' Manifest 2 (cost 200) carries one of A's two items.
        Dim lSecondID As Long = SeedManifest(typConnection, "M2", 200D, #1/5/2026#)
        SeedManifestLine(typConnection, lSecondID, lAID, lItemID)

        Dim dvResult As DataView = clsTMS_ManifestConsignmentCost.ProcessDataAnalysis(typConnection)

        Assert.Equal(4, dvResult.Count)
        ' Manifest 1's 1000 goes 30 : 70 by weight; A's manifest 2 leg is its whole 200.
        Dim sCost As String = "SELECT [Cost] FROM [TMS_ManifestConsignmentCost] WHERE [ManifestID] = @ManifestID AND [ConsignmentID] = @ConsignmentID"
        Assert.Equal(300D, Value(typConnection, sCost, New Hashtable From {{"@ManifestID", lFirstID}, {"@ConsignmentID", lAID}}))
        Assert.Equal(700D, Value(typConnection, sCost, New Hashtable From {{"@ManifestID", lFirstID}, {"@ConsignmentID", lBID}}))
        Assert.Equal(200D, Value(typConnection, sCost, New Hashtable From {{"@ManifestID", lSecondID}, {"@ConsignmentID", lAID}}))
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ManifestConsignmentCost] WHERE [ConsignmentID] = @ID", New Hashtable From {{"@ID", lCID}}).Tables(0).Rows.Count)
        Dim sTotalCost As String = "SELECT [TotalCost] FROM [TMS_Consignment] WHERE [ID] = @ID"
        Assert.Equal(500D, Value(typConnection, sTotalCost, New Hashtable From {{"@ID", lAID}}))
        Assert.Equal(700D, Value(typConnection, sTotalCost, New Hashtable From {{"@ID", lBID}}))
        ' A's legs cost 300 and 200: manifest 1 takes 60% of A's 500, manifest 2 40% of the 250 its one item brings.
        Dim sRevenue As String = "SELECT [TotalRevenue] FROM [TMS_Manifest] WHERE [ID] = @ID"
        Assert.Equal(1300D, Value(typConnection, sRevenue, New Hashtable From {{"@ID", lFirstID}}))
        Assert.Equal(100D, Value(typConnection, sRevenue, New Hashtable From {{"@ID", lSecondID}}))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CostAnalysisSinceADateTakesTheManifestsTheChangesTouch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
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

        Dim dicManifests As Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost)) = clsTMS_Manifest.GetDataAnalysisManifests(True, typConnection, #3/1/2026#)

        Assert.Equal({lFirstID, lSecondID}, dicManifests.Keys.OrderBy(Function(l) l).ToArray())
        Assert.Equal({lAID, lBID}, dicManifests(lSecondID).Select(Function(typCost) typCost.ConsignmentID).OrderBy(Function(l) l).ToArray())
        Dim typB As cls_TMS_ManifestConsignmentCost = dicManifests(lSecondID).First(Function(typCost) typCost.ConsignmentID = lBID)
        Assert.Equal("ADDED", typB._Status)
        Assert.Equal(1000D, typB._ConsignmentRevenue)
        Assert.Equal(200D, typB._SubcontractorCost)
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
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 2})
        typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 4})
        typRun.DeliveryRunPostCodes.Add(New cls_DeliveryRunPostCode With {.PostCode = "4000", .Suburb = "BRISBANE"})
        Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))

        Dim typFound As cls_DeliveryRun = clsDeliveryRun.GetDeliveryRunFromPostcode("4000", "BRISBANE", typConnection, #3/5/2026#)

        Assert.Equal(typRun.ID, typFound.ID)
        Assert.Equal("North side", typFound.Description)
        Assert.Equal(#3/6/2026#, typFound._NextAvailDate)
        ' From Saturday the next day it goes is Wednesday.
        Assert.Equal(#3/11/2026#, clsDeliveryRun.GetNextAvailScheduleDate(typRun.ID, #3/7/2026#, typConnection))
        ' A postcode it does not serve finds none.
        Assert.Equal(0L, clsDeliveryRun.GetDeliveryRunFromPostcode("4101", "", typConnection, #3/5/2026#).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ActivitiesPutOnAManifestAddUpToItsDuration()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManifestID As Long = SeedManifest(typConnection, "M1", 0D, #1/5/2026#)
        ' A 45-minute load and a 1 hour 30 minute unload, as the first and second stops.
        Dim typLoad As New cls_TMS_ManifestActivity With {.Description = "Load", .DurationMinute = 45, ._ManifestID = lManifestID, ._OrderPosition = 1}
        Dim typUnload As New cls_TMS_ManifestActivity With {.Description = "Unload", .DurationHour = 1, .DurationMinute = 30, ._ManifestID = lManifestID, ._OrderPosition = 2}

        Assert.True(clsManifestActivity.SaveManifestActivity(typLoad, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.True(clsManifestActivity.SaveManifestActivity(typUnload, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("2:15", clsManifestActivity.FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes(lManifestID, typConnection))
        Assert.Equal("Unload", clsManifestActivity.GetTMS_ManifestActivity(typUnload.ID, typConnection).Description)
        Dim dsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ManifestActivityID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ID ORDER BY [OrderPosition]", New Hashtable From {{"@ID", lManifestID}})
        Assert.Equal({typLoad.ID, typUnload.ID}, dsLines.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CLng(r(0))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
