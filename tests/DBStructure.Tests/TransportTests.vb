''' <summary>Transport (TMS): depots, areas, charge zones, consignments, manifests, fleet and drivers, on the stand-in database.</summary>
Public Class TransportTests

    ''' <summary>A connection whose ADDRESS preferences switch automatic geocoding off, so no test calls the geocoder.</summary>
    Friend Shared Function ConnectWithoutGeocoding() As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Dim colParameters As New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)", colParameters))
        Return typConnection
    End Function

    ''' <summary>
    ''' Saves a depot with a nested address, reads it back by the new identity, and checks both the
    ''' scalar fields and the address suburb. It then checks the code-existence lookup with and
    ''' without the depot's own ID passed in.
    ''' </summary>
    <Fact>
    Public Sub SavedDepotIsFoundWithItsAddress()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typDepot As New cls_TMS_Depot With {.Code = "SYD", .Name = "Sydney depot", .ContactPerson = "Jo"}
        typDepot.Address = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}

        Assert.True(clsTMS_Depot.InsertTMS_Depot(typDepot, typConnection))
        ' The connector's Identity is read straight after the insert and before any other
        ' statement, so it is the ID of the depot row just written.
        Dim lDepotID As Long = typConnection.dbcConnector.Identity
        Dim typRead As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(lDepotID, typConnection)

        Assert.Equal("Sydney depot", typRead.Name)
        Assert.Equal("Botany", typRead.Address.Suburb)
        Assert.True(clsTMS_Depot.IsExist_TMS_Depot("SYD", typConnection))
        ' The third argument keeps the depot's own ID out of the search. With only one SYD depot
        ' saved, the record does not clash with itself, so an edit that keeps its code is not
        ' reported as a duplicate.
        Assert.False(clsTMS_Depot.IsExist_TMS_Depot("SYD", typConnection, lDepotID))
        ' Each test ends this way, so a message logged by the handler fails the test even when
        ' every call above returned True.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a consignment with sender and receiver addresses and one line. It checks that the
    ''' insert numbers it, that the header, address and line read back, and that the number maps
    ''' back to the ID.
    ''' </summary>
    <Fact>
    Public Sub SavedConsignmentGetsANumberAndIsFoundAgain()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .Instructions = "Leave at dock 3"}
        typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}

        ' The insert writes ID and Consignment_Number back onto the object passed in, and the
        ' lines below read both from it rather than from the database.
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Dim typRead As cls_TMS_Consignment = clsConsignment.GetConsignment(typConsignment.ID, typConnection)

        Assert.True(typConsignment.ID > 0)
        ' The expected first number relies on no earlier consignment in the connected database.
        Assert.Equal("CN000001", typConsignment.Consignment_Number)
        Assert.Equal(typConsignment.Consignment_Number, typRead.Consignment_Number)
        Assert.Equal("Bolt Traders", typRead.ReceiverName)
        Assert.Equal("Shelbyville", typRead.ReceiverAddress.Suburb)
        ' The lines are read separately by consignment ID, so this only passes if the insert also
        ' saved the ConsignmentLines array. Assert.Single fails on zero lines as well as on two or
        ' more.
        Dim typLines As cls_TMS_ConsignmentLine() = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection)
        Assert.Equal("Cartons", Assert.Single(typLines).Description)
        Assert.Equal(120.5D, typLines(0).Weight)
        ' The lookup by number must return the same ID the insert handed back.
        Assert.Equal(typConsignment.ID, clsConsignment.FindFirstConsignment(typConsignment.Consignment_Number, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves one manifest between two different depots and one that starts and ends at the same
    ''' depot. It checks that they are numbered in separate series, S and SL.
    ''' </summary>
    <Fact>
    Public Sub ManifestNumberTellsLinehaulFromLocal()
        ' Plain Connect is enough here because no address is saved, so the geocoding preference is
        ' not needed.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Depots are written by raw SQL with only code and name, the least the manifest lookups
        ' need.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')"))
        Dim lSydneyID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')"))
        Dim lMelbourneID As Long = dbc.Identity

        Dim typLinehaul As New cls_TMS_Manifest With {.FromDepotID = lSydneyID, .ToDepotID = lMelbourneID, .FromLocationType = e_LocationType.Depot, .ToLocationType = e_LocationType.Depot, .Note = "Overnight"}
        ' PopulateFromDepot runs on each manifest after its depot IDs are set and before it is
        ' inserted.
        clsTMS_Manifest.PopulateFromDepot(typLinehaul, typConnection)
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typLinehaul, typConnection))
        Dim typLocal As New cls_TMS_Manifest With {.FromDepotID = lSydneyID, .ToDepotID = lSydneyID, .FromLocationType = e_LocationType.Depot, .ToLocationType = e_LocationType.Depot}
        clsTMS_Manifest.PopulateFromDepot(typLocal, typConnection)
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typLocal, typConnection))

        Dim typRead As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(typLinehaul.ID, typConnection)
        Assert.Equal("S00001", typRead.ManifestNumber)
        ' The To depot code is not set on the object; it comes back on read from ToDepotID.
        Assert.Equal("MEL", typRead._ToDepotCode)
        Assert.Equal("Overnight", typRead.Note)
        Assert.Equal("SL00001", clsTMS_Manifest.GetTMS_Manifest(typLocal.ID, typConnection, True).ManifestNumber)
        Assert.True(clsTMS_Manifest.GetTMS_ManifestExists("S00001", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Creates an auto-numbered fleet at 1000 km, then adds two manual readings out of date order.
    ''' It checks that only the reading that fits the date sequence is confirmed and moves the
    ''' fleet's odometer.
    ''' </summary>
    <Fact>
    Public Sub FleetOdometerFollowsOnlyConfirmedReadings()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Reading types keep their number in NumField1; 1 is a reading taken by hand.
        Dim lManualID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        ' _AutoNumber asks the insert to assign FleetNo. The opening and current odometers are all
        ' set to 1000 so that the readings below are compared against one starting figure.
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID}

        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        ' T0001 is the first auto number, written back onto the object by the insert.
        Assert.Equal("T0001", typFleet.FleetNo)
        ' A later reading that goes forward is confirmed and moves the fleet's odometer on.
        Assert.True(clsOdometerReading.InsertTMS_OdometerReading(New cls_TMS_OdometerReading With {.FleetID = typFleet.ID, .ReadDate = Today.AddDays(3), .IndicatedOdomKms = 1600, .ActualOdomKms = 1600, .TypeID = lManualID}, typConnection))
        ' One between them that reads higher than the later one is kept unconfirmed and moves nothing.
        Assert.True(clsOdometerReading.InsertTMS_OdometerReading(New cls_TMS_OdometerReading With {.FleetID = typFleet.ID, .ReadDate = Today.AddDays(1), .IndicatedOdomKms = 2500, .ActualOdomKms = 2500, .TypeID = lManualID}, typConnection))

        ' The day-3 reading of 1600 was inserted first and the day-1 reading of 2500 second. The
        ' later insert is dated earlier yet reads higher than a later-dated reading, which is why
        ' it stays unconfirmed.
        Dim typRead As cls_Fleet = clsFleet.GetFleet(typFleet.ID, typConnection)
        Assert.Equal("ABC123", typRead.RegistrationNo)
        ' The odometer shows 1600 from the confirmed reading, not the 2500 inserted last.
        Assert.Equal(1600L, typRead.OdometerActual)
        ' The expected 200 is consistent with the 600 km gained from 1000 to 1600 over the three
        ' days from today to the confirmed reading.
        Assert.Equal(200, typRead.AverageKM)
        ' The unconfirmed reading is found by a raw WHERE clause on its 2500 km value, which only
        ' it carries.
        Assert.Equal(DBConnector.YesNoType.No, clsOdometerReading.GetTMS_OdometerReading(" WHERE [ActualOdomKms] = 2500", typConnection).Confirmed)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Fits an odometer, then retires it at 120000 km and fits a replacement reading 500 km. It
    ''' checks that GetOffset reports how far the new odometer lags the fleet's true distance and
    ''' that the readings carry the kilometres on.
    ''' </summary>
    <Fact>
    Public Sub ReplacedOdometerCarriesTheFleetsKilometresOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Reading types keep their number in NumField1: 11 an odometer fitted, 12 one taken out.
        Dim lInstallID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        ' The fleet row is written directly, so the only odometer history comes from the saves
        ' below.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T01', 'ABC123')"))
        Dim lFleetID As Long = typConnection.dbcConnector.Identity
        Dim typOdometer As New cls_TMS_Odometer With {.FleetID = lFleetID, .InstallDate = #1/5/2026#}
        ' Passing the message history as the failure text makes a failed save show what the
        ' handler logged.
        Assert.True(clsOdometer.SaveTMS_Odometer(typOdometer, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' The first odometer's ID is kept now because the retiring save below leaves the object
        ' holding a different ID.
        Dim lFirstID As Long = typOdometer.ID

        ' Taken out at 120000 km and replaced by one reading 500 km.
        typOdometer.RetiredDate = #6/1/2026#
        typOdometer.RetireOdomKms = 120000
        typOdometer._NewOdomKms = 500
        Assert.True(clsOdometer.SaveTMS_Odometer(typOdometer, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.NotEqual(lFirstID, typOdometer.ID)
        Assert.Equal(#6/1/2026#, clsOdometer.GetTMS_Odometer(lFirstID, typConnection).RetiredDate)
        ' The offset is preset to -1 so that the 0 asserted below can only have been written by
        ' GetOffset.
        Dim iOffset As Integer = -1
        Assert.True(clsOdometer.GetOffset(lFleetID, #3/1/2026#, iOffset, typConnection))
        ' Before the retirement date the first odometer is in use and its readings need no offset.
        Assert.Equal(0, iOffset)
        Assert.True(clsOdometer.GetOffset(lFleetID, #7/1/2026#, iOffset, typConnection))
        ' After the swap the offset is 120000 - 500 = 119500, the kilometres the new odometer
        ' starts behind the fleet.
        Assert.Equal(119500, iOffset)
        ' A date before the first install has no odometer, so GetOffset returns False.
        Assert.False(clsOdometer.GetOffset(lFleetID, #1/1/2026#, iOffset, typConnection))
        ' Fitted, taken out, fitted: the new odometer's reading counts on from the old one's.
        Dim dtReadings As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [TypeID], [IndicatedOdomKms], [ActualOdomKms] FROM [TMS_OdometerReading] WHERE [FleetID] = @FleetID ORDER BY [ID]", New Hashtable From {{"@FleetID", lFleetID}})
        ' Three readings are expected in ID order: the first fit, the removal, and the second fit.
        Assert.Equal(3, dtReadings.Rows.Count)
        Assert.Equal(lInstallID, CLng(dtReadings.Rows(2)("TypeID")))
        Assert.Equal(500, CInt(dtReadings.Rows(2)("IndicatedOdomKms")))
        ' The second fit's reading shows 500 indicated and 120000 actual, that is 500 plus the
        ' 119500 offset.
        Assert.Equal(120000, CInt(dtReadings.Rows(2)("ActualOdomKms")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Sets a default debtor for one sender-to-receiver pair. It checks that the reversed pair
    ''' finds it only after the record is marked reciprocal, and that the record keeps its stored
    ''' direction.
    ''' </summary>
    <Fact>
    Public Sub DefaultDebtorOfASenderAndReceiverIsFoundBothWaysWhenReciprocal()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D001', 'Acme Stores')"))
        Dim lDebtorID As Long = dbc.Identity
        Dim lstPartyIDs As New List(Of Long)
        ' Each code is also used as its name. List index 0 (SYDWH) becomes the sender and index 1
        ' (BOLT) the receiver below.
        For Each sCode As String In {"SYDWH", "BOLT"}
            Assert.True(dbc.ExecSQL("INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
            lstPartyIDs.Add(dbc.Identity)
        Next
        Dim typDefault As New cls_TMS_DefaultDebtor With {.SenderID = lstPartyIDs(0), .ReceiverID = lstPartyIDs(1), .DebtorID = lDebtorID}

        Assert.True(clsTMS_DefaultDebtor.SaveTMS_DefaultDebtor(typDefault, typConnection))

        ' The forward lookup on the saved direction must find a record, shown by a non-zero ID.
        Dim lDefaultID As Long = clsTMS_DefaultDebtor.GetTMS_DefaultDebtorForSenderReceiver(lstPartyIDs(0), lstPartyIDs(1), False, False, typConnection).ID
        Assert.NotEqual(0L, lDefaultID)
        ' Freight the other way is charged to it only once the pair is marked reciprocal.
        Assert.Equal(0L, clsTMS_DefaultDebtor.GetTMS_DefaultDebtorForSenderReceiver(lstPartyIDs(1), lstPartyIDs(0), True, False, typConnection).ID)
        ' The record is read back by its ID before the flag is set, so the second save updates
        ' that row rather than adding another.
        typDefault = clsTMS_DefaultDebtor.GetTMS_DefaultDebtor(lDefaultID, False, typConnection)
        typDefault.ReciprocalFlag = 1
        Assert.True(clsTMS_DefaultDebtor.SaveTMS_DefaultDebtor(typDefault, typConnection))
        Dim typReverse As cls_TMS_DefaultDebtor = clsTMS_DefaultDebtor.GetTMS_DefaultDebtorForSenderReceiver(lstPartyIDs(1), lstPartyIDs(0), True, True, typConnection)
        Assert.Equal(lDefaultID, typReverse.ID)
        ' Even when found from the reversed pair, the record still names SYDWH as sender; the
        ' lookup does not swap the stored sides.
        Assert.Equal("SYDWH", typReverse._SenderCode)
        Assert.Equal("D001", typReverse._DebtorCode)
        ' The filter string has the debtor ID appended as text. A single match shows the
        ' reciprocal save updated the record and added none.
        Assert.Single(clsTMS_DefaultDebtor.GetTMS_DefaultDebtorList(" WHERE [DebtorID] = " & lDebtorID, False, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a sender/receiver with links to two depots, one of them tied to a pickup/delivery area
    ''' and marked default. It checks the party's own fields and each way of finding a link.
    ''' </summary>
    <Fact>
    Public Sub SenderReceiverIsSavedWithTheDepotsThatServeIt()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lstDepotIDs As New List(Of Long)
        For Each sCode As String In {"SYD", "NEW"}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
            lstDepotIDs.Add(dbc.Identity)
        Next
        ' The area belongs to the second depot, NEW, which is the depot the default link below
        ' points to.
        Dim typArea As New cls_PickupDeliveryArea With {.Code = "HUNTER", .Description = "Hunter valley", .DepotID = lstDepotIDs(1)}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typArea, typConnection))
        Dim typParty As New cls_SenderReceiver With {.Code = "BOLT", .Name = "Bolt Traders", .ContactPerson = "Jo", .PreDeliveryConfirmation = DBConnector.YesNoType.Yes, .VendorNumber = "V77"}
        typParty.Address = New cls_Address With {.Address = "9 High Street", .Suburb = "Maitland", .Postcode = "2320"}
        ' Depot links are added to the party before its insert, so they are saved along with it.
        typParty.SenderReceiverDepot.Add(New cls_SenderReceiverDepot With {.DepotID = lstDepotIDs(0), .Distance = 160})
        typParty.SenderReceiverDepot.Add(New cls_SenderReceiverDepot With {.DepotID = lstDepotIDs(1), .AreaID = typArea.ID, .Distance = 30, .IsDefault = DBConnector.YesNoType.Yes})

        Assert.True(clsSenderReceiver.InsertSenderReceiver(typParty, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim typRead As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typParty.ID, typConnection)
        Assert.Equal("Jo", typRead.ContactPerson)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.PreDeliveryConfirmation)
        Assert.Equal("V77", typRead.VendorNumber)
        ' Both links are stored under the party's ID.
        Assert.Equal(2, clsSenderReceiverDepot.GetSenderReceiverDepotList(typParty.ID, typConnection).Count)
        ' Finding the link by depot returns the SYD link with its 160 distance.
        Assert.Equal(160.0, clsSenderReceiverDepot.GetSenderReceiverDepot_byDepot(typParty.ID, lstDepotIDs(0), typConnection).Distance)
        ' The area's own depot serves it.
        Assert.Equal(DBConnector.YesNoType.Yes, clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(typParty.ID, typArea.ID, typConnection).IsDefault)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Sets up two areas in different delivery zones and two charge zones: one keyed on the areas'
    ''' delivery zones, one on a depot pair. It checks which one SetChargeZone picks as depots are
    ''' filled in.
    ''' </summary>
    <Fact>
    Public Sub ChargeZoneComesFromTheDepotsBeforeTheAreas()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')"))
        Dim lSydneyID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')"))
        Dim lMelbourneID As Long = dbc.Identity
        ' Delivery zones are Param rows under DELIVERY_ZONE, and each row's identity is the zone
        ' ID the areas and charge zones refer to.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('DELIVERY_ZONE', 'METRO', 'Metropolitan')"))
        Dim lMetroID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('DELIVERY_ZONE', 'COUNTRY', 'Country')"))
        Dim lCountryID As Long = dbc.Identity

        Dim typFromArea As New cls_PickupDeliveryArea With {.Code = "SYDM", .Description = "Sydney metro", .DepotID = lSydneyID, .DeliveryZoneID = lMetroID}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typFromArea, typConnection))
        Dim typToArea As New cls_PickupDeliveryArea With {.Code = "MELC", .Description = "Victoria country", .DepotID = lMelbourneID, .DeliveryZoneID = lCountryID}
        Assert.True(clsPickupDeliveryArea.InsertPickupDeliveryArea(typToArea, typConnection))
        ' This zone matches the area pair, Sydney metro to Victoria country.
        Assert.True(clsChargeZone.InsertChargeZone(New cls_ChargeZone With {.Code = "MC", .Description = "Metro to country", .FromDeliveryZoneID = lMetroID, .ToDeliveryZoneID = lCountryID}, typConnection))
        ' Identity is read straight after each charge zone insert to capture that zone's row ID.
        Dim lAreaZoneID As Long = dbc.Identity
        Assert.True(clsChargeZone.InsertChargeZone(New cls_ChargeZone With {.Code = "SM", .Description = "Sydney to Melbourne", .FromDepotID = lSydneyID, .ToDepotID = lMelbourneID}, typConnection))
        Dim lDepotZoneID As Long = dbc.Identity

        ' Without depots the zone comes from the areas' delivery zones.
        Dim typConsignment As New cls_TMS_Consignment With {.SenderAreaID = typFromArea.ID, .ReceiverAreaID = typToArea.ID}
        ' SetChargeZone returns the matched zone and also writes its code onto the consignment.
        Assert.Equal(lAreaZoneID, clsConsignment.SetChargeZone(typConsignment, typConnection).ID)
        Assert.Equal("MC", typConsignment._ChargeZoneCode)
        ' With the areas' depots, the depot pair's zone wins.
        typConsignment.PickupDepotID = clsTMS_Depot.GetDepotIDFromPickupDeliveryArea(typFromArea.ID, typConnection)
        typConsignment.DeliveryDepotID = clsTMS_Depot.GetDepotIDFromPickupDeliveryArea(typToArea.ID, typConnection)
        Assert.Equal(lMelbourneID, typConsignment.DeliveryDepotID)
        Assert.Equal(lDepotZoneID, clsConsignment.SetChargeZone(typConsignment, typConnection).ID)
        ' Besides returning the zone, SetChargeZone stores its ID on the consignment.
        Assert.Equal(lDepotZoneID, typConsignment.ChargeZoneID)
        ' Reading the area again checks that the area inserts stored its description.
        Assert.Equal("Victoria country", clsPickupDeliveryArea.GetPickupDeliveryArea(typToArea.ID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a casual driver with an address and a second driver with neither address nor category.
    ''' It checks lookups by ID, by employee number and by category flag.
    ''' </summary>
    <Fact>
    Public Sub SavedDriverIsFoundByEmployeeNumberAndCategory()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' A driver category whose FlagField1 marks casual drivers.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('DRIVER_CATEGORY', 'CAS', 'Casual', 1)"))
        Dim lCasualID As Long = dbc.Identity
        Dim typDriver As New cls_TMS_Driver With {.EmployeeNo = "E042", .Name = "Sam Jones", .FirstName = "Sam", .Surname = "Jones", .CategoryID = lCasualID}
        typDriver.Address = New cls_Address With {.Address = "7 Depot Lane", .Suburb = "Granville", .Postcode = "2142"}

        Assert.True(clsDriver.InsertDriver(typDriver, typConnection))
        ' The second driver has no address or category, and the insert accepts it.
        Assert.True(clsDriver.InsertDriver(New cls_TMS_Driver With {.EmployeeNo = "E043", .Name = "Kim Lee"}, typConnection))
        Dim typRead As cls_TMS_Driver = clsDriver.GetTMS_Driver(typDriver.ID, typConnection)

        Assert.Equal("Sam Jones", typRead.Name)
        Assert.Equal("Granville", typRead.Address.Suburb)
        Assert.True(clsDriver.IsExist_Driver("E042", typConnection))
        ' With its own ID excluded, the only E042 driver no longer counts as existing.
        Assert.False(clsDriver.IsExist_Driver("E042", typConnection, typDriver.ID))
        Assert.True(clsDriver.IsDriverCasual(typDriver.ID, typConnection))
        ' E043 has no category at all, and IsDriverCasual returns False for it rather than
        ' failing.
        Assert.False(clsDriver.IsDriverCasual(clsDriver.GetTMS_Driver(" WHERE [EmployeeNo] = 'E043'", typConnection).ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Records two fuel fills on an auto-numbered fleet. It checks the fill's number and distance,
    ''' the fleet odometer, and kilometres per litre.
    ''' </summary>
    <Fact>
    Public Sub FuelTransactionsMoveTheOdometerAndGiveKilometresPerLitre()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManualID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        ' Readings taken with fuel are of the type whose NumField1 is 3.
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID}
        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        ' The caller gives each transaction its status and the cancelled status that earlier fills are checked against.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "FUEL_TRANSACTION_STATUS", eFuelTransactionStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "FUEL_TRANSACTION_STATUS", eFuelTransactionStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)

        ' The first fill, on day 1 at 1500 km with 50 litres, moves the fleet odometer from 1000.
        Assert.True(clsFuelTransaction.InsertTMS_FuelTransaction(New cls_TMS_FuelTransaction With {.FleetID = typFleet.ID, .TransDate = Today.AddDays(1), .IndicatedOdomKms = 1500, .ActualOdomKms = 1500, .Litres = 50, .StatusID = lEnteredID, ._CancelledStatusID = lCancelledID}, typConnection))
        Dim typSecond As New cls_TMS_FuelTransaction With {.FleetID = typFleet.ID, .TransDate = Today.AddDays(2), .IndicatedOdomKms = 2000, .ActualOdomKms = 2000, .Litres = 40, .StatusID = lEnteredID, ._CancelledStatusID = lCancelledID}
        Assert.True(clsFuelTransaction.InsertTMS_FuelTransaction(typSecond, typConnection))

        Dim typRead As cls_TMS_FuelTransaction = clsFuelTransaction.GetTMS_FuelTransaction(typSecond.ID, typConnection)
        ' F0002 is the number of the second transaction saved.
        Assert.Equal("F0002", typRead.TransNumber)
        ' The distance is 2000 - 1500 = 500, measured from the previous fill rather than from the
        ' fleet's opening 1000.
        Assert.Equal(500, typRead.DistanceTravelled)
        Dim typFleetRead As cls_Fleet = clsFleet.GetFleet(typFleet.ID, typConnection)
        ' The fleet's current odometer follows the latest fill.
        Assert.Equal(2000L, typFleetRead.OdometerActual)
        ' 500 km since the fuel before, on the last fill's 40 litres.
        Assert.Equal(12.5, typFleetRead.AverageKMLitre)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a general rate for the CUBIC pricing code and checks the cubic conversion returned for
    ''' a date after that rate starts.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentPricingGivesTheCubicWeight()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The CUBIC pricing code's general rate: 250 kg charged a cubic metre.
        PricingTests.SavePrice(typConnection.chlHandler, PricingTests.AddCode(typConnection.dbcConnector, "CUBIC"), 0, 0, #1/1/2024#, 250D)

        ' The expected 500 is twice the saved 250 rate.
        Assert.Equal(500D, New clsPricingConsignment(typConnection).GetCubicConversion(7, #2/1/2024#, 2D, 3, False))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Links a fleet with no vehicle type to a manifest and reads the link back.
    ''' </summary>
    <Fact>
    Public Sub ManifestFleetWithoutAVehicleTypeIsReadWhole()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T001', 'ABC123')"))
        Dim lFleetID As Long = dbc.Identity
        ' The manifest row is written with only a number. Its identity is read inside the
        ' initializer below, before any other insert.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M1')"))
        Dim typFleet As New cls_TMS_ManifestFleet With {.ManifestID = dbc.Identity, .FleetID = lFleetID, .Weight = 1200, .Consignments = 3}
        Assert.True(clsTMS_ManifestFleet.InsertTMS_ManifestFleet(typFleet, typConnection))

        ' The ID column in the filter is qualified with its table name; the string is appended to
        ' the lookup query as is.
        Dim typRead As cls_TMS_ManifestFleet = clsTMS_ManifestFleet.GetTMS_ManifestFleet(" WHERE [TMS_ManifestFleet].[ID] = " & typFleet.ID, typConnection)

        Assert.Equal(1200.0, typRead.Weight)
        Assert.Equal(3, typRead.Consignments)
        ' A fleet with no vehicle type reads back an empty string, not Nothing and not an error.
        Assert.Equal("", typRead._VehicleType)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a fleet link over two fleets of known weight capacity. It checks the link, its lines,
    ''' the joined fleet numbers and the summed capacity.
    ''' </summary>
    <Fact>
    Public Sub FleetLinkIsSavedWithItsUnitsAndTellsTheirNumbersAndCapacity()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [WeightCapacity]) VALUES ('T001', 'ABC123', 20000)"))
        Dim lPrimeMoverID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [WeightCapacity]) VALUES ('T002', 'XYZ789', 15000)"))
        Dim lTrailerID As Long = dbc.Identity
        Dim typLink As New cls_FleetLink With {.Code = "BD1", .Description = "B-double one"}
        typLink.FleetLinkLines = {New cls_FleetLinkLine With {.FleetID = lPrimeMoverID}, New cls_FleetLinkLine With {.FleetID = lTrailerID}}

        Assert.True(clsFleetLink.InsertFleetLink(typLink, typConnection))
        Dim typRead As cls_FleetLink = clsFleetLink.GetFleetLink(typLink.ID, typConnection)

        Assert.Equal("B-double one", typRead.Description)
        Assert.Equal(2, typRead.FleetLinkLines.Length)
        ' Fleet numbers are joined with a comma and a space.
        Assert.Equal("T001, T002", clsFleetLink.GetFleetNumbers(typLink.ID, typConnection))
        ' Capacity is the units' sum: 20000 + 15000 = 35000.
        Assert.Equal(35000L, clsFleetLink.GetFleetLinkWeightCapacity(typLink.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a debtor flagged to create a sender/receiver and checks the one row made from it.
    ''' </summary>
    <Fact>
    Public Sub NewDebtorGetsItsSenderReceiver()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' _CreateSenderReceiver asks the insert to add a matching sender/receiver along with the
        ' debtor.
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores", .Active = 1, ._CreateSenderReceiver = True}

        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim dsReceiver As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [Code], [Name], [DebtorID] FROM [SenderReceiver]")
        ' Every SenderReceiver row is selected, so Assert.Single also proves the insert created no
        ' more than one.
        Dim rReceiver As DataRow = Assert.Single(dsReceiver.Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal("D001", rReceiver("Code").ToString)
        Assert.Equal("Acme Stores", rReceiver("Name").ToString)
        ' The new row is linked back to the debtor by the ID the insert wrote onto the object.
        Assert.Equal(typDebtor.ID, CLng(rReceiver("DebtorID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Tries to update a saved depot with its code cleared and to insert a depot without a code. It
    ''' checks that both are refused, nothing is written, and the reason is logged.
    ''' </summary>
    <Fact>
    Public Sub DepotWithoutACodeIsNotReportedSaved()
        Dim typConnection As clsConnectionVars = ConnectWithoutGeocoding()
        Dim typDepot As New cls_TMS_Depot With {.Code = "SYD", .Name = "Sydney depot"}
        typDepot.Address = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        Assert.True(clsTMS_Depot.InsertTMS_Depot(typDepot, typConnection))
        Dim lDepotID As Long = typConnection.dbcConnector.Identity

        Dim typRead As cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(lDepotID, typConnection)
        typRead.Code = ""
        typRead.Name = "Renamed depot"
        ' The update is refused because Code is empty, even though Name changed.
        Assert.False(clsTMS_Depot.UpdateTMS_Depot(typRead, typConnection))
        Assert.False(clsTMS_Depot.InsertTMS_Depot(New cls_TMS_Depot With {.Name = "Nameless", .Address = New cls_Address With {.Address = "1 Quay", .Suburb = "Botany", .Postcode = "2019"}}, typConnection))

        ' The stored name is unchanged, so the refused update wrote nothing.
        Assert.Equal("Sydney depot", clsTMS_Depot.GetTMS_Depot(lDepotID, typConnection).Name)
        ' A single depot row shows the refused insert added none.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [TMS_Depot]").Rows(0)(0)))
        ' Unlike the other tests, this one expects the handler to hold the validation message.
        Assert.Contains("[Code] cannot be empty.", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
