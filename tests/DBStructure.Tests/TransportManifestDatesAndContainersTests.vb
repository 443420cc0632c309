' Each test builds rows through TestDatabase, calls one transport or report routine from the
' library, then reads the rows back and checks them. Every test also requires the connection's
' message history to stay empty, so a routine that returns True but logs an error still fails.
' Some routines read process-wide caches: private static fields cleared by reflection, and
' parameter lists cleared with clsParamVar.Reset. Those caches are emptied before the routine runs
' and again in Finally, so rows left cached by one test never steer another. The Add and DateOf
' helpers keep the raw SQL setup and read-back short.
Imports DBConnector

''' <summary>Transport jobs on the stand-in database: a manifest's document delivery dates, a template's delivery runs, a consignment on its container, a returning manifest's container tracking, a designer report's criteria saved again, and item labels.</summary>
Public Class TransportManifestDatesAndContainersTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Return TransportManifestJobsTests.Add(typConnection, sSQL, oValues)
    End Function

    Private Shared Function DateOf(typConnection As clsConnectionVars, sSQL As String) As Date
        ' Takes only the first column of the first row, so the query must return at least one row
        ' (Rows(0) throws otherwise) and a non-null cell, since CDate cannot convert DBNull.
        Return CDate(typConnection.dbcConnector.GetDataTable(sSQL).Rows(0)(0))
    End Function

    ''' <summary>MANIFEST_STATUS (listed by Value and NumField1) and the CONSIGNMENT defaults clsTMS_Manifest keeps for the process.</summary>
    Private Shared Sub ForgetManifestCaches(typConnection As clsConnectionVars)
        ' The field name must match the private static field exactly, or GetField returns Nothing
        ' and SetValue throws; setting it to Nothing makes the next use load the defaults again.
        GetType(clsTMS_Manifest).GetField("_typConsignmentDefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        clsParamVar.Reset(typConnection, "MANIFEST_STATUS")
    End Sub

    ''' <summary>
    ''' A proposed manifest of 2 to 3 March saved with "update document delivery dates" (UpdateTMS_Manifest, UpdateDocumentDeliveryDates,
    ''' GetManifestLinesJoinCustOrders): a consignment booked for 9 March moves to the manifest's start with its customer order; one booked
    ''' within the manifest's days keeps its date.
    ''' </summary>
    <Fact>
    Public Sub SavedManifestMovesItsConsignmentsAndOrdersOutsideItsDaysToItsStart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Cleared before the work as well as in Finally, so statuses cached by an earlier test
        ' against other rows cannot decide this save.
        ForgetManifestCaches(typConnection)
        Try
            Dim lProposedID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Proposed, ManageParameters.ReturnTypes.NumField1)
            ' The manifest runs from 2 March 08:00 to 3 March 17:00, so its days are 2 and 3
            ' March.
            Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [StatusID], [EstStartDateTime], [EstFinishDateTime]) VALUES ('M0001', @p0, @p1, @p2)",
                                          lProposedID, #3/2/2026 8:00:00 AM#, #3/3/2026 5:00:00 PM#)
            ' 9 March falls after the manifest's last day, so this consignment should move; CN2 on
            ' 3 March falls inside and should not.
            Dim lLateID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [DeliveryDate]) VALUES ('CN1', @p0)", #3/9/2026#)
            Dim lOnTimeID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [DeliveryDate]) VALUES ('CN2', @p0)", #3/3/2026#)
            ' The order hangs off the late consignment, so the move has to carry through to linked
            ' customer orders.
            Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([ConsignmentID], [DeliveryDate]) VALUES (@p0, @p1)", lLateID, #3/9/2026#)
            For Each lConsignmentID As Long In {lLateID, lOnTimeID}
                Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (@p0, @p1, 0)", lManifestID, lConsignmentID)
            Next
            Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection)
            ' The flag is set on the object read back, so the save below is the one asked to
            ' update document dates.
            typManifest._UpdateDocumentDeliveryDates = True

            ' The message history is the failure text, so a failed save shows what the library
            ' logged.
            Assert.True(clsTMS_Manifest.UpdateTMS_Manifest(typManifest, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' Worked case: 9 March is outside 2–3 March, so it becomes the start date; the start's
            ' 08:00 time is not kept, because the expected value is midnight on 2 March.
            Assert.Equal(#3/2/2026#, DateOf(typConnection, "SELECT [DeliveryDate] FROM [TMS_Consignment] WHERE [ID] = " & lLateID))
            Assert.Equal(#3/2/2026#, DateOf(typConnection, "SELECT [DeliveryDate] FROM [CustomerOrder] WHERE [ID] = " & lOrderID))
            Assert.Equal(#3/3/2026#, DateOf(typConnection, "SELECT [DeliveryDate] FROM [TMS_Consignment] WHERE [ID] = " & lOnTimeID))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetManifestCaches(typConnection)
        End Try
    End Sub

    ''' <summary>
    ''' A manifest made from a template with a delivery run (CreateManifest, CheckListOfRunDates, dbo.GetNextavailScheduleDate) is made only
    ''' for a day the run goes: the run goes on Wednesdays of a one-week cycle from Monday 2 March 2026.
    ''' </summary>
    <Fact>
    Public Sub TemplateWithADeliveryRunMakesAManifestOnlyOnADayTheRunGoes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        clsParamVar.Reset(typConnection, "MANIFEST_STATUS")
        Try
            Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')")
            ' A one-week cycle beginning Monday 2 March, so each cycle day is an offset from that
            ' Monday.
            Assert.True(clsDelivCycleSetup.InsertTMS_DelivCycleSetup(New cls_TMS_DelivCycleSetup With {.StartDate = #3/2/2026#, .NumCycleWeeks = 1}, typConnection))
            Dim typRun As New cls_DeliveryRun With {.Code = "NTH", .Description = "North side", .DepotID = lDepotID}
            ' Offset 2 from Monday 2 March is Wednesday 4 March, and then every following
            ' Wednesday, since the cycle is one week.
            typRun.DeliveryRunDays.Add(New cls_DeliveryRunDay With {.OffsetDays = 2})
            Assert.True(clsDeliveryRun.InsertDeliveryRun(typRun, typConnection))
            Dim typTemplate As New cls_TMS_ManifestTemplate With {.Code = "LOCAL", .Description = "Local run", .FromDepotID = lDepotID, .ToDepotID = lDepotID,
                .DateEntered = #3/2/2026#, .EstStartDateTime = #3/2/2026 8:00:00 AM#, .EstFinishDateTime = #3/2/2026 5:00:00 PM#}
            ' Uses the ID that InsertDeliveryRun wrote back onto typRun.
            typTemplate.DeliveryRuns = New List(Of cls_TMS_ManifestDeliveryRun) From {New cls_TMS_ManifestDeliveryRun With {.DeliveryRunID = typRun.ID}}
            Assert.True(clsTMS_ManifestTemplate.InsertTMS_Manifest(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' Thursday 5 March is offset 3, a day the run does not go, so no manifest is made;
            ' this overload takes no manifest ID.
            Assert.False(clsTMS_ManifestTemplate.CreateManifest(typTemplate.ID, #3/5/2026#, typConnection))
            Dim lManifestID As Long
            ' Wednesday 4 March matches offset 2, and lManifestID receives the new manifest's ID.
            Assert.True(clsTMS_ManifestTemplate.CreateManifest(typTemplate.ID, #3/4/2026#, typConnection, lManifestID), typConnection.chlHandler.GetMessageHistory())

            ' The expected text holds a single row, so the refused Thursday call left no manifest
            ' behind, and the manifest takes its depot from the template.
            Assert.Equal(lManifestID & "|" & lDepotID, TransportManifestJobsTests.Rows(typConnection, "SELECT [ID], [FromDepotID] FROM [TMS_Manifest]"))
            ' The template's 08:00 start time is carried onto the requested date of 4 March.
            Assert.Equal(#3/4/2026 8:00:00 AM#, DateOf(typConnection, "SELECT [EstStartDateTime] FROM [TMS_Manifest]"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            clsParamVar.Reset(typConnection, "MANIFEST_STATUS")
        End Try
    End Sub

    ''' <summary>A consignment entered as confirmed (CONSIGN_OPER_STATUS 2) with its container (InsertConsignment, UpdateConsignmentToContainer): the container names the consignment.</summary>
    <Fact>
    Public Sub ConsignmentEnteredAsConfirmedIsNamedOnItsContainer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        clsParamVar.Reset(typConnection, "CONSIGN_OPER_STATUS")
        Try
            ' The status row whose NumField1 is the Confirmed value.
            Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
            Assert.True(clsTMS_Container.InsertTMS_Container(New cls_TMS_Container With {.ContainerNo = "TCLU1234567"}, typConnection))
            ' The container was inserted as an inline object, so its ID is read back by container
            ' number.
            Dim lContainerID As Long = clsTMS_Container.GetTMS_Container(" WHERE [ContainerNo] = 'TCLU1234567'", typConnection).ID
            ' _ContainerID carries the container to InsertConsignment, which is expected to point
            ' the container at the new consignment.
            Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True,
                .ReceiverName = "Bolt Traders", .ExtraChargeLines = {}, .PhysicalStatusID = lConfirmedID, ._ContainerID = lContainerID}

            Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' Reads the container again from the database, so the check covers the stored link and
            ' not just the object in memory.
            Assert.Equal(typConsignment.ID, clsTMS_Container.GetTMS_Container(lContainerID, typConnection).ConsignmentID)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            clsParamVar.Reset(typConnection, "CONSIGN_OPER_STATUS")
        End Try
    End Sub

    ''' <summary>
    ''' A manifest that leaves and returns to one depot carries a container of a non-deliverable consignment (SaveManifestContainers,
    ''' GetSQLUpdateContainerTrackingIfNotArrivedOrInTransit): saved again after the container's tracking on it reads Arrived, the tracking
    ''' stays Arrived instead of going back to Proposed.
    ''' </summary>
    <Fact>
    Public Sub ReturningManifestKeepsItsNonDeliverableContainerArrivedWhenSavedAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ForgetManifestCaches(typConnection)
        ' The status lists cached by TransportJobsTests are cleared too, since the container and
        ' consignment statuses are read here.
        TransportJobsTests.ClearStatusLists()
        Try
            Dim lProposedID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Proposed, ManageParameters.ReturnTypes.NumField1)
            Dim lNonDelivID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.NonDeliv, ManageParameters.ReturnTypes.NumField1)
            Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", ._UseSuppliedConsignmentNo = True, .ExtraChargeLines = {}, .PhysicalStatusID = lNonDelivID}
            Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())
            Dim lConsignmentID As Long = typConsignment.ID
            ' The container is stored already pointing at the non-deliverable consignment.
            Assert.True(clsTMS_Container.InsertTMS_Container(New cls_TMS_Container With {.ContainerNo = "TCLU1234567", .ConsignmentID = lConsignmentID}, typConnection))
            Dim lContainerID As Long = clsTMS_Container.GetTMS_Container(" WHERE [ContainerNo] = 'TCLU1234567'", typConnection).ID
            ' From and to depot are both 1, so the manifest leaves and returns to the same depot.
            Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [StatusID], [FromDepotID], [ToDepotID]) VALUES ('M0001', @p0, 1, 1)", lProposedID)
            Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection)
            typManifest.ManifestContainers.Add(New cls_TMS_ManifestContainer With {.ContainerID = lContainerID})
            ' The first save puts the container on the manifest and writes its tracking row.
            Assert.True(clsTMS_Manifest.UpdateTMS_Manifest(typManifest, typConnection), typConnection.chlHandler.GetMessageHistory())
            ' The Arrived status ID is returned as text, ready to join into the SQL below.
            Dim sArrivedID As String = clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Arrived, typConnection, ManageParameters.ReturnTypes.ID)
            ' Marks the tracking row Arrived directly in the database, as though the container had
            ' already reached its depot.
            Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_ContainerTracking] SET [StatusID] = " & sArrivedID & " WHERE [ManifestID] = " & lManifestID))

            ' The same object is saved again, with its container list unchanged, to check that the
            ' repeat save leaves Arrived alone.
            Assert.True(clsTMS_Manifest.UpdateTMS_Manifest(typManifest, typConnection), typConnection.chlHandler.GetMessageHistory())

            ' One tracking row only, for this container, still Arrived.
            Assert.Equal(lContainerID & "|" & sArrivedID, TransportManifestJobsTests.Rows(typConnection, "SELECT [ContainerID], [StatusID] FROM [TMS_ContainerTracking] WHERE [ManifestID] = " & lManifestID))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetManifestCaches(typConnection)
            TransportJobsTests.ClearStatusLists()
        End Try
    End Sub

    ''' <summary>
    ''' A designer report saved again after one criterion was edited and another dropped (UpdateDWZReport, SaveCriteria, DeleteCriteria,
    ''' UpdateDWZ_Report_Criteria): it reads back with the edited criterion alone, and the dropped one is kept unlinked (report 0).
    ''' </summary>
    <Fact>
    Public Sub ReportSavedAgainKeepsItsEditedCriterionAndUnlinksTheDroppedOne()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The report starts with two StartsWith "SO" criteria, Order and Customer.
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        For Each sField As String In {"Order", "Customer"}
            typReport.ReportCriteria.Add(New cls_DWZ_Report_Criteria(typConnection) With {.FieldAlias = sField, .SearchTypeEnum = cls_DWZ_Report_Criteria.enumSearchType.StartsWith, .SearchString = "SO"})
        Next
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        Dim typRead As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(typReport.ID, typConnection)
        ' The copy read back is given its own task schedule before it is saved, as the original
        ' was before insert.
        typRead._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)
        ' Single throws unless exactly one Order criterion was read back, so it also rules out
        ' duplicates from the insert.
        typRead.ReportCriteria.Single(Function(c) c.FieldAlias = "Order").SearchString = "SO9"
        ' The Customer criterion is only removed from the list, so the update has to notice that
        ' it is gone.
        typRead.ReportCriteria.RemoveAll(Function(c) c.FieldAlias = "Customer")

        Assert.True(clsDWZ_Report.UpdateDWZReport(typRead, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' Only "Order SO9" remains: one criterion, holding the edited search string.
        Assert.Equal("Order SO9", String.Join(";", clsDWZ_Report.GetDWZReport(typReport.ID, typConnection).ReportCriteria.Select(Function(c) c.FieldAlias & " " & c.SearchString)))
        ' The dropped criterion still exists as a row, now with report ID 0, and it is the only
        ' row with that ID.
        Assert.Equal("Customer", Assert.Single(clsDWZ_Report_Criteria.GetDWZ_Report_Criteria("WHERE DWZReportID = 0", typConnection)).FieldAlias)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Clears the label defaults kept in static fields, along with the two parameter lists that
    ''' feed them, so the rows added by the test are read fresh.
    ''' </summary>
    Private Shared Sub ForgetLabelDefaults(typConnection As clsConnectionVars)
        Dim eFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        GetType(clsConsignmentLabel).GetField("_typConsignmentDefaultVar", eFlags).SetValue(Nothing, Nothing)
        ' The flag goes back to False, not Nothing, because it is a Boolean field.
        GetType(clsConsignmentLabel).GetField("_bPrintItemBarcodes", eFlags).SetValue(Nothing, False)
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        clsParamVar.Reset(typConnection, "LABEL_BARCODE_FORMAT")
    End Sub

    ''' <summary>
    ''' With the CONSIGNMENT default CN_LABEL_BARCODE_ITEMS set to Yes, a consignment whose items carry no barcodes previews one item label a
    ''' line (Print, GetItemLabels, GetBarcodeUsingMergeFormat by the consignment's ID): "1 of 2" and "2 of 2".
    ''' </summary>
    <Fact>
    Public Sub ItemLabelsPreviewOneALineWhenItemBarcodesAreOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ForgetLabelDefaults(typConnection)
        Print_Preview.PrintPreview.SuppressErrors = True
        Try
            ' The CONSIGNMENT preference group; its returned ID links the field and default rows
            ' below.
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "CONSIGNMENT", 0)
            ' The preference field belongs to the group through NumField1.
            Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'CN_LABEL_BARCODE_ITEMS', 'Item barcodes', @p0, 1)", lGroupID)
            ' The default for item barcodes is the Yes value.
            Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'CN_LABEL_BARCODE_ITEMS', @p1)", lGroupID, clsYesNoVar.Yes(typConnection))
            ' A merge format for CONSIGNMENT labels, made from the consignment number and the item
            ' number.
            Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value]) VALUES ('LABEL_BARCODE_FORMAT', 'CONSIGNMENT', 'Consignment', '<CONSIGNMENTNO>-<ITEMNO>')")
            Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN0001", .Consignment_Date = #3/9/2026#, .DeliveryDate = #3/10/2026#, ._UseSuppliedConsignmentNo = True, .ExtraChargeLines = {}}
            Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())
            For Each sReference As String In {"L1", "L2"}
                ' Two lines of one item each give a total of 2, hence the labels "1 of 2" and "2
                ' of 2".
                Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Reference], [Items]) VALUES (@p0, @p1, 1)", typConsignment.ID, sReference)
            Next
            Dim bShown As Boolean

            ' PreviewMarkup runs the print call and returns the preview markup; bShown is set
            ' through the ByRef argument.
            Dim sMarkup As String = AreaPrintTests.PreviewMarkup(typConnection, Sub() Assert.True(clsConsignmentLabel.Print(typConsignment.ID, typConnection, 0)), bShown)

            Assert.True(bShown)
            ' The shipped item label: the consignment's number, and the line's reference beside its item count.
            Assert.Matches("(?s)>CN0001<.*>L1</LABEL><LABEL [^>]*>1 of 2<.*>CN0001<.*>L2</LABEL><LABEL [^>]*>2 of 2<", sMarkup)
            ' The history is checked after the preview as well, so errors that the preview
            ' suppressed would still fail the test if they were logged.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Runs even when an assertion fails, so the Yes default and the barcode flag cannot
            ' leak into later label tests.
            ForgetLabelDefaults(typConnection)
        End Try
    End Sub

End Class
