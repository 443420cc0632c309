Imports DBConnector

''' <summary>Transport's fleet family, the jobs reached from their own public calls: vehicles and drivers kept unique, a report designer's reports and builders removed, on the stand-in database.</summary>
Public Class FleetMoreJobsTests

    <Fact>
    Public Sub VehiclesAreKeptUniqueAndTakeTheirTypesAverageDistance()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typType As New cls_TMS_VehicleType With {.Code = "RIGID", .Description = "Rigid truck", .AverageDistance = 450}
        Assert.True(clsVehicleType.InsertTMS_VehicleType(typType, typConnection))
        Dim lTypeID As Long = typConnection.dbcConnector.Identity
        Dim typNew As New cls_Fleet With {.FleetNo = "T001", .RegistrationNo = "ABC123", .VehicleTypeID = lTypeID, .FleetGroupID = 11, .FleetVehicleNo = 7}
        Assert.True(clsFleet.InsertFleet(typNew, typConnection))
        Dim typRun As New cls_Fleet With {.FleetNo = "T002", .RegistrationNo = "XYZ789", .VehicleTypeID = lTypeID, .FleetGroupID = 11, .FleetVehicleNo = 8, .AverageKM = 300}
        Assert.True(clsFleet.InsertFleet(typRun, typConnection))

        ' A fleet number is taken unless it is the vehicle's own; a vehicle number only within its fleet group.
        Assert.True(clsFleet.IsExist_Fleet("T001", typConnection))
        Assert.False(clsFleet.IsExist_Fleet("T001", typConnection, typNew.ID))
        Assert.True(clsFleet.IsExist_FleetVehicleNo("7", 11, 0, typConnection))
        Assert.False(clsFleet.IsExist_FleetVehicleNo("7", 12, 0, typConnection))
        Assert.False(clsFleet.IsExist_FleetVehicleNo("7", 11, typNew.ID, typConnection))
        ' A new vehicle has run no distance of its own yet, so its type's average stands in.
        Assert.Equal(450.0, clsFleet.GetAverageDistance(typNew.ID, typConnection))
        Assert.Equal(300.0, clsFleet.GetAverageDistance(typRun.ID, typConnection))
        Assert.Equal({"T001", "T002"}, clsFleet.GetFleetList("WHERE ID IN (" & typNew.ID & "," & typRun.ID & ")", typConnection).Select(Function(f) f.FleetNo).OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DriversGPSIDIsKeptUniqueAmongActiveDriversAndTheirCategoryRead()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typActive As New cls_TMS_Driver With {.EmployeeNo = "E042", .Name = "Sam Jones", .FirstName = "Sam", .Surname = "Jones", .GPSDriverID = "G42", .CategoryID = 5}
        Assert.True(clsDriver.InsertDriver(typActive, typConnection))
        Dim typLeft As New cls_TMS_Driver With {.EmployeeNo = "E043", .Name = "Ann Lee", .FirstName = "Ann", .Surname = "Lee", .GPSDriverID = "G43", .Active = YesNoType.No}
        Assert.True(clsDriver.InsertDriver(typLeft, typConnection))

        Assert.Equal(5L, clsDriver.GetDriverCategoryID(typActive.ID, typConnection))
        Assert.True(clsDriver.IsExist_DriverID("G42", typConnection))
        Assert.False(clsDriver.IsExist_DriverID("G42", typConnection, typActive.ID))
        ' A driver who has left gives up the GPS ID.
        Assert.False(clsDriver.IsExist_DriverID("G43", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportAndItsBuilderAreFoundByNameAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))

        Assert.True(clsDWZ_Builder.IsExist_DWZBuilder("Sales", typConnection))
        Assert.False(clsDWZ_Builder.IsExist_DWZBuilder("Sales", typConnection, typBuilder.ID))
        Assert.True(clsDWZ_Report.IsExist_DWZReport("Open orders", typConnection))
        Assert.False(clsDWZ_Report.IsExist_DWZReport("Open orders", typConnection, typReport.ID))
        Assert.Equal("Open orders", Assert.Single(clsDWZ_Report.GetReports_Lite(" WHERE DWZBuilderID = " & typBuilder.ID, typConnection)).Name)

        Assert.True(clsDWZ_Report.DeleteReport(typReport.ID, typConnection))
        Assert.Empty(clsDWZ_Report.GetReports_Lite(" WHERE DWZBuilderID = " & typBuilder.ID, typConnection))
        Assert.True(clsDWZ_Builder.DeleteBuilder(typBuilder.ID, typConnection))
        Assert.False(clsDWZ_Builder.IsExist_DWZBuilder("Sales", typConnection))
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [DWZ_Builder_Field] WHERE [DWZBuilderID] = " & typBuilder.ID).Tables(0).Rows.Count)
        Assert.Equal(0, dbc.GetDataSet("SELECT [ID] FROM [DWZ_Builder_View] WHERE [DWZBuilderID] = " & typBuilder.ID).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub
End Class
