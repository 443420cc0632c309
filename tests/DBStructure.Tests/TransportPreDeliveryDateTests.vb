''' <summary>Transport job on the stand-in database: a pre-delivery date confirmed outside the manifest's dates takes the order's pickup line off the manifest.</summary>
Public Class TransportPreDeliveryDateTests

    <Fact>
    Public Sub DateConfirmedOutsideTheManifestTakesTheOrdersPickupLineOffAndMovesItsDates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The confirmation result and the tracking status are both stored as parameter IDs found
        ' by enum value in NumField1.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", CInt(clsPreDeliveryConfirmation.enumResult.DateConfirmed), ManageParameters.ReturnTypes.NumField1)
        Dim lPickupStatusID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.Pickup), ManageParameters.ReturnTypes.NumField1)
        ' The manifest starts with BulkSlipPrintNeededFlag 0, so the 1 expected later comes from
        ' the confirmation.
        Dim lManifestID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Manifest] ([BulkSlipPrintNeededFlag]) VALUES (0)")
        Dim lConsignmentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Instructions], [DeliveryDate]) VALUES ('CN000001', '', @p0)", #3/9/2026#)
        Dim lOrderID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo], [ConsignmentID], [DeliveryDate]) VALUES ('SO1', '00', @p0, @p1)", lConsignmentID, #3/9/2026#)
        ' The planning row is proposed out (OutProposedFlag 1) with status 0. Its ID links it to
        ' the manifest line below.
        Dim lPlanningID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [StatusID], [OutProposedFlag]) VALUES (@p0, 0, 1)", lConsignmentID)
        ' A pickup-type line on fleet 2 of the manifest; it refers back to the planning row
        ' through PrevPlanningID.
        TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ManifestFleetID], [ConsignmentID], [ManifestType], [PrevPlanningID]) VALUES (@p0, 2, @p1, @p2, @p3)", lManifestID, lConsignmentID, CInt(e_ManifestType.Pickup), lPlanningID)
        Dim typConfirmation As New cls_TMS_PreDeliveryConfirmation With {.SenderReceiverID = 3, .ManifestID = lManifestID, ._ManifestNumber = "M1", .ManifestStartDate = #3/10/2026#, .ManifestFinishDate = #3/14/2026#, .BookedWith = "Jo", .Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)}
        ' The confirmed date is 20 March, after the manifest's 10 to 14 March window.
        typConfirmation.Lines.Add(New cls_TMS_PreDeliveryConfirmationLine With {.ReferenceTableTypeID = clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder, .ReferenceTableID = lOrderID, ._ConsignmentNumber = "CN000001",
                                                                                ._ConsignmentID = lConsignmentID, .ConfirmResultID = lConfirmedID, .ConfirmedDeliveryDate = #3/20/2026#, .Notes = "", .AttemptNumber = 1})

        ' The question whether to take it off is answered with its default, Yes.
        Assert.True(clsPreDeliveryConfirmation.InsertOrUpdate_PreDeliveryConfirmation(typConfirmation, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The manifest line is deleted.
        Assert.Equal("0", TransportManifestJobsTests.Rows(typConnection, "SELECT COUNT(*) FROM [TMS_ManifestLine]"))
        ' The planning row it came from loses its proposed-out flag and gets the pickup status ID.
        Assert.Equal("0|" & lPickupStatusID, TransportManifestJobsTests.Rows(typConnection, "SELECT [OutProposedFlag], [StatusID] FROM [TMS_ConsignmentPlanning]"))
        ' The manifest is flagged for a bulk slip print.
        Assert.Equal("1", TransportManifestJobsTests.Rows(typConnection, "SELECT [BulkSlipPrintNeededFlag] FROM [TMS_Manifest]"))
        ' Each table holds one row, so the cross join gives a single row. The order and the
        ' consignment both move to 20 March.
        Assert.Equal("2026-03-20|2026-03-20", TransportManifestJobsTests.Rows(typConnection, "SELECT strftime('%Y-%m-%d', O.[DeliveryDate]), strftime('%Y-%m-%d', C.[DeliveryDate]) FROM [CustomerOrder] O, [TMS_Consignment] C"))
        ' The confirmation line is still saved even though its line left the manifest.
        Assert.Equal("1", TransportManifestJobsTests.Rows(typConnection, "SELECT COUNT(*) FROM [TMS_PreDeliveryConfirmationLine]"))
        ' The question, naming the consignment, is all the handler kept.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory().Trim()
        ' Exactly one non-empty line is in the history.
        Assert.Single(sHistory.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' That line ends with the message key and the consignment number, CN000001.
        Assert.EndsWith("clsPreDeliveryConfirmation_1: CN000001", sHistory)
    End Sub

End Class
