''' <summary>Transport manifest templates and auto manifesting: manifests made from templates and consignments put onto their delivery run's manifest, on the stand-in database.</summary>
Public Class AutoManifestTests

    ''' <summary>
    ''' Inserts a depot whose name is its code and returns the ID of that insert; Identity is read
    ''' straight after ExecSQL, before any other insert can change it.
    ''' </summary>
    Private Shared Function SeedDepot(ByVal typConnection As clsConnectionVars, ByVal sCode As String) As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>A local template of the depot (from and to), for a delivery run when one is given, running 08:00 to 17:00.</summary>
    Private Shared Function NewTemplate(ByVal lDepotID As Long, ByVal lDeliveryRunID As Long) As cls_TMS_ManifestTemplate
        ' The template's entry date is 5 January with start and finish on the same day; tests that
        ' change the start or finish show how a manifest keeps their day and time offsets from
        ' this entry date.
        Return New cls_TMS_ManifestTemplate With {.Code = "LOCAL", .Description = "Local run", .FromDepotID = lDepotID, .ToDepotID = lDepotID, .DeliveryRunID = lDeliveryRunID,
            .DateEntered = #1/5/2026#, .EstStartDateTime = #1/5/2026 8:00:00 AM#, .EstFinishDateTime = #1/5/2026 5:00:00 PM#}
    End Function

    ''' <summary>
    ''' With AutoCreate on, one day prior to pickup and every weekday enabled, a manifest is due for
    ''' tomorrow whatever day the test runs, and a second run on the same day adds no other.
    ''' </summary>
    <Fact>
    Public Sub TemplateMakesTomorrowsManifestOnceADay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotID As Long = SeedDepot(typConnection, "SYD")
        Dim typTemplate As cls_TMS_ManifestTemplate = NewTemplate(lDepotID, 0)
        With typTemplate
            ' YesNoType.Yes turns on auto creation; each pickup day below is enabled the same way,
            ' so no weekday is skipped.
            .AutoCreate = DBConnector.YesNoType.Yes
            .AutoCreate_DaysPriorToPickup = 1
            .Pickup_Monday = DBConnector.YesNoType.Yes : .Pickup_Tuesday = DBConnector.YesNoType.Yes : .Pickup_Wednesday = DBConnector.YesNoType.Yes
            .Pickup_Thursday = DBConnector.YesNoType.Yes : .Pickup_Friday = DBConnector.YesNoType.Yes : .Pickup_Saturday = DBConnector.YesNoType.Yes : .Pickup_Sunday = DBConnector.YesNoType.Yes
        End With
        Assert.True(clsTMS_ManifestTemplate.InsertTMS_Manifest(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.True(clsTMS_ManifestTemplate.AutoCreateManifestFromTemplate(typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The second call is on the same day; Assert.Single below fails if it added another
        ' manifest.
        Assert.True(clsTMS_ManifestTemplate.AutoCreateManifestFromTemplate(typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim dsManifests As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [FromDepotID], [DateEntered], [EstStartDateTime], [ManifestNumber] FROM [TMS_Manifest]")
        Dim rManifest As DataRow = Assert.Single(dsManifests.Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal(lDepotID, CLng(rManifest("FromDepotID")))
        ' One day prior to pickup puts the manifest on tomorrow's date, e.g. a run on 9 March
        ' gives 10 March.
        Assert.Equal(Today.AddDays(1), CDate(rManifest("DateEntered")))
        ' The start takes the template's 08:00 time on the manifest's date, e.g. 10 March 08:00.
        Assert.Equal(Today.AddDays(1).AddHours(8), CDate(rManifest("EstStartDateTime")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The template starts one day after its entry date, so a manifest for 9 March starts and
    ''' finishes on 10 March at the template's 08:00 and 17:00.
    ''' </summary>
    <Fact>
    Public Sub ManifestFromATemplateThatStartsTheDayAfterItsEntryKeepsThatDayForItsStartAndFinish()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typTemplate As cls_TMS_ManifestTemplate = NewTemplate(SeedDepot(typConnection, "SYD"), 0)
        typTemplate.EstStartDateTime = #1/6/2026 8:00:00 AM#
        typTemplate.EstFinishDateTime = #1/6/2026 5:00:00 PM#
        Assert.True(clsTMS_ManifestTemplate.InsertTMS_Manifest(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' CreateManifest makes a manifest from the given template for the given date, without the
        ' auto-create rules.
        Assert.True(clsTMS_ManifestTemplate.CreateManifest(typTemplate.ID, #3/9/2026#, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim rManifest As DataRow = Assert.Single(typConnection.dbcConnector.GetDataSet("SELECT [EstStartDateTime], [EstFinishDateTime] FROM [TMS_Manifest]").Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal(#3/10/2026 8:00:00 AM#, CDate(rManifest("EstStartDateTime")))
        Assert.Equal(#3/10/2026 5:00:00 PM#, CDate(rManifest("EstFinishDateTime")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An overnight template runs 22:00 to 06:00 the next morning; with the start preset, the start
    ''' stays on the given date and the finish keeps its eight-hour span over midnight.
    ''' </summary>
    <Fact>
    Public Sub ManifestFromAnOvernightTemplateWithItsStartPresetFinishesOnTheNextMorning()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typTemplate As cls_TMS_ManifestTemplate = NewTemplate(SeedDepot(typConnection, "SYD"), 0)
        typTemplate.EstStartDateTime = #1/5/2026 10:00:00 PM#
        typTemplate.EstFinishDateTime = #1/6/2026 6:00:00 AM#
        Assert.True(clsTMS_ManifestTemplate.InsertTMS_Manifest(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' With bPresetEstimateStartDate set, 9 March gives a 22:00 start on 9 March and a 06:00
        ' finish on 10 March.
        Assert.True(clsTMS_ManifestTemplate.CreateManifest(typTemplate.ID, #3/9/2026#, typConnection, bPresetEstimateStartDate:=True), typConnection.chlHandler.GetMessageHistory())

        Dim rManifest As DataRow = Assert.Single(typConnection.dbcConnector.GetDataSet("SELECT [EstStartDateTime], [EstFinishDateTime] FROM [TMS_Manifest]").Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal(#3/9/2026 10:00:00 PM#, CDate(rManifest("EstStartDateTime")))
        Assert.Equal(#3/10/2026 6:00:00 AM#, CDate(rManifest("EstFinishDateTime")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two consignments for receivers on one delivery run are manifested; the lines follow the
    ''' receivers' drop sequence, not the order in which the consignments were added.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentsGoOntoTheirDeliveryRunsManifestInDropOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Parameter IDs are found by the NumField1 value of each enum: the Entered operation
        ' status and the Pickup tracking status.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eConsignOperStatus.Entered), ManageParameters.ReturnTypes.NumField1)
        Dim lPickupID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.Pickup), ManageParameters.ReturnTypes.NumField1)
        ' Tracking location 1 is used as the location of the sender where the consignments wait.
        Dim lSenderLocationID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lDepotID As Long = SeedDepot(typConnection, "SYD")
        Dim typRun As New cls_DeliveryRun With {.Code = "NTH", .Description = "North side", .DepotID = lDepotID}
        Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))
        ' The template is tied to the run, so the run's consignments have a template to make their
        ' manifest from.
        Assert.True(clsTMS_ManifestTemplate.InsertTMS_Manifest(NewTemplate(lDepotID, typRun.ID), typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Two receivers on the run, the second one dropped first; each consignment waits for pickup at its sender.
        Dim lstIDs As New List(Of Long)
        ' Drop 2 is added first, so lstIDs(0) is CN2 and lstIDs(1) is CN1.
        For Each iDrop As Integer In {2, 1}
            Assert.True(dbc.ExecSQL("INSERT INTO [SenderReceiver] ([Code], [Name], [DeliveryRunID], [DropSequence]) VALUES (@Code, @Code, @RunID, @Drop)", New Hashtable From {{"@Code", "R" & iDrop}, {"@RunID", typRun.ID}, {"@Drop", iDrop}}))
            ' Identity here is the receiver just inserted; it is read before the consignment
            ' insert replaces it.
            Dim colConsignment As New Hashtable From {{"@Number", "CN" & iDrop}, {"@ReceiverID", dbc.Identity}, {"@StatusID", lEnteredID}, {"@DepotID", lDepotID}, {"@Date", Today}}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverID], [PhysicalStatusID], [PickupDepotID], [DeliveryDepotID], [DeliveryDate]) VALUES (@Number, @ReceiverID, @StatusID, @DepotID, @DepotID, @Date)", colConsignment))
            ' Identity now gives the consignment's ID, kept both for the listing and for its
            ' planning row.
            lstIDs.Add(dbc.Identity)
            ' The planning row gives each consignment a Pickup status at the sender location.
            Dim colPlanning As New Hashtable From {{"@ConsignmentID", dbc.Identity}, {"@StatusID", lPickupID}, {"@LocationID", lSenderLocationID}}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [StatusID], [LocationReferenceTypeID]) VALUES (@ConsignmentID, @StatusID, @LocationID)", colPlanning))
        Next
        ' An auto-delivery consignment sent by the first receiver waits for pickup too, but is left off the listing.
        Dim colAutoDelivery As New Hashtable From {{"@SenderID", dbc.GetDataTable("SELECT MAX([ID]) FROM [SenderReceiver]").Rows(0)(0)}, {"@StatusID", lEnteredID}, {"@DepotID", lDepotID}, {"@Date", Today}}
        ' CN3 is set to auto delivery and never added to tblList, so it does not reach the
        ' manifest and is not counted as processed.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [SenderID], [AutoDelivery], [PhysicalStatusID], [PickupDepotID], [DeliveryDepotID], [DeliveryDate], [PickupDate]) VALUES ('CN3', @SenderID, 1, @StatusID, @DepotID, @DepotID, @Date, @Date)", colAutoDelivery))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [StatusID], [LocationReferenceTypeID]) VALUES (@ConsignmentID, @StatusID, @LocationID)", New Hashtable From {{"@ConsignmentID", dbc.Identity}, {"@StatusID", lPickupID}, {"@LocationID", lSenderLocationID}}))
        ' The listing a caller passes: each consignment's ID, status value and delivery run.
        Dim tblList As New DataTable
        ' The column names and types are those of the listing the manifesting call reads.
        tblList.Columns.Add("ID", GetType(Long))
        tblList.Columns.Add("StatusValue", GetType(Decimal))
        tblList.Columns.Add("DeliveryRunID", GetType(Long))
        For Each lID As Long In lstIDs
            ' Each row carries the Entered status as a Decimal and the run's ID.
            tblList.Rows.Add(lID, CDec(eConsignOperStatus.Entered), typRun.ID)
        Next
        ' typResults starts as Nothing and is filled by the call below.
        Dim typResults As clsAutoManifest.AutoManifestResults = Nothing

        Assert.True(clsAutoManifest.AutoManifestConsignmentListing(tblList.DefaultView, typConnection, New cls_TaskHeader, typResults))

        ' Only the two listed consignments are processed.
        Assert.Equal(2, typResults.iConsignmentsProcessed)
        Dim lManifestID As Long = Assert.Single(typResults.lstManifests)
        Dim dsLines As DataSet = dbc.GetDataSet("SELECT [ConsignmentID], [ManifestType] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ID ORDER BY [OrderPosition]", New Hashtable From {{"@ID", lManifestID}})
        ' Lines read by OrderPosition come in drop order: CN1 (drop 1, lstIDs(1)) before CN2 (drop
        ' 2, lstIDs(0)).
        Assert.Equal({lstIDs(1), lstIDs(0)}, dsLines.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CLng(r("ConsignmentID"))).ToArray())
        ' The first line is a pickup, as both consignments still wait at their sender.
        Assert.Equal(CInt(e_ManifestType.Pickup), CInt(dsLines.Tables(0).Rows(0)("ManifestType")))
        Dim rManifest As DataRow = dbc.GetDataSet("SELECT [DeliveryRunID], [DateEntered] FROM [TMS_Manifest] WHERE [ID] = @ID", New Hashtable From {{"@ID", lManifestID}}).Tables(0).Rows(0)
        ' The manifest belongs to the run of the listed consignments.
        Assert.Equal(typRun.ID, CLng(rManifest("DeliveryRunID")))
        ' Adding to an existing manifest is off, so the new manifest is entered today.
        Assert.Equal(Today, CDate(rManifest("DateEntered")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A template saves the vehicles and delivery runs given on it, and saving it again with a
    ''' shorter run list drops the runs left out.
    ''' </summary>
    <Fact>
    Public Sub TemplateKeepsItsVehiclesAndDeliveryRuns()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotID As Long = SeedDepot(typConnection, "SYD")
        ' The fleet row is inserted directly, and its ID is read from Identity straight after.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [CubicCapacity], [WeightCapacity]) VALUES ('T01', 'ABC123', 40, 8000)"))
        Dim lFleetID As Long = typConnection.dbcConnector.Identity
        Dim lstRunIDs As New List(Of Long)
        For Each sCode As String In {"NTH", "STH"}
            Dim typRun As New cls_DeliveryRun With {.Code = sCode, .Description = sCode, .DepotID = lDepotID}
            Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))
            lstRunIDs.Add(typRun.ID)
        Next
        Dim typTemplate As cls_TMS_ManifestTemplate = NewTemplate(lDepotID, 0)
        ' Vehicles and runs are set on the template before the insert, so they are saved with it.
        typTemplate.ManifestFleet = New List(Of cls_TMS_ManifestFleet) From {New cls_TMS_ManifestFleet With {.FleetID = lFleetID, .Weight = 8000, .Cubic = 40}}
        typTemplate.DeliveryRuns = lstRunIDs.Select(Function(l) New cls_TMS_ManifestDeliveryRun With {.DeliveryRunID = l}).ToList()

        Assert.True(clsTMS_ManifestTemplate.InsertTMS_Manifest(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_TMS_ManifestTemplate = clsTMS_ManifestTemplate.GetTMS_Manifest(typTemplate.ID, typConnection)
        Dim typVehicle As cls_TMS_ManifestFleet = Assert.Single(typRead.ManifestFleet)
        Assert.Equal(lFleetID, typVehicle.FleetID)
        Assert.Equal(8000.0, typVehicle.Weight)
        ' Run IDs are sorted before comparing, since the read order of GetDeliveryRuns is not what
        ' is checked.
        Assert.Equal(lstRunIDs, clsTMS_ManifestDeliveryRunTemplate.GetDeliveryRuns(typTemplate.ID, typConnection).Select(Function(r) r.DeliveryRunID).OrderBy(Function(l) l).ToList())
        ' A run on this template is taken for any other template, not for itself.
        Assert.True(clsTMS_ManifestDeliveryRunTemplate.IsExist_DeliveryRun(lstRunIDs(0), 0, typConnection))
        Assert.False(clsTMS_ManifestDeliveryRunTemplate.IsExist_DeliveryRun(lstRunIDs(0), typTemplate.ID, typConnection))
        ' Saved again with one run: the other is released.
        typRead.DeliveryRuns = New List(Of cls_TMS_ManifestDeliveryRun) From {New cls_TMS_ManifestDeliveryRun With {.DeliveryRunID = lstRunIDs(1)}}
        ' The update saves the template with only the second run, so the first run is no longer
        ' held by this template.
        Assert.True(clsTMS_ManifestTemplate.UpdateTMS_Manifest(typRead, typConnection), typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(lstRunIDs(1), Assert.Single(clsTMS_ManifestDeliveryRunTemplate.GetDeliveryRuns(typTemplate.ID, typConnection)).DeliveryRunID)
        ' Even with no template left out, the first run is now found on none.
        Assert.False(clsTMS_ManifestDeliveryRunTemplate.IsExist_DeliveryRun(lstRunIDs(0), 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
