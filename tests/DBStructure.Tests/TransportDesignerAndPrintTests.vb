Imports DBConnector

''' <summary>Transport jobs on the stand-in database: the designer's aliases after fields and views are removed and added again, a manifest's load plan, and consignments and web quotes printed to PDF.</summary>
Public Class TransportDesignerAndPrintTests

    ''' <summary>
    ''' The designer renames a field or view whose alias is taken (CheckFieldAliasIsValid, CheckViewAliasIsValid). After the first of
    ''' two "Name" fields is removed and added again, the list reads Name1, Name; a third "Name" must not come back as Name1, nor, in the same way, a third
    ''' TMS_Depot view as TMS_Depot1.
    ''' </summary>
    <Fact>
    Public Sub ThirdFieldOrViewOfANameTakesAnAliasNoneHasAfterTheFirstWasRemovedAndAddedAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder(typConnection)
        Dim dicNodes As New Dictionary(Of String, Windows.Forms.TreeNode)
        For Each sView As String In {"TMS_Driver", "TMS_Depot", "SenderReceiver"}
            Dim typView As cls_DWZ_Builder_View = typBuilder.AddView(sView)
            typView.JoinType = cls_DWZ_Builder_View.eJoinType.None
            dicNodes(typView.ViewAlias) = New Windows.Forms.TreeNode(typView.ViewAlias)
            dicNodes(typView.ViewAlias).Nodes.Add("Name").Tag = New cls_DWZ_Builder.nodeExtraInfo With {.SQLDataType = cls_DWZ_Builder_Field.enumSQLDataType.nVarChar}
        Next
        Dim Node As Func(Of String, Windows.Forms.TreeNode) = Function(sView) dicNodes(sView).Nodes(0)
        Assert.True(typBuilder.AddField(Node("TMS_Driver")))
        Assert.True(typBuilder.AddField(Node("TMS_Depot")))
        Assert.True(typBuilder.RemoveField(Node("TMS_Driver")))
        Assert.True(typBuilder.AddField(Node("TMS_Driver")))
        Assert.True(typBuilder.AddField(Node("SenderReceiver")))
        Assert.Equal({"Name1", "Name", "Name12"}, typBuilder.Fields.Select(Function(f) f.FieldAlias).ToArray())

        typBuilder.AddView("TMS_Depot").JoinType = cls_DWZ_Builder_View.eJoinType.None
        Dim typFirstDepot As cls_DWZ_Builder_View = typBuilder.Views(1)
        Assert.True(typBuilder.RemoveView(typFirstDepot))
        typBuilder.AddView("TMS_Depot")
        typBuilder.AddView("TMS_Depot")
        Assert.Equal({"TMS_Driver", "SenderReceiver", "TMS_Depot1", "TMS_Depot", "TMS_Depot11"}, typBuilder.Views.Select(Function(v) v.ViewAlias).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The manifest defaults (clsPrintManifest._typManifestDefaults) are kept for the process from the first database that reads them.</summary>
    Private Shared Sub ForgetManifestDefaults(typConnection As clsConnectionVars)
        GetType(clsPrintManifest).GetField("_typClientPref", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        clsParamVar.Reset(typConnection, "MANIFEST_STATUS")
    End Sub

    ''' <summary>
    ''' An unloaded line-haul manifest, with the MANIFEST default PRINT_LOAD_PLAN set to Yes (its DefaultID the YESNO Yes row, as every
    ''' other Yes/No default), prints as a load plan (PrintManifest, PrintManifestICSForm, GetManifestHeader): the load plan's header.
    ''' </summary>
    <Fact>
    Public Sub UnloadedManifestPrintsAsALoadPlanWhenTheDefaultSaysYes()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        ForgetManifestDefaults(typConnection)
        ' A page with no header breaks the preview; kept in ErrorException, not shown in a box.
        Print_Preview.PrintPreview.SuppressErrors = True
        Try
            TestDatabase.AddParam(typConnection, "BAS_DEFAULT_TAX", "BAS_GST", TestDatabase.AddParam(typConnection, "TAX", "GST", 10), enumParameterStatus.psACTIVE)
            Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "MANIFEST", 0)
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'PRINT_LOAD_PLAN', 'Print load plan', @p0, 1)", lGroupID)
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'PRINT_LOAD_PLAN', @p1)", lGroupID, clsYesNoVar.Yes(typConnection))
            Dim lFrom As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('SYD', 'Sydney')")
            Dim lTo As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('MEL', 'Melbourne')")
            Dim lManifestID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered], [EstStartDateTime], [EstFinishDateTime], [FromDepotID], [ToDepotID], [StatusID]) VALUES ('M100', '2026-08-03', '2026-08-03T06:00:00', '2026-08-03T18:00:00', @p0, @p1, @p2)",
                                                                 lFrom, lTo, clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Unloaded, ManageParameters.ReturnTypes.NumField1))
            Dim lConsignmentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [SenderName], [ReceiverName], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES ('CN100', '', 'Acme Foods', 'Corner Store', '', '', '', '', '')")
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@p0, @p1)", lManifestID, lConsignmentID)
            TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [Description], [Items], [Weight]) VALUES (@p0, 'Cartons', 3, 40)", lConsignmentID)

            Dim iPreviews As Integer
            Dim sPage As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() clsPrintManifest.PrintManifest(lManifestID, typConnection, "M100", e_ManifestJobType.Line_Haul), iPreviews))

            Assert.Equal(1, iPreviews)
            Assert.Contains(">Load plan  Sydney - Melbourne<", sPage)
            Assert.Contains(">M100<", sPage)
            Assert.Contains(">Cartons 3 40<", sPage)
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            Print_Preview.PrintPreview.SuppressErrors = False
            ForgetManifestDefaults(typConnection)
        End Try
    End Sub

    ''' <summary>A manifest template's delivery run is saved and moved to another run (clsTMS_ManifestDeliveryRunTemplate Insert/Update; the template screen calls them).</summary>
    <Fact>
    Public Sub TemplatesDeliveryRunIsSavedAndMovedToAnotherRun()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTMS_ManifestDeliveryRunTemplate.InsertTMS_ManifestDeliveryRunTemplate(New cls_TMS_ManifestDeliveryRun With {.ManifestID = 4, .DeliveryRunID = 7}, typConnection))
        Dim typRun As cls_TMS_ManifestDeliveryRun = Assert.Single(clsTMS_ManifestDeliveryRunTemplate.GetDeliveryRuns(4, typConnection))
        Assert.Equal(7L, typRun.DeliveryRunID)
        typRun.DeliveryRunID = 9
        Assert.True(clsTMS_ManifestDeliveryRunTemplate.UpdateTMS_ManifestDeliveryRunTemplate(typRun, typConnection))
        Assert.Equal("4|9", TransportManifestJobsTests.Rows(typConnection, "SELECT [ManifestID], [DeliveryRunID] FROM [TMS_ManifestDeliveryRunTemplate]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A time zone's daylight-saving period is saved and its end moved (clsTimeZoneDSTDate Insert/Update; the time zone screen calls them).</summary>
    <Fact>
    Public Sub TimeZonesDaylightSavingPeriodIsSavedAndItsEndMoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTimeZoneDSTDate.InsertTimeZoneDSTDate(New cls_TimeZoneDSTDate With {.TimeZoneID = 3, .StartDate = #10/4/2026 2:00:00 AM#, .EndDate = #4/4/2027 3:00:00 AM#}, typConnection))
        Dim typPeriod As cls_TimeZoneDSTDate = clsTimeZoneDSTDate.GetTimeZoneDSTDate("WHERE [TimeZoneID] = 3", typConnection)
        Assert.Equal(#10/4/2026 2:00:00 AM#, typPeriod.StartDate)
        typPeriod.EndDate = #4/5/2027 3:00:00 AM#
        Assert.True(clsTimeZoneDSTDate.UpdateTimeZoneDSTDate(typPeriod, typConnection))
        Assert.Equal(#4/5/2027 3:00:00 AM#, clsTimeZoneDSTDate.GetTimeZoneDSTDate(typPeriod.ID, typConnection).EndDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A manifest line is moved to another consignment and position (clsManifestLine.UpdateTMS_ManifestLine; the manifest screens call it).</summary>
    <Fact>
    Public Sub ManifestLineIsMovedToAnotherConsignmentAndPosition()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lLineID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [OrderPosition]) VALUES (4, 11, 1)")
        Assert.True(clsManifestLine.UpdateTMS_ManifestLine(New cls_TMS_ManifestLine With {.ID = lLineID, .ManifestID = 4, .ConsignmentID = 12, .OrderPosition = 3}, typConnection))
        Assert.Equal("4|12|3", TransportManifestJobsTests.Rows(typConnection, "SELECT [ManifestID], [ConsignmentID], [OrderPosition] FROM [TMS_ManifestLine]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A consignment printed to a PDF file (clsConsignmentPrint.PrintConsignmentToPdf, the file branch of PrintConsign) in its tms_consignment format, and marked printed.</summary>
    <Fact>
    Public Sub ConsignmentPrintsToAPdfFileAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A signed-in clerk (not a super user, so no page markup is offered first).
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, TransportManifestJobsTests.Add(typConnection, "INSERT INTO [User] ([Username], [Name], [SuperUser]) VALUES ('BEN', 'Ben Ho', 0)"))
        Dim lConsignmentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES ('CN0001', 'PO77', '', '', '', '')")
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "TransportRoundSeven-" & Guid.NewGuid().ToString("N") & ".pdf")
        Try
            Assert.True(clsConsignmentPrint.PrintConsignmentToPdf(lConsignmentID, sFile, typConnection))

            ' The shipped layout puts the consignment's number alone at the top right.
            Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFile)(0), 150, 10, 55, 6))
            Assert.Equal("1|1", TransportManifestJobsTests.Rows(typConnection, "SELECT [PrintedFlag], [PrintCount] FROM [TMS_Consignment]"))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            IO.File.Delete(sFile)
        End Try
    End Sub

    ''' <summary>A web quote printed to a PDF file for its mail (clsConsignmentPrintWeb.PrintWebQuoteToPDF, as clsEmail_Consignment attaches it for a web user's quote).</summary>
    <Fact>
    Public Sub WebQuotePrintsToAPdfFileForItsMail()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lConsignmentID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Consignment_Date]) VALUES ('CN0001', 'PO77', '2027-01-06')")
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "TransportRoundSeven-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sFolder)
        Try
            Assert.True(clsConsignmentPrintWeb.PrintWebQuoteToPDF(lConsignmentID, sFolder, "Q_CN0001.pdf", typConnection))

            Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "Q_CN0001.pdf")(0), 150, 10, 55, 6))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            IO.Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
