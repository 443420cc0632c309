Imports DBConnector

''' <summary>
''' The manifest printouts (clsPrintManifest) on their preview path, over the stored statement prnManifestPrintQuery, on the
''' stand-in database (previews closed from Application.Idle as in ServicesPrintTests).
''' </summary>
Public Class ManifestPrintTests

    ''' <summary>
    ''' A line-haul manifest printed from its form (PrintManifestICSForm, through clsICSForms' legacy path to
    ''' clsPrintManifest.PrintDocument) shows its number, route and depots, each consignment line with its sender, receiver
    ''' and measures, the driver and vehicle, and is marked printed.
    ''' </summary>
    <Fact>
    Public Sub ALineHaulManifestListsItsConsignmentLinesUnderItsDepotsAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        TestDatabase.AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", TestDatabase.AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        Dim Ids As Func(Of String, Long) = Function(sSQL) If(dbc.ExecSQL(sSQL), dbc.Identity, -1)
        Dim lFrom As Long = Ids("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')"), lTo As Long = Ids("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')")
        Dim lRoute As Long = Ids("INSERT INTO [RouteHeader] ([Code]) VALUES ('HUME')")
        Dim lDriver As Long = Ids("INSERT INTO [TMS_Driver] ([Name]) VALUES ('Bob Ray')"), lFleet As Long = Ids("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T12', 'XYZ123')")
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered], [EstStartDateTime], [EstFinishDateTime], [FromDepotID], [ToDepotID], [RouteCodeID], [DriverID], [FleetID], [StatusID]) VALUES ('M100', '2026-08-03', '2026-08-03T06:00:00', '2026-08-03T18:00:00', @From, @To, @Route, @Driver, @Fleet, @Status)",
                                New Hashtable From {{"@From", lFrom}, {"@To", lTo}, {"@Route", lRoute}, {"@Driver", lDriver}, {"@Fleet", lFleet}, {"@Status", TestDatabase.AddParam(typConnection, "MANIFEST_STATUS", "INTRANSIT", e_ManifestStatus.InTransit)}}))
        Dim lManifestID As Long = dbc.Identity
        Dim lConsignmentID As Long = Ids("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [SenderName], [ReceiverName], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES ('CN100', '', 'Acme Foods', 'Corner Store', '', '', '', '', '')")
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Description], [Items], [Weight]) VALUES (@ID, 'Cartons', 3, 40), (@ID, 'Crate', 1, 60)", New Hashtable From {{"@ID", lConsignmentID}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@M, @C)", New Hashtable From {{"@M", lManifestID}, {"@C", lConsignmentID}}))
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "ManifestLineHaulHeader", "<REPORT WIDTH=""297"" HEIGHT=""210""><LABEL X=""10"" Y=""5"" WIDTH=""150"" HEIGHT=""6"">%ManifestNumber% %RouteCode% %FromDepotName% %ToDepotName% %PageNo%/%NumPages%</LABEL>", 20)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "ManifestLine", "<LABEL X=""10"" Y=""%LineY1%"" WIDTH=""150"" HEIGHT=""6"">%Consignment_Number% %SenderName% %ReceiverName% %FreightDesc% %Items_Integer% %Weight_Integer%</LABEL>", 8)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "ManifestFooter", "<LABEL X=""10"" Y=""%LineYF1%"" WIDTH=""150"" HEIGHT=""6"">%DriverName% %TruckNo% %Rego%</LABEL></REPORT>", 20)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() clsPrintManifest.PrintManifestICSForm(typConnection, e_ManifestJobType.Line_Haul, lManifestID), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">M100 HUME Sydney Melbourne 1/1<", sPage)
        Assert.Contains(">CN100 Acme Foods Corner Store Cartons 3 40<", sPage)
        Assert.Contains(">CN100 Acme Foods Corner Store Crate 1 60<", sPage)
        Assert.Contains(">Bob Ray T12 XYZ123<", sPage)
        Assert.Equal(1L, CLng(dbc.GetDataTable("SELECT [PrintedFlag] FROM [TMS_Manifest]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
