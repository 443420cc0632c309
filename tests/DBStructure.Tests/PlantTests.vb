' Saves plant records through their classes' insert or save methods, reads them back and checks
' the fields survive: chassis, floor plans, equipment with its picture and property lines,
' downtime and time cards. New IDs come either from the saved object or from the connector's
' Identity read straight after the insert. Where a code-existence check is tested, it finds the
' code when the excluded ID is 0 but not when the record's own ID is excluded, so a record being
' edited does not clash with itself. Each test ends by requiring an empty message history.
Imports DBConnector

''' <summary>The plant: chassis, floor plans, equipment with its properties, downtime and time cards, on the stand-in database.</summary>
Public Class PlantTests

    <Fact>
    Public Sub ChassisIsSavedAndFoundByItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typChassis As New cls_MFG_Chassis With {.Code = "CH-001", .Description = "Tandem chassis", .Awning = 1, .Active = 1, .Notes = "Galvanised"}

        ' Inserted, then updated, so the read below checks the new description while the notes set
        ' at insert remain.
        Assert.True(clsMFGChassis.InsertMFG_Chassis(typChassis, typConnection))
        typChassis.Description = "Tandem chassis, long"
        Assert.True(clsMFGChassis.UpdateMFG_Chassis(typChassis, typConnection))

        ' Looking the chassis up by its code gives back the inserted ID.
        Assert.Equal(typChassis.ID, clsMFGChassis.GetChassisID("CH-001", typConnection))
        Dim typRead As cls_MFG_Chassis = clsMFGChassis.GetMFG_Chassis(typChassis.ID, typConnection)
        Assert.Equal("Tandem chassis, long", typRead.Description)
        Assert.Equal("Galvanised", typRead.Notes)
        Assert.True(clsMFGChassis.IsExist_MFG_Chassis("CH-001", 0, typConnection))
        ' With the chassis's own ID excluded, its code no longer counts as existing.
        Assert.False(clsMFGChassis.IsExist_MFG_Chassis("CH-001", typChassis.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FloorPlanIsSavedAndFoundByItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typPlan As New cls_MFG_FloorPlan With {.Code = "FP-2", .Description = "Two berth", .SecondDescription = "Rear bed", .Active = 1}

        Assert.True(clsMFGFloorPlan.InsertMFG_FloorPlan(typPlan, typConnection))
        ' Identity is read before any other insert, so it is the floor plan's ID.
        Dim lPlanID As Long = typConnection.dbcConnector.Identity

        Dim typRead As cls_MFG_FloorPlan = clsMFGFloorPlan.GetMFG_FloorPlan(lPlanID, typConnection)
        Assert.Equal("Two berth", typRead.Description)
        Assert.Equal("Rear bed", typRead.SecondDescription)
        Assert.True(clsMFGFloorPlan.IsExist_MFG_FloorPlan("FP-2", 0, typConnection))
        Assert.False(clsMFGFloorPlan.IsExist_MFG_FloorPlan("FP-2", lPlanID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EquipmentIsSavedWithItsPictureAndPropertyValues()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The parameter's ID returned here becomes the equipment's general property set.
        Dim lPropertySetID As Long = TestDatabase.AddParam(typConnection, "QA_PROPERTY_SET", "MIXER", 0)
        ' A 4 by 3 bitmap with _ImageHasChanged set, so the picture is saved with the record and
        ' comes back non-null below.
        Dim typMixer As New cls_FML_Equipment With {.Code = "MX1", .Description = "Mixer", .Manufacturer = "Acme", .Model = "M-400", .Serial = "S-77", .GeneralPropSetID = lPropertySetID, .PurchaseDate = #6/1/2025#,
                                                   .EquipImage = New System.Drawing.Bitmap(4, 3), ._ImageHasChanged = True}
        typMixer._Properties.Lines.Add(New cls_FML_EquipPropertyLine With {.MasterPropertyID = 5, .LineNo = 1, .ValueText = "400 L", .ValueNumber = 400})

        ' One insert stores the equipment, its property header and its property line, which are
        ' found below by EquipmentID and then by EquipPropertyID.
        Assert.True(clsEquipment.InsertEquipment(typMixer, typConnection))

        Dim typRead As cls_FML_Equipment = clsEquipment.GetFML_Equipment(typMixer.ID, typConnection)
        Assert.Equal("Acme", typRead.Manufacturer)
        Assert.Equal(#6/1/2025#, typRead.PurchaseDate)
        Assert.NotNull(typRead.EquipImage)
        Dim typProperties As cls_FML_EquipProperty = clsEquipProperty.GetFML_EquipProperty(" WHERE [EquipmentID] = " & typMixer.ID, typConnection)
        ' The property header takes the equipment's general property set.
        Assert.Equal(lPropertySetID, typProperties.PropertySetID)
        Dim typLine As cls_FML_EquipPropertyLine = clsEquipPropertyLine.GetFML_EquipPropertyLine(" WHERE [EquipPropertyID] = " & typProperties.ID, typConnection)
        Assert.Equal("400 L", typLine.ValueText)
        ' Both the text and the number form of the property value are kept.
        Assert.Equal(400.0, typLine.ValueNumber)
        Assert.True(clsEquipment.IsExistEquipment("MX1", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DowntimeIsRecordedAgainstAWorkCentreShift()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' 30 minutes matches 9:15 to 9:45, and the duration reads back as 30.
        Dim typStop As New cls_FML_Downtime With {.WorkCentreID = 4, .ShiftID = 2, .ShiftStartTime = #3/2/2027 6:00:00 AM#, .StartTime = #3/2/2027 9:15:00 AM#, .EndTime = #3/2/2027 9:45:00 AM#,
                                                 .DurationMinutes = 30, .Reason = "Pump blocked"}

        Assert.True(clsDowntime.InsertFML_Downtime(typStop, typConnection))
        ' Identity right after the insert gives the downtime row's ID.
        Dim lStopID As Long = typConnection.dbcConnector.Identity

        Dim typRead As cls_FML_Downtime = clsDowntime.GetFML_Downtime(lStopID, typConnection)
        Assert.Equal("Pump blocked", typRead.Reason)
        Assert.Equal(30L, typRead.DurationMinutes)
        Assert.Equal(#3/2/2027 9:15:00 AM#, typRead.StartTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TimeCardIsSavedAndListedWithItsEmployeeAndWorkCentre()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Employee] ([EmployeeNo], [Name], [Active]) VALUES ('E07', 'Kim Lee', 1)"))
        Dim lEmployeeID As Long = typConnection.dbcConnector.Identity
        Dim typCentre As New cls_MFG_WorkCentre With {.Code = "MIX1", .Description = "Mixing", .NoShifts = 1, .HoursDay = 8}
        Assert.True(clsWorkCentre.InsertMFG_WorkCentre(typCentre, typConnection))
        ' 7.5 normal hours at first, changed to 8 before the second save.
        Dim typCard As New cls_MFG_TimeCard With {.EmployeeID = lEmployeeID, .WorkCentreID = typCentre.ID, .TimeCardDate = #3/2/2027#, .NormalHours = 7.5, .TimeHalfHours = 1}

        Assert.True(clsTimeCard.SaveMFG_TimeCard(typCard, typConnection))
        typCard.NormalHours = 8
        ' Saving the same object again updates its row, since only one time card is listed for the
        ' employee afterwards, with 8 hours.
        Assert.True(clsTimeCard.SaveMFG_TimeCard(typCard, typConnection))

        Dim lstCards As List(Of cls_MFG_TimeCard) = clsTimeCard.GetMFG_TimeCards(" WHERE [EmployeeID] = " & lEmployeeID, typConnection)
        Assert.Equal(1, lstCards.Count)
        Assert.Equal(8.0, lstCards(0).NormalHours)
        ' The lines for the time card grid name the employee and work centre.
        Dim dtLines As DataTable = clsTimeCard.GetTimeCardLines(typConnection, " WHERE [EmployeeID] = " & lEmployeeID).Tables(0)
        Assert.Equal(1, dtLines.Rows.Count)
        Assert.Equal("Kim Lee", dtLines.Rows(0)("Name").ToString)
        Assert.Equal("MIX1", dtLines.Rows(0)("WorkCentreCode").ToString)
        Assert.Equal(0, CInt(dtLines.Rows(0)("IsAutoManaged")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
