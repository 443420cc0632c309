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
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "ManifestLineHaulHeader", "<REPORT WIDTH=""297"" HEIGHT=""210""><LABEL X=""10"" Y=""5"" WIDTH=""150"" HEIGHT=""6"">%ManifestNumber% %RouteCode% %FromDepotName% %ToDepotName% %PageNo%/%NumPages%</LABEL>", 20)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "ManifestLine", "<LABEL X=""10"" Y=""%LineY1%"" WIDTH=""150"" HEIGHT=""6"">%Consignment_Number% %SenderName% %ReceiverName% %FreightDesc% %Items_Integer% %Weight_Integer%</LABEL>", 8)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "ManifestFooter", "<LABEL X=""10"" Y=""%LineYF1%"" WIDTH=""150"" HEIGHT=""6"">%DriverName% %TruckNo% %Rego%</LABEL></REPORT>", 20)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() clsPrintManifest.PrintManifest(lManifestID, typConnection, "M100", e_ManifestJobType.Line_Haul), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">M100 HUME Sydney Melbourne 1/1<", sPage)
        Assert.Contains(">CN100 Acme Foods Corner Store Cartons 3 40<", sPage)
        Assert.Contains(">CN100 Acme Foods Corner Store Crate 1 60<", sPage)
        Assert.Contains(">Bob Ray T12 XYZ123<", sPage)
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
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "DangerousGoodsDecLineHaulHeader", "<REPORT WIDTH=""297"" HEIGHT=""210""><LABEL X=""10"" Y=""5"" WIDTH=""150"" HEIGHT=""6"">%ManifestNumber% %FromDepotName% %ToDepotName% %PageNo%/%NumPages%</LABEL>", 20)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "DangerousGoodsLine", "<LABEL X=""10"" Y=""%LineY1%"" WIDTH=""150"" HEIGHT=""6"">%UNIDNumber% %ProperShippingDesc% %Class% %PackagingGroup% %PackageType% %NumPackages% %TotalQuantity% %ConNoteNumber%</LABEL>", 8)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "DangerousGoodsDecTotalQty", "<LABEL X=""10"" Y=""%LineYF1%"" WIDTH=""150"" HEIGHT=""6"">%TotalWeightKG% %TotalWeightLT%</LABEL>", 10)
        ServicesPrintTests.AddSection(typConnection, "MANIFEST_PRINT_FORMAT", "DangerousGoodsDecFooter", "</REPORT>", 10)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = ServicesPrintTests.PreviewMarkups(Sub() Call New clsPrintManifest(lManifestID, typConnection).PrintDangerousGoodsDeclaration(e_ManifestJobType.Line_Haul, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Dim Num As Func(Of Double, String) = Function(d) typConnection.mlpProcessor.FormatNumber(d, "Decimal")
        Assert.Contains(">M100 Sydney Melbourne 1/1<", sPage)
        Dim iTins As Integer = sPage.IndexOf(">UN 1263 Paint 3 II Tins " & Num(3) & " " & Num(50) & " Kg CN100<"), iDrums As Integer = sPage.IndexOf(">UN 1993 Flammable liquid 3 II Drums " & Num(4) & " " & Num(200) & " Lt CN100<")
        Assert.True(iTins > 0 AndAlso iDrums > iTins, sPage)
        Assert.DoesNotContain("Cartons", sPage)
        Assert.Contains(">" & Num(50) & " Kg " & Num(200) & " Lt<", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
