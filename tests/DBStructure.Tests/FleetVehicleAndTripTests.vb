' Checks the fleet and trip classes through their shared calls against a freshly opened database,
' reading back what each call wrote. Most tests also require that the connection's handler
' recorded no messages. Within each test the steps depend on order. IDs written back by one
' insert, or taken from the connector's Identity straight after it, feed later inserts, lookups,
' status moves and deletes. Where a call is expected to refuse, the test checks both the False
' result and the messages left in the handler's history.
Imports DBConnector

''' <summary>Transport's fleet family, the jobs reached from their own public calls: vehicles and drivers kept unique, a report designer's reports and builders removed, odometer readings, fuel fills, trip plans, GPS jobs and delivery days, on the stand-in database.</summary>
Public Class FleetVehicleAndTripTests

    <Fact>
    Public Sub VehiclesAreKeptUniqueAndTakeTheirTypesAverageDistance()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typType As New cls_TMS_VehicleType With {.Code = "RIGID", .Description = "Rigid truck", .AverageDistance = 450}
        Assert.True(clsVehicleType.InsertTMS_VehicleType(typType, typConnection))
        ' Identity is read straight after the vehicle type insert, before any other statement on
        ' this connection, so it is that type's new ID; another write in between would give the
        ' vehicles the wrong type.
        Dim lTypeID As Long = typConnection.dbcConnector.Identity
        ' T001 sets no AverageKM, which is why GetAverageDistance falls back on its type's 450
        ' below; T002 sets 300 and keeps its own.
        Dim typNew As New cls_Fleet With {.FleetNo = "T001", .RegistrationNo = "ABC123", .VehicleTypeID = lTypeID, .FleetGroupID = 11, .FleetVehicleNo = 7}
        ' The insert must write the new ID back onto typNew, since every later check passes
        ' typNew.ID.
        Assert.True(clsFleet.InsertFleet(typNew, typConnection))
        Dim typRun As New cls_Fleet With {.FleetNo = "T002", .RegistrationNo = "XYZ789", .VehicleTypeID = lTypeID, .FleetGroupID = 11, .FleetVehicleNo = 8, .AverageKM = 300}
        Assert.True(clsFleet.InsertFleet(typRun, typConnection))

        ' A fleet number is taken unless it is the vehicle's own; a vehicle number only within its fleet group.
        Assert.True(clsFleet.IsExist_Fleet("T001", typConnection))
        ' The third argument is an ID to leave out: checking T001 against its own row finds
        ' nothing, which lets an edited vehicle save without clashing with itself.
        Assert.False(clsFleet.IsExist_Fleet("T001", typConnection, typNew.ID))
        ' Arguments are the vehicle number as text, the fleet group, then an ID to leave out,
        ' where 0 leaves out nothing.
        Assert.True(clsFleet.IsExist_FleetVehicleNo("7", 11, 0, typConnection))
        ' Number 7 in group 12 is free, because group 11's 7 doesn't count there.
        Assert.False(clsFleet.IsExist_FleetVehicleNo("7", 12, 0, typConnection))
        ' Free again in group 11 once its owning vehicle is left out.
        Assert.False(clsFleet.IsExist_FleetVehicleNo("7", 11, typNew.ID, typConnection))
        ' A new vehicle has run no distance of its own yet, so its type's average stands in.
        Assert.Equal(450.0, clsFleet.GetAverageDistance(typNew.ID, typConnection))
        ' T002's own 300 takes precedence over the type's 450.
        Assert.Equal(300.0, clsFleet.GetAverageDistance(typRun.ID, typConnection))
        ' GetFleetList takes a raw WHERE clause, with the IDs joined in as numbers. Sorting the
        ' fleet numbers keeps the check independent of the order the list comes back in.
        Assert.Equal({"T001", "T002"}, clsFleet.GetFleetList("WHERE ID IN (" & typNew.ID & "," & typRun.ID & ")", typConnection).Select(Function(f) f.FleetNo).OrderBy(Function(s) s).ToArray)
        ' An empty history shows that no call above reported a problem through the handler, even
        ' where it still returned a value.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub VehicleTypesCapacitiesWithDecimalsAreSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typType As New cls_TMS_VehicleType With {.Code = "RIGID", .Description = "Rigid truck", .KGCapacity = 8500.5, .CubicCapacity = 42.25, .AverageDistance = 450.5}
        Dim ciCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the decimal separator is a comma, so a capacity formatted by the current
        ' culture would read 8500,5; the test passes only if the insert saves the values as
        ' numbers regardless of culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsVehicleType.InsertTMS_VehicleType(typType, typConnection))
        Finally
            ' Restored in Finally, so a failing insert can't leave the thread formatting numbers
            ' as German for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = ciCulture
        End Try

        ' Values are read back and formatted invariantly, so the expected text uses dots on any
        ' machine; they join in SELECT order: weight, cubic capacity, average distance.
        Assert.Equal("8500.5|42.25|450.5", String.Join("|", typConnection.dbcConnector.GetDataSet("SELECT [KGCapacity], [CubicCapacity], [AverageDistance] FROM [TMS_VehicleType] WHERE [Code] = 'RIGID'").Tables(0).Rows(0).ItemArray.Select(Function(o) CDbl(o).ToString(Globalization.CultureInfo.InvariantCulture))))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DriversGPSIDIsKeptUniqueAmongActiveDriversAndTheirCategoryRead()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' Active is left at its default here, yet the GPS ID check below counts this driver, so
        ' that default counts as active.
        Dim typActive As New cls_TMS_Driver With {.EmployeeNo = "E042", .Name = "Sam Jones", .FirstName = "Sam", .Surname = "Jones", .GPSDriverID = "G42", .CategoryID = 5}
        Assert.True(clsDriver.InsertDriver(typActive, typConnection))
        ' Active set to No is what takes G43 out of the uniqueness check below.
        Dim typLeft As New cls_TMS_Driver With {.EmployeeNo = "E043", .Name = "Ann Lee", .FirstName = "Ann", .Surname = "Lee", .GPSDriverID = "G43", .Active = YesNoType.No}
        Assert.True(clsDriver.InsertDriver(typLeft, typConnection))

        ' The category set on insert is read back by the driver's ID, as a Long.
        Assert.Equal(5L, clsDriver.GetDriverCategoryID(typActive.ID, typConnection))
        Assert.True(clsDriver.IsExist_DriverID("G42", typConnection))
        ' As with fleet numbers, leaving out the driver's own ID frees G42.
        Assert.False(clsDriver.IsExist_DriverID("G42", typConnection, typActive.ID))
        ' A driver who has left gives up the GPS ID.
        Assert.False(clsDriver.IsExist_DriverID("G43", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportAndItsBuilderAreFoundByNameAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        ' One view and one field are saved under the builder; the direct table counts at the end
        ' expect both to be gone after the builder is deleted.
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The report is built with the connection and a data-wizard task schedule, and tied to the
        ' builder through the ID its insert wrote back.
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))

        Assert.True(clsDWZ_Builder.IsExist_DWZBuilder("Sales", typConnection))
        ' Leaving out the builder's own ID frees its name, as for reports on the next lines.
        Assert.False(clsDWZ_Builder.IsExist_DWZBuilder("Sales", typConnection, typBuilder.ID))
        Assert.True(clsDWZ_Report.IsExist_DWZReport("Open orders", typConnection))
        Assert.False(clsDWZ_Report.IsExist_DWZReport("Open orders", typConnection, typReport.ID))
        ' GetReports_Lite takes a WHERE clause with its leading space; Assert.Single fails unless
        ' exactly one report matches and hands that report on.
        Assert.Equal("Open orders", Assert.Single(clsDWZ_Report.GetReports_Lite(" WHERE DWZBuilderID = " & typBuilder.ID, typConnection)).Name)

        ' The report is deleted before the builder it refers to through DWZBuilderID.
        Assert.True(clsDWZ_Report.DeleteReport(typReport.ID, typConnection))
        Assert.Empty(clsDWZ_Report.GetReports_Lite(" WHERE DWZBuilderID = " & typBuilder.ID, typConnection))
        Assert.True(clsDWZ_Builder.DeleteBuilder(typBuilder.ID, typConnection))
        Assert.False(clsDWZ_Builder.IsExist_DWZBuilder("Sales", typConnection))
        ' Builder deletion is checked on the child tables directly: neither field nor view rows
        ' may remain for the deleted builder's ID.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [DWZ_Builder_Field] WHERE [DWZBuilderID] = " & typBuilder.ID).Tables(0).Rows.Count)
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [DWZ_Builder_View] WHERE [DWZBuilderID] = " & typBuilder.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestsOdometerIsKeptAsOneReadingOfItsVehicle()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Reading types keep their number in NumField1; 4 is a manifest's reading.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T01', 'ABC123')"))
        ' The vehicle is inserted by raw SQL, and its ID is taken from Identity straight after.
        Dim lFleetID As Long = typConnection.dbcConnector.Identity
        ' ID 77 is set by hand and never saved as a manifest; the reading is found again through
        ' ReferenceID. With no finish odometer yet, the update below works from the start reading.
        Dim typManifest As New cls_TMS_Manifest With {.ID = 77, .FleetID = lFleetID, .EstStartDateTime = #3/1/2027 6:00:00 AM#, .StartOdometer = 50000}

        ' Started: the start reading is kept, dated on the planned start.
        Assert.True(clsOdometerReading.UpdateTMS_OdometerReading_FromManifest(typManifest, typConnection))
        Dim typStart As cls_TMS_OdometerReading = clsOdometerReading.GetTMS_OdometerReading("WHERE ReferenceID = 77", typConnection)
        Assert.Equal(50000, typStart.IndicatedOdomKms)
        ' The reading keeps only the day of the planned start; its 6 AM time is dropped.
        Assert.Equal(#3/1/2027#, typStart.ReadDate)
        ' The vehicle's actual odometer follows the reading.
        Assert.Equal(50000L, clsFleet.GetFleet(lFleetID, typConnection).OdometerActual)

        ' Finished a day later: the same reading takes the finish odometer and date, and the vehicle follows.
        typManifest.FinishOdometer = 50420
        typManifest.ActFinishDateTime = #3/2/2027 5:00:00 PM#
        Assert.True(clsOdometerReading.UpdateTMS_OdometerReading_FromManifest(typManifest, typConnection))
        Dim typFinish As cls_TMS_OdometerReading = clsOdometerReading.GetTMS_OdometerReading("WHERE ReferenceID = 77", typConnection)
        ' The same ID shows the finish updates the start reading instead of adding one, and the
        ' raw count of 1 below checks the table too.
        Assert.Equal(typStart.ID, typFinish.ID)
        Assert.Equal(50420, typFinish.IndicatedOdomKms)
        ' Now dated on the actual finish day, again without its time.
        Assert.Equal(#3/2/2027#, typFinish.ReadDate)
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_OdometerReading] WHERE [ReferenceID] = 77").Tables(0).Rows.Count)
        Assert.Equal(50420L, clsFleet.GetFleet(lFleetID, typConnection).OdometerActual)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CorrectedFuelFillMovesItsOwnDistanceAndTheNextFillsOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The reading type is looked up among the ODOMETER_READ_TYPE parameters by its enum value,
        ' returning the matching ID.
        Dim lManualID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        ' No fleet number is given; _AutoNumber is set instead. The openings and the current
        ' odometer all start at 1000, so the first fill's distance is 1500 − 1000 = 500.
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID}
        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "FUEL_TRANSACTION_STATUS", eFuelTransactionStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "FUEL_TRANSACTION_STATUS", eFuelTransactionStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        ' Dated tomorrow and the day after, so the second fill comes after the first; before the
        ' edit its distance is 2000 − 1500 = 500.
        Dim typFirst As New cls_TMS_FuelTransaction With {.FleetID = typFleet.ID, .TransDate = Today.AddDays(1), .IndicatedOdomKms = 1500, .ActualOdomKms = 1500, .Litres = 50, .StatusID = lEnteredID, ._CancelledStatusID = lCancelledID}
        Assert.True(clsFuelTransaction.InsertTMS_FuelTransaction(typFirst, typConnection))
        Dim typSecond As New cls_TMS_FuelTransaction With {.FleetID = typFleet.ID, .TransDate = Today.AddDays(2), .IndicatedOdomKms = 2000, .ActualOdomKms = 2000, .Litres = 40, .StatusID = lEnteredID, ._CancelledStatusID = lCancelledID}
        Assert.True(clsFuelTransaction.InsertTMS_FuelTransaction(typSecond, typConnection))

        ' The first fill was read 100 km short, so the second ran only 400 km since it.
        Dim typEdit As cls_TMS_FuelTransaction = clsFuelTransaction.GetTMS_FuelTransaction(typFirst.ID, typConnection)
        typEdit.IndicatedOdomKms = 1600
        typEdit.ActualOdomKms = 1600
        ' The copy read back is given the cancelled status ID again before the update, as the
        ' inserts were.
        typEdit._CancelledStatusID = lCancelledID
        Assert.True(clsFuelTransaction.UpdateTMS_FuelTransaction(typEdit, typConnection))

        Assert.Equal(1600, clsFuelTransaction.GetTMS_FuelTransaction(typFirst.ID, typConnection).IndicatedOdomKms)
        ' The second fill's distance is worked again from the corrected previous reading: 2000 −
        ' 1600 = 400, down from 500.
        Assert.Equal(400, clsFuelTransaction.GetTMS_FuelTransaction(typSecond.ID, typConnection).DistanceTravelled)
        ' The odometer reading kept for the fill, found by ReferenceID and FleetID, follows the
        ' corrected 1600.
        Assert.Equal(1600, clsOdometerReading.GetTMS_OdometerReading("WHERE ReferenceID = " & typFirst.ID & " AND FleetID = " & typFleet.ID, typConnection).IndicatedOdomKms)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CorrectedFuelFillMovesTheNextFillOfTheSameDay()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lManualID As Long = clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.OdometerInstall, ManageParameters.ReturnTypes.NumField1)
        Dim typFleet As New cls_Fleet With {._AutoNumber = True, .RegistrationNo = "ABC123", .OpeningIndicatedOdometer = 1000, .OpeningActualOdometer = 1000, .OdometerIndicated = 1000, .OdometerActual = 1000, .OdometerReadingTypeID = lManualID}
        Assert.True(clsFleet.InsertFleet(typFleet, typConnection))
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "FUEL_TRANSACTION_STATUS", eFuelTransactionStatus.Entered, ManageParameters.ReturnTypes.NumField1)
        Dim lCancelledID As Long = clsParamVar.GetID(typConnection, "FUEL_TRANSACTION_STATUS", eFuelTransactionStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
        ' Two fills on one day; the second is the later one by its number.
        Dim typFirst As New cls_TMS_FuelTransaction With {.FleetID = typFleet.ID, .TransDate = Today.AddDays(1), .IndicatedOdomKms = 1500, .ActualOdomKms = 1500, .Litres = 50, .StatusID = lEnteredID, ._CancelledStatusID = lCancelledID}
        Assert.True(clsFuelTransaction.InsertTMS_FuelTransaction(typFirst, typConnection))
        ' Same day as the first fill, so only the insert order tells which fill is later.
        Dim typSecond As New cls_TMS_FuelTransaction With {.FleetID = typFleet.ID, .TransDate = Today.AddDays(1), .IndicatedOdomKms = 2000, .ActualOdomKms = 2000, .Litres = 40, .StatusID = lEnteredID, ._CancelledStatusID = lCancelledID}
        Assert.True(clsFuelTransaction.InsertTMS_FuelTransaction(typSecond, typConnection))

        Dim typEdit As cls_TMS_FuelTransaction = clsFuelTransaction.GetTMS_FuelTransaction(typFirst.ID, typConnection)
        typEdit.IndicatedOdomKms = 1600
        typEdit.ActualOdomKms = 1600
        typEdit._CancelledStatusID = lCancelledID
        Assert.True(clsFuelTransaction.UpdateTMS_FuelTransaction(typEdit, typConnection))

        ' 2000 − 1600 = 400 holds only if the same-day fill with the higher ID is taken as the
        ' later one.
        Assert.Equal(400, clsFuelTransaction.GetTMS_FuelTransaction(typSecond.ID, typConnection).DistanceTravelled)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TripPlanMovesOnByStatusAndAStartedOneIsNotCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        ' lDriverID is declared without a value and handed to SeedTripPlanning, which returns the
        ' time zone ID; the driver ID used below comes back through that argument.
        Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
        ' Status IDs come from the parameter table through ReturnTypes.ID, so the comparisons
        ' below use those IDs, not the enum values.
        Dim lProposedID As Long = CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, ManageParameters.ReturnTypes.ID))
        Dim lInTransitID As Long = CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.InTransit, typConnection, ManageParameters.ReturnTypes.ID))
        ' The plan and the driver's time zone are the same seeded zone.
        Dim typPlan As New cls_TMS_TripPlan With {.DriverID = lDriverID, .TimeZoneID = lTimeZoneID, ._DriverTimeZoneID = lTimeZoneID, .EstStartDateTime = #3/2/2026 6:00:00 AM#, .EstFinishDateTime = #3/2/2026 6:00:00 PM#, .StatusID = lProposedID}
        typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = #3/2/2026 6:00:00 AM#, .Location = "Depot"})
        Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))

        ' Set off: the plan moves from proposed to in transit, and the truck's first stop is logged.
        Assert.True(clsTripPlan.UpdateTripPlanStatus(typPlan.ID, lProposedID, eTripPlanStatus.InTransit, typConnection))
        Assert.Equal(lInTransitID, clsTripPlan.GetTMS_TripPlan(typPlan.ID, typConnection, True).StatusID)
        ' Actual lines are saved as a list with the time zone ID; the history is then checked
        ' empty before the refusals below add to it.
        Assert.True(clsTripPlanActLine.SaveTripPlanActLines(New List(Of cls_TMS_TripPlanActLine) From {New cls_TMS_TripPlanActLine With {.TripPlanID = typPlan.ID, .LineTime = #3/2/2026 6:15:00 AM#, .Location = "Depot"}}, lTimeZoneID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' Once under way it can no longer be cancelled, nor changed from a status it no longer has; it is completed directly.
        Assert.False(clsTripPlan.UpdateTripPlanStatus(typPlan.ID, lInTransitID, eTripPlanStatus.Cancelled, typConnection))
        Assert.False(clsTripPlan.UpdateTripPlanStatus(typPlan.ID, lProposedID, eTripPlanStatus.Completed, typConnection))
        ' Each refused move returns False and leaves one message; the history is split on CR LF,
        ' dropping empty entries.
        Dim arrHistory() As String = typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, arrHistory.Length)
        ' The two messages come in call order: clsTripPlan_2 for the cancel once in transit,
        ' clsTripPlan_3 for the move from a status the plan no longer has.
        Assert.EndsWith("clsTripPlan_2", arrHistory(0))
        Assert.EndsWith("clsTripPlan_3", arrHistory(1))
        ' UpdateStatus takes no expected current status, so it moves the plan straight from in
        ' transit to completed.
        Assert.True(clsTripPlan.UpdateStatus(typPlan.ID, eTripPlanStatus.Completed, typConnection))
        Assert.Equal(CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID)), clsTripPlan.GetTMS_TripPlan(typPlan.ID, typConnection, True).StatusID)
    End Sub

    <Fact>
    Public Sub GpsJobIsUpdatedReopenedAndFlaggedWhenItsConsignmentChanges()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dtRecent As Date = Now.AddHours(-1)
        ' Cut to whole seconds: Ticks Mod TicksPerSecond is the fraction of a second, so a time of
        ' 10:15:42.7 becomes 10:15:42.
        dtRecent = dtRecent.AddTicks(-(dtRecent.Ticks Mod TimeSpan.TicksPerSecond))
        ' Both jobs share consignment 5 and manifest 12 but differ in tracking ID and age: this
        ' one is an hour old and the second is three days old, which is what SetGPSChanged
        ' separates them by below.
        Dim typGPS As New cls_TMS_GPSConsignment With {.GPSConsignmentID = "CN000001", .GPSUnitID = "UNIT-7", .GPSStatus = "Started", .GPSJobFound = 1,
                                                      .GPSDateTime = dtRecent, .ICSConsignmentID = 5, .ICSManifestID = 12, .ICSTrackingID = 40, .ICSGPSSystemID = 2}
        Assert.True(clsGPSConsignment.InsertTMS_GPSConsignment(typGPS, typConnection))
        Dim typOld As New cls_TMS_GPSConsignment With {.GPSConsignmentID = "CN000002", .GPSUnitID = "UNIT-7", .GPSJobFound = 1,
                                                      .GPSDateTime = Today.AddDays(-3), .ICSConsignmentID = 5, .ICSManifestID = 12, .ICSTrackingID = 41, .ICSGPSSystemID = 2}
        Assert.True(clsGPSConsignment.InsertTMS_GPSConsignment(typOld, typConnection))
        ' Manifest 12's jobs are marked processed first, so the later SetGPSNotProcessed has
        ' something to clear.
        clsGPSConsignment.SetGPSAsProcessed(12, "manifest", typConnection)

        ' The GPS system reports the job complete on another unit.
        Dim typRead As cls_TMS_GPSConsignment = clsGPSConsignment.GetTMS_GPSConsignment(" WHERE [GPSConsignmentID] = 'CN000001'", typConnection)
        typRead.GPSStatus = "Complete"
        typRead.GPSUnitID = "UNIT-9"
        ' The changed status and unit are written back to the same row, which is read again by its
        ' ID below.
        Assert.True(clsGPSConsignment.UpdateTMS_GPSConsignment(typRead, typConnection, "GPS"))
        ' The manifest's jobs are to be sent again, and the consignment's recent job is flagged as changed.
        clsGPSConsignment.SetGPSNotProcessed(12, 0, "manifest", typConnection)
        ' Only the hour-old job of consignment 5 gets the request change; the three-day-old one
        ' keeps an empty request.
        clsGPSConsignment.SetGPSChanged(5, typConnection)

        Dim typAgain As cls_TMS_GPSConsignment = clsGPSConsignment.GetTMS_GPSConsignment(typRead.ID, typConnection)
        Assert.Equal("Complete", typAgain.GPSStatus)
        Assert.Equal("UNIT-9", typAgain.GPSUnitID)
        Assert.Equal(0, typAgain.Processed)
        Assert.Equal("change", typAgain.ICSGPSRequest)
        Dim typStale As cls_TMS_GPSConsignment = clsGPSConsignment.GetTMS_GPSConsignment(" WHERE [GPSConsignmentID] = 'CN000002'", typConnection)
        Assert.Equal(0, typStale.Processed)
        Assert.Equal("", typStale.ICSGPSRequest)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DeliveryIsPutWorkingDaysAheadOnTheCyclesWeekdays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' With no delivery cycle set up, two days on.
        Assert.Equal(#3/8/2026#, clsDeliveryRun.GetAdvanceWorkingDay(#3/6/2026#, 3, typConnection))
        ' A one-week cycle starting on a Monday, with Monday to Friday valid; Saturday and Sunday
        ' are left unset and so are not delivery days.
        Assert.True(clsDelivCycleSetup.InsertTMS_DelivCycleSetup(New cls_TMS_DelivCycleSetup With {.StartDate = #3/2/2026#, .NumCycleWeeks = 1,
            .Monday_Valid = YesNoType.Yes, .Tuesday_Valid = YesNoType.Yes, .Wednesday_Valid = YesNoType.Yes, .Thursday_Valid = YesNoType.Yes, .Friday_valid = YesNoType.Yes}, typConnection))

        ' From Friday, two working days skip the weekend to Tuesday.
        Assert.Equal(#3/10/2026#, clsDeliveryRun.GetAdvanceWorkingDay(#3/6/2026#, 2, typConnection))
        ' A count of 0 returns the start day unchanged.
        Assert.Equal(#3/6/2026#, clsDeliveryRun.GetAdvanceWorkingDay(#3/6/2026#, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TripPlanBreachSavedOnItsLineIsShownWithItsReasonAndPeriod()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDriverID As Long
        Dim lTimeZoneID As Long = FatigueTests.SeedTripPlanning(typConnection, lDriverID)
        Dim lStandardID As Long = clsParamVar.GetID(typConnection, "FATIGUE_SCHEME", eFatigueScheme.STD, ManageParameters.ReturnTypes.NumField1)
        Dim lReasonID As Long = clsParamVar.GetID(typConnection, "FATIGUE_REASON", eFatigueReason.OverMaxWorkHours, ManageParameters.ReturnTypes.NumField1)
        Dim lDestinationID As Long = clsParamVar.GetID(typConnection, "TRIP_PLAN_BREAK_TYPE", eTripPlanBreakType.Destination, ManageParameters.ReturnTypes.NumField1)
        ' Standard-scheme rule: at most 12 hours' work over a 24-hour period, with 7 hours' total
        ' rest in a block of at least 7. The 14-hour plan is over the 12-hour limit.
        Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = lStandardID, .TimePeriod = 24, .MaxWork = 12, .MinTotalRest = 7, .MinRestBlockLength = 7}, typConnection))
        ' Fourteen hours' driving from 06:00 to the destination at 20:00, with no break.
        Dim typPlan As New cls_TMS_TripPlan With {.DriverID = lDriverID, .TimeZoneID = lTimeZoneID, ._DriverTimeZoneID = lTimeZoneID, .EstStartDateTime = #3/2/2026 6:00:00 AM#, .EstFinishDateTime = #3/2/2026 8:00:00 PM#,
            .StatusID = CLng(clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, ManageParameters.ReturnTypes.ID))}
        ' Both lines start flagged as complying; the breach is written onto the second after
        ' validation.
        typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = #3/2/2026 6:00:00 AM#, .Location = "Depot", .CompliesFlag = 1, .CompCompliesFlag = 1})
        typPlan.PlanLines.Add(New cls_TMS_TripPlanEstLine With {.LineTime = #3/2/2026 8:00:00 PM#, .Location = "Rockhampton", .BreakTypeID = lDestinationID, .CompliesFlag = 1, .CompCompliesFlag = 1})
        Assert.True(clsTripPlan.InsertTMS_TripPlan(typPlan, typConnection))

        ' Validation reads the lines back as saved through GetTripPlanEstLines. It checks them
        ' under the standard scheme, with the seeded zone passed for both time zone arguments.
        Dim typResult As clsFatigueProcessor.ValidationResults = New clsFatigueProcessor().ValidateTripPlanLines(lDriverID, False, clsTripPlanEstLine.GetTripPlanEstLines(typPlan.ID, lTimeZoneID, typConnection), eFatigueScheme.STD, lTimeZoneID, lTimeZoneID, typPlan.ID, typConnection)
        Assert.False(typResult.ValidResult)
        ' BreachReason is the enum value, while the ReasonID saved below is the parameter ID
        ' looked up for the same reason.
        Assert.Equal(eFatigueReason.OverMaxWorkHours, typResult.BreachReason)
        ' The breach is kept on the plan's last line, as the plan is saved again.
        With typPlan.PlanLines(1)
            .CompliesFlag = 0
            .ReasonID = lReasonID
            ' RuleID links the line to the rule the breach was found against, which the view below
            ' reads its TimePeriod from.
            .RuleID = typResult.RuleID
            .BreachTime = typResult.BreachTime
        End With
        ' The update saves the plan's lines again, now carrying the breach fields.
        Assert.True(clsTripPlan.UpdateTMS_TripPlan(typPlan, typConnection))

        Dim dtvLines As DataView = clsTripPlanEstLine.GetTripPlanEstLines(typPlan.ID, lTimeZoneID, typConnection)
        Assert.Equal("Yes", dtvLines(0)("ComplyDesc"))
        ' A complying line with no reason shows an empty ReasonDesc.
        Assert.Equal("", dtvLines(0)("ReasonDesc"))
        Assert.Equal("No", dtvLines(1)("ComplyDesc"))
        Assert.Equal("Over max work hours", dtvLines(1)("ReasonDesc"))
        ' TimePeriod comes from the rule found by RuleID, as a Decimal: 24.
        Assert.Equal(24D, dtvLines(1)("TimePeriod"))
        Assert.Equal("Destination", dtvLines(1)("BreakTypeDesc"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub
End Class
