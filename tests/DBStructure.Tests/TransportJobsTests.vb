''' <summary>Transport jobs on the stand-in database: pickups reported by the drivers' devices (POPs).</summary>
Public Class TransportJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            ' The key built here must match the placeholder text in the SQL exactly. A statement
            ' may use one placeholder more than once, as the depot insert does with @p0 for both
            ' code and name.
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The connector's last error message becomes the assertion's failure text. The
        ' null-conditional gives Nothing instead of throwing when no error exception is recorded.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        ' Identity() is read straight after the statement, so it reflects this insert only if
        ' nothing else runs on the connection in between.
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Flattens a query result into one string: the fields of a row are joined with "|" and the
    ''' rows with ";". For example, two rows holding 140 and 50 give "140;50". Null fields come out
    ''' empty because DBNull converts to "". Where more than one row is expected, the query needs an
    ''' ORDER BY for the string to be stable.
    ''' </summary>
    Private Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Return String.Join(";", typConnection.dbcConnector.GetDataTable(sSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>A consignment with one item (its barcode), its open planning row and its pickup line on the manifest.</summary>
    Private Shared Function AddPickup(typConnection As clsConnectionVars, sNumber As String, lManifestID As Long, lScheduledID As Long, ByRef lItemID As Long, ByRef lPlanningID As Long) As Long
        ' A consignment as saved: its texts blank, not missing.
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [DirectDeliveryFlag], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES (@p0, 0, '', '', '', '', '')", sNumber)
        ' One consignment line, then one item under it with ItemNo 1 and barcode number & "-1",
        ' such as "CN000001-1". That barcode is the value the scan-log assertions read back.
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        lItemID = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Barcode]) VALUES (@p0, 1, @p1)", lLineID, sNumber & "-1")
        ' The planning row takes the status passed in, with InActualFlag and OutProposedFlag set
        ' to 1. The tests then check whether processing sets OutActualFlag or clears
        ' OutProposedFlag on this row.
        lPlanningID = Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [StatusID], [InActualFlag], [OutProposedFlag]) VALUES (@p0, @p1, @p2, 1, 1)", lConsignmentID, lItemID, lScheduledID)
        ' The manifest line is typed Pickup and starts with the same status as the planning row.
        ' PrevPlanningID points at that row. Only the manifest line's ID is returned, so callers
        ' read the consignment ID back from this line.
        Return Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType], [LineStatusID], [PrevPlanningID], [OrderPosition]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1)",
                   lManifestID, lConsignmentID, lItemID, CInt(e_ManifestType.Pickup), lScheduledID, lPlanningID)
    End Function

    ''' <summary>The shipped tracking statuses a pickup passes through; returns their IDs.</summary>
    Private Shared Function AddTrackingStatuses(typConnection As clsConnectionVars) As Dictionary(Of e_TrackingStatus, Long)
        ' Keyed by the enum so tests can write dicStatus(e_TrackingStatus.PickedUp) and compare
        ' against the stored ID without knowing its value.
        Dim dicStatus As New Dictionary(Of e_TrackingStatus, Long)
        ' Eleven statuses, covering every outcome the pickup tests assert: picked up, completed,
        ' proposed, scheduled, pickup and on-manifest unable to pick up.
        For Each eStatus In {e_TrackingStatus.Pickup, e_TrackingStatus.Proposed, e_TrackingStatus.Ready, e_TrackingStatus.Notified, e_TrackingStatus.Active, e_TrackingStatus.Completed, e_TrackingStatus.Scheduled,
                             e_TrackingStatus.UnableToPickup, e_TrackingStatus.PickedUp, e_TrackingStatus.PickupInProgress, e_TrackingStatus.OnManifestUTP}
            ' Each ID is looked up under the TRACKING_STATUS parameter list. Assigning through the
            ' indexer means a repeated enum value would overwrite its entry instead of throwing.
            dicStatus(eStatus) = clsParamVar.GetID(typConnection, "TRACKING_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1)
        Next
        Return dicStatus
    End Function

    ''' <summary>
    ''' Two scheduled pickups on one manifest are reported by the device, one picked up and one not.
    ''' After a single processing run, the test checks the manifest lines, the planning rows, the
    ''' arrival fields, the scan log, the manifest's updater, the processed stamps and the restored
    ''' handler user.
    ''' </summary>
    <Fact>
    Public Sub DevicePickupsMoveTheirLinesOnAndLogTheScansForTheDriversUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The warehouse/depot location type is expected as LocationReferenceTypeID on the new
        ' planning row that processing creates for the picked-up consignment.
        Dim lDepotID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim dicStatus As Dictionary(Of e_TrackingStatus, Long) = AddTrackingStatuses(typConnection)
        ' The two scan-action IDs are the ScanActionID values expected in BarcodeScanLog: picked
        ' up for A and not picked up for B.
        Dim lPickedUpScanID As Long = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eBarcodeScanAction.PickedUp, ManageParameters.ReturnTypes.NumField1)
        Dim lNotPickedUpScanID As Long = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eBarcodeScanAction.NotPickedUp, ManageParameters.ReturnTypes.NumField1)
        ' A reason in the PDA_NOT_PICKEDUP_REASON list. Setting its ID as ReasonID on POP B is
        ' what makes B a not-picked-up report rather than a pickup.
        Dim lClosedID As Long = TestDatabase.AddParam(typConnection, "PDA_NOT_PICKEDUP_REASON", "CLOSED", 1)
        ' Driver 5 has an inactive user and an active one; the active one is taken.
        Add(typConnection, "INSERT INTO [User] ([Username], [DriverID], [Active]) VALUES ('old', 5, 0)")
        ' This user's ID is expected wherever processing records the driver: the arrival user, the
        ' scan log and the manifest's UpdatedByID.
        Dim lDriverUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [DriverID], [Active]) VALUES ('driver', 5, 1)")
        ' ToDepotID 4 is the LocationReferenceID expected on A's new proposed planning row.
        ' DriverID 5 ties the manifest to the users above.
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DriverID], [FromDepotID], [ToDepotID]) VALUES ('M1', 5, 2, 4)")
        Dim lItemA, lItemB, lPlanningA, lPlanningB As Long
        ' A is added before B, so B's planning row is the last one inserted before processing.
        ' That is why the first planning row processing creates is expected at lPlanningB + 1.
        Dim lLineA As Long = AddPickup(typConnection, "CN000001", lManifestID, dicStatus(e_TrackingStatus.Scheduled), lItemA, lPlanningA)
        Dim lLineB As Long = AddPickup(typConnection, "CN000002", lManifestID, dicStatus(e_TrackingStatus.Scheduled), lItemB, lPlanningB)
        ' AddPickup does not return the consignment ID, so it is read back through the manifest
        ' line.
        Dim lConsignmentA As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineA).Rows(0)(0))
        Dim lConsignmentB As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineB).Rows(0)(0))

        ' The device reports consignment A's item picked up, with its arrival time, and consignment B not picked up
        ' (the "complete collection" button: no item, so every item of B is logged).
        Dim dtArrived As New Date(2026, 3, 2, 9, 15, 0)
        ' With no ReasonID and DateArrived set, this report counts as a pickup. DateArrived is
        ' expected to land in the consignment's PickupArrivedDate.
        Dim typPOPA As New cls_TMSPOP With {.DriverID = 5, .ReasonNote = "ok", .ConsignmentID = lConsignmentA, .ManifestID = lManifestID, .DateTime = dtArrived, .DateArrived = dtArrived}
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOPA, typConnection))
        ' The POP ID comes from Identity() immediately after the insert. Any insert placed between
        ' these two lines would give the wrong ID.
        Dim lPOPA As Long = typConnection.dbcConnector.Identity()
        ' The item line ties POP A to item A and manifest line A. Processing works from these
        ' lines to find which manifest line and planning row to move on.
        Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = lPOPA, .CNItemLineID = lItemA, .ManifestLineID = lLineA, .ReasonNote = "ok"}, typConnection))
        ' POP B carries the CLOSED reason and no DateArrived, so no arrival is expected to be
        ' recorded for consignment B.
        Dim typPOPB As New cls_TMSPOP With {.DriverID = 5, .ReasonID = lClosedID, .ReasonNote = "closed", .ConsignmentID = lConsignmentB, .ManifestID = lManifestID, .DateTime = dtArrived}
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOPB, typConnection))
        Dim lPOPB As Long = typConnection.dbcConnector.Identity()
        Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = lPOPB, .ReasonID = lClosedID, .ManifestLineID = lLineB, .ReasonNote = "closed"}, typConnection))
        ' The handler's current user is saved before processing. The assertions show processing
        ' records the driver's user, and at the end the handler must be back on this one.
        Dim lUserID As Long = typConnection.chlHandler.UserID

        ' Runs every unprocessed POP in one pass and must return True. Both consignments are
        ' handled by this single call.
        Assert.True(clsTMSPOP.ProcessPDAPickups(typConnection))

        ' A: picked up, its planning row completed and a proposed one at the manifest's destination depot after it.
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.PickedUp), lPlanningB + 1), Rows(typConnection, "SELECT [LineStatusID], [NextPlanningID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineA))
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.Completed), 1), Rows(typConnection, "SELECT [StatusID], [OutActualFlag] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lPlanningA))
        ' Only A's new row should match this filter. A second extra row would add a ";"-separated
        ' part and fail the comparison. Its InProposedFlag is 1 and it points at depot 4.
        Assert.Equal(String.Join("|", lPlanningB + 1, dicStatus(e_TrackingStatus.Proposed), lDepotID, 4, 1),
                     Rows(typConnection, "SELECT [ID], [StatusID], [LocationReferenceTypeID], [LocationReferenceID], [InProposedFlag] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = " & lConsignmentA & " AND [ID] <> " & lPlanningA))
        Dim rConsignment As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [PickupArrivedDate], [PickupArrivedUserID] FROM [TMS_Consignment] WHERE [ID] = " & lConsignmentA).Rows(0)
        Assert.Equal(dtArrived, CDate(rConsignment(0)))
        ' This is the active user's ID, not the inactive 'old' user's, although both carry
        ' DriverID 5.
        Assert.Equal(lDriverUserID, CLng(rConsignment(1)))
        ' B: unable to pick up on the manifest, its planning row scheduled again and open.
        Assert.Equal(dicStatus(e_TrackingStatus.OnManifestUTP).ToString, Rows(typConnection, "SELECT [LineStatusID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineB))
        ' OutProposedFlag was set to 1 by AddPickup, so seeing 0 shows that processing reopened
        ' the row as well as setting its status back to Scheduled.
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.Scheduled), 0, 0), Rows(typConnection, "SELECT [StatusID], [OutActualFlag], [OutProposedFlag] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lPlanningB))
        ' Both scans are logged for the driver's user on the manifest.
        Assert.Equal(String.Join("|", "CN000001-1", lPickedUpScanID, lDriverUserID, lManifestID) & ";" & String.Join("|", "CN000002-1", lNotPickedUpScanID, lDriverUserID, lManifestID),
                     Rows(typConnection, "SELECT [Barcode], [ScanActionID], [UserID], [ManifestID] FROM [BarcodeScanLog] ORDER BY [Barcode]"))
        ' DISTINCT over every manifest. Only M1 exists here, so a single value is expected: the
        ' driver's user.
        Assert.Equal(lDriverUserID.ToString, Rows(typConnection, "SELECT DISTINCT [UpdatedByID] FROM [TMS_Manifest]"))
        ' Every POP and item line is stamped processed, so a second run finds nothing; the handler's user is back.
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_POP] WHERE [ProcessedDatetime] IS NULL"))
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_POP_CNItemLine] WHERE [ProcessedDatetime] IS NULL"))
        Assert.Equal(lUserID, typConnection.chlHandler.UserID)
        ' Every test ends with this check, so any warning or error the handler logged along the
        ' way fails the test even when the calls returned True.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' With the USE_ACTUAL_PICKUP_DELIVERY_DATES preference set to yes, processing a pickup must
    ''' overwrite the consignment's planned PickupDate with its ActualPickupDate.
    ''' </summary>
    <Fact>
    Public Sub DevicePickupTakesItsActualDateAsThePickupDateWhenTheConsignmentDefaultSaysSo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Reads a private shared field through reflection. It is set to Nothing before the test
        ' and again in Finally, so no value it holds passes between this test and others in the
        ' same process. If the field is renamed, GetField returns Nothing and SetValue throws.
        Dim fldDefaults As Reflection.FieldInfo = GetType(clsTMS_Manifest).GetField("_typConsignmentDefaults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fldDefaults.SetValue(Nothing, Nothing)
        Try
            ProductTests.AddPreference(typConnection, "CONSIGNMENT", "USE_ACTUAL_PICKUP_DELIVERY_DATES", clsYesNoVar.Yes(typConnection))
            Dim dicStatus As Dictionary(Of e_TrackingStatus, Long) = AddTrackingStatuses(typConnection)
            Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DriverID], [FromDepotID], [ToDepotID]) VALUES ('M1', 5, 2, 4)")
            Dim lItemID, lPlanningID As Long
            Dim lLineID As Long = AddPickup(typConnection, "CN000001", lManifestID, dicStatus(e_TrackingStatus.Scheduled), lItemID, lPlanningID)
            Dim lConsignmentID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineID).Rows(0)(0))
            ' A planned pickup date is set first, so the assertions can show that processing
            ' replaced it. Add's identity result is meaningless for an UPDATE and is dropped.
            Add(typConnection, "UPDATE [TMS_Consignment] SET [PickupDate] = '2026-03-01 08:00:00' WHERE [ID] = @p0", lConsignmentID)
            Dim dtArrived As New Date(2026, 3, 2, 9, 15, 0)
            Assert.True(clsTMSPOP.InsertTMS_POP(New cls_TMSPOP With {.DriverID = 5, .ReasonNote = "ok", .ConsignmentID = lConsignmentID, .ManifestID = lManifestID, .DateTime = dtArrived, .DateArrived = dtArrived}, typConnection))
            ' Identity() is used inline as POPID, so this call must directly follow the POP
            ' insert.
            Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = typConnection.dbcConnector.Identity(), .CNItemLineID = lItemID, .ManifestLineID = lLineID, .ReasonNote = "ok"}, typConnection))

            Assert.True(clsTMSPOP.ProcessPDAPickups(typConnection))

            Dim rConsignment As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [PickupDate], [ActualPickupDate] FROM [TMS_Consignment] WHERE [ID] = " & lConsignmentID).Rows(0)
            ' Compares two columns of the same row, so the test does not depend on the time
            ' processing stamps as the actual date.
            Assert.Equal(CDate(rConsignment("ActualPickupDate")), CDate(rConsignment("PickupDate")))
            ' Ensures the equality above did not hold because both columns kept the value set
            ' before processing.
            Assert.NotEqual(#3/1/2026 8:00:00 AM#, CDate(rConsignment("PickupDate")))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            fldDefaults.SetValue(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A pickup refused with a reason from the PDA_REJECT_PICKUP_REASON list takes a different path
    ''' from the not-picked-up case. The manifest line is removed, not marked unable to pick up. The
    ''' planning row returns to Pickup status, and no scan is logged.
    ''' </summary>
    <Fact>
    Public Sub RejectedDevicePickupIsTakenOffTheManifestAndWaitsForPickupAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicStatus As Dictionary(Of e_TrackingStatus, Long) = AddTrackingStatuses(typConnection)
        ' A separate reason list from the not-picked-up one. The list a ReasonID belongs to
        ' decides which of the two outcomes processing applies.
        Dim lRefusedID As Long = TestDatabase.AddParam(typConnection, "PDA_REJECT_PICKUP_REASON", "REFUSED", 1)
        ' This user is inserted without an Active value, unlike the first test.
        Add(typConnection, "INSERT INTO [User] ([Username], [DriverID]) VALUES ('driver', 5)")
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DriverID], [FromDepotID], [ToDepotID]) VALUES ('M1', 5, 2, 4)")
        Dim lItemID, lPlanningID As Long
        Dim lLineID As Long = AddPickup(typConnection, "CN000001", lManifestID, dicStatus(e_TrackingStatus.Scheduled), lItemID, lPlanningID)
        Dim lConsignmentID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineID).Rows(0)(0))
        ' The sender refuses the pickup; its depot has no e-mail address, so no alert goes out.
        Dim typPOP As New cls_TMSPOP With {.DriverID = 5, .ReasonID = lRefusedID, .ReasonNote = "not ready", .ConsignmentID = lConsignmentID, .ManifestID = lManifestID, .DateTime = #3/2/2026 9:15:00 AM#}
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOP, typConnection))
        Dim lPOPID As Long = typConnection.dbcConnector.Identity()
        Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = lPOPID, .CNItemLineID = lItemID, .ReasonID = lRefusedID, .ManifestLineID = lLineID, .ReasonNote = "not ready"}, typConnection))

        Assert.True(clsTMSPOP.ProcessPDAPickups(typConnection))

        ' The line is gone and the consignment's planning row is open again, waiting for pickup; nothing was scanned.
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_ManifestLine]"))
        ' Pickup rather than Scheduled, with both flags cleared. The consignment is left waiting
        ' to be planned again, not kept on the manifest.
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.Pickup), 0, 0), Rows(typConnection, "SELECT [StatusID], [OutActualFlag], [OutProposedFlag] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lPlanningID))
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [BarcodeScanLog]"))
        ' Date.MinValue is the default of an unset Date, so any other value shows the POP was
        ' stamped processed.
        Assert.NotEqual(Date.MinValue, clsTMSPOP.GetTMS_POP(lPOPID, typConnection).ProcessedDatetime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Covers the cost row's database-computed total across insert and update, a quote's separate
    ''' row, saving through a consignment, and an uploaded subcontractor invoice being applied,
    ''' reversed and then left alone on a repeat save.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentCostsAreTotalledAndASubcontractorsInvoiceIsAddedAndReversed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Consignment 31's costs saved: the total is the sum of the costs; the quote of the same number keeps its own.
        Assert.True(clsConsignmentCost.SaveConsignmentCost(New cls_TMS_ConsignmentCost With {.ConsignmentID = 31, .LinehaulCost = 100, .LocalCost = 25.5, .ExtraCost = 10}, False, typConnection))
        ' Keyed by QuoteID with the same number, 31. It gets its own row, and its total of 50
        ' appears as the second row further down.
        Assert.True(clsConsignmentCost.SaveConsignmentCost(New cls_TMS_ConsignmentCost With {.QuoteID = 31, .OnforwardCost = 50}, True, typConnection))
        Dim typCost As cls_TMS_ConsignmentCost = clsConsignmentCost.GetTMS_ConsignmentCost(31, False, typConnection)
        Assert.Equal(135.5, typCost.TotalCost)
        ' Saved again with a shipping cost, the one row is updated and totalled again by the database.
        typCost.ShippingCost = 30
        typCost.LocalCost = 0
        ' The same object, with its ID, is saved again. The total becomes 100 + 0 + 10 + 30 = 140.
        Assert.True(clsConsignmentCost.SaveConsignmentCost(typCost, False, typConnection))
        ' Rows are ordered by ID, so the consignment's row (140) comes before the quote's (50).
        ' Exactly two parts show the update did not add a row.
        Assert.Equal("140|50", Rows(typConnection, "SELECT CAST([TotalCost] AS INT) FROM [TMS_ConsignmentCost] ORDER BY [ID]").Replace(";", "|"))
        ' Saved through consignment 32, the costs are kept under that consignment.
        Assert.True(clsConsignmentCost.SaveConsignmentCost(New cls_TMS_Consignment With {.ID = 32, .ConsignmentCosts = New cls_TMS_ConsignmentCost With {.LinehaulCost = 60}}, False, typConnection))
        Assert.Equal(60.0, clsConsignmentCost.GetTMS_ConsignmentCost(32, False, typConnection).TotalCost)

        ' A subcontractor's invoice uploaded against it adds to the imported onforward cost and names the onforwarder.
        Dim typUpload As New cls_TMS_ConsignmentCostUpload With {.SubcontractorCode = "FAST", .InvoiceNo = "INV-9", .Charges = 42.5, .ConsignmentNo = "CN000031", .UploadDateTime = #3/2/2026#, ._SubcontractorID = 8, ._ConsignmentID = 31}
        Assert.True(clsConsignmentCostUpload.SaveTMS_ConsignmentCostUploads(New List(Of cls_TMS_ConsignmentCostUpload) From {typUpload}, typConnection))
        ' The upload sets three things on consignment 31's cost row: the imported onforward cost,
        ' the subcontractor as onforwarder, and the invoice number as the onforwarding reference.
        Assert.Equal("42.5|8|INV-9", Rows(typConnection, "SELECT CAST([ImportOnForwardCost] AS FLOAT), [Forwarding_OnforwarderID], [Forwarding_OnforwardingReference] FROM [TMS_ConsignmentCost] WHERE [ConsignmentID] = 31"))
        Assert.True(clsConsignmentCostUpload.IsExist_TMS_ConsignmentCostUpload("FAST", typConnection))
        ' The upload reversed: its charge is kept negative and taken off again.
        Dim typRead As cls_TMS_ConsignmentCostUpload = Assert.Single(clsConsignmentCostUpload.GetTMS_ConsignmentCostUploadList(" WHERE [InvoiceNo] = 'INV-9'", typConnection))
        ' Passing the upload's own ID excludes it from the check. With no other upload for this
        ' subcontractor code, the result is False.
        Assert.False(clsConsignmentCostUpload.IsExist_TMS_ConsignmentCostUpload("FAST", typConnection, typRead.ID))
        ' The underscored IDs are set again before saving, as on the first save.
        typRead.Reversed = 1
        typRead._SubcontractorID = 8
        typRead._ConsignmentID = 31
        Assert.True(clsConsignmentCostUpload.SaveTMS_ConsignmentCostUploads(New List(Of cls_TMS_ConsignmentCostUpload) From {typRead}, typConnection))
        ' The stored charge is negated from 42.5 to -42.5. The cost row then drops by the same
        ' amount: 42.5 - 42.5 = 0.
        Assert.Equal(-42.5, clsConsignmentCostUpload.GetTMS_ConsignmentCostUpload(typRead.ID, typConnection).Charges)
        Assert.Equal("0", Rows(typConnection, "SELECT CAST([ImportOnForwardCost] AS INT) FROM [TMS_ConsignmentCost] WHERE [ConsignmentID] = 31"))
        ' Saved again, the upload already reversed is left as it is.
        Assert.True(clsConsignmentCostUpload.SaveTMS_ConsignmentCostUploads(New List(Of cls_TMS_ConsignmentCostUpload) From {typRead}, typConnection))
        Assert.Equal(-42.5, clsConsignmentCostUpload.GetTMS_ConsignmentCostUpload(typRead.ID, typConnection).Charges)
        Assert.Equal("0", Rows(typConnection, "SELECT CAST([ImportOnForwardCost] AS INT) FROM [TMS_ConsignmentCost] WHERE [ConsignmentID] = 31"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A template's extra-charge lines are saved, then replaced when the template is edited.
    ''' Creating a consignment from the template must carry over the edited line only.
    ''' </summary>
    <Fact>
    Public Sub TemplateKeepsItsExtraChargesAndPassesThemToTheDaysConsignment()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typCharge As New cls_ExtraCharge With {.Code = "TAIL", .Description = "Tail lift", .GLAccountID = 41}
        ' The insert fills typCharge.ID, which the template's charge lines then refer to.
        Assert.True(clsExtraCharge.InsertExtraCharge(typCharge, typConnection))
        Dim typTemplate As New cls_TMS_ConsignmentTemplate With {.Code = "WEEKLY", .Description = "Weekly delivery", .ReceiverName = "Bolt Traders"}
        typTemplate.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}
        typTemplate.ExtraChargeLines = {New cls_TMS_ConsignmentExtraCharges With {.ChargeID = typCharge.ID, .Description = "Tail lift", .Quantity = 1, .Rate = 35, .Total = 35}}
        ' The handler's message history is the failure text, so a rejected save shows its reason.
        Assert.True(clsConsignmentTemplate.InsertConsignment(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Edited: the charge is now for two lifts; the earlier one is replaced, not kept beside it.
        typTemplate.ExtraChargeLines = {New cls_TMS_ConsignmentExtraCharges With {.ChargeID = typCharge.ID, .Description = "Tail lift", .Quantity = 2, .Rate = 35, .Total = 70}}
        Assert.True(clsConsignmentTemplate.UpdateConsignment(typTemplate, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' A single row, 2|70, shows the update replaced the earlier line. Keeping the old line as
        ' well would give "1|35;2|70".
        Assert.Equal("2|70", Rows(typConnection, "SELECT CAST([Quantity] AS INT), CAST([Total] AS INT) FROM [TMS_ConsignmentTemplateExtraCharges]"))

        ' One template ID is passed and one consignment is expected back. That consignment is then
        ' found by the number CN000001.
        Assert.Equal(1L, clsConsignmentTemplate.CreateConsignment(New List(Of Long) From {typTemplate.ID}, #3/16/2026#, typConnection))

        Dim typMade As cls_TMS_Consignment = clsConsignment.GetConsignment(clsConsignment.FindFirstConsignment("CN000001", typConnection), typConnection)
        ' Loads the charge lines into typMade, which the next assertion reads.
        clsConsignmentExtraCharge.GetConsignmentExtraCharges(typMade, typConnection)
        ' Exactly one line, carrying the edited total of 70 (2 × 35), not the original 35.
        Dim typMadeCharge As cls_TMS_ConsignmentExtraCharges = Assert.Single(typMade.ExtraChargeLines)
        Assert.Equal(typCharge.ID, typMadeCharge.ChargeID)
        Assert.Equal(70.0, typMadeCharge.Total)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Two updates in language 2 must keep the base description, keep a single language-2 text, and
    ''' replace the area's depots so only the new default is found.
    ''' </summary>
    <Fact>
    Public Sub AreaEditedInAnotherLanguageKeepsItsNameAndIsServedByItsNewDepot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicDepots As New Dictionary(Of String, Long)
        For Each sCode As String In {"SYD", "NEW", "MAI"}
            ' @p0 appears twice in the statement, so each depot's code is also its name.
            dicDepots(sCode) = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@p0, @p0)", sCode)
        Next
        Dim typArea As New cls_PickupDeliveryArea With {.Code = "HUNTER", .Description = "Hunter valley"}
        typArea.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = dicDepots("SYD")})
        ' The second depot is the default. The lookup below finds it by the IsDefault = 1 filter
        ' on the area's depot rows.
        typArea.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = dicDepots("NEW"), .IsDefault = DBConnector.YesNoType.Yes})
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typArea, typConnection))
        Assert.Equal(dicDepots("NEW"), clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typArea.ID & " AND IsDefault = 1", typConnection).DepotID)

        ' Edited twice in the second language: renamed there, and served from Maitland alone.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typArea.Description = "Hunter-Tal"
        ' The depot list is cleared before the new default is added. The update must then drop the
        ' area's earlier depots, as the failed lookup at the end confirms.
        typArea.Depots.Clear()
        typArea.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = dicDepots("MAI"), .IsDefault = DBConnector.YesNoType.Yes})
        Assert.True(clsPickupDeliveryArea.UpdatePickupDeliveryArea(typArea, typConnection), typConnection.chlHandler.GetMessageHistory())
        typArea.Description = "Huntertal"
        ' The second update must change the existing language-2 row rather than add another, as
        ' the single-row assertion below checks.
        Assert.True(clsPickupDeliveryArea.UpdatePickupDeliveryArea(typArea, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The base row keeps the description it had when the area was inserted in language 1.
        Assert.Equal("Hunter valley", Rows(typConnection, "SELECT [Description] FROM [PickupDeliveryArea]"))
        Assert.True(clsPickupDeliveryArea_ML.IsExist_PickupDeliveryArea_ML(typArea.ID, 2, typConnection))
        Assert.Equal("Huntertal|2", Rows(typConnection, "SELECT [Description], [LanguageID] FROM [PickupDeliveryArea_ML]"))
        Dim typDefault As cls_PickupDeliveryAreaDepot = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typArea.ID & " AND IsDefault = 1", typConnection)
        ' The default-depot read also fills _DepotCode, so the new default can be checked by code.
        Assert.Equal("MAI", typDefault._DepotCode)
        ' The area's depot lookup finds Maitland among its depots, and no longer Sydney.
        Dim lID As Long
        Dim sDescription As String = ""
        ' GetDetails searches by code within the area whose ID is passed as text. On success it
        ' returns True and sets lID (and sDescription) through ByRef.
        Assert.True(New clsPickupDeliveryAreaDepot().GetDetails(lID, "MAI", sDescription, typArea.ID.ToString, "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(dicDepots("MAI"), lID)
        ' The first depot was dropped from the area in the update, so the same lookup by its code
        ' fails.
        Assert.False(New clsPickupDeliveryAreaDepot().GetDetails(lID, "SYD", sDescription, typArea.ID.ToString, "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Drops the status lists that these classes keep for the whole process (loaded once from the first database asked).</summary>
    Friend Shared Sub ClearStatusLists()
        Dim eFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        For Each oField In {GetType(clsConsignCreditStatusVar).GetField("_dtvView", eFlags), GetType(clsConsignmentFinancialStatusVar).GetField("dtvDataview", eFlags),
                            GetType(clsConsignmentStatusVar).GetField("dtvDataview", eFlags), GetType(clsRouteTypeVar).GetField("_dtvView", eFlags),
                            GetType(clsSubcontractorPaymentStatusVar).GetField("dtvDataview", eFlags), GetType(clsTMSContainerStatusVar).GetField("_dtvView", eFlags)}
            oField.SetValue(Nothing, Nothing)
        Next
        ' clsConsignmentStatusVar also keeps an initialised flag beside its view. Clearing the
        ' view alone would leave that flag set.
        GetType(clsConsignmentStatusVar).GetField("_bInitialised", eFlags).SetValue(Nothing, False)
    End Sub

    ''' <summary>
    ''' Each status class is checked against IDs looked up directly through clsParamVar. This shows
    ''' the cached lists map the same enum values to the same parameter rows.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentAndSubcontractorCodesAreFoundByTheirNumbers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The cached lists are cleared first, so they load from this test's database. Finally
        ' clears them again for later tests.
        ClearStatusLists()
        Try
            Dim lInvoicedID As Long = clsParamVar.GetID(typConnection, "CONSIGNMENT_CREDIT_STATUS", e_ConsignCreditStatus.Invoiced, ManageParameters.ReturnTypes.NumField1)
            Dim lPricedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Priced, ManageParameters.ReturnTypes.NumField1)
            Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
            Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
            Dim lAreaID As Long = clsParamVar.GetID(typConnection, "ROUTE_CODE_LINE_TYPE", RouteTypeEnum.Area, ManageParameters.ReturnTypes.NumField1)
            Dim lPaymentCancelledID As Long = clsParamVar.GetID(typConnection, "SUBCONTRACTOR_PAYMENT_STATUS", eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
            Dim lPickupID As Long = clsParamVar.GetID(typConnection, "SUBCONTRACTOR_WORKING_TYPE", eSubcontractorWorkingType.Pickup, ManageParameters.ReturnTypes.NumField1)
            Dim lDeliveryID As Long = clsParamVar.GetID(typConnection, "SUBCONTRACTOR_WORKING_TYPE", eSubcontractorWorkingType.Delivery, ManageParameters.ReturnTypes.NumField1)

            ' With ReturnTypes.ID the result is the ID as text. The next line, without a return
            ' type, gets the description.
            Assert.Equal(lInvoicedID.ToString, clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.Invoiced, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal("Invoiced", clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.Invoiced, typConnection))
            Assert.Equal(lPricedID.ToString, clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Priced, ManageParameters.ReturnTypes.ID, typConnection))
            ' NoChange yields an empty string rather than an ID.
            Assert.Equal("", clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.NoChange, ManageParameters.ReturnTypes.ID, typConnection))
            Dim typStatus As New clsConsignmentStatusVar(typConnection)
            ' The shared StatusID_Cancelled is read after an instance is built with this
            ' connection.
            Assert.Equal(lCancelledID, clsConsignmentStatusVar.StatusID_Cancelled)
            Assert.Equal(eConsignOperStatus.Confirmed, clsConsignmentStatusVar.GetEnumValue(lConfirmedID, typConnection))
            Assert.Equal("Confirmed", clsConsignmentStatusVar.GetValue(eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.Description, typConnection))
            Assert.Equal(lAreaID.ToString, clsRouteTypeVar.GetValue(RouteTypeEnum.Area, typConnection))
            Dim typPayment As New clsSubcontractorPaymentStatusVar(typConnection)
            Assert.Equal(lPaymentCancelledID.ToString, clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.ID, typConnection))
            Dim typWorking As New clsSubcontractorVar(typConnection)
            ' These are instance fields of the object just built with the connection.
            Assert.Equal(lPickupID, typWorking.lWorkingTypeID_Pickup)
            Assert.Equal(lDeliveryID, typWorking.lWorkingTypeID_Delivery)
            ' The container statuses come with the schema.
            Assert.Equal("In transit", clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.InTransit, typConnection))
            ' Round trip: the ID returned for Arrived must map back to Arrived.
            Dim lArrivedID As Long = CLng(clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Arrived, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal(eTMSContainerStatus.Arrived, clsTMSContainerStatusVar.GetEnumValue(lArrivedID, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearStatusLists()
        End Try
    End Sub

    ''' <summary>
    ''' After two updates in language 2, the zone's text must differ by language while its transit
    ''' days are shared.
    ''' </summary>
    <Fact>
    Public Sub ChargeZoneEditedInAnotherLanguageIsReadInEach()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Texts are read in the user's language (the LANGCOMBO preference).
        TestDatabase.AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Dim typZone As New cls_ChargeZone With {.Code = "MC", .Description = "Metro to country", .TransitDays = 2}
        Assert.True(clsChargeZone.InsertChargeZone(typZone, typConnection))
        ' The ID is set from Identity() so the updates below act on the inserted row.
        typZone.ID = typConnection.dbcConnector.Identity()

        ' Edited twice in the second language: its text is kept there, its transit days for all.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typZone.Description = "Stadt-Land"
        typZone.TransitDays = 3
        Assert.True(clsChargeZone.UpdateChargeZone(typZone, typConnection), typConnection.chlHandler.GetMessageHistory())
        typZone.Description = "Stadt zu Land"
        ' The second update must change the language-2 row in place, so the count below is one.
        Assert.True(clsChargeZone.UpdateChargeZone(typZone, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.True(clsChargeZone_ML.IsExist_ChargeZone_ML(typZone.ID, 2, typConnection))
        ' Uses the class's own select statement with a filter, so exactly one row for this zone
        ' must come back.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable(clsChargeZone_ML.GetSQL_ChargeZone_ML(" WHERE [ChargeZoneID] = " & typZone.ID, typConnection)).Rows.Count)
        ' Still in language 2, the read returns the latest translated text.
        Assert.Equal("Stadt zu Land", clsChargeZone.GetChargeZone(typZone.ID, typConnection).Description)
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Dim typRead As cls_ChargeZone = clsChargeZone.GetChargeZone(typZone.ID, typConnection)
        Assert.Equal("Metro to country", typRead.Description)
        ' Read in language 1, the zone shows its original description but the transit days of 3
        ' set during the language-2 edit. Only text is kept per language.
        Assert.Equal(3, typRead.TransitDays)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A company fatigue rule gets its number on insert, can be found by that number, and keeps the
    ''' number when changed.
    ''' </summary>
    <Fact>
    Public Sub CompanyFatigueRuleIsNumberedAndChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The company's own standard-hours rule: at most 11 hours' work in 24, with 8 hours' rest in one block.
        Dim typRule As New cls_TMS_FatigueRule With {.FatigueSchemeID = 3, .TimePeriod = 24, .MaxWork = 11, .MinTotalRest = 8, .MinRestBlockLength = 8}
        Assert.True(clsCompanyFatigueRule.InsertTMS_CompanyFatigueRule(typRule, typConnection))
        ' The first company rule is expected to be numbered C0001 by the insert. The rule object
        ' itself is not read for a number afterwards.
        Dim typRead As cls_TMS_FatigueRule = clsCompanyFatigueRule.GetTMS_CompanyFatigueRule(" WHERE [RuleNo] = 'C0001'", typConnection)
        Assert.Equal(11.0, typRead.MaxWork)
        Assert.Equal(3L, typRead.FatigueSchemeID)
        typRead.MaxWork = 10
        ' Only MaxWork changes. RuleNo must survive the update unchanged.
        Assert.True(clsCompanyFatigueRule.UpdateTMS_CompanyFatigueRule(typRead, typConnection))
        Dim typChanged As cls_TMS_FatigueRule = clsCompanyFatigueRule.GetTMS_CompanyFatigueRule(typRead.ID, typConnection)
        Assert.Equal(10.0, typChanged.MaxWork)
        Assert.Equal("C0001", typChanged.RuleNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Validates an uploaded zone sheet row by row, filling IDs for good rows and error texts for
    ''' bad ones. Then the good row's suburb is added to the zone.
    ''' </summary>
    <Fact>
    Public Sub SubcontractorZoneImportIsCheckedRowByRowAndItsNewSuburbAdded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name]) VALUES ('FAST', 'Fast Trucks')")
        ' The subcontractor is linked to the creditor just inserted. The next line finds it by
        ' that creditor's code.
        Assert.True(clsSubcontractor.InsertSubcontractor(New cls_TMS_Subcontractor With {.CreditorID = typConnection.dbcConnector.Identity()}, typConnection))
        Dim lSubcontractorID As Long = clsSubcontractor.FindFirstSubcontractor("FAST", typConnection)
        Dim lMaitlandID As Long = Add(typConnection, "INSERT INTO [Postcode] ([Postcode], [Suburb], [Active]) VALUES ('2320', 'MAITLAND', 1)")
        Dim lCessnockID As Long = Add(typConnection, "INSERT INTO [Postcode] ([Postcode], [Suburb], [Active]) VALUES ('2325', 'CESSNOCK', 1)")
        Dim typZone As New cls_TMS_SubcontractorZone With {.SubcontractorID = lSubcontractorID, .Code = "HUN", .Description = "Hunter"}
        typZone.Lines.Add(New cls_TMS_SubcontractorZoneLine With {.PostCodeID = lMaitlandID})
        Assert.True(clsTMS_SubcontractorZone.InsertTMS_SubcontractorZone(typZone, True, typConnection))
        ' The uploaded sheet: a new suburb for the zone, one the zone has already, an unknown subcontractor, an unknown postcode.
        Dim tblImport As New DataTable
        ' The text columns mirror the uploaded sheet. Error is filled by validation.
        For Each sColumn As String In {"SubcontractorCode", "Code", "Description", "Suburb", "Postcode", "Error"}
            tblImport.Columns.Add(sColumn, GetType(String))
        Next
        ' Long columns that validation fills with the IDs it resolves. They start at 0 in every
        ' row.
        For Each sColumn As String In {"_SubcontractorID", "SubcontractorZoneID", "PostcodeID"}
            tblImport.Columns.Add(sColumn, GetType(Long))
        Next
        tblImport.Rows.Add("FAST", "HUN", "Hunter", "CESSNOCK", "2325", "", 0L, 0L, 0L)
        tblImport.Rows.Add("FAST", "HUN", "Hunter", "MAITLAND", "2320", "", 0L, 0L, 0L)
        tblImport.Rows.Add("SLOW", "HUN", "Hunter", "CESSNOCK", "2325", "", 0L, 0L, 0L)
        tblImport.Rows.Add("FAST", "HUN", "Hunter", "KURRI KURRI", "2327", "", 0L, 0L, 0L)

        ' Three of the four rows fail: a suburb the zone already has, an unknown subcontractor,
        ' and an unknown postcode. Only the first row passes.
        Assert.Equal(3, clsTMS_SubcontractorZoneUpload.ValidateImport(tblImport, typConnection).ErrorCount)

        ' The passing row keeps an empty Error and gets all three IDs.
        Assert.Equal(String.Join("|", "", lSubcontractorID, typZone.ID, lCessnockID), String.Join("|", tblImport.Rows(0)("Error"), tblImport.Rows(0)("_SubcontractorID"), tblImport.Rows(0)("SubcontractorZoneID"), tblImport.Rows(0)("PostcodeID")))
        Assert.Contains("'MAITLAND 2320' is already used in zone 'HUN'", tblImport.Rows(1)("Error").ToString)
        ' The expected messages begin with a space, so this exact comparison breaks if that
        ' spacing changes.
        Assert.Equal(" Subcontractor 'SLOW' not found.", tblImport.Rows(2)("Error"))
        Assert.Equal(" Postcode '2327' not found.", tblImport.Rows(3)("Error"))
        ' The good row's suburb joins the zone.
        Dim typNewLine As New cls_TMS_SubcontractorZoneLine With {.SubcontractorZoneID = CLng(tblImport.Rows(0)("SubcontractorZoneID")), .PostCodeID = CLng(tblImport.Rows(0)("PostcodeID"))}
        Assert.True(clsTMS_SubcontractorZoneUpload.InsertSubcontractorZoneLines(New List(Of cls_TMS_SubcontractorZoneLine) From {typNewLine}, typConnection))
        ' The zone is now found from the subcontractor, suburb and postcode of the added line.
        Assert.Equal(typZone.ID, clsTMS_SubcontractorZone.GetSubcontractorZone(lSubcontractorID, "CESSNOCK", "2325", typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Marking queued changes done: each trigger row is inserted, read back, given a completed flag
    ''' and time, updated and read again by ID.
    ''' </summary>
    <Fact>
    Public Sub QueuedChangesAreMarkedDoneForConsignmentsAndManifestLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typConsignmentTrigger As New cls_TriggerQueue_Consignment With {.TriggerQueueID = 12}
        Assert.True(clsTriggerQueue_Consignment.InsertConsignmentTrigger(typConsignmentTrigger, typConnection))
        typConsignmentTrigger = clsTriggerQueue_Consignment.GetConsignmentTrigger(" WHERE [TriggerQueueID] = 12", typConnection)
        ' A new consignment trigger starts with CompletedFlag 0.
        Assert.Equal(0, typConsignmentTrigger.CompletedFlag)
        typConsignmentTrigger.CompletedFlag = 1
        typConsignmentTrigger.CompletedDateTime = #3/2/2026 10:30:00 AM#
        Assert.True(clsTriggerQueue_Consignment.UpdateConsignmentTrigger(typConsignmentTrigger, typConnection))
        Dim typDone As cls_TriggerQueue_Consignment = clsTriggerQueue_Consignment.GetConsignmentTrigger(typConsignmentTrigger.ID, typConnection)
        Assert.Equal(1, typDone.CompletedFlag)
        Assert.Equal(#3/2/2026 10:30:00 AM#, typDone.CompletedDateTime)

        Dim typLineTrigger As New cls_TriggerQueue_ManifestLine With {.TriggerQueueID = 13, .ConsolidationGUID = "G-1"}
        Assert.True(clsTriggerQueue_ManifestLine.InsertTriggerQueue_ManifestLine(typLineTrigger, typConnection))
        ' The manifest-line trigger is found again by its consolidation GUID, which must survive
        ' the update.
        typLineTrigger = clsTriggerQueue_ManifestLine.GetTriggerQueue_ManifestLine(" WHERE [ConsolidationGUID] = 'G-1'", typConnection)
        typLineTrigger.CompletedFlag = 1
        typLineTrigger.CompletedDateTime = #3/2/2026 10:31:00 AM#
        Assert.True(clsTriggerQueue_ManifestLine.UpdateTriggerQueue_ManifestLine(typLineTrigger, typConnection))
        Dim typLineDone As cls_TriggerQueue_ManifestLine = clsTriggerQueue_ManifestLine.GetTriggerQueue_ManifestLine(typLineTrigger.ID, typConnection)
        ' All four fields are compared in one joined string, so a mismatch shows them together.
        Assert.Equal(String.Join("|", 13, 1, #3/2/2026 10:31:00 AM#, "G-1"), String.Join("|", typLineDone.TriggerQueueID, typLineDone.CompletedFlag, typLineDone.CompletedDateTime, typLineDone.ConsolidationGUID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Builds a carrier item barcode and its article number for one consignment item, and checks
    ''' that an undefined format gives no barcode.
    ''' </summary>
    <Fact>
    Public Sub CarriersItemBarcodeCarriesPostcodeServiceCustomerConsignmentAndItemWithItsCheckDigit()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' TextField2 holds the service code '5', which appears in the barcode as 05.
        Dim lServiceID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField2]) VALUES ('SUBCONTRACTOR_SERVICE_CODE', 'PRI', 'Priority', '5')")
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "4242"}
        typConsignment.ReceiverAddress.Postcode = "2320"
        ' The subcontractor supplies both the service code and the customer identifier used in the
        ' barcode.
        typConsignment._SubContractor = New cls_TMS_Subcontractor With {.ServiceCodeID = lServiceID, ._CustomerIdentifier = "AB"}
        Dim sArticleNumber As String = ""
        Dim sBarcode2D As String = ""

        ' Priority format: T, postcode, service 05, customer AB00, consignment 004242, item 001, check digit 9.
        Assert.Equal("T232005AB000042420019", clsConsignmentBarcode.GenerateBarcode(typConsignment, New cls_TMS_CNItemLine With {.ItemNo = 1}, 1, typConnection, clsConsignmentBarcode.enumConsignmentBarcodeFormat.tollpriority, sArticleNumber, sBarcode2D))
        ' The article number is the middle of the barcode: customer AB00, consignment 004242 and
        ' item 001. It excludes the leading T, the postcode 2320, the service 05 and the check
        ' digit.
        Assert.Equal("AB00004242001", sArticleNumber)
        ' No format, no barcode.
        Assert.Equal("", clsConsignmentBarcode.GenerateBarcode(typConsignment, New cls_TMS_CNItemLine, 2, typConnection, clsConsignmentBarcode.enumConsignmentBarcodeFormat.undefined, sArticleNumber, sBarcode2D))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An item line inserted and read back by its ID. No POP, item or manifest line with these IDs
    ''' is created first, yet the insert must still succeed.
    ''' </summary>
    <Fact>
    Public Sub DevicePickupItemLineIsFoundByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = 3, .CNItemLineID = 4, .ManifestLineID = 5, .ReasonNote = "ok"}, typConnection))
        ' The new line's ID is taken right after the insert, as elsewhere in these tests.
        Dim lLineID As Long = typConnection.dbcConnector.Identity()

        Dim typRead As cls_TMS_POP_CNItemLine = clsTMSPOPCNItemLine.GetTMS_POP_CNItemLine(lLineID, typConnection)

        Assert.Equal(lLineID, typRead.ID)
        ' Compared as a Long, matching the type of the stored item-line ID.
        Assert.Equal(4L, typRead.CNItemLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
