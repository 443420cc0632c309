''' <summary>Transport jobs of round four on the stand-in database: pickups reported by the drivers' devices (POPs).</summary>
Public Class TransportJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>A status or scan action row: the code reads its number from Value in some places and NumField1 in others.</summary>
    Private Shared Function AddCode(typConnection As clsConnectionVars, sParam As String, sCode As String, iNumber As Integer) As Long
        Return Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value], [NumField1]) VALUES (@p0, @p1, @p1, @p2, @p3)", sParam, sCode, iNumber.ToString, iNumber)
    End Function

    Private Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Return String.Join(";", typConnection.dbcConnector.GetDataTable(sSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>A consignment with one item (its barcode), its open planning row and its pickup line on the manifest.</summary>
    Private Shared Function AddPickup(typConnection As clsConnectionVars, sNumber As String, lManifestID As Long, lScheduledID As Long, ByRef lItemID As Long, ByRef lPlanningID As Long) As Long
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [DirectDeliveryFlag]) VALUES (@p0, 0)", sNumber)
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        lItemID = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Barcode]) VALUES (@p0, 1, @p1)", lLineID, sNumber & "-1")
        lPlanningID = Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [StatusID], [InActualFlag], [OutProposedFlag]) VALUES (@p0, @p1, @p2, 1, 1)", lConsignmentID, lItemID, lScheduledID)
        Return Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType], [LineStatusID], [PrevPlanningID], [OrderPosition]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1)",
                   lManifestID, lConsignmentID, lItemID, CInt(e_ManifestType.Pickup), lScheduledID, lPlanningID)
    End Function

    <Fact>
    Public Sub DevicePickupsMoveTheirLinesOnAndLogTheScansForTheDriversUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotID As Long = TestDatabase.AddParam(typConnection, "TRACKING_LOCATION", "DEPOT", e_LocationReferenceType.Warehouse_Depot)
        Dim dicStatus As New Dictionary(Of e_TrackingStatus, Long)
        For Each eStatus In {e_TrackingStatus.Pickup, e_TrackingStatus.Proposed, e_TrackingStatus.Ready, e_TrackingStatus.Notified, e_TrackingStatus.Completed, e_TrackingStatus.Scheduled,
                             e_TrackingStatus.UnableToPickup, e_TrackingStatus.PickedUp, e_TrackingStatus.PickupInProgress, e_TrackingStatus.OnManifestUTP}
            dicStatus(eStatus) = AddCode(typConnection, "TRACKING_STATUS", eStatus.ToString, eStatus)
        Next
        Dim lPickedUpScanID As Long = AddCode(typConnection, "BARCODE_SCAN_ACTION", "PICKEDUP", eBarcodeScanAction.PickedUp)
        Dim lNotPickedUpScanID As Long = AddCode(typConnection, "BARCODE_SCAN_ACTION", "NOTPICKEDUP", eBarcodeScanAction.NotPickedUp)
        Dim lClosedID As Long = TestDatabase.AddParam(typConnection, "PDA_NOT_PICKEDUP_REASON", "CLOSED", 1)
        ' Driver 5 has an inactive user and an active one; the active one is taken.
        Add(typConnection, "INSERT INTO [User] ([Username], [DriverID], [Active]) VALUES ('old', 5, 0)")
        Dim lDriverUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [DriverID], [Active]) VALUES ('driver', 5, 1)")
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DriverID], [FromDepotID], [ToDepotID]) VALUES ('M1', 5, 2, 4)")
        Dim lItemA, lItemB, lPlanningA, lPlanningB As Long
        Dim lLineA As Long = AddPickup(typConnection, "CN000001", lManifestID, dicStatus(e_TrackingStatus.Scheduled), lItemA, lPlanningA)
        Dim lLineB As Long = AddPickup(typConnection, "CN000002", lManifestID, dicStatus(e_TrackingStatus.Scheduled), lItemB, lPlanningB)
        Dim lConsignmentA As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineA).Rows(0)(0))
        Dim lConsignmentB As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ConsignmentID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineB).Rows(0)(0))

        ' The device reports consignment A's item picked up, with its arrival time, and consignment B not picked up
        ' (the "complete collection" button: no item, so every item of B is logged).
        Dim dtArrived As New Date(2026, 3, 2, 9, 15, 0)
        Dim typPOPA As New cls_TMSPOP With {.DriverID = 5, .ReasonNote = "ok", .ConsignmentID = lConsignmentA, .ManifestID = lManifestID, .DateTime = dtArrived, .DateArrived = dtArrived}
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOPA, typConnection))
        Dim lPOPA As Long = typConnection.dbcConnector.Identity()
        Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = lPOPA, .CNItemLineID = lItemA, .ManifestLineID = lLineA, .ReasonNote = "ok"}, typConnection))
        Dim typPOPB As New cls_TMSPOP With {.DriverID = 5, .ReasonID = lClosedID, .ReasonNote = "closed", .ConsignmentID = lConsignmentB, .ManifestID = lManifestID, .DateTime = dtArrived}
        Assert.True(clsTMSPOP.InsertTMS_POP(typPOPB, typConnection))
        Dim lPOPB As Long = typConnection.dbcConnector.Identity()
        Assert.True(clsTMSPOPCNItemLine.InsertTMS_POP_CNItemLine(New cls_TMS_POP_CNItemLine With {.POPID = lPOPB, .ReasonID = lClosedID, .ManifestLineID = lLineB, .ReasonNote = "closed"}, typConnection))
        Dim lUserID As Long = typConnection.chlHandler.UserID

        Assert.True(clsTMSPOP.ProcessPDAPickups(typConnection))

        ' A: picked up, its planning row completed and a proposed one at the manifest's destination depot after it.
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.PickedUp), lPlanningB + 1), Rows(typConnection, "SELECT [LineStatusID], [NextPlanningID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineA))
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.Completed), 1), Rows(typConnection, "SELECT [StatusID], [OutActualFlag] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lPlanningA))
        Assert.Equal(String.Join("|", lPlanningB + 1, dicStatus(e_TrackingStatus.Proposed), lDepotID, 4, 1),
                     Rows(typConnection, "SELECT [ID], [StatusID], [LocationReferenceTypeID], [LocationReferenceID], [InProposedFlag] FROM [TMS_ConsignmentPlanning] WHERE [ConsignmentID] = " & lConsignmentA & " AND [ID] <> " & lPlanningA))
        Dim rConsignment As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [PickupArrivedDate], [PickupArrivedUserID] FROM [TMS_Consignment] WHERE [ID] = " & lConsignmentA).Rows(0)
        Assert.Equal(dtArrived, CDate(rConsignment(0)))
        Assert.Equal(lDriverUserID, CLng(rConsignment(1)))
        ' B: unable to pick up on the manifest, its planning row scheduled again and open.
        Assert.Equal(dicStatus(e_TrackingStatus.OnManifestUTP).ToString, Rows(typConnection, "SELECT [LineStatusID] FROM [TMS_ManifestLine] WHERE [ID] = " & lLineB))
        Assert.Equal(String.Join("|", dicStatus(e_TrackingStatus.Scheduled), 0, 0), Rows(typConnection, "SELECT [StatusID], [OutActualFlag], [OutProposedFlag] FROM [TMS_ConsignmentPlanning] WHERE [ID] = " & lPlanningB))
        ' Both scans are logged for the driver's user on the manifest.
        Assert.Equal(String.Join("|", "CN000001-1", lPickedUpScanID, lDriverUserID, lManifestID) & ";" & String.Join("|", "CN000002-1", lNotPickedUpScanID, lDriverUserID, lManifestID),
                     Rows(typConnection, "SELECT [Barcode], [ScanActionID], [UserID], [ManifestID] FROM [BarcodeScanLog] ORDER BY [Barcode]"))
        Assert.Equal(lDriverUserID.ToString, Rows(typConnection, "SELECT DISTINCT [UpdatedByID] FROM [TMS_Manifest]"))
        ' Every POP and item line is stamped processed, so a second run finds nothing; the handler's user is back.
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_POP] WHERE [ProcessedDatetime] IS NULL"))
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_POP_CNItemLine] WHERE [ProcessedDatetime] IS NULL"))
        Assert.Equal(lUserID, typConnection.chlHandler.UserID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentCostsAreTotalledAndASubcontractorsInvoiceIsAddedAndReversed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Consignment 31's costs saved: the total is the sum of the costs; the quote of the same number keeps its own.
        Assert.True(clsConsignmentCost.SaveConsignmentCost(New cls_TMS_ConsignmentCost With {.ConsignmentID = 31, .LinehaulCost = 100, .LocalCost = 25.5, .ExtraCost = 10}, False, typConnection))
        Assert.True(clsConsignmentCost.SaveConsignmentCost(New cls_TMS_ConsignmentCost With {.QuoteID = 31, .OnforwardCost = 50}, True, typConnection))
        Dim typCost As cls_TMS_ConsignmentCost = clsConsignmentCost.GetTMS_ConsignmentCost(31, False, typConnection)
        Assert.Equal(135.5, typCost.TotalCost)
        ' Saved again with a shipping cost, the one row is updated and totalled again by the database.
        typCost.ShippingCost = 30
        typCost.LocalCost = 0
        Assert.True(clsConsignmentCost.SaveConsignmentCost(typCost, False, typConnection))
        Assert.Equal("140|50", Rows(typConnection, "SELECT CAST([TotalCost] AS INT) FROM [TMS_ConsignmentCost] ORDER BY [ID]").Replace(";", "|"))

        ' A subcontractor's invoice uploaded against it adds to the imported onforward cost and names the onforwarder.
        Dim typUpload As New cls_TMS_ConsignmentCostUpload With {.SubcontractorCode = "FAST", .InvoiceNo = "INV-9", .Charges = 42.5, .ConsignmentNo = "CN000031", .UploadDateTime = #3/2/2026#, ._SubcontractorID = 8, ._ConsignmentID = 31}
        Assert.True(clsConsignmentCostUpload.SaveTMS_ConsignmentCostUploads(New List(Of cls_TMS_ConsignmentCostUpload) From {typUpload}, typConnection))
        Assert.Equal("42.5|8|INV-9", Rows(typConnection, "SELECT CAST([ImportOnForwardCost] AS FLOAT), [Forwarding_OnforwarderID], [Forwarding_OnforwardingReference] FROM [TMS_ConsignmentCost] WHERE [ConsignmentID] = 31"))
        Assert.True(clsConsignmentCostUpload.IsExist_TMS_ConsignmentCostUpload("FAST", typConnection))
        ' The upload reversed: its charge is kept negative and taken off again.
        Dim typRead As cls_TMS_ConsignmentCostUpload = Assert.Single(clsConsignmentCostUpload.GetTMS_ConsignmentCostUploadList(" WHERE [InvoiceNo] = 'INV-9'", typConnection))
        Assert.False(clsConsignmentCostUpload.IsExist_TMS_ConsignmentCostUpload("FAST", typConnection, typRead.ID))
        typRead.Reversed = 1
        typRead._SubcontractorID = 8
        typRead._ConsignmentID = 31
        Assert.True(clsConsignmentCostUpload.SaveTMS_ConsignmentCostUploads(New List(Of cls_TMS_ConsignmentCostUpload) From {typRead}, typConnection))
        Assert.Equal(-42.5, clsConsignmentCostUpload.GetTMS_ConsignmentCostUpload(typRead.ID, typConnection).Charges)
        Assert.Equal("0", Rows(typConnection, "SELECT CAST([ImportOnForwardCost] AS INT) FROM [TMS_ConsignmentCost] WHERE [ConsignmentID] = 31"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AreaEditedInAnotherLanguageKeepsItsNameAndIsServedByItsNewDepot()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dicDepots As New Dictionary(Of String, Long)
        For Each sCode As String In {"SYD", "NEW", "MAI"}
            dicDepots(sCode) = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@p0, @p0)", sCode)
        Next
        Dim typArea As New cls_PickupDeliveryArea With {.Code = "HUNTER", .Description = "Hunter valley"}
        typArea.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = dicDepots("SYD")})
        typArea.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = dicDepots("NEW"), .IsDefault = DBConnector.YesNoType.Yes})
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typArea, typConnection))
        Assert.Equal(dicDepots("NEW"), clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typArea.ID & " AND IsDefault = 1", typConnection).DepotID)

        ' Edited twice in the second language: renamed there, and served from Maitland alone.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typArea.Description = "Hunter-Tal"
        typArea.Depots.Clear()
        typArea.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = dicDepots("MAI"), .IsDefault = DBConnector.YesNoType.Yes})
        Assert.True(clsPickupDeliveryArea.UpdatePickupDeliveryArea(typArea, typConnection), typConnection.chlHandler.GetMessageHistory())
        typArea.Description = "Huntertal"
        Assert.True(clsPickupDeliveryArea.UpdatePickupDeliveryArea(typArea, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Equal("Hunter valley", Rows(typConnection, "SELECT [Description] FROM [PickupDeliveryArea]"))
        Assert.True(clsPickupDeliveryArea_ML.IsExist_PickupDeliveryArea_ML(typArea.ID, 2, typConnection))
        Assert.Equal("Huntertal|2", Rows(typConnection, "SELECT [Description], [LanguageID] FROM [PickupDeliveryArea_ML]"))
        Dim typDefault As cls_PickupDeliveryAreaDepot = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typArea.ID & " AND IsDefault = 1", typConnection)
        Assert.Equal("MAI", typDefault._DepotCode)
        ' The area's depot lookup finds Maitland among its depots, and no longer Sydney.
        Dim lID As Long
        Dim sDescription As String = ""
        Assert.True(New clsPickupDeliveryAreaDepot().GetDetails(lID, "MAI", sDescription, typArea.ID.ToString, "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(dicDepots("MAI"), lID)
        Assert.False(New clsPickupDeliveryAreaDepot().GetDetails(lID, "SYD", sDescription, typArea.ID.ToString, "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Drops the status lists that these classes keep for the whole process (loaded once from the first database asked).</summary>
    Private Shared Sub ClearStatusLists()
        Dim eFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        For Each oField In {GetType(clsConsignCreditStatusVar).GetField("_dtvView", eFlags), GetType(clsConsignmentFinancialStatusVar).GetField("dtvDataview", eFlags),
                            GetType(clsConsignmentStatusVar).GetField("dtvDataview", eFlags), GetType(clsRouteTypeVar).GetField("_dtvView", eFlags),
                            GetType(clsSubcontractorPaymentStatusVar).GetField("dtvDataview", eFlags), GetType(clsTMSContainerStatusVar).GetField("_dtvView", eFlags)}
            oField.SetValue(Nothing, Nothing)
        Next
        GetType(clsConsignmentStatusVar).GetField("_bInitialised", eFlags).SetValue(Nothing, False)
    End Sub

    <Fact>
    Public Sub ConsignmentAndSubcontractorCodesAreFoundByTheirNumbers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ClearStatusLists()
        Try
            Dim lInvoicedID As Long = TestDatabase.AddParam(typConnection, "CONSIGNMENT_CREDIT_STATUS", "INVOICED", e_ConsignCreditStatus.Invoiced)
            Dim lPricedID As Long = TestDatabase.AddParam(typConnection, "CONSIGN_FIN_STATUS", "PRICED", eConsignFinStatus.Priced)
            Dim lCancelledID As Long = TestDatabase.AddParam(typConnection, "CONSIGN_OPER_STATUS", "CANCELLED", eConsignOperStatus.Cancelled)
            Dim lConfirmedID As Long = TestDatabase.AddParam(typConnection, "CONSIGN_OPER_STATUS", "CONFIRMED", eConsignOperStatus.Confirmed)
            Dim lAreaID As Long = TestDatabase.AddParam(typConnection, "ROUTE_CODE_LINE_TYPE", "AREA", RouteTypeEnum.Area)
            Dim lPaymentCancelledID As Long = TestDatabase.AddParam(typConnection, "SUBCONTRACTOR_PAYMENT_STATUS", "CANCELLED", eSubcontractorPaymentStatus.Cancelled)
            Dim lPickupID As Long = TestDatabase.AddParam(typConnection, "SUBCONTRACTOR_WORKING_TYPE", "PICKUP", eSubcontractorWorkingType.Pickup)
            Dim lDeliveryID As Long = TestDatabase.AddParam(typConnection, "SUBCONTRACTOR_WORKING_TYPE", "DELIVERY", eSubcontractorWorkingType.Delivery)

            Assert.Equal(lInvoicedID.ToString, clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.Invoiced, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal("INVOICED", clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.Invoiced, typConnection))
            Assert.Equal(lPricedID.ToString, clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Priced, ManageParameters.ReturnTypes.ID, typConnection))
            Assert.Equal("", clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Invoiced, ManageParameters.ReturnTypes.ID, typConnection))
            Dim typStatus As New clsConsignmentStatusVar(typConnection)
            Assert.Equal(lCancelledID, clsConsignmentStatusVar.StatusID_Cancelled)
            Assert.Equal(eConsignOperStatus.Confirmed, clsConsignmentStatusVar.GetEnumValue(lConfirmedID, typConnection))
            Assert.Equal("CONFIRMED", clsConsignmentStatusVar.GetValue(eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.Description, typConnection))
            Assert.Equal(lAreaID.ToString, clsRouteTypeVar.GetValue(RouteTypeEnum.Area, typConnection))
            Dim typPayment As New clsSubcontractorPaymentStatusVar(typConnection)
            Assert.Equal(lPaymentCancelledID.ToString, clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.ID, typConnection))
            Dim typWorking As New clsSubcontractorVar(typConnection)
            Assert.Equal(lPickupID, typWorking.lWorkingTypeID_Pickup)
            Assert.Equal(lDeliveryID, typWorking.lWorkingTypeID_Delivery)
            ' The container statuses come with the schema.
            Assert.Equal("In transit", clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.InTransit, typConnection))
            Dim lArrivedID As Long = CLng(clsTMSContainerStatusVar.GetValue(eTMSContainerStatus.Arrived, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal(eTMSContainerStatus.Arrived, clsTMSContainerStatusVar.GetEnumValue(lArrivedID, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ClearStatusLists()
        End Try
    End Sub

End Class
