''' <summary>Transport jobs on the stand-in database: depots, pickup requests, areas, item locations, consignments' items and totals, manifest activities and templates.</summary>
Partial Public Class TransportDepotAndConsignmentTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' Joins each row's columns with "|" and the rows with ";", so a whole result set can be
    ''' compared as one string; an empty result gives "".
    ''' </summary>
    Private Shared Function Rows(typConnection As clsConnectionVars, sSQL As String) As String
        Return String.Join(";", typConnection.dbcConnector.GetDataTable(sSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Public Sub DepotEditedKeepsItsEmailsAndTelephones()
        ' Every test opens its own connection and ends by checking that the connection's message
        ' handler recorded nothing, so any message raised along the way fails the test.
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typDepot As New cls_TMS_Depot With {.Code = "SYD", .Name = "Sydney depot"}
        typDepot.Address = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        typDepot.Email = {New cls_Email With {.EmailAddress = "syd@example.com", .IsDefault = 1}}
        typDepot.Telephone = {New cls_Telephone With {.TelephoneNo = "02 9000 0000", .IsDefault = 1}}
        Assert.True(clsTMS_Depot.InsertTMS_Depot(typDepot, typConnection))
        ' The depot's ID is read back with a query because it is the only depot row; with two rows
        ' Rows would return "a;b" and CLng would throw.
        Dim typRead As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(CLng(Rows(typConnection, "SELECT [ID] FROM [TMS_Depot]")), typConnection)

        typRead.Name = "Sydney south depot"
        typRead.Telephone(0).TelephoneNo = "02 9111 1111"
        ' Keeps the stored first email and appends a new one, so the update has to keep the
        ' existing address and insert the added one.
        typRead.Email = {typRead.Email(0), New cls_Email With {.EmailAddress = "night@example.com"}}
        Assert.True(clsTMS_Depot.UpdateTMS_Depot(typRead, typConnection))
        Dim typAgain As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(typRead.ID, typConnection)

        Assert.Equal("Sydney south depot", typAgain.Name)
        ' Sorted before comparing because the read does not promise any order for the emails.
        Assert.Equal({"night@example.com", "syd@example.com"}, typAgain.Email.Select(Function(e) e.EmailAddress).OrderBy(Function(s) s).ToArray())
        ' Single proves the telephone edit updated the existing number rather than adding a second
        ' one.
        Assert.Equal("02 9111 1111", Assert.Single(typAgain.Telephone).TelephoneNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickupRequestEditedKeepsItsLinesAndBelongsToItsDebtor()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim clsRequests As New clsCNPickupRequest(typConnection)
        Dim typRequest As New cls_TMS_Consignment With {.Consignment_Date = #3/10/2026#, .DebtorID = 7, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .PickupDate = #3/11/2026#}
        typRequest.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typRequest.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typRequest.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 3, .Weight = 45}}
        Assert.True(clsRequests.InsertTMS_CNPickupRequest(typRequest))
        Dim typRead As cls_TMS_Consignment = clsRequests.GetTMS_CNPickupRequest(typRequest.ID)

        typRead.ReceiverName = "Bolt Traders North"
        ' Replaces the request's lines with those the line class reads for this ID, so the first
        ' line carries its stored record and the update should change it in place; the later check
        ' expects exactly two lines, not three.
        typRead.ConsignmentLines = New clsCNPickupRequestLine(typConnection).GetConsignmentLines(typRequest.ID)
        typRead.ConsignmentLines(0).Weight = 50
        typRead.ConsignmentLines = {typRead.ConsignmentLines(0), New cls_TMS_ConsignmentLine With {.Description = "Pallet", .Pallets = 1, .Weight = 300}}
        Assert.True(clsRequests.UpdateTMS_CNPickupRequest(typRead))

        Assert.Equal("Bolt Traders North", clsRequests.GetTMS_CNPickupRequest(typRequest.ID).ReceiverName)
        ' Weights are cast to Integer and the pairs sorted, so "Cartons|50" shows the edited first
        ' line and "Pallet|300" the added one, in whatever order they are read.
        Assert.Equal({"Cartons|50", "Pallet|300"}, New clsCNPickupRequestLine(typConnection).GetConsignmentLines(typRequest.ID).Select(Function(l) l.Description & "|" & CInt(l.Weight)).OrderBy(Function(s) s).ToArray())
        ' The request was inserted with DebtorID 7, so only debtor 7 may claim it; debtor 8 is
        ' refused.
        Assert.True(clsRequests.IsValidConsignmentID(typRequest.ID, 7))
        Assert.False(clsRequests.IsValidConsignmentID(typRequest.ID, 8))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickupRequestTakesTheTransportModeItsDebtorsJobReferenceMaps()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' ROAD has no extra charge and does not ignore lines; AIR has NumField1 12 and FlagField1
        ' 1, which the asserts below expect to come through as the extra charge ID and the
        ' ignore-lines-for-pricing flag.
        Dim lRoadID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('TRANSPORT_MODE', 'ROAD', 'Road', 0, 0)")
        Dim lAirID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('TRANSPORT_MODE', 'AIR', 'Air', 12, 1)")
        ' Maps code AIR for debtor 7 (NumField1) to the AIR transport mode (NumField2, bound to
        ' lAirID through @p0).
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2]) VALUES ('JOB_REFERENCE_MAPPING', 'AIR', 'Air jobs', 7, @p0)", lAirID)
        Dim clsRequests As New clsCNPickupRequest(typConnection)
        Dim typMapped As New cls_TMS_Consignment With {.DebtorID = 7, .Job_Reference = "AIR-1234"}
        ' Same job reference but debtor 8, which has no mapping, so its mode should stay the ROAD
        ' default passed in.
        Dim typOther As New cls_TMS_Consignment With {.DebtorID = 8, .Job_Reference = "AIR-1234"}

        ' Both calls are given ROAD as the mode to use; only the mapped debtor's job reference
        ' AIR-1234 should switch it to AIR.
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
        ' DepotFlag Yes marks SYDD as the area that stands for the Sydney depot itself; SYDW and
        ' MELM are ordinary areas.
        Dim typDepotArea As New cls_PickupDeliveryArea With {.Code = "SYDD", .Description = "Sydney depot", .DepotID = lSydneyID, .DepotFlag = DBConnector.YesNoType.Yes}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typDepotArea, typConnection))
        Dim typShared As New cls_PickupDeliveryArea With {.Code = "SYDW", .Description = "Sydney west", .DepotID = lSydneyID}
        ' SYDW belongs to Sydney but also lists Melbourne as an extra depot, which
        ' IsDepotValidForArea and CompareDepots should honour.
        typShared.Depots.Add(New cls_PickupDeliveryAreaDepot With {.DepotID = lMelbourneID})
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typShared, typConnection))
        Dim typMelbourne As New cls_PickupDeliveryArea With {.Code = "MELM", .Description = "Melbourne metro", .DepotID = lMelbourneID}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typMelbourne, typConnection))

        ' The second argument is an area ID to leave out: a depot area exists for Sydney, but not
        ' once SYDD itself is excluded. Melbourne has none because MELM is not flagged.
        Assert.True(clsPickupDeliveryArea.IsExistDepotArea(lSydneyID, 0, typConnection))
        Assert.False(clsPickupDeliveryArea.IsExistDepotArea(lSydneyID, typDepotArea.ID, typConnection))
        Assert.False(clsPickupDeliveryArea.IsExistDepotArea(lMelbourneID, 0, typConnection))
        Assert.Equal(typDepotArea.ID, clsPickupDeliveryArea.GetDepotArea(lSydneyID, typConnection).ID)
        ' When a depot has no flagged area, GetDepotArea returns an empty area with ID 0 rather
        ' than nothing.
        Assert.Equal(0, clsPickupDeliveryArea.GetDepotArea(lMelbourneID, typConnection).ID)
        ' SYDW is valid for its own depot Sydney and for its listed depot Melbourne; SYDD lists no
        ' extra depots, so Melbourne is refused.
        Assert.True(clsPickupDeliveryArea.IsDepotValidForArea(lMelbourneID, typShared.ID, typConnection))
        Assert.True(clsPickupDeliveryArea.IsDepotValidForArea(lSydneyID, typShared.ID, typConnection))
        Assert.False(clsPickupDeliveryArea.IsDepotValidForArea(lMelbourneID, typDepotArea.ID, typConnection))
        ' SYDD and SYDW share Sydney, so they compare equal. SYDD and MELM do not, even though
        ' SYDW links both depots.
        Assert.True(clsPickupDeliveryArea.CompareDepots(typDepotArea.ID, typShared.ID, typConnection))
        Assert.False(clsPickupDeliveryArea.CompareDepots(typDepotArea.ID, typMelbourne.ID, typConnection))
        ' The optional last argument again excludes an ID, so a code is not reported as taken by
        ' the area that already owns it.
        Assert.True(clsPickupDeliveryArea.IsExist_PickupDeliveryArea("SYDW", typConnection))
        Assert.False(clsPickupDeliveryArea.IsExist_PickupDeliveryArea("SYDW", typConnection, typShared.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentsItemsAreAllAtADepotOnlyWhenEachHasArrivedOrBeenDelivered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Looks up the tracking-location parameter whose NumField1 is the Warehouse_Depot value;
        ' its ID is what planning rows store in LocationReferenceTypeID.
        Dim lDepotTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        Dim lItems As Long() = {1, 2}.Select(Function(i) Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo]) VALUES (@p0, @p1)", lLineID, i)).ToArray()
        ' InActualFlag 1 records an actual arrival rather than a planned one, here at depot 40
        ' with the depot location type.
        Dim sArrived As String = "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [InActualFlag], [LocationReferenceTypeID], [LocationReferenceID]) VALUES (@p0, @p1, 1, @p2, 40)"
        Add(typConnection, sArrived, lConsignmentID, lItems(0), lDepotTypeID)

        ' Only the first of the two items has arrived, so the consignment is not yet all at depot
        ' 40.
        Assert.False(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 40, typConnection))
        Add(typConnection, sArrived, lConsignmentID, lItems(1), lDepotTypeID)
        Assert.True(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 40, typConnection))
        ' With both items at depot 40, asking about depot 41 is false until delivery is recorded.
        Assert.False(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 41, typConnection))
        ' Once every item has its proof of delivery, the location no longer matters.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_CNItemLine] SET [PODID] = 3"))
        Assert.True(clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, 41, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentIsSplitIntoItsItemsWithTheirOwnTracking()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders"}
        typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 3, .Weight = 10, .Cubic = 0.3D}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        ' CNItemLineID 0 makes this a consignment-level tracking row at location 40, from before
        ' the consignment has item lines.
        Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [InActualFlag], [LocationReferenceID]) VALUES (@p0, 0, 1, 40)", typConsignment.ID)

        ' Called twice to check that a second split of an already split consignment does not
        ' create further items.
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, typConnection))
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, typConnection))

        ' The line's 3 items become 3 item rows of 1 each. The 10 kg are split as 3.333333 twice
        ' and the last item takes the remainder, 10 - 6.666666 = 3.333334, so the weights still
        ' add up to 10.
        Assert.Equal("1|1|3.333333;2|1|3.333333;3|1|3.333334", Rows(typConnection, "SELECT [ItemNo], [Items], CAST([Weight] AS VARCHAR(20)) FROM [TMS_CNItemLine] ORDER BY [ItemNo]"))
        ' The consignment-level row at location 40 is carried onto each new item, so all three
        ' items are tracked at 40.
        Assert.Equal("1|40;2|40;3|40", Rows(typConnection, "SELECT [CNItemLine].[ItemNo], [Planning].[LocationReferenceID] FROM [TMS_ConsignmentPlanning] AS [Planning] INNER JOIN [TMS_CNItemLine] AS [CNItemLine] ON [CNItemLine].[ID] = [Planning].[CNItemLineID] WHERE [Planning].[LocationReferenceID] = 40 ORDER BY [CNItemLine].[ItemNo]"))
        ' No consignment-level planning row (CNItemLineID 0) is left once the items have their
        ' own.
        Assert.Equal("0", Rows(typConnection, "SELECT COUNT(*) FROM [TMS_ConsignmentPlanning] WHERE [CNItemLineID] = 0"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DGWeightIsSpreadOverAllItemsWhenTheSplitCannotAsk()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders"}
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Drums", .Items = 3, .Weight = 30, .DGWeightValue = 6}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))

        ' Messages are suppressed, so no count is asked for: each of the three items carries a third of the DG weight.
        Assert.True(clsConsignmentPlanning.SplitConsignment(typConsignment.ID, False, typConnection))

        ' The DG weight of 6 over 3 items gives 2 each; the cast to INT keeps the expected text
        ' free of decimals.
        Assert.Equal("1|2;2|2;3|2", Rows(typConnection, "SELECT [ItemNo], CAST([DGWeightValue] AS INT) FROM [TMS_CNItemLine] ORDER BY [ItemNo]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ProofsOfDeliveryAndPickupAreListedForTheirConsignments()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This consignment has its proof of delivery on the header (PODID 5), so it has no item
        ' lines.
        Dim lWholeID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PODID]) VALUES ('CN000001', 5)")
        ' PODID 0 on the header here, so its proofs come only from its item lines.
        Dim lItemsID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PODID]) VALUES ('CN000002', 0)")
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lItemsID)
        ' Item PODs 7, 7, 9 and 0 test that duplicates collapse and that 0, meaning not delivered,
        ' is left out of the list.
        For Each lPODID As Long In {7, 7, 9, 0}
            Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [PODID]) VALUES (@p0, @p1)", lLineID, lPODID)
        Next
        Dim lSignedID As Long = Add(typConnection, "INSERT INTO [TMS_POP] ([ConsignmentID], [Signature]) VALUES (@p0, @p1)", lItemsID, New Byte() {1, 2})
        ' A pickup proof without a signature; GetPOPList should return only the signed one.
        Add(typConnection, "INSERT INTO [TMS_POP] ([ConsignmentID]) VALUES (@p0)", lItemsID)

        Assert.Equal({5L}, clsCNItemLine.GetPODList(lWholeID, typConnection).ToArray())
        ' Sorted because the list's order is not part of the expected result; the distinct
        ' non-zero item PODs give {7, 9}.
        Assert.Equal({7L, 9L}, clsCNItemLine.GetPODList(lItemsID, typConnection).OrderBy(Function(l) l).ToArray())
        ' POD 9 is found through an item line of CN000002, while POD 5 is found through the header
        ' of CN000001.
        Assert.Equal({lItemsID}, clsCNItemLine.GetConsignmentListForPODs(9, typConnection).ToArray())
        Assert.Equal({lWholeID}, clsCNItemLine.GetConsignmentListForPODs(5, typConnection).ToArray())
        Assert.Equal({lSignedID}, clsCNItemLine.GetPOPList(lItemsID, typConnection).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentKnowsItsTotalsItsFinalDepotAndItsLocalDeliveryManifest()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDepotTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN000001')")
        ' With the next line, the totals below are worked from these figures: volume 1.5 + 0.25,
        ' pallets 2 + 0, items and pallets 4 + 2 + 3 + 0.
        Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [Pallets], [Weight], [Cubic]) VALUES (@p0, 4, 2, 100, 1.5)", lConsignmentID)
        Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Items], [Pallets], [Weight], [Cubic]) VALUES (@p0, 3, 0, 20, 0.25)", lConsignmentID)
        ' An actual arrival at depot 40 with no item line, which IsAtFinalDepot is expected to
        ' treat as the consignment being at 40.
        Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [InActualFlag], [LocationReferenceTypeID], [LocationReferenceID]) VALUES (@p0, 1, @p1, 40)", lConsignmentID, lDepotTypeID)
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M000007')")
        ' Passed to IsManifestedForLocalDelivery, which fills it with the manifest number when it
        ' finds one.
        Dim sManifestNo As String = ""

        ' 1.5 + 0.25 = 1.75.
        Assert.Equal(1.75D, clsConsignmentLine.GetTotalVolume(lConsignmentID, typConnection))
        Assert.Equal(2D, clsConsignmentLine.GetTotalOfLines(lConsignmentID, clsConsignmentLine.TotalType.Pallets, typConnection))
        ' ItemsPallets adds items and pallets of every line: 4 + 2 + 3 + 0 = 9.
        Assert.Equal(9D, clsConsignmentLine.GetTotalOfLines(lConsignmentID, clsConsignmentLine.TotalType.ItemsPallets, typConnection))
        Assert.True(clsConsignmentLine.IsAtFinalDepot(lConsignmentID, 40, typConnection))
        Assert.False(clsConsignmentLine.IsAtFinalDepot(lConsignmentID, 41, typConnection))
        ' No manifest line yet, so it is false and the number stays empty.
        Assert.False(clsConsignmentLine.IsManifestedForLocalDelivery(lConsignmentID, sManifestNo, typConnection))
        ' Only a manifest line of type Delivery for the consignment makes it count as manifested
        ' for local delivery.
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestType]) VALUES (@p0, @p1, @p2)", lManifestID, lConsignmentID, CInt(e_ManifestType.Delivery))
        Assert.True(clsConsignmentLine.IsManifestedForLocalDelivery(lConsignmentID, sManifestNo, typConnection))
        Assert.Equal("M000007", sManifestNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestActivityEditedAndDeletedTakesItsLineWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M000001')")
        ' The underscored fields tie the activity to its manifest and position; saving them is
        ' expected to create the manifest line the later query reads.
        Dim typLoad As New cls_TMS_ManifestActivity With {.Description = "Load", .DurationMinute = 45, ._ManifestID = lManifestID, ._OrderPosition = 1}
        Dim typUnload As New cls_TMS_ManifestActivity With {.Description = "Unload", .DurationMinute = 30, ._ManifestID = lManifestID, ._OrderPosition = 2}
        Assert.True(clsManifestActivity.SaveManifestActivity(typLoad, typConnection))
        Assert.True(clsManifestActivity.SaveManifestActivity(typUnload, typConnection))

        typUnload.Description = "Unload and wrap"
        typUnload.DurationHour = 1
        ' The third save of an activity that already has an ID updates it rather than adding a
        ' row, since the total below counts it once.
        Assert.True(clsManifestActivity.SaveManifestActivity(typUnload, typConnection))
        ' Load 45 minutes plus Unload's 1 hour and 30 minutes: 45 + 60 + 30 = 135.
        Assert.Equal(135, clsManifestActivity.GetConsignmentManifestTotalDurationInMinutes(lManifestID, typConnection))
        Assert.True(clsManifestActivity.DeleteManifestActivity(typLoad.ID, typConnection))

        Assert.Equal("Unload and wrap", clsManifestActivity.GetTMS_ManifestActivity(typUnload.ID, typConnection).Description)
        ' Reading a deleted activity returns an empty object with ID 0.
        Assert.Equal(0L, clsManifestActivity.GetTMS_ManifestActivity(typLoad.ID, typConnection).ID)
        ' Only Unload's manifest line is left, so deleting the activity removed its line too.
        Assert.Equal(typUnload.ID.ToString, Rows(typConnection, "SELECT [ManifestActivityID] FROM [TMS_ManifestLine]"))
        ' After the delete only Unload counts: 60 + 30 = 90 minutes.
        Assert.Equal(90, clsManifestActivity.GetConsignmentManifestTotalDurationInMinutes(lManifestID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestIsReadyOnlyWhenEachFlaggedReceiversOrderIsConfirmedWithinItsDates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The manifest runs from 3 March 14:00 to 5 March 08:00; confirmed dates are checked
        ' against this span.
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [EstStartDateTime], [EstFinishDateTime]) VALUES ('M000001', @p0, @p1)", #3/3/2026 14:00#, #3/5/2026 8:00#)
        ' PreDeliveryConfirmation 1 marks the receiver as one whose orders need confirming before
        ' delivery.
        Dim lReceiverID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name], [PreDeliveryConfirmation]) VALUES ('BOLT', 'Bolt Traders', 1)")
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverID]) VALUES ('CN000001', @p0)", lReceiverID)
        Dim lLineID As Long = Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@p0)", lConsignmentID)
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO100', '0')")
        Dim lOrderLineID As Long = Add(typConnection, "INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@p0)", lOrderID)
        Dim lItemID As Long = Add(typConnection, "INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [CustomerOrderLineID]) VALUES (@p0, @p1)", lLineID, lOrderLineID)
        ' The manifest line carries the item line, which links through the order line to order
        ' SO100, so that order must be confirmed.
        Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType]) VALUES (@p0, @p1, @p2, @p3)", lManifestID, lConsignmentID, lItemID, CInt(e_ManifestType.BackLoad_Order_NB_Delivery))
        ' The parameter ID for the DateConfirmed result, which confirmation lines store in
        ' ConfirmResultID.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", clsPreDeliveryConfirmation.enumResult.DateConfirmed, ManageParameters.ReturnTypes.NumField1)
        Dim lConfirmationID As Long = Add(typConnection, "INSERT INTO [TMS_PreDeliveryConfirmation] ([SenderReceiverID], [ManifestID]) VALUES (@p0, @p1)", lReceiverID, lManifestID)
        ' ReferenceTableID holds the order ID with type 1; DateCreated orders the confirmations,
        ' so the newest one decides.
        Dim sConfirm As String = "INSERT INTO [TMS_PreDeliveryConfirmationLine] ([PreDeliveryConfirmationID], [ReferenceTableID], [ReferenceTableTypeID], [ConfirmResultID], [ConfirmedDeliveryDate], [DateCreated]) VALUES (@p0, @p1, 1, @p2, @p3, @p4)"
        Dim sOrders As String = ""

        Assert.False(clsPreDeliveryConfirmation.ValidatePreDeliveryConfirmation(lManifestID, sOrders, typConnection))
        ' Each unconfirmed order is listed as consignment number, two tabs, order number joined to
        ' back order number with "-", and a new line.
        Assert.Equal("CN000001" & vbTab & vbTab & "SO100-0" & vbNewLine, sOrders)
        ' Confirmed for the day after the manifest ends: still listed.
        Add(typConnection, sConfirm, lConfirmationID, lOrderID, lConfirmedID, #3/6/2026#, #3/1/2026 9:00#)
        Assert.False(clsPreDeliveryConfirmation.ValidatePreDeliveryConfirmation(lManifestID, sOrders, typConnection))
        ' The latest confirmation, for a day within the manifest, clears it.
        Add(typConnection, sConfirm, lConfirmationID, lOrderID, lConfirmedID, #3/5/2026 23:00#, #3/2/2026 9:00#)
        ' 5 March 23:00 falls after the 08:00 finish but on the same day, so the span is checked
        ' by day; the newer DateCreated makes this the deciding confirmation.
        Assert.True(clsPreDeliveryConfirmation.ValidatePreDeliveryConfirmation(lManifestID, sOrders, typConnection))
        ' The list is cleared when every order is confirmed.
        Assert.Equal("", sOrders)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestConsignmentCostsAreSavedAsAListAndOneIsDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lstCosts As New List(Of cls_TMS_ManifestConsignmentCost) From {
            New cls_TMS_ManifestConsignmentCost With {.ManifestID = 3, .ConsignmentID = 11, .Cost = 40},
            New cls_TMS_ManifestConsignmentCost With {.ManifestID = 3, .ConsignmentID = 12, .Cost = 60}}
        ' The first save inserts both costs and sets their IDs, so the second save of the same
        ' list updates them instead of adding rows.
        Assert.True(clsTMS_ManifestConsignmentCost.InsertUpdateTMS_ManifestConsignmentCosts(lstCosts, typConnection))

        lstCosts(0).Cost = 45
        lstCosts(0).Override = 1
        Assert.True(clsTMS_ManifestConsignmentCost.InsertUpdateTMS_ManifestConsignmentCosts(lstCosts, typConnection))
        Assert.True(clsTMS_ManifestConsignmentCost.DeleteTMS_ManifestConsignmentCost(lstCosts(1), typConnection))

        ' The filter is passed as a WHERE clause with a leading space; after the delete only the
        ' edited cost for manifest 3 is left.
        Dim typRead As cls_TMS_ManifestConsignmentCost = Assert.Single(clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCosts(" WHERE [ManifestID] = 3", typConnection))
        Assert.Equal(lstCosts(0).ID, typRead.ID)
        Assert.Equal(45.0, typRead.Cost)
        Assert.Equal(1, clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCost(lstCosts(0).ID, typConnection).Override)
        ' Reading a deleted cost returns an empty object with ID 0.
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
        ' The update keys on the ID set by the insert; the created-by user is checked below to be
        ' kept.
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
        ' Every stop goes on route 7 with distance 0; the three values bound are ReferenceID,
        ' RefType and Sequence.
        Dim sLine As String = "INSERT INTO [RouteLines] ([RouteHeaderID], [ReferenceID], [RefType], [Distance], [Sequence], [Description]) VALUES (7, @p0, @p1, 0, @p2, '')"
        ' Stops are depot 4, a type-3 stop with reference 0, depot 9 and depot 7. The manifest
        ' runs from 4 to 9, so the only leg left after it is 9 to 7.
        For Each oStop As Integer() In {New Integer() {4, 1, 1}, New Integer() {0, 3, 2}, New Integer() {9, 1, 3}, New Integer() {7, 1, 4}}
            Add(typConnection, sLine, oStop(0), oStop(1), oStop(2))
        Next
        Dim typManifest As New cls_TMS_Manifest With {.ManifestNumber = "M000001", .RouteCodeID = 7, .FromDepotID = 4, .ToDepotID = 9, .SubcontractorCost = 100}
        typManifest.ManifestExtraCosts.Add(New cls_TMS_ManifestExtraCost With {.Description = "Toll", .Total = 15})

        ' Single proves the route yields exactly one sub-manifest: the type-3 stop and the legs up
        ' to depot 9 make none.
        Dim typLeg As cls_TMS_Manifest = Assert.Single(clsTMS_Manifest.GetSubmanifestFromParent(typManifest, typConnection))

        ' The leg keeps the parent's manifest number, runs from 9 to 7 and carries no
        ' subcontractor cost.
        Assert.Equal("M000001|9|7|0", String.Join("|", typLeg.ManifestNumber, typLeg.FromDepotID, typLeg.ToDepotID, typLeg.SubcontractorCost))
        ' The extra costs stay with the parent: the leg has none and the parent still has its
        ' toll.
        Assert.Empty(typLeg.ManifestExtraCosts)
        Assert.Single(typManifest.ManifestExtraCosts)
        ' The route lines are unchanged; the read returns reference 4, the first stop's depot.
        Assert.Equal(4L, clsRouteLine.GetRouteLines(" WHERE [RouteHeaderID] = 7", typConnection).ReferenceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestTemplateCodeIsTakenOnceAndItsDepotsWarehouseIsFound()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID As Long = Add(typConnection, "INSERT INTO [TMS_ManifestTemplate] ([Code], [Description]) VALUES ('NTH', 'North run')")
        Dim lWarehouseID As Long = Add(typConnection, "INSERT INTO [WMS_Warehouse] ([Code], [Description], [DepotID]) VALUES ('W1', 'Main store', 4)")

        Assert.True(clsTMS_ManifestTemplate.IsExist_ManifestTemplate("NTH", typConnection))
        ' Excluding the template's own ID means its code does not count as taken by another
        ' template.
        Assert.False(clsTMS_ManifestTemplate.IsExist_ManifestTemplate("NTH", typConnection, lTemplateID))
        Assert.False(clsTMS_ManifestTemplate.IsExist_ManifestTemplate("STH", typConnection))
        ' Warehouse W1 belongs to depot 4; a depot with no warehouse gives 0.
        Assert.Equal(lWarehouseID, clsTMS_ManifestTemplate.GetWarehouseIDByDepot(4, typConnection))
        Assert.Equal(0L, clsTMS_ManifestTemplate.GetWarehouseIDByDepot(5, typConnection))
        ' True only when the warehouse belongs to the given depot.
        Assert.True(clsTMS_ManifestTemplate.ValidateWarehouseByDepot(4, lWarehouseID, typConnection))
        Assert.False(clsTMS_ManifestTemplate.ValidateWarehouseByDepot(5, lWarehouseID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ContainerTrackingOfAConsignmentToBePickedUpStaysAtPickup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Supplies the pickup location type and pickup status IDs used to build and check the
        ' tracking row.
        Dim typTracking As New clsTrackingParams(typConnection)
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [PickupDepotID]) VALUES ('CN000001', 2)")
        ' A tracking row for container item 5 already waits at the pickup location, depot 2, with
        ' pickup status.
        Add(typConnection, "INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [StatusID]) VALUES (@p0, 5, @p1, 2, @p2)", lConsignmentID, typTracking.PickupLocationID, typTracking.PickupStatusID)
        ' A container consignment that is not picked up automatically: its first tracking row waits for pickup.
        Dim typConsignment As New cls_TMS_Consignment With {.ID = lConsignmentID, .PickupDepotID = 2, .AutoPickup = 0}
        typConsignment.ContainerLines.Add(New cls_TMS_ConsignmentContainer With {.CNItemLineID = 5})

        ' The function only builds the SQL; the test runs it itself.
        Dim sSQL As String = clsConsignmentLine.GetSQL_InsertInitialPlanning(typConsignment, New cls_TMS_ConsignmentLine With {.ConsignmentID = lConsignmentID}, typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL))

        ' The table holds exactly one row, still item 5 at the pickup location of depot 2, so the
        ' generated SQL leaves the container's waiting pickup row as it is.
        Assert.Equal(String.Join("|", 5, typTracking.PickupLocationID, 2), Rows(typConnection, "SELECT [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID] FROM [TMS_ConsignmentPlanning]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
