''' <summary>Transport jobs of round four, second pass: depots, pickup requests, areas, item locations and the other calls no earlier test runs.</summary>
Public Class TransportMoreJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>A parameter row whose number is both its Value and its NumField1 (the code reads either).</summary>
    Private Shared Function AddCode(typConnection As clsConnectionVars, sParam As String, sCode As String, iNumber As Integer) As Long
        Return Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value], [NumField1]) VALUES (@p0, @p1, @p1, @p2, @p3)", sParam, sCode, iNumber.ToString, iNumber)
    End Function

    Private Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Return String.Join(";", typConnection.dbcConnector.GetDataTable(sSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Public Sub DepotEditedKeepsItsEmailsAndTelephones()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typDepot As New cls_TMS_Depot With {.Code = "SYD", .Name = "Sydney depot"}
        typDepot.Address = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        typDepot.Email = {New cls_Email With {.EmailAddress = "syd@example.com", .IsDefault = 1}}
        typDepot.Telephone = {New cls_Telephone With {.TelephoneNo = "02 9000 0000", .IsDefault = 1}}
        Assert.True(clsTMS_Depot.InsertTMS_Depot(typDepot, typConnection))
        Dim typRead As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(CLng(Rows(typConnection, "SELECT [ID] FROM [TMS_Depot]")), typConnection)

        typRead.Name = "Sydney south depot"
        typRead.Telephone(0).TelephoneNo = "02 9111 1111"
        typRead.Email = {typRead.Email(0), New cls_Email With {.EmailAddress = "night@example.com"}}
        Assert.True(clsTMS_Depot.UpdateTMS_Depot(typRead, typConnection))
        Dim typAgain As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typRead.ID, typConnection)

        Assert.Equal("Sydney south depot", typAgain.Name)
        Assert.Equal({"night@example.com", "syd@example.com"}, typAgain.Email.Select(Function(e) e.EmailAddress).OrderBy(Function(s) s).ToArray())
        Assert.Equal("02 9111 1111", Assert.Single(typAgain.Telephone).TelephoneNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickupRequestEditedKeepsItsLinesAndBelongsToItsDebtor()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TestDatabase.AddAutoNumber(typConnection, "CN_PICKUP_REQUEST", "TMS_CNPickupRequest", "Consignment_Number", "PR")
        Dim clsRequests As New clsCNPickupRequest(typConnection)
        Dim typRequest As New cls_TMS_Consignment With {.Consignment_Date = #3/10/2026#, .DebtorID = 7, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .PickupDate = #3/11/2026#}
        typRequest.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typRequest.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typRequest.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 3, .Weight = 45}}
        Assert.True(clsRequests.InsertTMS_CNPickupRequest(typRequest))
        Dim typRead As cls_TMS_Consignment = clsRequests.GetTMS_CNPickupRequest(typRequest.ID)

        typRead.ReceiverName = "Bolt Traders North"
        typRead.ConsignmentLines = New clsCNPickupRequestLine(typConnection).GetConsignmentLines(typRequest.ID)
        typRead.ConsignmentLines(0).Weight = 50
        typRead.ConsignmentLines = {typRead.ConsignmentLines(0), New cls_TMS_ConsignmentLine With {.Description = "Pallet", .Pallets = 1, .Weight = 300}}
        Assert.True(clsRequests.UpdateTMS_CNPickupRequest(typRead))

        Assert.Equal("Bolt Traders North", clsRequests.GetTMS_CNPickupRequest(typRequest.ID).ReceiverName)
        Assert.Equal({"Cartons|50", "Pallet|300"}, New clsCNPickupRequestLine(typConnection).GetConsignmentLines(typRequest.ID).Select(Function(l) l.Description & "|" & CInt(l.Weight)).OrderBy(Function(s) s).ToArray())
        Assert.True(clsRequests.IsValidConsignmentID(typRequest.ID, 7))
        Assert.False(clsRequests.IsValidConsignmentID(typRequest.ID, 8))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickupRequestTakesTheTransportModeItsDebtorsJobReferenceMaps()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lRoadID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('TRANSPORT_MODE', 'ROAD', 'Road', 0, 0)")
        Dim lAirID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('TRANSPORT_MODE', 'AIR', 'Air', 12, 1)")
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2]) VALUES ('JOB_REFERENCE_MAPPING', 'AIR', 'Air jobs', 7, @p0)", lAirID)
        Dim clsRequests As New clsCNPickupRequest(typConnection)
        Dim typMapped As New cls_TMS_Consignment With {.DebtorID = 7, .Job_Reference = "AIR-1234"}
        Dim typOther As New cls_TMS_Consignment With {.DebtorID = 8, .Job_Reference = "AIR-1234"}

        Assert.True(clsRequests.SetTransportMode(typMapped, lRoadID))
        Assert.True(clsRequests.SetTransportMode(typOther, lRoadID))

        Assert.Equal(lAirID, typMapped.TransportModeID)
        Assert.Equal("AIR", typMapped._TransportModeCode)
        Assert.Equal(12, typMapped._TransportMode_ExtraChargeID)
        Assert.True(typMapped._TransportMode_IgnoreLinesForPricing)
        Assert.Equal(lRoadID, typOther.TransportModeID)
        Assert.Equal("ROAD", typOther._TransportModeCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AreasKnowTheirDepotsAndTheDepotsOwnArea()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lSydneyID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')")
        Dim lMelbourneID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')")
        Dim typDepotArea As New cls_PickupDeliveryArea With {.Code = "SYDD", .Description = "Sydney depot", .DepotID = lSydneyID, .DepotFlag = DBConnector.YesNoType.Yes}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typDepotArea, typConnection))
        Dim typShared As New cls_PickupDeliveryArea With {.Code = "SYDW", .Description = "Sydney west", .DepotID = lSydneyID}
        typShared.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = lMelbourneID})
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typShared, typConnection))
        Dim typMelbourne As New cls_PickupDeliveryArea With {.Code = "MELM", .Description = "Melbourne metro", .DepotID = lMelbourneID}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typMelbourne, typConnection))

        Assert.True(clsPickupDeliveryArea.IsExistDepotArea(lSydneyID, 0, typConnection))
        Assert.False(clsPickupDeliveryArea.IsExistDepotArea(lSydneyID, typDepotArea.ID, typConnection))
        Assert.False(clsPickupDeliveryArea.IsExistDepotArea(lMelbourneID, 0, typConnection))
        Assert.Equal(typDepotArea.ID, clsPickupDeliveryArea.GetDepotArea(lSydneyID, typConnection).ID)
        Assert.Equal(0, clsPickupDeliveryArea.GetDepotArea(lMelbourneID, typConnection).ID)
        Assert.True(clsPickupDeliveryArea.IsDepotValidForArea(lMelbourneID, typShared.ID, typConnection))
        Assert.True(clsPickupDeliveryArea.IsDepotValidForArea(lSydneyID, typShared.ID, typConnection))
        Assert.False(clsPickupDeliveryArea.IsDepotValidForArea(lMelbourneID, typDepotArea.ID, typConnection))
        Assert.True(clsPickupDeliveryArea.CompareDepots(typDepotArea.ID, typShared.ID, typConnection))
        Assert.False(clsPickupDeliveryArea.CompareDepots(typDepotArea.ID, typMelbourne.ID, typConnection))
        Assert.True(clsPickupDeliveryArea.IsExist_PickupDeliveryArea("SYDW", typConnection))
        Assert.False(clsPickupDeliveryArea.IsExist_PickupDeliveryArea("SYDW", typConnection, typShared.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentsItemsAreAllAtADepotOnlyWhenEachHasArrivedOrBeenDelivered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotTypeID As Long = AddCode(typConnection, "TRACKING_LOCATION", "DEPOT", e_LocationReferenceType.Warehouse_Depot)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        Dim lItems As Long() = {1, 2}.Select(Function(i) Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo]) VALUES (@p0, @p1)", lLineID, i)).ToArray()
        Dim sArrived As String = "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [InActualFlag], [LocationReferenceTypeID], [LocationReferenceID]) VALUES (@p0, @p1, 1, @p2, 40)"
        Add(typConnection, sArrived, lConsignmentID, lItems(0), lDepotTypeID)

        Assert.False(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 40, typConnection))
        Add(typConnection, sArrived, lConsignmentID, lItems(1), lDepotTypeID)
        Assert.True(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 40, typConnection))
        Assert.False(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 41, typConnection))
        ' Once every item has its proof of delivery, the location no longer matters.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_CNItemLine] SET [PODID] = 3"))
        Assert.True(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 41, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentIsSplitIntoItsItemsWithTheirOwnTracking()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        TestDatabase.AddAutoNumber(typConnection, "CONSIGNMENT", "TMS_Consignment", "Consignment_Number", "CN")
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders"}
        typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 3, .Weight = 10, .Cubic = 0.3D}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [InActualFlag], [LocationReferenceID]) VALUES (@p0, 0, 1, 40)", typConsignment.ID)

        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, typConnection))
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, typConnection))

        Assert.Equal("1|1|3.333333;2|1|3.333333;3|1|3.333334", Rows(typConnection, "SELECT [ItemNo], [Items], CAST([Weight] AS VARCHAR(20)) FROM [TMS_CNItemLine] ORDER BY [ItemNo]"))
        Assert.Equal("1|40;2|40;3|40", Rows(typConnection, "SELECT [CNItemLine].[ItemNo], [Planning].[LocationReferenceID] FROM [TMS_ConsignmentPlanning] AS [Planning] INNER JOIN [TMS_CNItemLine] AS [CNItemLine] ON [CNItemLine].[ID] = [Planning].[CNItemLineID] WHERE [Planning].[LocationReferenceID] = 40 ORDER BY [CNItemLine].[ItemNo]"))
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_ConsignmentPlanning] WHERE [CNItemLineID] = 0"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProofsOfDeliveryAndPickupAreListedForTheirConsignments()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWholeID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PODID]) VALUES ('CN000001', 5)")
        Dim lItemsID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PODID]) VALUES ('CN000002', 0)")
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lItemsID)
        For Each lPODID As Long In {7, 7, 9, 0}
            Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [PODID]) VALUES (@p0, @p1)", lLineID, lPODID)
        Next
        Dim lSignedID As Long = Add(typConnection, "INSERT INTO [TMS_POP] ([ConsignmentID], [Signature]) VALUES (@p0, @p1)", lItemsID, New Byte() {1, 2})
        Add(typConnection, "INSERT INTO [TMS_POP] ([ConsignmentID]) VALUES (@p0)", lItemsID)

        Assert.Equal({5L}, clsCNItemLine.GetPODList(lWholeID, typConnection).ToArray())
        Assert.Equal({7L, 9L}, clsCNItemLine.GetPODList(lItemsID, typConnection).OrderBy(Function(l) l).ToArray())
        Assert.Equal({lItemsID}, clsCNItemLine.GetConsignmentListForPODs(9, typConnection).ToArray())
        Assert.Equal({lWholeID}, clsCNItemLine.GetConsignmentListForPODs(5, typConnection).ToArray())
        Assert.Equal({lSignedID}, clsCNItemLine.GetPOPList(lItemsID, typConnection).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentKnowsItsTotalsItsFinalDepotAndItsLocalDeliveryManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotTypeID As Long = AddCode(typConnection, "TRACKING_LOCATION", "DEPOT", e_LocationReferenceType.Warehouse_Depot)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [Pallets], [Weight], [Cubic]) VALUES (@p0, 4, 2, 100, 1.5)", lConsignmentID)
        Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [Pallets], [Weight], [Cubic]) VALUES (@p0, 3, 0, 20, 0.25)", lConsignmentID)
        Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [InActualFlag], [LocationReferenceTypeID], [LocationReferenceID]) VALUES (@p0, 1, @p1, 40)", lConsignmentID, lDepotTypeID)
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M000007')")
        Dim sManifestNo As String = ""

        Assert.Equal(1.75D, clsConsignmentLine.GetTotalVolume(lConsignmentID, typConnection))
        Assert.Equal(2D, clsConsignmentLine.GetTotalOfLines(lConsignmentID, clsConsignmentLine.TotalType.Pallets, typConnection))
        Assert.Equal(9D, clsConsignmentLine.GetTotalOfLines(lConsignmentID, clsConsignmentLine.TotalType.ItemsPallets, typConnection))
        Assert.True(clsConsignmentLine.IsAtFinalDepot(lConsignmentID, 40, typConnection))
        Assert.False(clsConsignmentLine.IsAtFinalDepot(lConsignmentID, 41, typConnection))
        Assert.False(clsConsignmentLine.IsManifestedForLocalDelivery(lConsignmentID, sManifestNo, typConnection))
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestType]) VALUES (@p0, @p1, @p2)", lManifestID, lConsignmentID, CInt(e_ManifestType.Delivery))
        Assert.True(clsConsignmentLine.IsManifestedForLocalDelivery(lConsignmentID, sManifestNo, typConnection))
        Assert.Equal("M000007", sManifestNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestActivityEditedAndDeletedTakesItsLineWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M000001')")
        Dim typLoad As New cls_TMS_ManifestActivity With {.Description = "Load", .DurationMinute = 45, ._ManifestID = lManifestID, ._OrderPosition = 1}
        Dim typUnload As New cls_TMS_ManifestActivity With {.Description = "Unload", .DurationMinute = 30, ._ManifestID = lManifestID, ._OrderPosition = 2}
        Assert.True(clsManifestActivity.SaveManifestActivity(typLoad, typConnection))
        Assert.True(clsManifestActivity.SaveManifestActivity(typUnload, typConnection))

        typUnload.Description = "Unload and wrap"
        typUnload.DurationHour = 1
        Assert.True(clsManifestActivity.SaveManifestActivity(typUnload, typConnection))
        Assert.Equal(135, clsManifestActivity.GetConsignmentManifestTotalDurationInMinutes(lManifestID, typConnection))
        Assert.True(clsManifestActivity.DeleteManifestActivity(typLoad.ID, typConnection))

        Assert.Equal("Unload and wrap", clsManifestActivity.GetTMS_ManifestActivity(typUnload.ID, typConnection).Description)
        Assert.Equal(0L, clsManifestActivity.GetTMS_ManifestActivity(typLoad.ID, typConnection).ID)
        Assert.Equal(typUnload.ID.ToString, Rows(typConnection, "SELECT [ManifestActivityID] FROM [TMS_ManifestLine]"))
        Assert.Equal(90, clsManifestActivity.GetConsignmentManifestTotalDurationInMinutes(lManifestID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestIsReadyOnlyWhenEachFlaggedReceiversOrderIsConfirmedWithinItsDates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [EstStartDateTime], [EstFinishDateTime]) VALUES ('M000001', @p0, @p1)", #3/3/2026 14:00#, #3/5/2026 8:00#)
        Dim lReceiverID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name], [PreDeliveryConfirmation]) VALUES ('BOLT', 'Bolt Traders', 1)")
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverID]) VALUES ('CN000001', @p0)", lReceiverID)
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO100', '0')")
        Dim lOrderLineID As Long = Add(typConnection, "INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@p0)", lOrderID)
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [CustomerOrderLineID]) VALUES (@p0, @p1)", lLineID, lOrderLineID)
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType]) VALUES (@p0, @p1, @p2, @p3)", lManifestID, lConsignmentID, lItemID, CInt(e_ManifestType.BackLoad_Order_NB_Delivery))
        Dim lConfirmedID As Long = TestDatabase.AddParam(typConnection, "PREDELIVERY_CONFIRM_RESULT", "CONFIRMED", clsPreDeliveryConfirmation.enumResult.DateConfirmed)
        Dim lConfirmationID As Long = Add(typConnection, "INSERT INTO [TMS_PreDeliveryConfirmation] ([SenderReceiverID], [ManifestID]) VALUES (@p0, @p1)", lReceiverID, lManifestID)
        Dim sConfirm As String = "INSERT INTO [TMS_PreDeliveryConfirmationLine] ([PreDeliveryConfirmationID], [ReferenceTableID], [ReferenceTableTypeID], [ConfirmResultID], [ConfirmedDeliveryDate], [DateCreated]) VALUES (@p0, @p1, 1, @p2, @p3, @p4)"
        Dim sOrders As String = ""

        Assert.False(clsPreDeliveryConfirmation.ValidatePreDeliveryConfirmation(lManifestID, sOrders, typConnection))
        Assert.Equal("CN000001" & vbTab & vbTab & "SO100-0" & vbNewLine, sOrders)
        ' Confirmed for the day after the manifest ends: still listed.
        Add(typConnection, sConfirm, lConfirmationID, lOrderID, lConfirmedID, #3/6/2026#, #3/1/2026 9:00#)
        Assert.False(clsPreDeliveryConfirmation.ValidatePreDeliveryConfirmation(lManifestID, sOrders, typConnection))
        ' The latest confirmation, for a day within the manifest, clears it.
        Add(typConnection, sConfirm, lConfirmationID, lOrderID, lConfirmedID, #3/5/2026 23:00#, #3/2/2026 9:00#)
        Assert.True(clsPreDeliveryConfirmation.ValidatePreDeliveryConfirmation(lManifestID, sOrders, typConnection))
        Assert.Equal("", sOrders)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestConsignmentCostsAreSavedAsAListAndOneIsDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstCosts As New List(Of cls_TMS_ManifestConsignmentCost) From {
            New cls_TMS_ManifestConsignmentCost With {.ManifestID = 3, .ConsignmentID = 11, .Cost = 40},
            New cls_TMS_ManifestConsignmentCost With {.ManifestID = 3, .ConsignmentID = 12, .Cost = 60}}
        Assert.True(clsTMS_ManifestConsignmentCost.InsertUpdateTMS_ManifestConsignmentCosts(lstCosts, typConnection))

        lstCosts(0).Cost = 45
        lstCosts(0).Override = 1
        Assert.True(clsTMS_ManifestConsignmentCost.InsertUpdateTMS_ManifestConsignmentCosts(lstCosts, typConnection))
        Assert.True(clsTMS_ManifestConsignmentCost.DeleteTMS_ManifestConsignmentCost(lstCosts(1), typConnection))

        Dim typRead As cls_TMS_ManifestConsignmentCost = Assert.Single(clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCosts(" WHERE [ManifestID] = 3", typConnection))
        Assert.Equal(lstCosts(0).ID, typRead.ID)
        Assert.Equal(45.0, typRead.Cost)
        Assert.Equal(1, clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCost(lstCosts(0).ID, typConnection).Override)
        Assert.Equal(0L, clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCost(lstCosts(1).ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WebBatchIsRenumberedAndReadByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBatch As New cls_TMS_CNWebBatch With {.Sequence = 1, .WebBatchNumber = "WB00000001", .DateCreated = #3/2/2026 9:00#, .CreatedByWebUserID = 5}
        Assert.True(clsCNWebBatch.InsertTMS_CNWebBatch(typBatch, typConnection))

        typBatch.Sequence = 2
        typBatch.WebBatchNumber = "WB00000002"
        Assert.True(clsCNWebBatch.UpdateTMS_CNWebBatch(typBatch, typConnection))

        Dim typRead As cls_TMS_CNWebBatch = clsCNWebBatch.GetCNWebBatch(typBatch.ID, typConnection)
        Assert.Equal("WB00000002", typRead.WebBatchNumber)
        Assert.Equal(2, typRead.Sequence)
        Assert.Equal(5L, typRead.CreatedByWebUserID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LinehaulFollowingARouteIsSplitIntoItsOtherDepotLegs()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sLine As String = "INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, @p0, @p1, 0, @p2, '')"
        For Each oStop As Integer() In {New Integer() {4, 1, 1}, New Integer() {0, 3, 2}, New Integer() {9, 1, 3}, New Integer() {7, 1, 4}}
            Add(typConnection, sLine, oStop(0), oStop(1), oStop(2))
        Next
        Dim typManifest As New cls_TMS_Manifest With {.ManifestNumber = "M000001", .RouteCodeID = 7, .FromDepotID = 4, .ToDepotID = 9, .SubcontractorCost = 100}
        typManifest.ManifestExtraCosts.Add(New cls_TMS_ManifestExtraCost With {.Description = "Toll", .Total = 15})

        Dim typLeg As cls_TMS_Manifest = Assert.Single(clsTMS_Manifest.GetSubmanifestFromParent(typManifest, typConnection))

        Assert.Equal("M000001|9|7|0", String.Join("|", typLeg.ManifestNumber, typLeg.FromDepotID, typLeg.ToDepotID, typLeg.SubcontractorCost))
        Assert.Empty(typLeg.ManifestExtraCosts)
        Assert.Single(typManifest.ManifestExtraCosts)
        Assert.Equal(4L, clsRouteLine.GetRouteLines(" WHERE [RouteHeaderID] = 7", typConnection).ReferenceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestTemplateCodeIsTakenOnceAndItsDepotsWarehouseIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestTemplate] ([Code], [Description]) VALUES ('NTH', 'North run')")
        Dim lWarehouseID As Long = Add(typConnection, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [DepotID]) VALUES ('W1', 'Main store', 4)")

        Assert.True(clsTMS_ManifestTemplate.IsExist_ManifestTemplate("NTH", typConnection))
        Assert.False(clsTMS_ManifestTemplate.IsExist_ManifestTemplate("NTH", typConnection, lTemplateID))
        Assert.False(clsTMS_ManifestTemplate.IsExist_ManifestTemplate("STH", typConnection))
        Assert.Equal(lWarehouseID, clsTMS_ManifestTemplate.GetWarehouseIDByDepot(4, typConnection))
        Assert.Equal(0L, clsTMS_ManifestTemplate.GetWarehouseIDByDepot(5, typConnection))
        Assert.True(clsTMS_ManifestTemplate.ValidateWarehouseByDepot(4, lWarehouseID, typConnection))
        Assert.False(clsTMS_ManifestTemplate.ValidateWarehouseByDepot(5, lWarehouseID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SubcontractorPaymentHeaderAndLineAreSavedAndEditedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "SUBCONTRACTOR_PAYMENT", "SubcontractorPaymentHeader", "PaymentNo", "SP")
        Dim typHeader As New cls_SubcontractorPaymentHeader With {.PaymentDate = #3/6/2026#, .SubcontractorID = 4, .HourlyRate = 45, .TotalPickupHours = 2, .TotalAmount = 90}
        Assert.True(clsSubcontractorPaymentHeader.InsertSubcontractorPaymentHeader(typHeader, typConnection))
        Dim typRead As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(" WHERE [SubcontractorID] = 4", typConnection)
        Dim typLine As New cls_SubcontractorPaymentDetail With {.SubcontractorPaymentHeaderID = typRead.ID, .WorkingDate = #3/2/2026#, .WorkingHours = 2, .HourlyRate = 45, .LineNotes = "Pickups", .LineTotalCost = "90"}
        Assert.True(clsSubcontractorPaymentDetail.InsertSubcontractorPaymentDetail(typLine, typConnection))

        typRead.Notes = "Extra hour agreed"
        typRead.TotalPickupHours = 3
        typRead.TotalAmount = 135
        Assert.True(clsSubcontractorPaymentHeader.UpdateSubcontractorPaymentHeader(typRead, typConnection))
        Dim typReadLine As cls_SubcontractorPaymentDetail = clsSubcontractorPaymentDetail.GetSubcontractorPaymentDetail(" WHERE [SubcontractorPaymentHeaderID] = " & typRead.ID, typConnection)
        typReadLine.WorkingHours = 3
        typReadLine.LineNotes = "Pickups and returns"
        Assert.True(clsSubcontractorPaymentDetail.UpdateSubcontractorPaymentDetail(typReadLine, typConnection))

        Dim typHeaderAgain As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(typRead.ID, typConnection)
        Assert.Equal("SP0001|Extra hour agreed|3|135", String.Join("|", typHeaderAgain.PaymentNo, typHeaderAgain.Notes, typHeaderAgain.TotalPickupHours, typHeaderAgain.TotalAmount))
        Dim typLineAgain As cls_SubcontractorPaymentDetail = clsSubcontractorPaymentDetail.GetSubcontractorPaymentDetail(typReadLine.ID, typConnection)
        Assert.Equal("Pickups and returns|3", typLineAgain.LineNotes & "|" & typLineAgain.WorkingHours)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PalletLoadIsFlaggedForExportAndThenAsExported()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLoadID As Long = Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo], [EnteredDate], [NumPallets]) VALUES ('PL00001', @p0, 2)", #3/2/2026#)

        Assert.True(clsPalletLoad.flagExportPalletLoad(lLoadID, True, typConnection))
        Dim typToExport As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(lLoadID, typConnection)
        Assert.True(clsPalletLoad.flagExportedPalletLoad(lLoadID, True, typConnection))
        Assert.True(clsPalletLoad.flagExportPalletLoad(lLoadID, False, typConnection))
        Dim typExported As cls_WMS_PalletLoad = clsPalletLoad.GetWMS_PalletLoad(lLoadID, typConnection)

        Assert.Equal("True|False", CBool(typToExport.isToExport) & "|" & CBool(typToExport.isExported))
        Assert.Equal("False|True", CBool(typExported.isToExport) & "|" & CBool(typExported.isExported))
        Assert.Equal(2, typExported.NumPallets)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SubcontractorZoneEditedHasItsPostcodesReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPostcodes As Long() = {"2320", "2325", "2330"}.Select(Function(sCode) Add(typConnection, "INSERT INTO [Postcode] ([Postcode], [Suburb], [Active]) VALUES (@p0, @p1, 1)", sCode, "TOWN" & sCode)).ToArray()
        Dim typZone As New cls_TMS_SubcontractorZone With {.SubcontractorID = 4, .Code = "HUN", .Description = "Hunter", .TransitDays = 1}
        typZone.Lines.AddRange(lPostcodes.Take(2).Select(Function(l) New cls_TMS_SubcontractorZoneLine With {.PostCodeID = l}))
        Assert.True(clsTMS_SubcontractorZone.InsertTMS_SubcontractorZone(typZone, True, typConnection))

        typZone.Description = "Upper Hunter"
        typZone.TransitDays = 2
        typZone.Lines = New List(Of cls_TMS_SubcontractorZoneLine) From {New cls_TMS_SubcontractorZoneLine With {.PostCodeID = lPostcodes(2)}}
        Assert.True(clsTMS_SubcontractorZone.UpdateTMS_SubcontractorZone(typZone, True, typConnection))
        Dim typRead As cls_TMS_SubcontractorZone = clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typZone.ID, typConnection)

        Assert.Equal("Upper Hunter", typRead.Description)
        Assert.Equal(2D, typRead.TransitDays)
        Assert.Equal(lPostcodes(2), Assert.Single(clsTMS_SubcontractorZone.GetSubcontractorZone(typZone.ID, typConnection, True).Lines).PostCodeID)
        typZone.Description = "Hunter valley"
        Assert.True(clsTMS_SubcontractorZone.UpdateTMS_SubcontractorZone(typZone, typConnection))
        Assert.Equal("Hunter valley", clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typZone.ID, typConnection).Description)
        Assert.Single(clsTMS_SubcontractorZone.GetSubcontractorZone(typZone.ID, typConnection, True).Lines)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditEditedKeepsItsNumberAndTakesItsChangedLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        TestDatabase.AddAutoNumber(typConnection, "CONSIGNMENT_CREDIT", "TMS_CNCredit", "ConsignCreditNo", "CC")
        Dim typCharge As New cls_ExtraCharge With {.Code = "FREIGHT", .Description = "Freight", .GLAccountID = 41}
        Assert.True(clsExtraCharge.InsertExtraCharge(typCharge, typConnection))
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim typCredit As New cls_TMS_CNCredit With {.CreditDate = #3/10/2026#, .ConsignmentID = lConsignmentID, .SubTotal = 20, .Tax = 2, .Total = 22, .Notes = "Late delivery"}
        typCredit.CreditLines = {New cls_TMS_CNCreditLine With {.ConsignmentID = lConsignmentID, .ChargeTypeID = typCharge.ID, .ChargeQuantity = 1, .ChargeRate = 20, .LineTotal = 20, .Tax = 2}}
        Assert.Equal("CC0001", clsCNCredit.InsertTMS_CNCredit(typCredit, typConnection))
        Dim typRead As cls_TMS_CNCredit = clsCNCredit.GetTMS_CNCredit(typCredit.ID, typConnection, True)

        typRead.Notes = "Late delivery, two days"
        typRead.SubTotal = 40
        typRead.Tax = 4
        typRead.Total = 44
        typRead.CreditLines(0).ChargeQuantity = 2
        typRead.CreditLines(0).LineTotal = 40
        typRead.CreditLines(0).Tax = 4
        Assert.True(clsCNCredit.UpdateTMS_CNCredit(typRead, typConnection))
        Dim typAgain As cls_TMS_CNCredit = clsCNCredit.GetTMS_CNCredit(typCredit.ID, typConnection, True)

        Assert.Equal("CC0001|Late delivery, two days", typAgain.ConsignCreditNo & "|" & typAgain.Notes)
        Assert.Equal(44D, typAgain.Total)
        Assert.Equal(40.0, Assert.Single(typAgain.CreditLines).LineTotal)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreDeliveryBookingIsChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lConfirmedID As Long = TestDatabase.AddParam(typConnection, "PREDELIVERY_CONFIRM_RESULT", "CONFIRMED", 1)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim typBooking As New cls_TMS_CNPreDelivery With {.BookedWith = "Jo at the dock", .ConfirmationResultID = lConfirmedID, .BookinDate = #3/12/2026#, .DateCreated = #3/10/2026#}
        typBooking.CNPreDeliveryLines.Add(New cls_TMS_CNPreDeliveryLine With {.ConsignmentID = lConsignmentID, .ConfirmedDeliveryDate = #3/12/2026#, .Notes = "Rear gate"})
        Assert.True(clsCNPreDelivery.InsertTMS_CNPreDelivery(typBooking, typConnection))
        Dim typRead As cls_TMS_CNPreDelivery = clsCNPreDelivery.GetTMS_CNPreDelivery(typBooking.ID, typConnection)

        typRead.BookedWith = "Sam in receiving"
        typRead.BookinDate = #3/13/2026#
        Assert.True(clsCNPreDelivery.UpdateTMS_CNPreDelivery(typRead, typConnection))
        Dim typAgain As cls_TMS_CNPreDelivery = clsCNPreDelivery.GetTMS_CNPreDelivery(typBooking.ID, typConnection)

        Assert.Equal("Sam in receiving", typAgain.BookedWith)
        Assert.Equal(#3/13/2026#, typAgain.BookinDate)
        Assert.Equal(lConfirmedID, typAgain.ConfirmationResultID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ContainerArrivesOnItsManifestAndIsTakenOffKeepingItsTracking()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typContainer As New cls_TMS_Container With {.ContainerNo = "TCLU1111111", ._DepotID = 2}
        Assert.True(clsTMS_Container.InsertTMS_Container(typContainer, typConnection))
        Dim typManifest As New cls_TMS_Manifest With {.ID = 5, .FromDepotID = 2, .ToDepotID = 3, ._StatusNumeric = 1}
        typManifest.ManifestContainers.Add(New cls_TMS_ManifestContainer With {.ContainerID = typContainer.ID, .ContainerNo = "TCLU1111111", .SealNo = "S1"})
        Assert.True(clsTMS_ManifestContainer.SaveManifestContainers(typManifest, typConnection))
        Dim lArrivedID As Long = CLng(Rows(typConnection, "SELECT [ID] FROM [Param] WHERE [Param] = 'CONTAINER_TRACKING_STATUS' AND [NumField1] = " & CInt(eTMSContainerStatus.Arrived)))

        Assert.True(clsTMS_ManifestContainer.UpdateContainerTracking(lArrivedID, 5, typContainer.ID, typConnection, 3))
        Assert.True(clsTMS_ManifestContainer.RemoveContainerFromManifest(typContainer.ID, 5, typConnection))

        Assert.Equal(0, clsTMS_ManifestContainer.GetManifestContainers(5, typConnection).Tables(0).Rows.Count)
        Assert.Equal(lArrivedID & "|3", Rows(typConnection, "SELECT [StatusID], [DepotID] FROM [TMS_ContainerTracking] WHERE [ManifestID] = 5"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PlanningRowsAreSavedMovedOnAndListedWithoutBackOrders()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        Dim lBackOrderLineID As Long = Add(typConnection, "INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@p0)", Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO100', '01')"))
        Dim lBackOrderItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [CustomerOrderLineID]) VALUES (@p0, @p1)", lLineID, lBackOrderLineID)
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID]) VALUES (@p0)", lLineID)
        For Each lItem As Long In {lItemID, lBackOrderItemID}
            Assert.True(clsConsignmentPlanning.InsertTMS_ConsignmentPlanning(New cls_TMS_ConsignmentPlanning With {.ConsignmentID = lConsignmentID, .CNItemLineID = lItem, .LocationReferenceID = 40, .InActualFlag = 1, .LastMovementDate = #3/2/2026 8:00#}, typConnection))
        Next
        Dim typRow As cls_TMS_ConsignmentPlanning = clsConsignmentPlanning.GetTMS_ConsignmentPlanning(" WHERE [CNItemLineID] = " & lItemID, typConnection)

        typRow.OutActualFlag = 1
        Assert.True(clsConsignmentPlanning.UpdateTMS_ConsignmentPlanning(typRow, typConnection))

        Dim typRead As cls_TMS_ConsignmentPlanning = clsConsignmentPlanning.GetTMS_ConsignmentPlanning(typRow.ID, typConnection)
        Assert.Equal("1|1|40", typRead.InActualFlag & "|" & typRead.OutActualFlag & "|" & typRead.LocationReferenceID)
        ' The move is stamped with the time it is saved.
        Assert.True(typRead.LastMovementDate > #3/2/2026 8:00#)
        Dim sWhere As String = " WHERE [TMS_ConsignmentPlanning].[ConsignmentID] = " & lConsignmentID
        Assert.Equal(2, clsConsignmentPlanning.GetConsignmentPlanning(sWhere, typConnection).Count)
        Assert.Equal(lItemID, Assert.Single(clsConsignmentPlanning.GetConsignmentPlanning(sWhere, typConnection, True)).CNItemLineID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ChargeZoneCodeIsTakenOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typZone As New cls_ChargeZone With {.Code = "MC", .Description = "Metro to country"}
        Assert.True(clsChargeZone.InsertChargeZone(typZone, typConnection))
        typZone.ID = typConnection.dbcConnector.Identity()

        Assert.True(clsChargeZone.IsExist_ChargeZone("MC", typConnection))
        Assert.False(clsChargeZone.IsExist_ChargeZone("MC", typConnection, typZone.ID))
        Assert.False(clsChargeZone.IsExist_ChargeZone("CM", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ContainerTrackingEntryIsRecordedAndCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lArrivedID As Long = CLng(Rows(typConnection, "SELECT [ID] FROM [Param] WHERE [Param] = 'CONTAINER_TRACKING_STATUS' AND [NumField1] = " & CInt(eTMSContainerStatus.Arrived)))
        Assert.True(clsTMS_ContainerTracking.InsertTMS_ContainerTracking(New cls_TMS_ContainerTracking With {.ContainerID = 8, .StatusID = lArrivedID, .DepotID = 2, .ManifestID = 5, .ArrivedDate = #3/2/2026 10:00#}, typConnection))
        Dim typEntry As cls_TMS_ContainerTracking = clsTMS_ContainerTracking.GetTMS_ContainerTracking(" WHERE [ContainerID] = 8", typConnection, True)

        typEntry.DepotID = 3
        typEntry.ArrivedDate = #3/2/2026 11:15#
        Assert.True(clsTMS_ContainerTracking.UpdateTMS_ContainerTracking(typEntry, typConnection))

        Dim typRead As cls_TMS_ContainerTracking = clsTMS_ContainerTracking.GetTMS_ContainerTracking(typEntry.ID, typConnection)
        Assert.Equal("8|3|5", typRead.ContainerID & "|" & typRead.DepotID & "|" & typRead.ManifestID)
        Assert.Equal(#3/2/2026 11:15#, typRead.ArrivedDate)
        Assert.Equal(1, clsTMS_ContainerTracking.GetNoTrackingRecordsForContainer(8, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentsContainerLineIsSavedAndMovedToAnotherContainer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lContainers As Long() = {"TCLU1111111", "TCLU2222222"}.Select(Function(sNo) Add(typConnection, "INSERT INTO [TMS_Container] ([ContainerNo]) VALUES (@p0)", sNo)).ToArray()
        Assert.True(clsConsignmentContainer.InsertTMS_ConsignmentContainer(New cls_TMS_ConsignmentContainer With {.ConsignmentID = 11, .ContainerID = lContainers(0), .DehireDueDate = #3/20/2026#}, typConnection))
        Dim typLine As cls_TMS_ConsignmentContainer = clsConsignmentContainer.GetTMS_ConsignmentContainer(" WHERE [ConsignmentID] = 11", typConnection)
        Assert.Equal("TCLU1111111", typLine._ContainerNo)

        typLine.ContainerID = lContainers(1)
        typLine.DehireDueDate = #3/24/2026#
        Assert.True(clsConsignmentContainer.UpdateTMS_ConsignmentContainer(typLine, typConnection))

        Dim typRead As cls_TMS_ConsignmentContainer = clsConsignmentContainer.GetTMS_ConsignmentContainer(typLine.ID, typConnection)
        Assert.Equal("TCLU2222222", typRead._ContainerNo)
        Assert.Equal(#3/24/2026#, typRead.DehireDueDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ContainersAreAtTheirFinalDepotOnlyWhenEachIsInAtItsReturnLocation()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLocation3 As Long = AddCode(typConnection, "TRACKING_LOCATION", "LOC3", 3)
        Dim lLocation8 As Long = AddCode(typConnection, "TRACKING_LOCATION", "LOC8", 8)
        ' A return type whose NumField1 is 1 is met at location 3, any other at location 8.
        Dim lReturn1 As Long = TestDatabase.AddParam(typConnection, "RETURN_OFFSITE_TYPE", "YARD", 1)
        Dim lReturn0 As Long = TestDatabase.AddParam(typConnection, "RETURN_OFFSITE_TYPE", "DEPOT", 0)
        Dim sContainer As String = "INSERT INTO [TMS_ConsignmentContainer] ([ConsignmentID], [CNItemLineID], [ReturnOffsiteTypeID]) VALUES (11, @p0, @p1)"
        Add(typConnection, sContainer, 101, lReturn1)
        Add(typConnection, sContainer, 102, lReturn0)
        Dim sIn As String = "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [InActualFlag], [OutActualFlag]) VALUES (11, @p0, @p1, 40, 1, 0)"
        Add(typConnection, sIn, 101, lLocation3)
        Add(typConnection, sIn, 102, lLocation3)

        Assert.False(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 40, typConnection))
        Dim lLastID As Long = Add(typConnection, sIn, 102, lLocation8)
        Assert.True(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 40, typConnection))
        Assert.False(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 41, typConnection))
        ' A container that has left again is no longer there.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_ConsignmentPlanning] SET [OutActualFlag] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lLastID}}))
        Assert.False(clsCNItemLine.CheckAllContainersAtFinalLocation(11, 40, typConnection))
        Assert.True(clsCNItemLine.CheckAllContainersAtFinalLocation(12, 40, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
