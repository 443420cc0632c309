' Exercises the transport side of the data layer: tyre types, tyres and their movements, rotations
' and repairs, the cached status lists of fleet and work diaries, fatigue setup, drivers and fleet
' edited in a second language, a debtor's delivery charge accounts, report builders, reports and
' forms, fleet links and time zones. Each test gets its own connection from TestDatabase, saves
' rows through the class methods or plain SQL, reads them back through the classes and ends by
' checking that nothing was written to the message handler. Several status lists keep a Shared
' view loaded from whichever database first reads them, so the tests that use them clear those
' fields through ForgetCachedLists before and after, inside Try/Finally. SaveTyre builds the tyre
' and type that the tyre tests share.
Imports DBConnector

''' <summary>Transport's fleet parts: tyres with their types, movements and repairs, the status lists of fleet and diaries, on the stand-in database.</summary>
Public Class FleetJobsTests

    ''' <summary>A tyre type (proposed 100000 km new, 80000 km a retread) made by a TYRE_MANUFACTURER, and a tyre of it; returns the tyre.</summary>
    Friend Shared Function SaveTyre(typConnection As clsConnectionVars, ByRef typType As cls_TMS_TyreType) As cls_TMS_Tyre
        ' The manufacturer is a parameter row; its ID goes on the type, and on read it resolves to
        ' the code checked as _TyreManufacturer.
        Dim lMakerID As Long = TestDatabase.AddParam(typConnection, "TYRE_MANUFACTURER", "BRIDGE", 0)
        ' ProposedNewKMs and ProposedRetreadKMs matter later: a retread repair moves the tyre's
        ' RetreadProposedKms from the new figure to the retread figure, and cancelling the repair
        ' moves it back.
        typType = New cls_TMS_TyreType With {.Code = "295-80", .Description = "295/80 R22.5 drive", .ManufacturerID = lMakerID, .TyreSize = "295/80", .Ply = 16, .TreadDepthNew = 22, .ProposedCaseKMs = 300000, .ProposedNewKMs = 100000, .ProposedRetreadKMs = 80000}
        Assert.True(clsTyreType.InsertTMS_TyreType(typType, typConnection))
        ' The type is read back by its code so that the ByRef typType the caller receives holds
        ' the stored row with its ID, not the object that was inserted.
        typType = clsTyreType.GetTMS_TyreType(" WHERE [Code] = '295-80'", typConnection)
        ' RetreadProposedKms starts equal to the type's ProposedNewKMs, which is the value the
        ' repair tests expect back after a cancel; the tyre carries an empty stock transaction
        ' object.
        Dim typTyre As New cls_TMS_Tyre With {.TyreNumber = "T0001", .SerialNumber = "SN1", .TypeID = typType.ID, .CaseProposedKms = 300000, .RetreadProposedKms = 100000, .CurrentTreadDepth = 22,
                                               .PurchaseCost = 650, .TotalCost = 650, .PurchaseDate = #3/1/2026#, .StockTransaction = New cls_WMS_StockTransaction}
        Assert.True(clsTyre.InsertTMS_Tyre(typTyre, typConnection))
        ' Read back by number so the fields joined in on read (_TypeCode, _TyreManufacturer) are
        ' filled; the codes are fixed, so SaveTyre is meant to be called once per database.
        Return clsTyre.GetTMS_Tyre(" WHERE [TyreNumber] = 'T0001'", typConnection)
    End Function

    <Fact>
    Public Sub TyreIsSavedWithItsTypeAndFoundByItsNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The depot goes in through plain SQL and Identity is read straight after, before any
        ' other insert can change the connection's last identity.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('BNE', 'Brisbane')"))
        Dim lDepotID As Long = typConnection.dbcConnector.Identity
        Dim typType As cls_TMS_TyreType = Nothing

        Dim typTyre As cls_TMS_Tyre = SaveTyre(typConnection, typType)

        Assert.Equal("295-80", typTyre._TypeCode)
        Assert.Equal("BRIDGE", typTyre._TyreManufacturer)
        Assert.Equal(650.0, typTyre.TotalCost)
        ' With 0 as the ID to skip, any tyre type holding the code counts; passing the type's own
        ' ID excludes its row, so nothing else is found.
        Assert.True(clsTyreType.IsExistTMS_TyreType("295-80", 0, typConnection))
        Assert.False(clsTyreType.IsExistTMS_TyreType("295-80", typType.ID, typConnection))
        ' Same rule for tyre numbers: the tyre's own ID excludes it from the check.
        Assert.True(clsTyre.IsExistTMS_Tyre("T0001", 0, typConnection))
        Assert.False(clsTyre.IsExistTMS_Tyre("T0001", typTyre.ID, typConnection))
        ' Kept at the depot, with a note.
        typTyre.CurrentLocationID = lDepotID
        typTyre.Notes = "Spare"
        ' After the update the tyre is read by ID, and _CurrentLocationDescription comes from the
        ' depot's name through CurrentLocationID.
        Assert.True(clsTyre.UpdateTMS_Tyre(typTyre, typConnection))
        typType.Description = "295/80 R22.5 steer"
        ' Changing the type's description shows up on the tyre through _TypeDescription, so that
        ' text is joined in on read and not copied onto the tyre row.
        Assert.True(clsTyreType.UpdateTMS_TyreType(typType, typConnection))
        Dim typRead As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
        Assert.Equal("Brisbane", typRead._CurrentLocationDescription)
        Assert.Equal("295/80 R22.5 steer", typRead._TypeDescription)
        Assert.Equal("Spare", typRead.Notes)
        Dim lID As Long
        ' GetDetails searches by code (eSearchField.Code) and returns the match's ID through the
        ' ByRef lID; the three empty strings are the other search values, left unused here.
        Assert.True(New clsTyre().GetDetails(lID, "T0001", "", "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(typTyre.ID, lID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TyreTakenOffAVehicleAddsTheKilometresItRanAndIsRotatedToAnotherPosition()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typType As cls_TMS_TyreType = Nothing
        Dim typTyre As cls_TMS_Tyre = SaveTyre(typConnection, typType)
        ' The truck is inserted directly into Fleet; only the fleet number and registration are
        ' needed for the movement.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T001', 'ABC123')"))
        Dim lTruckID As Long = typConnection.dbcConnector.Identity
        ' Fitted to the truck at 120000 km, position 3.
        Assert.True(clsTyreMovement.InsertTMS_TyreMovement(New cls_TMS_TyreMovement With {.TyreID = typTyre.ID, .FleetID = lTruckID, .DateIn = #3/2/2026 08:00#, .ActualOdomStart = 120000, .IndicatedOdomStart = 120000,
                                                                                          .TreadDepthStart = 22, .TreadDepthCurrent = 22, .CurrentPosition = 3}, typConnection))
        Dim typOn As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
        Assert.Equal(lTruckID, typOn.CurrentFleetID)
        Assert.Equal("T001", typOn._CurrentFleetCode)
        Assert.Equal(3, typOn.CurrentPosition)

        ' Taken off at 125000 km and put back on at position 1.
        Dim typOff As cls_TMS_TyreMovement = clsTyreMovement.GetTMS_TyreMovement(typTyre.ID, lTruckID, typConnection)
        Assert.Equal(120000, typOff.ActualOdomStart)
        ' Closing the movement means setting the time out, the last odometer readings, the tread
        ' depth at removal and Completed = Yes on the same object.
        typOff.DateOut = #3/20/2026 17:00#
        typOff.ActualOdomLast = 125000
        typOff.IndicatedOdomLast = 125000
        typOff.TreadDepthCurrent = 18
        typOff.Completed = YesNoType.Yes
        ' The new movement records where the tyre came from (PreviousFleetID, PreviousPosition) so
        ' the tyre can show its previous position after the rotation.
        Dim typNext As New cls_TMS_TyreMovement With {.TyreID = typTyre.ID, .FleetID = lTruckID, .DateIn = #3/20/2026 17:30#, .ActualOdomStart = 125000, .IndicatedOdomStart = 125000,
                                                      .TreadDepthStart = 18, .TreadDepthCurrent = 18, .CurrentPosition = 1, .PreviousFleetID = lTruckID, .PreviousPosition = 3}
        ' Both movements go in one call: the closed one first, then the new one.
        Assert.True(clsTyreMovement.RotateTyre({typOff, typNext}, typConnection))

        Dim typRead As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
        ' Distance run is last minus start on the closed movement: 125000 − 120000 = 5000, added
        ' both to the case's total and to the current tread's kilometres.
        Assert.Equal(5000, typRead.CaseAccumulatedKms)
        Assert.Equal(5000, typRead.RetreadActualKms)
        Assert.Equal(1, typRead.CurrentPosition)
        Assert.Equal(3, typRead.PreviousPosition)
        ' The tyre's tread depth follows the new movement's starting depth of 18.
        Assert.Equal(18, typRead.CurrentTreadDepth)
        Assert.Equal(YesNoType.Yes, clsTyreMovement.GetTMS_TyreMovement(typOff.ID, typConnection).Completed)
        Assert.Equal(typNext.ID, clsTyreMovement.GetTMS_TyreMovement(typTyre.ID, lTruckID, typConnection).ID)
        ' Each movement keeps the truck's odometer reading: on, off and on again.
        Assert.Equal(3, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_OdometerReading] WHERE [FleetID] = " & lTruckID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RetreadRepairRenewsTheTreadLifeAndCancellingItGivesItBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The Shared lists are cleared first so that Initialise loads this database's repair
        ' statuses, and StatusID_Entered and the other IDs match this database.
        ForgetCachedLists()
        Try
            ' Initialise must run before the StatusID_* properties are read below.
            clsTyreRepairStatusVar.Initialise(typConnection)
            Dim typType As cls_TMS_TyreType = Nothing
            Dim typTyre As cls_TMS_Tyre = SaveTyre(typConnection, typType)
            ' A patch waits at the repairer; a retread comes back done, after 42000 km on the first tread.
            Assert.True(clsTyreRepairs.InsertTMS_TyreRepairs(New cls_TMS_TyreRepairs With {.RepairType = eTyreRepairType.Patch, .TyreID = typTyre.ID, .RepairDate = #4/1/2026#, .RepairCost = 40,
                                                                                           .StatusID = clsTyreRepairStatusVar.StatusID_Entered}, typConnection))
            ' Only the retread, saved as Repaired, changes the tyre; the patch stays Entered and
            ' leaves the tread figures alone.
            Assert.True(clsTyreRepairs.InsertTMS_TyreRepairs(New cls_TMS_TyreRepairs With {.RepairType = eTyreRepairType.Retread, .TyreID = typTyre.ID, .RepairDate = #4/2/2026#, .RepairCost = 300, .OtherCost = 25,
                                                                                           .RetreadKms = 42000, .StatusID = clsTyreRepairStatusVar.StatusID_Repaired}, typConnection))

            Dim typRetreaded As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
            ' One retread is counted, and the tread target becomes the type's ProposedRetreadKMs
            ' of 80000 instead of the new-tyre 100000.
            Assert.Equal(1, typRetreaded.CaseActualRetreads)
            Assert.Equal(80000, typRetreaded.RetreadProposedKms)
            ' The total covers every repair on the tyre whatever its status, including OtherCost:
            ' 40 + 300 + 25 = 365.
            Assert.Equal(365D, clsTyreRepairs.GetTotalRepairCost(typTyre.ID, typConnection))
            Assert.True(clsTyreRepairs.IsExist_TyreRepair(typTyre.ID, typConnection))
            Assert.False(clsTyreRepairs.IsExist_TyreRepair(typTyre.ID, typConnection, 0, eTyreRepairType.Retread))
            Dim typRepair As cls_TMS_TyreRepairs = clsTyreRepairs.GetTMS_TyreRepairs(" WHERE [RepairType] = " & CInt(eTyreRepairType.Retread), typConnection)
            ' Repair numbers run across repairs: the patch saved first took TR0001, so the retread
            ' is TR0002.
            Assert.Equal("TR0002", typRepair.RepairNo)
            ' GetEnumValue maps the stored status ID back to its enum member, the reverse of
            ' StatusID_Repaired.
            Assert.Equal(eTyreRepairStatus.Repaired, clsTyreRepairStatusVar.GetEnumValue(typRepair.StatusID, typConnection))

            ' Cancelled, the retread is taken off the count and the tyre takes back its first tread's distance and target.
            typRepair.StatusID = clsTyreRepairStatusVar.StatusID_Cancelled
            ' Saving the repair with the Cancelled status is what undoes its effect on the tyre;
            ' the row itself stays.
            Assert.True(clsTyreRepairs.UpdateTMS_TyreRepairs(typRepair, typConnection))

            Dim typRead As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
            Assert.Equal(0, typRead.CaseActualRetreads)
            ' The tyre's current tread distance is set back to the repair's RetreadKms, 42000, the
            ' distance recorded for the tread the retread replaced.
            Assert.Equal(42000, typRead.RetreadActualKms)
            ' The target goes back to the new-tyre figure of 100000 from the type.
            Assert.Equal(100000, typRead.RetreadProposedKms)
            ' GetValue with ReturnTypes.Code gives the parameter code of a status enum.
            Assert.Equal("CANCELLED", clsTyreRepairStatusVar.GetValue(eTyreRepairStatus.Cancelled, ManageParameters.ReturnTypes.Code, typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ' Cleared again in Finally so a later test in the same process does not get this
            ' database's status view, even if an assertion failed.
            ForgetCachedLists()
        End Try
    End Sub

    <Fact>
    Public Sub RetreadRepairSavedAsCompletedGivesTheTreadBackWhenCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ForgetCachedLists()
        Try
            ' The lists were cleared just above, so this loads the statuses from this test's
            ' database.
            clsTyreRepairStatusVar.Initialise(typConnection)
            Dim typType As cls_TMS_TyreType = Nothing
            Dim typTyre As cls_TMS_Tyre = SaveTyre(typConnection, typType)
            ' Completed is the second status, besides Repaired, that counts a retread at once.
            Assert.True(clsTyreRepairs.InsertTMS_TyreRepairs(New cls_TMS_TyreRepairs With {.RepairType = eTyreRepairType.Retread, .TyreID = typTyre.ID, .RepairDate = #4/2/2026#, .RepairCost = 300,
                                                                                           .RetreadKms = 42000, .StatusID = clsTyreRepairStatusVar.StatusID_Completed}, typConnection))
            ' Saved as Completed, the retread is counted immediately, just as with Repaired.
            Assert.Equal(1, clsTyre.GetTMS_Tyre(typTyre.ID, typConnection).CaseActualRetreads)

            Dim typRepair As cls_TMS_TyreRepairs = clsTyreRepairs.GetTMS_TyreRepairs(" WHERE [RepairType] = " & CInt(eTyreRepairType.Retread), typConnection)
            typRepair.StatusID = clsTyreRepairStatusVar.StatusID_Cancelled
            ' Cancelling from Completed gives back the count and the new-tyre target, as it does
            ' from Repaired.
            Assert.True(clsTyreRepairs.UpdateTMS_TyreRepairs(typRepair, typConnection))

            Dim typRead As cls_TMS_Tyre = clsTyre.GetTMS_Tyre(typTyre.ID, typConnection)
            Assert.Equal(0, typRead.CaseActualRetreads)
            Assert.Equal(100000, typRead.RetreadProposedKms)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetCachedLists()
        End Try
    End Sub

    ''' <summary>The status lists keep their rows in a Shared view loaded from the first database a process uses; each test has a database of its own.</summary>
    Private Shared Sub ForgetCachedLists()
        ' Each of these four classes keeps its rows in a private Shared _dtvView; setting it to
        ' Nothing makes the next call load again from the connection it is given.
        For Each typType As Type In {GetType(clsFatigueReasonVar), GetType(clsTripPlanBreakTypeVar), GetType(clsVehicleStatusVar), GetType(clsWorkDiaryStatusVar)}
            ' The fields are found by name through reflection, so renaming one makes GetField
            ' return Nothing and SetValue then throws a NullReferenceException at run time, not at
            ' compile time.
            typType.GetField("_dtvView", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        ' The tyre repair status list keeps a loaded flag as well as its view; both are reset so
        ' that Initialise reads the database again.
        GetType(clsTyreRepairStatusVar).GetField("_bInitialised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        GetType(clsTyreRepairStatusVar).GetField("dtvDataview", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub StatusListsOfFleetAndDiariesGiveTheirRowsBothWays()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The lists are kept for the process from the first database that read them.
        ForgetCachedLists()
        Try
            ' IDs are taken from the parameter table by enum value, to compare with what each Var
            ' class returns from its own cached view.
            Dim lBreachID As Long = clsParamVar.GetID(typConnection, "FATIGUE_REASON", eFatigueReason.OverMaxWorkHours, ManageParameters.ReturnTypes.NumField1)
            Dim lNightRestID As Long = clsParamVar.GetID(typConnection, "TRIP_PLAN_BREAK_TYPE", eTripPlanBreakType.NightRest, ManageParameters.ReturnTypes.NumField1)
            Dim lAvailableID As Long = clsParamVar.GetID(typConnection, "VEHICLE_STATUS", eFleetStatus.Available, ManageParameters.ReturnTypes.NumField1)
            Dim lFinalisedID As Long = clsParamVar.GetID(typConnection, "WORK_DIARY_STATUS", eWorkDiaryStatus.Finalised, ManageParameters.ReturnTypes.NumField1)

            ' GetValue with ReturnTypes.Code gives the parameter code; GetEnumValue on the next
            ' line maps an ID back to the enum.
            Assert.Equal("OVERMAXWORKHOURS", clsFatigueReasonVar.GetValue(eFatigueReason.OverMaxWorkHours, typConnection, ManageParameters.ReturnTypes.Code))
            Assert.Equal(eFatigueReason.OverMaxWorkHours, clsFatigueReasonVar.GetEnumValue(lBreachID, typConnection))
            ' With ReturnTypes.ID, GetValue returns the ID as a string, so the expected value is
            ' passed through CStr.
            Assert.Equal(CStr(lNightRestID), clsTripPlanBreakTypeVar.GetValue(eTripPlanBreakType.NightRest, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal(eTripPlanBreakType.NightRest, clsTripPlanBreakTypeVar.GetEnumValue(lNightRestID, typConnection))
            ' Called without a return type, the vehicle status list returns the ID as a string as
            ' well.
            Assert.Equal(CStr(lAvailableID), clsVehicleStatusVar.GetValue(eFleetStatus.Available, typConnection))
            Assert.Equal(CStr(lFinalisedID), clsWorkDiaryStatusVar.GetValue(eWorkDiaryStatus.Finalised, typConnection, ManageParameters.ReturnTypes.ID))
            Assert.Equal(eWorkDiaryStatus.Finalised, clsWorkDiaryStatusVar.GetEnumValue(lFinalisedID, typConnection))
            ' This status list is built as an instance with the connection, not through Shared
            ' members, and is not among the cached lists cleared above.
            Assert.Equal("CREATED", New clsWELNEVIKRegisterStatusVar(typConnection).GetValue(eWELNEVIKRegisterStatus.Created, ManageParameters.ReturnTypes.Code, typConnection))
            ' A status the list lacks gives nothing.
            Assert.Equal("", clsVehicleStatusVar.GetValue(CType(5, eFleetStatus), typConnection))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            ForgetCachedLists()
        End Try
    End Sub

    <Fact>
    Public Sub FatigueSetupIsKeptAsOneRow()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The first save has no ID, so it inserts the single setup row; night-work hours are held
        ' as times of day.
        Assert.True(clsFatigueSetup.Save_TMS_FatigueSetup(New cls_TMS_FatigueSetup With {.LongHoursBaseFigure = 12, .TimeBeforeRest = 5.25D, .StartNightWorkHour = #12:00:00 AM#, .FinishNightWorkHour = #6:00:00 AM#}, typConnection))

        ' Read with no clause, the call returns the setup row, since the table holds just one.
        Dim typSetup As cls_TMS_FatigueSetup = clsFatigueSetup.GetTMS_FatigueSetup("", typConnection)
        Assert.Equal(12, typSetup.LongHoursBaseFigure)
        Assert.Equal(6, typSetup.FinishNightWorkHour.Hour)
        typSetup.LongHoursBaseFigure = 14
        Assert.True(clsFatigueSetup.Save_TMS_FatigueSetup(typSetup, typConnection))

        Assert.Equal(14, clsFatigueSetup.GetTMS_FatigueSetup(typSetup.ID, typConnection).LongHoursBaseFigure)
        ' The save leaves the object's other values as they were, with the fractional hours
        ' intact.
        Assert.Equal(5.25D, typSetup.TimeBeforeRest)
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [TMS_FatigueSetup]").Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DriverAndVehicleKeepTheirNamesPerLanguageAndTheDriverItsFleetGroups()
        ' This connection comes from the transport tests and has automatic geocoding switched off,
        ' as the driver carries address data.
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' The fleet groups are parameters whose NumField1 holds 11 and 12; a GPS driver row's
        ' FleetID is matched against it, which is how FleetID 12 reads back as the SOUTH group.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FLEET_GROUP', 'NORTH', 'North', 11), ('FLEET_GROUP', 'SOUTH', 'South', 12)"))
        Dim typDriver As New cls_TMS_Driver With {.EmployeeNo = "E042", .Name = "Sam Jones", .FirstName = "Sam", .Surname = "Jones"}
        typDriver.DriverFleetGroups.Add(New cls_TMS_GPSDriver With {.GPSDriverID = 501, .FleetID = 11})
        ' InsertDriver saves the driver together with its fleet group rows.
        Assert.True(clsDriver.InsertDriver(typDriver, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [AccessoryEquipment]) VALUES ('T001', 'ABC123', 'Tail lift')"))
        Dim typFleet As cls_Fleet = clsFleet.GetFleet(typConnection.dbcConnector.Identity, typConnection)

        ' The system works in several languages; edited in a second one, the driver moves to the south group under a name of its own there.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        Dim typEdit As cls_TMS_Driver = clsDriver.GetTMS_Driver(typDriver.ID, typConnection)
        typEdit.Name = "Samuel Jones"
        typEdit.DriverFleetGroups = New List(Of cls_TMS_GPSDriver) From {New cls_TMS_GPSDriver With {.GPSDriverID = 502, .FleetID = 12}}
        Assert.True(clsDriver.UpdateDriver(typEdit, typConnection))
        typFleet.AccessoryEquipment = "Hayon"
        ' The fleet's accessory text behaves the same way: the language 2 text does not replace
        ' the language 1 one.
        Assert.True(clsFleet.UpdateFleet(typFleet, typConnection))

        Assert.Equal("Samuel Jones", clsDriver.GetTMS_Driver(typDriver.ID, typConnection).Name)
        Assert.Equal("Hayon", clsFleet.GetFleet(typFleet.ID, typConnection).AccessoryEquipment)
        ' GetGPSDrivers returns a DataSet whose rows include the group's code from the joined
        ' FLEET_GROUP parameter.
        Dim rowGroup As DataRow = Assert.Single(clsGPSDriver.GetGPSDrivers(typDriver.ID, typConnection).Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal("SOUTH", rowGroup("FleetGroupCode").ToString)
        Assert.Equal(502L, CLng(rowGroup("GPSDriverID")))
        ' Switching back to the first language reads the original names and text again.
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        Assert.Equal("Sam Jones", clsDriver.GetTMS_Driver(typDriver.ID, typConnection).Name)
        Assert.Equal("Tail lift", clsFleet.GetFleet(typFleet.ID, typConnection).AccessoryEquipment)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADriverSavedTwiceInASecondLanguageKeepsItsNamesAndTakesTheOneChanged()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typDriver As New cls_TMS_Driver With {.EmployeeNo = "E042", .Name = "Sam Jones", .FirstName = "Sam", .Surname = "Jones"}
        Assert.True(clsDriver.InsertDriver(typDriver, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")
        typConnection.chlHandler.Language.CurrentLanguageID = 2

        ' The first save in the second language gives the driver a row of its own there; the second reads the driver through it.
        Dim typEdit As cls_TMS_Driver = clsDriver.GetTMS_Driver(typDriver.ID, typConnection)
        typEdit.Name = "Samuel Jones"
        ' The first update in language 2 creates that language's row for the driver.
        Assert.True(clsDriver.UpdateDriver(typEdit, typConnection))
        ' Reading again before the second edit makes that edit start from the language 2 row just
        ' created.
        typEdit = clsDriver.GetTMS_Driver(typDriver.ID, typConnection)
        typEdit.FirstName = "Samuel"
        Assert.True(clsDriver.UpdateDriver(typEdit, typConnection))

        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' Back in the first language, the surname is unchanged while the first name edited in
        ' language 2 shows here too.
        Dim typRead As cls_TMS_Driver = clsDriver.GetTMS_Driver(typDriver.ID, typConnection)
        Assert.Equal("Jones", typRead.Surname)
        Assert.Equal("Samuel", typRead.FirstName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorKeepsItsDeliveryChargeAccountsAndDropsTheOnesTakenOff()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores", .Active = 1}
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        ' Re-read after the insert so the debtor carries its stored ID and the lists filled on
        ' read, before the charge accounts are added.
        typDebtor = clsDebtor.GetDebtor(typDebtor.ID, typConnection)
        ' Both accounts point at the debtor through ReferenceTypeEnum and ReferenceID; the second
        ' one calculates against a different account (40).
        typDebtor._typDeliveryChargeAccounts.Add(New cls_DeliveryChargeAccount With {.ReferenceTypeEnum = enumDeliveryChargeReferenceType.Debtor, .ReferenceID = typDebtor.ID, .ChargeAccountID = 31, .CalculateAccountID = 31})
        typDebtor._typDeliveryChargeAccounts.Add(New cls_DeliveryChargeAccount With {.ReferenceTypeEnum = enumDeliveryChargeReferenceType.Debtor, .ReferenceID = typDebtor.ID, .ChargeAccountID = 32, .CalculateAccountID = 40})
        ' SaveDebtor in NormalMode writes the debtor's charge account list along with the debtor.
        Assert.True(clsDebtor.SaveDebtor(typDebtor, ICS_Enums.enumFormOpeningMode.NormalMode, typConnection))

        ' The list is read again as the screen reads it; the first account is taken off and the second charged to itself.
        Dim colDebtor As New Hashtable From {{"@DebtorID", typDebtor.ID}}
        ' Ordered by ChargeAccountID, so row 0 is account 31 and row 1 is account 32.
        Dim dtAccounts As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [ChargeAccountID], [CalculateAccountID] FROM [DeliveryChargeAccount] WHERE [ReferenceID] = @DebtorID ORDER BY [ChargeAccountID]", colDebtor)
        Assert.Equal(2, dtAccounts.Rows.Count)
        ' Rebuilt from the rows with their IDs, so the save updates the existing rows instead of
        ' inserting new ones; CalculateAccountID is set to ChargeAccountID, so 32 now calculates
        ' against itself.
        typDebtor._typDeliveryChargeAccounts = dtAccounts.Rows.Cast(Of DataRow).Select(Function(r) New cls_DeliveryChargeAccount With {.ID = CLng(r("ID")), .ReferenceTypeEnum = enumDeliveryChargeReferenceType.Debtor, .ReferenceID = typDebtor.ID,
                                                                                                                                  .ChargeAccountID = CLng(r("ChargeAccountID")), .CalculateAccountID = CLng(r("ChargeAccountID"))}).ToList
        ' IsDeleted = 1 on a row that has an ID makes the save remove that row.
        typDebtor._typDeliveryChargeAccounts(0).IsDeleted = 1
        Assert.True(clsDebtor.SaveDebtor(typDebtor, ICS_Enums.enumFormOpeningMode.NormalMode, typConnection))

        ' One row is left: account 32, now calculating to 32, still marked as belonging to a
        ' debtor.
        Dim rowKept As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ChargeAccountID], [CalculateAccountID], [ReferenceTypeEnum] FROM [DeliveryChargeAccount] WHERE [ReferenceID] = @DebtorID", colDebtor).Rows.Cast(Of DataRow))
        Assert.Equal(32L, CLng(rowKept("ChargeAccountID")))
        Assert.Equal(32L, CLng(rowKept("CalculateAccountID")))
        Assert.Equal(CLng(enumDeliveryChargeReferenceType.Debtor), CLng(rowKept("ReferenceTypeEnum")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorsDefaultDeliveryChargeAccountStaysTheDefaultWhenSavedAndSavedAgain()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores", .Active = 1}
        Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        typDebtor = clsDebtor.GetDebtor(typDebtor.ID, typConnection)
        ' Default = 1 marks this account as the debtor's default.
        typDebtor._typDeliveryChargeAccounts.Add(New cls_DeliveryChargeAccount With {.ReferenceTypeEnum = enumDeliveryChargeReferenceType.Debtor, .ReferenceID = typDebtor.ID, .ChargeAccountID = 31, .CalculateAccountID = 31, .Default = 1})
        Assert.True(clsDebtor.SaveDebtor(typDebtor, ICS_Enums.enumFormOpeningMode.NormalMode, typConnection))
        Dim colDebtor As New Hashtable From {{"@DebtorID", typDebtor.ID}}
        Dim rowAccount As DataRow = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [ID], [Default] FROM [DeliveryChargeAccount] WHERE [ReferenceID] = @DebtorID", colDebtor).Rows.Cast(Of DataRow))
        ' The default flag is stored as given on the first save.
        Assert.Equal(1L, CLng(rowAccount("Default")))

        ' Saved again as the screen reads it, with its ID, the account is updated and stays the default.
        typDebtor._typDeliveryChargeAccounts = New List(Of cls_DeliveryChargeAccount) From {New cls_DeliveryChargeAccount With {.ID = CLng(rowAccount("ID")), .ReferenceTypeEnum = enumDeliveryChargeReferenceType.Debtor,
            .ReferenceID = typDebtor.ID, .ChargeAccountID = 31, .CalculateAccountID = 32, .Default = CInt(rowAccount("Default"))}}
        Assert.True(clsDebtor.SaveDebtor(typDebtor, ICS_Enums.enumFormOpeningMode.NormalMode, typConnection))
        ' Still a single row, so the second save updated it; the calculate account changed and the
        ' default stayed.
        rowAccount = Assert.Single(typConnection.dbcConnector.GetDataTable("SELECT [CalculateAccountID], [Default] FROM [DeliveryChargeAccount] WHERE [ReferenceID] = @DebtorID", colDebtor).Rows.Cast(Of DataRow))
        Assert.Equal(32L, CLng(rowAccount("CalculateAccountID")))
        Assert.Equal(1L, CLng(rowAccount("Default")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportBuilderIsChangedWithItsFieldsAndAFormOverrideIsFoundForItsReport()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "Customer", .FieldAlias = "Customer", .FieldOrder = 2})
        ' The builder is saved with its views and fields.
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))

        ' The order number is renamed, the customer taken off and the date added.
        Dim typEdit As cls_DWZ_Builder = clsDWZ_Builder.GetDWZBuilder(typBuilder.ID, typConnection)
        ' The builder is edited as read back, so the kept field carries its stored ID while the
        ' added one has none.
        typEdit.Fields.Single(Function(f) f.Name = "OrderNo").FieldAlias = "Order number"
        typEdit.Fields.RemoveAll(Function(f) f.Name = "Customer")
        typEdit.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderDate", .FieldAlias = "Date", .FieldOrder = 3})
        ' The update brings the field rows in line with the list: the kept field is renamed, the
        ' removed one is deleted and the new one inserted.
        Assert.True(clsDWZ_Builder.UpdateDWZBuilder(typEdit, typConnection))

        Dim typRead As cls_DWZ_Builder = clsDWZ_Builder.GetDWZBuilder(typBuilder.ID, typConnection)
        Assert.Equal({"Order number", "Date"}, typRead.Fields.OrderBy(Function(f) f.FieldOrder).Select(Function(f) f.FieldAlias).ToArray)
        Assert.Equal("S", Assert.Single(typRead.Views).ViewAlias)
        ' Read straight from the field table with a clause that includes an ORDER BY, only the two
        ' remaining fields are found.
        Assert.Equal({"Date", "Order number"}, clsDWZ_Builder_Field.GetDWZ_Builder_FieldList(" WHERE [DWZBuilderID] = " & typBuilder.ID & " ORDER BY [FieldAlias]", typConnection).Select(Function(f) f.FieldAlias).ToArray)

        ' An active override of report item 7 is found as the forms printing looks for it, and can be switched off.
        Assert.True(clsDWZ_FormsOverride.InsertDWZ_FormsOverride(New cls_DWZ_FormsOverride With {.ReportItemID = 7, .OverrideID = 3, .DWZFormID = 12, .Notes = "Own invoice layout"}, typConnection))
        ' The clause is the same filter that looks for an active override of a report item; the
        ' first override found is returned.
        Dim typOverride As cls_DWZ_FormsOverride = clsDWZ_FormsOverride.GetDWZ_FormsOverride(" WHERE Active = 1 AND ReportItemID = 7", typConnection)
        Assert.Equal(12L, typOverride.DWZFormID)
        typOverride.Active = YesNoType.No
        Assert.True(clsDWZ_FormsOverride.UpdateDWZ_FormsOverride(typOverride, typConnection))
        ' Once inactive, the filter finds nothing and the call returns an empty object with ID 0
        ' rather than Nothing.
        Assert.Equal(0L, clsDWZ_FormsOverride.GetDWZ_FormsOverride(" WHERE Active = 1 AND ReportItemID = 7", typConnection).ID)
        ' Read by ID, the inactive override is still there with its notes, so switching it off
        ' keeps the row.
        Assert.Equal("Own invoice layout", clsDWZ_FormsOverride.GetDWZ_FormsOverride(typOverride.ID, typConnection).Notes)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportKeepsItsColumnsByNameWhenSavedAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' A report needs its builder's ID and a task schedule of the data wizard report type when
        ' it is inserted.
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        For Each sName As String In {"OrderNo", "Customer", "Total"}
            typReport.DWZReportColumns.Add(New cls_DWZ_Report_Column With {.ColumnName = sName, .ColumnWidth = 80})
        Next
        ' The columns are saved as a list for the report, apart from the report insert.
        Assert.True(clsDWZ_Report_Column.InsertDWZ_Report_Column_List(typReport, typConnection))
        ' The ID of the order number column is kept, to show that the second save updates that row
        ' instead of replacing it.
        Dim lOrderColumnID As Long = clsDWZ_Report_Column.GetDWZ_Report_Column(" WHERE [ColumnName] = 'OrderNo'", typConnection).ID

        ' Saved again with the order number widened and a date in place of the customer and total.
        typReport.DWZReportColumns = New List(Of cls_DWZ_Report_Column) From {New cls_DWZ_Report_Column With {.ColumnName = "OrderNo", .ColumnWidth = 120}, New cls_DWZ_Report_Column With {.ColumnName = "OrderDate", .ColumnWidth = 90}}
        ' Saving the list again matches columns by name: OrderNo is updated in place, OrderDate is
        ' inserted, and Customer and Total, no longer listed, are deleted.
        Assert.True(clsDWZ_Report_Column.InsertDWZ_Report_Column_List(typReport, typConnection))

        Dim typRead As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(typReport.ID, typConnection)
        Assert.Equal({"OrderDate", "OrderNo"}, typRead.DWZReportColumns.Select(Function(c) c.ColumnName).OrderBy(Function(n) n).ToArray)
        Dim typOrder As cls_DWZ_Report_Column = clsDWZ_Report_Column.GetDWZ_Report_Column(lOrderColumnID, typConnection)
        ' Same ID as before, now with the new width of 120.
        Assert.Equal(120, typOrder.ColumnWidth)
        Assert.True(clsDWZ_Report_Column.IsExist_DWZ_Report_Column("OrderDate", typConnection))
        ' The existence check by name finds no dropped column left in the table.
        Assert.False(clsDWZ_Report_Column.IsExist_DWZ_Report_Column("Customer", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormsOfAReportAreListedExportedToAFileAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Saving a form writes its layout through an OleDb connection, which the stand-in has not; the form rows are seeded.
        For Each sName As String In {"Invoice", "Delivery docket"}
            ' Each seeded form belongs to report 5 and is active, with an empty design filter.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [DWZ_Form] ([Name], [Description], [Code], [DWZReportID], [TypeID], [ReportItemID], [Active], [DesignFilterString]) VALUES (@Name, @Name, @Name, 5, 1, 9, 1, '')", New Hashtable From {{"@Name", sName}}))
        Next
        ' The form class works as an instance holding the connection, so its methods take no
        ' connection argument.
        Dim clsForm As New clsDWZ_Form(typConnection)

        ' GetForms_Lite takes a WHERE clause and returns both forms of the report.
        Dim lstForms As List(Of cls_DWZ_Form) = clsForm.GetForms_Lite(" WHERE DWZReportID IN (5) ")
        Assert.Equal({"Delivery docket", "Invoice"}, lstForms.Select(Function(f) f.Name).OrderBy(Function(n) n).ToArray)
        Dim typInvoice As cls_DWZ_Form = clsForm.GetDWZ_Form(" WHERE [Name] = 'Invoice'", True)
        Assert.Equal(5L, typInvoice.DWZReportID)
        ' With 0 as the ID to skip, any form with the name counts; with the form's own ID it is
        ' excluded, giving False.
        Assert.True(clsForm.IsExist_DWZ_Form("Invoice", 0, 1))
        Assert.False(clsForm.IsExist_DWZ_Form("Invoice", typInvoice.ID, 1))
        Dim lID As Long
        ' GetDetails looks a form up by its code and returns its ID through the ByRef argument, as
        ' it does for tyres.
        Assert.True(clsForm.GetDetails(lID, "Invoice", "", "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))
        Assert.Equal(typInvoice.ID, lID)

        ' Exported beside its layout file and read back.
        Dim sFile As String = clsForm.BuildXMLFileName(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".repx"))
        Try
            Assert.True(clsForm.SaveDWZFormToXMLFile(sFile, typInvoice))
            Dim typImported As cls_DWZ_Form = Nothing
            ' Loading the file rebuilds a form object with its name and report item as exported.
            Assert.True(clsForm.LoadDWZFormFromXMLFile(sFile, typImported))
            Assert.Equal("Invoice", typImported.Name)
            Assert.Equal(9L, typImported.ReportItemID)
        Finally
            ' The file is removed in Finally so a failed assertion does not leave it in the temp
            ' folder.
            IO.File.Delete(sFile)
        End Try

        ' DeleteForm removes the form by ID; only the other form of the report is left.
        Assert.True(clsForm.DeleteForm(typInvoice.ID))
        Assert.Equal({"Delivery docket"}, clsForm.GetForms_Lite(" WHERE DWZReportID IN (5) ").Select(Function(f) f.Name).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FormGivesTheQueryOfItsDataSource()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typForm As New cls_DWZ_Form With {.DataSourceName = "Sales", ._eDataSourceType = enumDWZInputDataSourceType.SQLView}

        ' For a SQL view data source, the query name is the data source name as given.
        Assert.Equal("Sales", typForm.GenerateQueryName(typConnection))
        ' The full query is the select, where and order by parts joined, in that order.
        Dim sSQL As String = typForm.GenerateSelect(typConnection, True, "", 10) & typForm.GenerateWhere(typConnection) & typForm.GenerateOrderBy(typConnection)
        ' The view name gets the _iv prefix in the FROM clause.
        Assert.Contains("FROM [_ivSales]", sSQL)
        ' The query runs on the database's sales view.
        Assert.NotNull(typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Columns("NaturalDisplayOrder"))

        ' A form over a report builder takes the builder's own query.
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Company", .Description = "Company details"}
        ' The first and only view joins nothing, so its JoinType is None.
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "_ivCompanyInfo", .ViewAlias = "C", .ViewOrder = 1, .JoinType = cls_DWZ_Builder_View.eJoinType.None})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "Name", .FieldAlias = "Company", .FieldOrder = 1})
        ' A virtual field typed as the spreadsheet import names its type.
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "Copies", .FieldAlias = "Copies", .FieldOrder = 2, .IsVirtual = YesNoType.Yes, .VirtualString = "1 + 1",
                                                              .SqlDataType = clsDWZ_Builder_Field.GetSQLDataTypeFromOverallType("Integer", typConnection)})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The form is built over the builder as read back, with its views and stored field types.
        Dim typOverBuilder As New cls_DWZ_Form With {._DWZBuilder = clsDWZ_Builder.GetDWZBuilder(typBuilder.ID, typConnection), ._eDataSourceType = enumDWZInputDataSourceType.DWZBuilder}
        ' Over a builder, the query name is the builder's name, not a data source name.
        Assert.Equal("Company", typOverBuilder.GenerateQueryName(typConnection))
        Dim sBuilderSQL As String = typOverBuilder.GenerateSelect(typConnection, False) & typOverBuilder.GenerateWhere(typConnection) & typOverBuilder.GenerateOrderBy(typConnection)
        Assert.NotNull(typConnection.dbcConnector.GetDataSet(sBuilderSQL).Tables(0).Columns("Company"))
        ' The virtual field's expression is cast to the SQL type looked up for "Integer", which
        ' here is BIGINT, and aliased by its FieldAlias.
        Assert.Contains("CAST(1 + 1 AS BIGINT) AS [Copies]", sBuilderSQL)
        ' From that SQL type the field's overall data type works out as Number.
        Assert.Equal(cls_DWZ_Builder_Field.enumOverallDataType.Number, typOverBuilder._DWZBuilder.Fields.Single(Function(f) f.FieldAlias = "Copies").OverrallDataType(typConnection))
        typForm.Dispose(typConnection, True)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FleetLinkTakesAnotherTrailerWhenUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Three trucks: indexes 0 to 2 hold the IDs of T001 to T003.
        Dim arrFleetIDs(2) As Long
        For i As Integer = 0 To 2
            ' The fleet number, built as "T00" plus the loop index plus 1, is also used as the
            ' registration.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo], [WeightCapacity]) VALUES (@FleetNo, @FleetNo, 10000)", New Hashtable From {{"@FleetNo", "T00" & (i + 1)}}))
            arrFleetIDs(i) = typConnection.dbcConnector.Identity
        Next
        Dim typLink As New cls_FleetLink With {.Code = "BD1", .Description = "B-double one"}
        typLink.FleetLinkLines = {New cls_FleetLinkLine With {.FleetID = arrFleetIDs(0)}, New cls_FleetLinkLine With {.FleetID = arrFleetIDs(1)}}
        Assert.True(clsFleetLink.InsertFleetLink(typLink, typConnection))

        Dim typEdit As cls_FleetLink = clsFleetLink.GetFleetLink(typLink.ID, typConnection)
        ' The first line is kept as read, with its ID; the second is dropped and a line for the
        ' third truck is added without an ID.
        typEdit.FleetLinkLines = {typEdit.FleetLinkLines.Single(Function(l) l.FleetID = arrFleetIDs(0)), New cls_FleetLinkLine With {.FleetID = arrFleetIDs(2)}}
        ' The update deletes the line no longer listed and inserts the new one, leaving two lines.
        Assert.True(clsFleetLink.UpdateFleetLink(typEdit, typConnection))

        ' GetFleetNumbers joins the linked trucks' fleet numbers with a comma and a space.
        Assert.Equal("T001, T003", clsFleetLink.GetFleetNumbers(typLink.ID, typConnection))
        Assert.Equal(2, clsFleetLinkLine.GetLinesDataSet(typLink.ID, typConnection).Tables(0).Rows.Count)
        Dim typRead As cls_FleetLink = clsFleetLink.GetFleetLink(typLink.ID, typConnection, True)
        ' The lines are loaded into the link by a separate call to GetLines after the header is
        ' read.
        clsFleetLinkLine.GetLines(typRead, typConnection)
        Assert.Equal({arrFleetIDs(0), arrFleetIDs(2)}, typRead.FleetLinkLines.Select(Function(l) l.FleetID).OrderBy(Function(l) l).ToArray)
        ' GetFleetLinkLine takes a WHERE clause; here it finds the line added by the update.
        Assert.Equal(arrFleetIDs(2), clsFleetLinkLine.GetFleetLinkLine(" WHERE [FleetLinkID] = " & typLink.ID & " AND [FleetID] = " & arrFleetIDs(2), typConnection).FleetID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TimeZoneTakesTheNextSummerWhenUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSydney As New cls_TimeZone With {.Code = "NSW", .Description = "Sydney", .TimeZoneID = "AUS Eastern Standard Time", .Offset = 10, .DSTUsedFlag = YesNoType.Yes}
        ' A zone that uses daylight saving carries its periods in DSTDates and saves them with the
        ' zone.
        typSydney.DSTDates.Add(New cls_TimeZoneDSTDate With {.StartDate = #2025-10-05 02:00#, .EndDate = #2026-04-05 03:00#})
        Assert.True(clsTimeZone.InsertTimeZone(typSydney, typConnection))

        ' Read by its clause: the read by ID keeps each zone for the process, and other tests' databases give out the same IDs.
        Dim typEdit As cls_TimeZone = clsTimeZone.GetTimeZone(" WHERE [ID] = " & typSydney.ID, False, typConnection)
        ' The zone is edited as read back, so the earlier period keeps its ID and the added one
        ' has none.
        typEdit.DSTDates.Add(New cls_TimeZoneDSTDate With {.StartDate = #2026-10-04 02:00#, .EndDate = #2027-04-04 03:00#})
        ' The update keeps the existing period and inserts the new one, so the zone then has both
        ' start dates.
        Assert.True(clsTimeZone.UpdateTimeZone(typEdit, typConnection))

        Assert.Equal({#2025-10-05 02:00#, #2026-10-04 02:00#}, clsTimeZone.GetTimeZone(" WHERE [ID] = " & typSydney.ID, False, typConnection).DSTDates.Select(Function(d) d.StartDate).OrderBy(Function(d) d).ToArray)
        ' Date2SQL turns the date into SQL text for the clause; only the added period starts after
        ' it.
        Dim typSummer As cls_TimeZoneDSTDate = clsTimeZoneDSTDate.GetTimeZoneDSTDate(" WHERE [TimeZoneID] = " & typSydney.ID & " AND [StartDate] > " & typConnection.dbcConnector.Date2SQL(#2026-06-01#), typConnection)
        Assert.Equal(#2027-04-04 03:00#, typSummer.EndDate)
        ' Read by its own ID, the same period gives the same end date.
        Assert.Equal(#2027-04-04 03:00#, clsTimeZoneDSTDate.GetTimeZoneDSTDate(typSummer.ID, typConnection).EndDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TimeZonesFractionalOffsetIsSavedWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Offset 9.5 is a fractional number of hours, which makes the decimal separator matter
        ' when it is saved.
        Dim typAdelaide As New cls_TimeZone With {.Code = "SA", .Description = "Adelaide", .TimeZoneID = "Cen. Australia Standard Time", .Offset = 9.5}
        ' The culture is switched to German, which writes decimals with a comma, and put back in
        ' Finally so other tests on this thread are not affected.
        Dim ciCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsTimeZone.InsertTimeZone(typAdelaide, typConnection))
            typAdelaide.Offset = 10.5
            ' The update is saved under the same culture as the insert.
            Assert.True(clsTimeZone.UpdateTimeZone(typAdelaide, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ciCulture
        End Try

        ' Reading back 10.5 shows the offset went through both insert and update without depending
        ' on the thread's decimal separator.
        Assert.Equal(10.5, clsTimeZone.GetTimeZone(" WHERE [ID] = " & typAdelaide.ID, True, typConnection).Offset)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
