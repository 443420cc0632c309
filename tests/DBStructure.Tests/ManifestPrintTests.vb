Imports DBConnector

''' <summary>
''' The manifest printouts (clsPrintManifest) on their preview path, over the stored statements prnManifestPrintQuery and prnManifestDGPrintQuery, on the
''' stand-in database (previews closed from Application.Idle as in ServicesPrintTests).
''' </summary>
Public Class ManifestPrintTests

    ''' <summary>A signed-in super user's connection and a line-haul manifest M100 (Sydney to Melbourne on route HUME, driver Bob Ray in
    ''' fleet T12) carrying consignment CN100 whole; returns the manifest, and the consignment in lConsignmentID.</summary>
    Private Shared Function AddManifest(ByRef typConnection As clsConnectionVars, ByRef lConsignmentID As Long) As Long
        typConnection = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        TestDatabase.AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", TestDatabase.AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
        Dim Ids As Func(Of String, Long) = Function(sSQL) If(dbc.ExecSQL(sSQL), dbc.Identity, -1)
        Dim lFrom As Long = Ids("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')"), lTo As Long = Ids("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')")
        Dim lRoute As Long = Ids("INSERT INTO [RouteHeader] ([Code]) VALUES ('HUME')")
        Dim lDriver As Long = Ids("INSERT INTO [TMS_Driver] ([Name]) VALUES ('Bob Ray')"), lFleet As Long = Ids("INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T12', 'XYZ123')")
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered], [EstStartDateTime], [EstFinishDateTime], [FromDepotID], [ToDepotID], [RouteCodeID], [DriverID], [FleetID], [StatusID]) VALUES ('M100', '2026-08-03', '2026-08-03T06:00:00', '2026-08-03T18:00:00', @From, @To, @Route, @Driver, @Fleet, @Status)",
                                New Hashtable From {{"@From", lFrom}, {"@To", lTo}, {"@Route", lRoute}, {"@Driver", lDriver}, {"@Fleet", lFleet}, {"@Status", clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.InTransit, ManageParameters.ReturnTypes.NumField1)}}))
        Dim lManifestID As Long = dbc.Identity
        lConsignmentID = Ids("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [SenderName], [ReceiverName], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES ('CN100', '', 'Acme Foods', 'Corner Store', '', '', '', '', '')")
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@M, @C)", New Hashtable From {{"@M", lManifestID}, {"@C", lConsignmentID}}))
        Return lManifestID
    End Function

    ''' <summary>
    ''' A line-haul manifest printed with no companion documents set (PrintManifest: no options dialog, PrintManifestICSForm,
    ''' clsICSForms' legacy path to clsPrintManifest.PrintDocument) shows its number, route and depots, each consignment line
    ''' with its sender, receiver and measures, the driver and vehicle, and is marked printed.
    ''' </summary>
    <Fact>
    Public Sub ALineHaulManifestListsItsConsignmentLinesUnderItsDepotsAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = Nothing, lConsignmentID As Long
        Dim lManifestID As Long = AddManifest(typConnection, lConsignmentID)
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Description], [Items], [Weight]) VALUES (@ID, 'Cartons', 3, 40), (@ID, 'Crate', 1, 60)", New Hashtable From {{"@ID", lConsignmentID}}))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() clsPrintManifest.PrintManifest(lManifestID, typConnection, "M100", e_ManifestJobType.Line_Haul), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">Manifest HUME Sydney - Melbourne<", sPage)
        Assert.Contains(">M100<", sPage)
        Assert.Contains(" 1/1<", sPage)
        Assert.Matches(">CN100</LABEL><LABEL [^>]*>Acme Foods</LABEL><LABEL [^>]*>Corner Store</LABEL><LABEL [^>]*>Cartons 3 40<", sPage)
        Assert.Matches(">CN100</LABEL><LABEL [^>]*>Acme Foods</LABEL><LABEL [^>]*>Corner Store</LABEL><LABEL [^>]*>Crate 1 60<", sPage)
        Assert.Contains(">Bob Ray T12 XYZ123<", sPage)
        ' The manifest's number at the top right of the shipped landscape layout.
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 230, 10, 55, 6, 297))
        Assert.Equal(1L, CLng(dbc.GetDataTable("SELECT [PrintedFlag] FROM [TMS_Manifest]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A manifest's dangerous-goods declaration (PrintDangerousGoodsDeclaration, over prnManifestDGPrintQuery) lists only its DG lines,
    ''' in UN number order, with class and packing group codes, the larger of pallets and items, and their weights summed by unit.
    ''' </summary>
    <Fact>
    Public Sub ADangerousGoodsDeclarationListsTheManifestsDGLinesByUNNumberWithTheirWeightsSummed()
        Dim typConnection As clsConnectionVars = Nothing, lConsignmentID As Long
        Dim lManifestID As Long = AddManifest(typConnection, lConsignmentID)
        Dim colLine As New Hashtable From {{"@ID", lConsignmentID}, {"@Class", TestDatabase.AddParam(typConnection, "DG_CLASS", "3", 0)}, {"@Group", TestDatabase.AddParam(typConnection, "DG_PACKGROUP", "II", 0)}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Reference], [Description], [Items], [Pallets], [DGFreightFlag], [DGUNIDNumber], [DGShippingDesc], [DGClassID], [DGPackGroupID], [DGWeightValue], [DGWeightType]) VALUES " &
                                                       "(@ID, 'R1', 'Drums', 4, 1, 1, '1993', 'Flammable liquid', @Class, @Group, 200, 'L'), (@ID, 'R2', 'Cartons', 9, 0, 0, '', '', 0, 0, 0, ''), (@ID, 'R3', 'Tins', 2, 3, 1, '1263', 'Paint', @Class, @Group, 50, 'K')", colLine))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() Call New clsPrintManifest(lManifestID, typConnection).PrintDangerousGoodsDeclaration(e_ManifestJobType.Line_Haul, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Dim Num As Func(Of Double, String) = Function(d) typConnection.mlpProcessor.FormatNumber(d, "Decimal")
        Assert.Contains(">DG declaration Sydney - Melbourne<", sPage)
        Assert.Contains(">M100<", sPage)
        Dim iTins As Integer = Text.RegularExpressions.Regex.Match(sPage, ">UN 1263 Paint 3 II</LABEL><LABEL [^>]*>Tins " & Num(3) & " " & Num(50) & " Kg</LABEL><LABEL [^>]*>CN100<").Index
        Dim iDrums As Integer = Text.RegularExpressions.Regex.Match(sPage, ">UN 1993 Flammable liquid 3 II</LABEL><LABEL [^>]*>Drums " & Num(4) & " " & Num(200) & " Lt</LABEL><LABEL [^>]*>CN100<").Index
        Assert.True(iTins > 0 AndAlso iDrums > iTins, sPage)
        Assert.DoesNotContain("Cartons", sPage)
        Assert.Contains(">" & Num(50) & " Kg " & Num(200) & " Lt<", sPage)
        ' The footer holds no field its code leaves unfilled (%PrintedBy%, %PrintWhen%).
        Assert.DoesNotContain("%Print", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADangerousGoodsDeclarationFillsItsPageBeforeStartingAnother()
        Dim typConnection As clsConnectionVars = Nothing, lConsignmentID As Long
        Dim lManifestID As Long = AddManifest(typConnection, lConsignmentID)
        Dim colLine As New Hashtable From {{"@ID", lConsignmentID}, {"@Class", TestDatabase.AddParam(typConnection, "DG_CLASS", "3", 0)}, {"@Group", TestDatabase.AddParam(typConnection, "DG_PACKGROUP", "II", 0)}}
        ' The DG page keeps 150 of its 160 for rows (the weights take 10), room for ten rows of up to 15.
        For i As Integer = 1 To 10
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Reference], [Description], [Items], [Pallets], [DGFreightFlag], [DGUNIDNumber], [DGShippingDesc], [DGClassID], [DGPackGroupID], [DGWeightValue], [DGWeightType]) VALUES " &
                                                           "(@ID, 'R" & i & "', 'Drums', 1, 0, 1, '1993', 'Flammable liquid', @Class, @Group, 10, 'L')", colLine))
        Next

        Dim iPreviews As Integer
        Dim sPage As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() Call New clsPrintManifest(lManifestID, typConnection).PrintDangerousGoodsDeclaration(e_ManifestJobType.Line_Haul, typConnection), iPreviews))

        Assert.Single(sPage.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal(10, Text.RegularExpressions.Regex.Matches(sPage, ">UN 1993 Flammable liquid 3 II<").Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
