''' <summary>Transport tracking: consignments' planning rows put onto manifests, manifest lines' status changes queued and consolidated, and the jobs a GPS system reports, on the stand-in database.</summary>
Public Class TrackingTests

    ''' <summary>A consignment with one planning row; returns the planning row's ID.</summary>
    Private Shared Function SeedPlanning(ByVal typConnection As clsConnectionVars, ByVal sNumber As String, ByVal lStatusID As Long, ByVal iInActual As Integer, ByRef lConsignmentID As Long) As Long
        ' Only the consignment number is written, plus the planning row's status and InActualFlag.
        ' Every other column takes its schema default.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES (@Number)", New Hashtable From {{"@Number", sNumber}}))
        ' Identity is read before the planning insert, so it gives the consignment's ID. That ID
        ' is handed back through the ByRef lConsignmentID.
        lConsignmentID = dbc.Identity
        Dim colParameters As New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@StatusID", lStatusID}, {"@InActual", iInActual}}
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [StatusID], [InActualFlag]) VALUES (@ConsignmentID, @StatusID, @InActual)", colParameters))
        ' By this point, Identity refers to the planning row just inserted, and that ID is the
        ' function's result.
        Return dbc.Identity
    End Function

    Private Shared Function NewManifest(ByVal typConnection As clsConnectionVars) As Long
        ' Every manifest made here is numbered M1. Each test calls this helper once, on its own
        ' database copy.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M1')"))
        Return typConnection.dbcConnector.Identity
    End Function

    Private Shared Function Row(ByVal typConnection As clsConnectionVars, ByVal sSQL As String) As DataRow
        Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
        ' Assert.Single fails the test unless the query returned exactly one row. Callers read
        ' either named columns or, for a one-column query, column (0).
        Return Assert.Single(ds.Tables(0).Rows.Cast(Of DataRow)())
    End Function

    <Fact>
    Public Sub PickupConsignmentPutOnManifestIsScheduled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The status IDs come from the TRACKING_STATUS parameters, read as NumField1. The
        ' assertions compare against these IDs, never against fixed numbers.
        Dim lPickupID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Pickup, ManageParameters.ReturnTypes.NumField1)
        Dim lScheduledID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Scheduled, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long
        ' The planning row starts in the Pickup status with InActualFlag set to 0.
        Dim lPlanningID As Long = SeedPlanning(typConnection, "CN000001", lPickupID, 0, lConsignmentID)
        Dim lManifestID As Long = NewManifest(typConnection)

        ' The consignment is added at position 1 of a pickup manifest. The tracking parameters are
        ' built from the same connection.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lPlanningID, lManifestID, 0, e_ManifestType.Pickup, New clsTrackingParams(typConnection), typConnection))

        Dim rLine As DataRow = Row(typConnection, "SELECT * FROM [TMS_ManifestLine]")
        Assert.Equal(lManifestID, CLng(rLine("ManifestID")))
        Assert.Equal(lConsignmentID, CLng(rLine("ConsignmentID")))
        ' The line takes the planning row's status at the time it was added, which is Pickup.
        Assert.Equal(lPickupID, CLng(rLine("LineStatusID")))
        Assert.Equal(1, CInt(rLine("OrderPosition")))
        ' PrevPlanningID records the planning row that the manifest line came from.
        Assert.Equal(lPlanningID, CLng(rLine("PrevPlanningID")))
        Assert.Equal(CInt(e_ManifestType.Pickup), CInt(rLine("ManifestType")))
        Dim rPlanning As DataRow = Row(typConnection, "SELECT * FROM [TMS_ConsignmentPlanning]")
        ' Putting a pickup on the manifest moves its planning row to Scheduled and sets
        ' OutProposedFlag to 1.
        Assert.Equal(lScheduledID, CLng(rPlanning("StatusID")))
        Assert.Equal(1, CInt(rPlanning("OutProposedFlag")))
        ' Adding the line also flags the manifest as needing its bulk slip printed.
        Assert.Equal(1, CInt(Row(typConnection, "SELECT [BulkSlipPrintNeededFlag] FROM [TMS_Manifest]")(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeliveryItemGoesOnOnceAndTakesItsSlot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lActiveID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Active, ManageParameters.ReturnTypes.NumField1)
        Dim typParams As New clsTrackingParams(typConnection)
        Dim lFirstConsignmentID, lSecondConsignmentID As Long
        ' Both items start Active with InActualFlag set to 1, which is the state delivery lines
        ' are added from in these tests.
        Dim lFirstID As Long = SeedPlanning(typConnection, "CN000001", lActiveID, 1, lFirstConsignmentID)
        Dim lSecondID As Long = SeedPlanning(typConnection, "CN000002", lActiveID, 1, lSecondConsignmentID)
        Dim lManifestID As Long = NewManifest(typConnection)

        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lFirstID, lManifestID, 0, e_ManifestType.Delivery, typParams, typConnection))
        ' Once proposed out, the item's in no longer outnumbers its out: a second add writes nothing.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lFirstID, lManifestID, 0, e_ManifestType.Delivery, typParams, typConnection))
        ' After two adds of the same planning row, exactly one line exists.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ManifestLine]").Tables(0).Rows.Count)
        ' A new item at the same position takes the slot; the line already there moves down.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lSecondID, lManifestID, 0, e_ManifestType.Delivery, typParams, typConnection))

        ' The first consignment was at position 1 and moves to 2 when the second one takes that
        ' position.
        Assert.Equal(2, CInt(Row(typConnection, "SELECT [OrderPosition] FROM [TMS_ManifestLine] WHERE [ConsignmentID] = " & lFirstConsignmentID)(0)))
        Assert.Equal(1, CInt(Row(typConnection, "SELECT [OrderPosition] FROM [TMS_ManifestLine] WHERE [ConsignmentID] = " & lSecondConsignmentID)(0)))
        ' Delivery leaves the item's status as it was.
        Assert.Equal(lActiveID, CLng(Row(typConnection, "SELECT [StatusID] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lSecondID)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ItemsAddedTogetherAtATakenSlotTakeItAndTheLinesThereMoveDownPastThem()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lActiveID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Active, ManageParameters.ReturnTypes.NumField1)
        Dim typParams As New clsTrackingParams(typConnection)
        Dim lConsignmentID As Long
        Dim lstIDs As New List(Of Long)
        For Each sNumber As String In {"CN000001", "CN000002", "CN000003", "CN000004"}
            ' lConsignmentID is overwritten on each pass; only the four planning IDs are kept, in
            ' order.
            lstIDs.Add(SeedPlanning(typConnection, sNumber, lActiveID, 1, lConsignmentID))
        Next
        Dim lManifestID As Long = NewManifest(typConnection)
        ' The first two items go on one at a time, at positions 1 and 2.
        Assert.True(clsTMS_Manifest.SetConsignmentToActiveManifest(1, lstIDs(0), lManifestID, 0, e_ManifestType.Delivery, typParams, typConnection))
        Assert.True(clsTMS_Manifest.SetConsignmentToActiveManifest(2, lstIDs(1), lManifestID, 0, e_ManifestType.Delivery, typParams, typConnection))

        ' The third and fourth go on together at position 1.
        Assert.True(clsTMS_Manifest.SetConsignmentToActiveManifest(1, lstIDs.GetRange(2, 2), lManifestID, 0, e_ManifestType.Delivery, typParams, typConnection))

        ' The rows are sorted by position and then by ID, so the order is fixed even if two lines
        ' were to share a position.
        Dim rows As DataRow() = typConnection.dbcConnector.GetDataSet("SELECT [PrevPlanningID], [OrderPosition] FROM [TMS_ManifestLine] ORDER BY [OrderPosition], [ID]").Tables(0).Rows.Cast(Of DataRow)().ToArray()
        ' The batch takes positions 1 and 2 in list order. The earlier lines move to 3 and 4,
        ' keeping their own order.
        Assert.Equal({lstIDs(2), lstIDs(3), lstIDs(0), lstIDs(1)}, rows.Select(Function(r) CLng(r("PrevPlanningID"))).ToArray())
        Assert.Equal({1, 2, 3, 4}, rows.Select(Function(r) CInt(r("OrderPosition"))).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchWithAConsignmentOfAnotherRunIsNotAddedToADoNotScheduleRunsManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lActiveID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Active, ManageParameters.ReturnTypes.NumField1)
        Dim lFirstConsignmentID, lSecondConsignmentID As Long
        Dim lstIDs As New List(Of Long) From {SeedPlanning(typConnection, "CN000001", lActiveID, 1, lFirstConsignmentID), SeedPlanning(typConnection, "CN000002", lActiveID, 1, lSecondConsignmentID)}
        ' HOLD (DoNotScheduleFlag 1) and NORTH (DoNotScheduleFlag 0) are inserted in one
        ' statement. The test takes Identity as NORTH's ID and uses that ID less one for HOLD.
        Assert.True(dbc.ExecSQL("INSERT INTO [DeliveryRun] ([Code], [DoNotScheduleFlag]) VALUES ('HOLD', 1), ('NORTH', 0)"))
        Dim lNorthID As Long = dbc.Identity
        Dim lManifestID As Long = NewManifest(typConnection)
        ' The manifest belongs to the HOLD run, which is the run marked not to be scheduled.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestDeliveryRun] ([ManifestID], [DeliveryRunID]) VALUES (@ManifestID, @RunID)", New Hashtable From {{"@ManifestID", lManifestID}, {"@RunID", lNorthID - 1}}))
        ' Only the second consignment's order belongs to another run.
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder] ([DeliveryRunID]) VALUES (@RunID)", New Hashtable From {{"@RunID", lNorthID}}))
        ' Identity here refers to the sales order just inserted for NORTH. Only the second
        ' consignment is pointed at that order.
        Assert.True(dbc.ExecSQL("UPDATE [TMS_Consignment] SET [CustomerOrderID] = @OrderID WHERE [ID] = @ID", New Hashtable From {{"@OrderID", dbc.Identity}, {"@ID", lSecondConsignmentID}}))

        ' The call returns True even though nothing is added. The message history is passed as the
        ' assertion's message, so a failure shows what was reported.
        Assert.True(clsTMS_Manifest.SetConsignmentToActiveManifest(1, lstIDs, lManifestID, 0, e_ManifestType.Delivery, New clsTrackingParams(typConnection), typConnection, bPreventAddToNonSchedRuns:=True), typConnection.chlHandler.GetMessageHistory())

        ' Zero lines means the whole batch was refused, including the first consignment, which has
        ' no order of its own.
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [TMS_ManifestLine]").Tables(0).Rows.Count)
        ' The user is told the run's code, and nothing else is reported.
        Assert.EndsWith(" clsTMS_Manifest_1: HOLD", Assert.Single(typConnection.chlHandler.GetMessageHistory().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)))
    End Sub

    <Fact>
    Public Sub TrackAndTraceTellsDepotThenTransitThenDelivered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The three texts are for language 1. The {0} placeholder takes the depot name that the
        ' description supplies.
        Assert.True(dbc.ExecSQL("INSERT INTO [ML_Messages] ([LanguageID], [Code], [Message]) VALUES (1, 'TrackAndTrace_Depot', 'At {0}'), (1, 'TrackAndTrace_InTransit', 'In transit to {0}'), (1, 'TrackAndTrace_Delivered', 'Delivered')"))
        ' This is the ID for the depot kind of location reference, read like the status IDs as
        ' NumField1.
        Dim lDepotLocationID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim lReadyID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Ready, ManageParameters.ReturnTypes.NumField1)
        Dim lActiveID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Active, ManageParameters.ReturnTypes.NumField1)
        Dim lDeliveredID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ManageParameters.ReturnTypes.NumField1)
        ' SYDNEY is stored in capitals without the word Depot, while MELBOURNE DEPOT has it. The
        ' expected texts show title case, with Depot added only where it is missing.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'SYDNEY')"))
        Dim lSydneyID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'MELBOURNE DEPOT')"))
        Dim lMelbourneID As Long = dbc.Identity
        Dim lConsignmentID As Long
        ' The planning row starts Ready, with InActualFlag set to 1.
        Dim lPlanningID As Long = SeedPlanning(typConnection, "CN000001", lReadyID, 1, lConsignmentID)
        Dim colPlanning As New Hashtable From {{"@TypeID", lDepotLocationID}, {"@DepotID", lSydneyID}, {"@ID", lPlanningID}}
        ' The planning row is placed at the Sydney depot through its location type and reference
        ' ID.
        Assert.True(dbc.ExecSQL("UPDATE [TMS_ConsignmentPlanning] SET [LocationReferenceTypeID] = @TypeID, [LocationReferenceID] = @DepotID WHERE [ID] = @ID", colPlanning))

        ' Sitting at a depot whose name lacks the word, the word is added.
        Assert.Equal("At Sydney Depot", clsConsignmentPlanning.GetConsignmentCurrentTrackingDescription(lConsignmentID, typConnection))

        ' An active line on a manifest between two depots: in transit to the manifest's destination.
        Dim colManifest As New Hashtable From {{"@FromID", lSydneyID}, {"@ToID", lMelbourneID}}
        ' The manifest runs from Sydney to Melbourne. The description uses ToDepotID as the
        ' destination.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [FromDepotID], [ToDepotID]) VALUES ('S00001', @FromID, @ToID)", colManifest))
        Dim colLine As New Hashtable From {{"@ManifestID", dbc.Identity}, {"@ConsignmentID", lConsignmentID}, {"@StatusID", lActiveID}}
        ' The line is given the Active status, which is what makes the consignment read as in
        ' transit.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [LineStatusID]) VALUES (@ManifestID, @ConsignmentID, @StatusID)", colLine))
        Assert.Equal("In transit to Melbourne Depot", clsConsignmentPlanning.GetConsignmentCurrentTrackingDescription(lConsignmentID, typConnection))

        ' Off the manifest, with one of two planning rows delivered, the consignment is delivered.
        Assert.True(dbc.ExecSQL("DELETE FROM [TMS_ManifestLine]"))
        ' A second planning row is added as Delivered, while the first stays Ready.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [StatusID], [InActualFlag]) VALUES (@ConsignmentID, @StatusID, 1)", New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@StatusID", lDeliveredID}}))
        ' The text has no placeholder, so no depot name appears.
        Assert.Equal("Delivered", clsConsignmentPlanning.GetConsignmentCurrentTrackingDescription(lConsignmentID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestIsEmptiedOnlyWhileNothingOnItHasMoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPickupID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Pickup, ManageParameters.ReturnTypes.NumField1)
        Dim typParams As New clsTrackingParams(typConnection)
        Dim lFirstConsignmentID, lSecondConsignmentID As Long
        Dim lFirstID As Long = SeedPlanning(typConnection, "CN000001", lPickupID, 0, lFirstConsignmentID)
        Dim lSecondID As Long = SeedPlanning(typConnection, "CN000002", lPickupID, 0, lSecondConsignmentID)
        Dim lManifestID As Long = NewManifest(typConnection)
        ' The two pickups go on at positions 1 and 2, which leaves two lines to remove.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lFirstID, lManifestID, 0, e_ManifestType.Pickup, typParams, typConnection))
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(2, lSecondID, lManifestID, 0, e_ManifestType.Pickup, typParams, typConnection))

        ' The manifest can still be cancelled because no planning row has OutActualFlag set yet.
        Assert.True(clsTMS_Manifest.CanManifestBeCancelled(lManifestID, typConnection))
        ' Removing the lines also undoes the planning changes, as the checks below show.
        Assert.True(clsTMS_Manifest.RemoveAllConsignmentFromManifest(lManifestID, typConnection))

        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ManifestLine]").Tables(0).Rows.Count)
        ' The pickups are back where they were: not proposed out, in the Pickup status.
        Dim rPlanning As DataRow = Row(typConnection, "SELECT [StatusID], [OutProposedFlag] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lFirstID)
        ' The status is back to Pickup, not Scheduled.
        Assert.Equal(lPickupID, CLng(rPlanning("StatusID")))
        Assert.Equal(0, CInt(rPlanning("OutProposedFlag")))

        ' Once an item on it has been picked up, the manifest can no longer be emptied.
        Assert.True(clsTMS_Manifest.SetConsignmentToManifest(1, lFirstID, lManifestID, 0, e_ManifestType.Pickup, typParams, typConnection))
        ' Setting OutActualFlag to 1 marks the item as actually picked up.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_ConsignmentPlanning] SET [OutActualFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lFirstID}}))
        Assert.False(clsTMS_Manifest.CanManifestBeCancelled(lManifestID, typConnection))
        ' With True passed as the third argument, removal is refused and returns False. No error
        ' is recorded, as the final check shows.
        Assert.False(clsTMS_Manifest.RemoveAllConsignmentFromManifest(lManifestID, typConnection, True))
        ' The refused removal left the one line on the manifest.
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_ManifestLine]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GpsJobIsKeptFoundAndMarkedProcessed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A job the GPS system reports for a consignment on manifest 12.
        Dim typGPS As New cls_TMS_GPSConsignment With {.GPSConsignmentID = "CN000001", .GPSUnitID = "UNIT-7", .GPSStatus = "Started", .GPSText = "On the way", .GPSJobFound = 1,
                                                      .GPSDateTime = #3/2/2026 9:30:00 AM#, .ICSConsignmentID = 5, .ICSManifestID = 12, .ICSTrackingID = 40, .ICSGPSSystemID = 2}

        ' The message history is passed as the failure text, so any reported error is shown.
        Assert.True(clsGPSConsignment.InsertTMS_GPSConsignment(typGPS, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The job is found by the consignment number the GPS system reported.
        Dim typRead As cls_TMS_GPSConsignment = clsGPSConsignment.GetTMS_GPSConsignment(" WHERE [GPSConsignmentID] = 'CN000001'", typConnection)
        Assert.Equal("On the way", typRead.GPSText)
        Assert.Equal(#3/2/2026 9:30:00 AM#, typRead.GPSDateTime)
        ' Active is not set in the initializer, yet it reads back as 1.
        Assert.Equal(1, typRead.Active)
        ' A new poll of system 2 has not seen it yet; once sent, the manifest's jobs are processed.
        clsGPSConsignment.SetGPSNotFound(0, 2, typConnection)
        ' The job's ICSManifestID is 12, so marking manifest 12 as processed includes this job.
        ' The call before it cleared GPSJobFound for jobs of GPS system 2.
        clsGPSConsignment.SetGPSAsProcessed(12, "manifest", typConnection)
        typRead = clsGPSConsignment.GetTMS_GPSConsignment(typRead.ID, typConnection)
        ' GPSJobFound was 1 when the job was inserted; it reads 0 after the system-2 reset.
        Assert.Equal(0, typRead.GPSJobFound)
        Assert.Equal(1, typRead.Processed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' A job without the GPS unit it is on is refused.
        Assert.False(clsGPSConsignment.InsertTMS_GPSConsignment(New cls_TMS_GPSConsignment With {.GPSConsignmentID = "CN000002"}, typConnection))
        ' The refused insert records its reason in the handler's history. That is why the
        ' empty-history check comes before this step.
        Assert.Contains("[GPSUnitID] cannot be empty", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestLinesNewStatusIsConsolidatedAConsignmentAtATime()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lDeliveredID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long
        ' The planning row's ID is not needed; only the consignment ID, returned through ByRef, is
        ' used.
        SeedPlanning(typConnection, "CN000001", lDeliveredID, 1, lConsignmentID)
        Dim lManifestID As Long = NewManifest(typConnection)
        ' A consignment line is needed so that item lines can hang from it, and the manifest lines
        ' below point at those items.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@ID)", New Hashtable From {{"@ID", lConsignmentID}}))
        Dim lLineID As Long = dbc.Identity
        ' Items 1 and 2 of the consignment were delivered ten minutes ago; each change was logged.
        For Each iItem As Integer In {1, 2}
            ' Identity after this insert is the item line's ID. The manifest line stores it as
            ' CNItemLineID.
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo]) VALUES (@LineID, @ItemNo)", New Hashtable From {{"@LineID", lLineID}, {"@ItemNo", iItem}}))
            Dim colLine As New Hashtable From {{"@ManifestID", lManifestID}, {"@ConsignmentID", lConsignmentID}, {"@ItemID", dbc.Identity}, {"@Type", CInt(e_ManifestType.Delivery)}}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType]) VALUES (@ManifestID, @ConsignmentID, @ItemID, @Type)", colLine))
            ' Identity here refers to the manifest line. Logging the change ten minutes back makes
            ' it older than the five-minute threshold used below.
            Dim typChange As New cls_TriggerQueue With {.ReferenceTypeEnum = e_TriggerReferenceType.ManifestLine, .ReferenceID = dbc.Identity, .FieldName = "LineStatusID", .OldValue = "0", .NewValue = CStr(lDeliveredID), .LogDateTime = Now.AddMinutes(-10)}
            Assert.True(clsTriggerQueue.InsertTriggerQueue(typChange, typConnection), typConnection.chlHandler.GetMessageHistory())
        Next
        ' Both queued changes to the Delivered status are counted: with the five-minute threshold,
        ' the ten-minute-old entries qualify.
        Assert.Equal(2, clsTriggerQueue.GetTriggerQueueCount(typConnection, e_TriggerReferenceType.ManifestLine, lDeliveredID, 5, e_ManifestType.Delivery))

        ' The changes older than five minutes are taken and consolidated under one key.
        Dim sGUID As String = Guid.NewGuid().ToString()
        ' The two SQL texts are joined by a newline and run in one call. Both are built with the
        ' same sGUID, so the consolidation acts on the rows the first statement took.
        Assert.True(dbc.ExecSQL(clsTriggerQueue.GetSQL_InsertTriggerQueue_ManifestLine(typConnection, sGUID, e_TriggerReferenceType.ManifestLine, lDeliveredID, e_ManifestType.Delivery, 5) & vbNewLine &
                                clsTriggerQueue.GetSQL_InsertTriggerQueue_ManifestLines_Consolidated(typConnection, sGUID, e_TriggerReferenceType.ManifestLine, lDeliveredID)), typConnection.chlHandler.GetMessageHistory())

        ' The consolidated row is read back by the GUID shared by both statements.
        Dim typConsolidated As cls_TriggerQueue_ManifestLines_Consolidated = clsTriggerQueue_ManifestLines_Consolidated.GetTriggerQueue_ManifestLines_Consolidated(" WHERE [ConsolidationGUID] = '" & sGUID & "'", typConnection)
        Assert.Equal(lConsignmentID, typConsolidated.ConsignmentID)
        Assert.Equal(lManifestID, typConsolidated.ManifestID)
        ' The two item numbers are joined as "1, 2". Trim allows for surrounding whitespace.
        Assert.Equal("1, 2", typConsolidated.ItemsAffected.Trim())
        Assert.Equal(lDeliveredID, typConsolidated.NewStatus)
        ' The count drops from 2 to 0, so the consolidated changes no longer count as queued.
        Assert.Equal(0, clsTriggerQueue.GetTriggerQueueCount(typConnection, e_TriggerReferenceType.ManifestLine, lDeliveredID, 5, e_ManifestType.Delivery))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
