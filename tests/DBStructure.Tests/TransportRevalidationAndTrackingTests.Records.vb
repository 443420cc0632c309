''' <summary>Transport records corrected on their own (scan files, driver payments, fleet links, rules and answers, a manifest's crew rows, sender/receiver depot links).</summary>
Partial Public Class TransportRevalidationAndTrackingTests

    ''' <summary>
    ''' Inserts a scan file with one line, then renames the file, ticks off that line and adds a
    ''' second line, each through its own class, and checks that the database holds every change.
    ''' </summary>
    <Fact>
    Public Sub ScanFileIsRenamedAndItsLinesAreTickedOffAndAddedTo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The handler gets a server interface before the insert, since the record carries a
        ' ScanFile with file content alongside its database fields.
        typConnection.chlHandler.ServerInterface = New FileServerStandIn
        Dim typFile As New cls_TMS_CNBarcodeScanFile With {.Filename = "scan.txt", .DateCreated = #3/2/2026#}
        typFile.ScanFile = New SystemPublicInterface.cls_FileStructure With {.Filename = "scan.txt", .FileContent = System.Text.Encoding.ASCII.GetBytes("CN000001-1")}
        ' The line carries no CNBarcodeScanFileID; the insert is expected to tie it to the new
        ' file, because the read below finds it by the file's ID.
        typFile.CNBarcodeScanFileLines = New List(Of cls_TMS_CNBarcodeScanFileLines) From {New cls_TMS_CNBarcodeScanFileLines With {.CNItemDetailID = 4, .Barcode = "CN000001-1"}}
        Assert.True(clsCNBarcodeScanFile.InsertCNBarcodeScanFile(typFile, typConnection))
        Dim typRead As cls_TMS_CNBarcodeScanFile = clsCNBarcodeScanFile.GetCNBarcodeScanFile(typFile.ID, typConnection)
        ' The string overloads take a where clause starting with a space, while the Long overload
        ' above reads one record by its ID; here the one line stored with the file is fetched.
        Dim typLine As cls_TMS_CNBarcodeScanFileLines = clsCNBarcodeScanFileLines.GetTMS_CNBarcodeScanFileLines(" WHERE [CNBarcodeScanFileID] = " & typFile.ID, typConnection)

        typRead.Filename = "scan-depot2.txt"
        Assert.True(clsCNBarcodeScanFile.UpdateCNBarcodeScanFile(typRead, typConnection))
        ' Scanned is set through the YesNoType Yes value, which the row check below expects stored
        ' as 1.
        typLine.Scanned = DBConnector.YesNoType.Yes
        Assert.True(clsCNBarcodeScanFileLines.UpdateTMS_CNBarcodeScanFileLines(typLine, typConnection))
        ' The second line is inserted through the line class alone, with the file's ID set by hand
        ' and Scanned left unset, so it is expected back as 0.
        Assert.True(clsCNBarcodeScanFileLines.InsertTMS_CNBarcodeScanFileLines(New cls_TMS_CNBarcodeScanFileLines With {.CNBarcodeScanFileID = typFile.ID, .CNItemDetailID = 5, .Barcode = "CN000001-2"}, typConnection))

        Assert.Equal("scan-depot2.txt", clsCNBarcodeScanFile.GetCNBarcodeScanFile(typFile.ID, typConnection).Filename)
        ' Rows are ordered by ID and flattened by Rows: the first line now reads 4|CN000001-1|1
        ' after its update, and the added line reads 5|CN000001-2|0.
        Assert.Equal("4|CN000001-1|1;5|CN000001-2|0", Rows(typConnection, "SELECT [CNItemDetailID], [Barcode], [Scanned] FROM [TMS_CNBarcodeScanFileLines] WHERE [CNBarcodeScanFileID] = " & typFile.ID & " ORDER BY [ID]"))
        ' An empty message history means no message went through the handler during any of the
        ' calls above.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saves a payment header and one detail line, then edits each through its own class and reads
    ''' both back.
    ''' </summary>
    <Fact>
    Public Sub DriverPaymentHeaderAndLineAreSavedAndEditedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' No PaymentNo is set here; the check below expects DP0001, so the insert numbers the
        ' first header.
        Assert.True(clsDriverPaymtHeader.InsertDriverPaymtHeader(New cls_TMS_DriverPaymtHeader With {.PaymentDate = #3/6/2026#, .DriverID = 7, .HourlyRate = 30, .TotalAmount = 150, .Notes = "Week 10"}, typConnection))
        ' The header was passed in inline, so it is found again by its driver to get the stored ID
        ' and number.
        Dim typHeader As cls_TMS_DriverPaymtHeader = clsDriverPaymtHeader.GetDriverPaymtHeader(" WHERE [DriverID] = 7", typConnection)
        Assert.True(clsDriverPaymtDetail.InsertDriverPaymtDetail(New cls_TMS_DriverPaymtDetail With {.DriverPaymtHeaderID = typHeader.ID, .WorkingDate = #3/2/2026#, .WorkingHours = 5, .HourlyRate = 30, .LineNotes = "Monday"}, typConnection))
        Dim typLine As cls_TMS_DriverPaymtDetail = clsDriverPaymtDetail.GetDriverPaymtDetail(" WHERE [DriverPaymtHeaderID] = " & typHeader.ID, typConnection)

        ' Notes and TotalAmount are edited on the header directly; the line's hours are changed
        ' separately afterwards.
        typHeader.Notes = "Week 10, late shift"
        typHeader.TotalAmount = 180
        Assert.True(clsDriverPaymtHeader.UpdateDriverPaymtHeader(typHeader, typConnection))
        typLine.WorkingHours = 6
        Assert.True(clsDriverPaymtDetail.UpdateDriverPaymtDetail(typLine, typConnection))

        Dim typRead As cls_TMS_DriverPaymtHeader = clsDriverPaymtHeader.GetDriverPaymtHeader(typHeader.ID, typConnection)
        ' PaymentNo, Notes and TotalAmount are joined into one string so a single compare covers
        ' all three.
        Assert.Equal("DP0001|Week 10, late shift|180", typRead.PaymentNo & "|" & typRead.Notes & "|" & typRead.TotalAmount)
        ' The detail is read back by its own ID and its hours are compared as a Double.
        Assert.Equal(6.0, clsDriverPaymtDetail.GetDriverPaymtDetail(typLine.ID, typConnection).WorkingHours)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FleetLinkCodeIsTakenOnceAndTheLinkIsInUseOnceAManifestRunsIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLink As New cls_FleetLink With {.Code = "BD1", .Description = "B-double one"}
        Assert.True(clsFleetLink.InsertFleetLink(typLink, typConnection))

        ' The second argument is an ID left out of the search: with 0 the new link's own code is
        ' found, and with the link's ID no other link holds BD1, which is the check an edit of
        ' that same link would pass.
        Assert.True(clsFleetLink.IsExist_FleetLink("BD1", 0, typConnection))
        Assert.False(clsFleetLink.IsExist_FleetLink("BD1", typLink.ID, typConnection))
        ' No manifest refers to the link yet; the raw insert below gives one manifest this
        ' FleetID, after which CheckManifests reports the link in use.
        Assert.False(clsFleetLink.CheckManifests(typLink.ID, typConnection))
        Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [FleetID]) VALUES ('M001', @p0)", typLink.ID)
        Assert.True(clsFleetLink.CheckManifests(typLink.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Inserts a fatigue rule, a QA answer, a web consignment field, a consignment item and a batch
    ''' log, changes one field of each after reading it back, and checks each change by reading each
    ''' record again by its ID.
    ''' </summary>
    <Fact>
    Public Sub RecordsOfRulesAnswersFieldsItemsAndBatchesAreCorrectedOnTheirOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsFatigueRule.InsertTMS_FatigueRule(New cls_TMS_FatigueRule With {.FatigueSchemeID = 1, .TimePeriod = 24, .MaxWork = 12}, typConnection))
        ' RuleNo is not set on insert; the rule is expected to get R0001 as the first one
        ' numbered.
        Dim typRule As cls_TMS_FatigueRule = clsFatigueRule.GetTMS_FatigueRule(" WHERE [RuleNo] = 'R0001'", typConnection)
        typRule.MaxWork = 11
        Assert.True(clsFatigueRule.UpdateTMS_FatigueRule(typRule, typConnection))
        Assert.True(clsTMSQAAnswer.InsertTMS_QAAnswer(New cls_TMS_QAAnswer With {.ManifestID = 5, .DriverID = 7, .AnswerTime = #3/2/2026 6:00:00 AM#}, typConnection))
        Dim typAnswer As cls_TMS_QAAnswer = clsTMSQAAnswer.GetTMS_QAAnswer(" WHERE [ManifestID] = 5", typConnection)
        typAnswer.FleetID = 3
        Assert.True(clsTMSQAAnswer.UpdateTMS_QAAnswer(typAnswer, typConnection))
        Assert.True(clsWebConsignmentField.InsertWebConsignmentField(New cls_WebConsignmentField With {.WebUserID = 4, .ConsignmentFieldID = 20}, typConnection))
        ' Assert.Single both checks that web user 4 has exactly one field and returns that field
        ' for editing.
        Dim typField As cls_WebConsignmentField = Assert.Single(clsWebConsignmentField.GetWebConsignmentFields(4, typConnection))
        typField.ConsignmentFieldID = 21
        Assert.True(clsWebConsignmentField.UpdateWebConsignmentField(typField, typConnection))
        Assert.True(clsTMS_CNItemDetail.InsertTMS_CNItemDetail(New cls_TMS_CNItemDetail With {.ConsignmentID = 9, .ItemNo = 1, .BarCode = "CN9-1"}, typConnection))
        Dim typItem As cls_TMS_CNItemDetail = clsTMS_CNItemDetail.GetTMS_CNItemDetail(" WHERE [ConsignmentID] = 9", typConnection)
        ' Scanned is set as a plain 1 here, where the scan file line above used the YesNoType
        ' value.
        typItem.Scanned = 1
        Assert.True(clsTMS_CNItemDetail.UpdateTMS_CNItemDetail(typItem, typConnection))
        Assert.True(clsTSBatchLog.InsertFML_TSBatchLog(New cls_FML_TSBatchLog With {.WarehouseID = 1, .BatchCardID = 8, .StartDateTime = #3/2/2026 6:00:00 AM#}, typConnection))
        Dim typBatch As cls_FML_TSBatchLog = clsTSBatchLog.GetFML_TSBatchLog(" WHERE [BatchCardID] = 8", typConnection)
        typBatch.EndDateTime = #3/2/2026 2:00:00 PM#
        Assert.True(clsTSBatchLog.UpdateFML_TSBatchLog(typBatch, typConnection))

        ' MaxWork goes through CDbl so the compare with 11.0 holds whatever numeric type the rule
        ' keeps it in.
        Assert.Equal(11.0, CDbl(clsFatigueRule.GetTMS_FatigueRule(typRule.ID, typConnection).MaxWork))
        Assert.Equal(3L, clsTMSQAAnswer.GetTMS_QAAnswer(typAnswer.ID, typConnection).FleetID)
        Assert.Equal(21L, clsWebConsignmentField.GetWebConsignmentField(typField.ID, typConnection).ConsignmentFieldID)
        Assert.Equal(1, clsTMS_CNItemDetail.GetTMS_CNItemDetail(typItem.ID, typConnection).Scanned)
        ' The batch's end is read back whole, date and time, against the value set above.
        Assert.Equal(#3/2/2026 2:00:00 PM#, clsTSBatchLog.GetFML_TSBatchLog(typBatch.ID, typConnection).EndDateTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestsDriverVehicleAndTimeRowsAreEachCorrectedAndTakenOff()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' There are two drivers: the manifest row starts with the first and is moved to the
        ' second, so the joined name below shows the update took.
        Dim lSamID As Long = Add(typConnection, "INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES ('E042', 'Sam Jones')")
        Dim lAnnID As Long = Add(typConnection, "INSERT INTO [TMS_Driver] ([EmployeeNo], [Name]) VALUES ('E043', 'Ann Lee')")
        ' A vehicle with no vehicle type.
        Dim lFleetID As Long = Add(typConnection, "INSERT INTO [Fleet] ([FleetNo], [RegistrationNo]) VALUES ('T01', 'ABC123')")
        ' All three rows belong to manifest 5, which is never inserted; they are read back by that
        ' ManifestID alone.
        Assert.True(clsTMS_ManifestDriver.InsertTMS_ManifestDriver(New cls_TMS_ManifestDriver With {.ManifestID = 5, .DriverID = lSamID, .MainDriver = 1}, typConnection))
        Assert.True(clsTMS_ManifestFleet.InsertTMS_ManifestFleet(New cls_TMS_ManifestFleet With {.ManifestID = 5, .FleetID = lFleetID, .Weight = 100}, typConnection))
        Assert.True(clsTMS_ManifestTimes.InsertTMS_ManifestTimes(New cls_TMS_ManifestTimes With {.ManifestID = 5, .TypeID = 2, .EstStartTime = #3/2/2026 6:00:00 AM#, .EstEndTime = #3/2/2026 7:00:00 AM#}, typConnection))

        Dim typDriver As cls_TMS_ManifestDriver = clsTMS_ManifestDriver.GetTMS_ManifestDriver(" WHERE [ManifestID] = 5", typConnection)
        typDriver.DriverID = lAnnID
        Assert.True(clsTMS_ManifestDriver.UpdateTMS_ManifestDriver(typDriver, typConnection))
        ' GetManifestFleets returns a list, unlike GetManifestFleet below, which returns a DataSet
        ' with the vehicle's columns.
        Dim typFleet As cls_TMS_ManifestFleet = Assert.Single(clsTMS_ManifestFleet.GetManifestFleets(5, typConnection))
        typFleet.Weight = 250
        Assert.True(clsTMS_ManifestFleet.UpdateTMS_ManifestFleet(typFleet, typConnection))
        Dim typTimes As cls_TMS_ManifestTimes = clsTMS_ManifestTimes.GetTMS_ManifestTimes(" WHERE [ManifestID] = 5", typConnection)
        typTimes.ActStartTime = #3/2/2026 6:10:00 AM#
        Assert.True(clsTMS_ManifestTimes.UpdateTMS_ManifestTimes(typTimes, typConnection))

        ' GetManifestDriver returns a DataSet whose rows carry the driver's Name, so the second
        ' driver's name there proves DriverID changed.
        Assert.Equal("Ann Lee", clsTMS_ManifestDriver.GetManifestDriver(5, typConnection).Tables(0).Rows(0)("Name"))
        Dim rowFleet As DataRow = clsTMS_ManifestFleet.GetManifestFleet(5, typConnection).Tables(0).Rows(0)
        ' The string ends empty for the vehicle type, as the vehicle has none; VB concatenation
        ' also turns Nothing into an empty string, so this holds whether _VehicleType comes back
        ' empty or Nothing.
        Assert.Equal("T01|250|", rowFleet("FleetNo") & "|" & CInt(rowFleet("Weight")) & "|" & clsTMS_ManifestFleet.GetTMS_ManifestFleet(" WHERE [TMS_ManifestFleet].[ID] = " & typFleet.ID, typConnection)._VehicleType)
        Assert.Equal(#3/2/2026 6:10:00 AM#, clsTMS_ManifestTimes.GetTMS_ManifestTimes(typTimes.ID, typConnection).ActStartTime)
        ' Each row is deleted through its own class by its ID.
        Assert.True(clsTMS_ManifestDriver.Delete_ManifestDriver(typDriver.ID, typConnection))
        Assert.True(clsTMS_ManifestFleet.Delete_ManifestFleet(typFleet.ID, typConnection))
        Assert.True(clsTMS_ManifestTimes.Delete_ManifestTimes(typTimes.ID, typConnection))
        ' The three counts are summed, so a zero proves all three rows are gone; GetManifestTimes
        ' returns a DataSet, so its rows are counted.
        Assert.Equal(0, clsTMS_ManifestDriver.GetManifestDrivers(5, typConnection).Count + clsTMS_ManifestFleet.GetManifestFleets(5, typConnection).Count + clsTMS_ManifestTimes.GetManifestTimes(5, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SenderReceiversDepotLinkIsSavedCorrectedAndFoundByItsArea()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lReceiverID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES ('BOLT', 'Bolt Traders')")
        Dim lDepotID As Long = Add(typConnection, "INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('BNE', 'Brisbane')")
        Assert.True(clsSenderReceiverDepot.InsertSenderReceiverDepot(New cls_SenderReceiverDepot With {.SenderReceiverID = lReceiverID, .DepotID = lDepotID, .AreaID = 4, .Distance = 30}, typConnection))
        ' The two-argument overload finds the link by sender/receiver and area; the one-argument
        ' overload below reads it by the link's own ID.
        Dim typLink As cls_SenderReceiverDepot = clsSenderReceiverDepot.GetSenderReceiverDepot(lReceiverID, 4, typConnection)

        typLink.Distance = 45
        Assert.True(clsSenderReceiverDepot.UpdateSenderReceiverDepot(typLink, typConnection))

        Assert.Equal(45.0, CDbl(clsSenderReceiverDepot.GetSenderReceiverDepot(typLink.ID, typConnection).Distance))
        ' Assert.Single over the DataSet's rows checks that the receiver has one depot link and
        ' that it points at the depot inserted.
        Assert.Equal(lDepotID, CLng(Assert.Single(clsSenderReceiverDepot.GetSenderReceiverDepots(lReceiverID, typConnection).Tables(0).Rows.Cast(Of DataRow))("DepotID")))
        ' No link has area 5, so the lookup returns an empty record with ID 0 rather than Nothing.
        Assert.Equal(0L, clsSenderReceiverDepot.GetSenderReceiverDepot(lReceiverID, 5, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentsPalletMovementIsRecordedAndCorrectedOnItsOwn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsPalletTracking.InsertWMS_PalletTracking(New cls_WMS_PalletTracking With {.ReferenceTypeID = 2, .ReferenceID = 15, .PalletTypeID = 3, .QtyIn = 4, .PalletTransferNo = "PT7"}, typConnection))
        ' Rows turns a one-column, one-row result into just the ID, which CLng parses; this holds
        ' only while the table has a single row.
        Dim lID As Long = CLng(Rows(typConnection, "SELECT [ID] FROM [WMS_PalletTracking]"))

        ' The update is given a new object carrying the ID and every field again, with QtyOut and
        ' QtyExchange now filled in.
        Assert.True(clsPalletTracking.UpdateWMS_PalletTracking(New cls_WMS_PalletTracking With {.ID = lID, .ReferenceTypeID = 2, .ReferenceID = 15, .PalletTypeID = 3, .QtyIn = 4, .QtyOut = 1, .QtyExchange = 2, .PalletTransferNo = "PT7"}, typConnection))

        ' The quantities are cast to INT so they print as whole numbers in the joined string.
        Assert.Equal("15|3|4|1|2|PT7", Rows(typConnection, "SELECT [ReferenceID], [PalletTypeID], CAST([QtyIn] AS INT), CAST([QtyOut] AS INT), CAST([QtyExchange] AS INT), [PalletTransferNo] FROM [WMS_PalletTracking]"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
