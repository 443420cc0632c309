''' <summary>Transport consignments' parts: extra charges, credits, pickup requests, pre-deliveries, web batches and scan files, on the stand-in database.</summary>
Public Class ConsignmentTests

    ''' <summary>A consignment row with its number; returns its ID.</summary>
    Private Shared Function SeedConsignment(ByVal typConnection As clsConnectionVars, ByVal sNumber As String) As Long
        ' Only the number is set. The tests that call this need nothing else on the row, and they
        ' use the returned ID as the foreign key.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES (@Number)", New Hashtable From {{"@Number", sNumber}}))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub TransportModeAddsItsExtraChargeThatIsReadBackWithTheConsignment()
        ' As in every test here, the final check that the message history is empty makes any
        ' logged error a failure.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The GL account 41 and the fuel-levy flag given here are expected to reappear on the
        ' consignment's charge line.
        Dim typRail As New cls_ExtraCharge With {.Code = "RAIL", .Description = "Rail surcharge", .GLAccountID = 41, .ApplyFuelLevy = DBConnector.YesNoType.Yes}
        ' The insert fills typRail.ID. That ID is then used as the mode's NumField1 and checked as
        ' the line's ChargeID.
        Assert.True(clsExtraCharge.InsertExtraCharge(typRail, typConnection))
        ' A TRANSPORT_MODE parameter names its extra charge in NumField1.
        Dim lRailModeID As Long = TestDatabase.AddParam(typConnection, "TRANSPORT_MODE", "RAIL", typRail.ID)
        ' The charge lines start empty, so exactly one line is expected after the add.
        Dim typConsignment As New cls_TMS_Consignment With {.ExtraChargeLines = {}}
        ' This call fills in the transport mode from its Param ID. The charge is not added until
        ' the next call.
        clsConsignment.PopulateTransportMode(typConsignment, lRailModeID, typConnection)

        ' The new line is expected to copy the charge's ID, description and GL account.
        Assert.True(clsConsignment.AddTransportExtraCharge(typConsignment, typConnection))
        Dim typLine As cls_TMS_ConsignmentExtraCharges = Assert.Single(typConsignment.ExtraChargeLines)
        Assert.Equal(typRail.ID, typLine.ChargeID)
        Assert.Equal("Rail surcharge", typLine.Description)
        Assert.Equal(41L, typLine.GLAccountID)

        ' The line was built before any consignment row existed. The consignment gets its ID only
        ' now, before its lines are saved against it.
        typConsignment.ID = SeedConsignment(typConnection, "CN000001")
        Assert.True(clsConsignmentExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection))
        ' This new consignment holds only the ID. The call below both returns a DataSet and fills
        ' typRead's ExtraChargeLines, and both results are checked.
        Dim typRead As New cls_TMS_Consignment With {.ID = typConsignment.ID}
        Dim dtsCharges As DataSet = clsConsignmentExtraCharge.GetConsignmentExtraCharges(typRead, typConnection)

        ' Code and _ChargeCode come from the extra charge itself, since the saved line only holds
        ' the charge's ID.
        Assert.Equal("RAIL", Assert.Single(dtsCharges.Tables(0).Rows.Cast(Of DataRow)())("Code"))
        Assert.Equal("RAIL", Assert.Single(typRead.ExtraChargeLines)._ChargeCode)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.ExtraChargeLines(0)._ApplyFuelLevy)
        Assert.Equal("Rail surcharge", clsExtraCharge.GetExtraCharge(typRail.ID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentInvoicePrintsToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' _UseSuppliedConsignmentNo keeps CN000001 as given, and the invoice line below refers to
        ' that number.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True, .ReceiverName = "Bolt Traders"}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Dim lConsignmentID As Long = typConsignment.ID
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustCode = "D001", .CustName = "Acme Stores", .DateField1 = #3/10/2026#}
        ' The line names the consignment twice: by number in TextField1 and by ID in NumField1.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 100, .LineID = 1, .Notes = "Freight", .TextField1 = "CN000001", .NumField1 = lConsignmentID}}
        ' There are no distributions, but the array is set to an empty one rather than left unset.
        typInvoice.InvoiceDistributions = {}
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection))
        ' Each run gets its own folder under the temp path. The trailing separator lets the PDF
        ' path below be built by plain concatenation of folder and file name.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)

        Assert.True(clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoiceToPDF(typInvoice.ID, sFolder, "INV0001.pdf", typConnection))

        ' The preview's ErrorException is checked as well as the call's result, so a caught
        ' rendering error still fails the test.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The shipped layout puts the invoice's number alone at the top right, and the consignment's number at the left of its lines.
        Dim bmpPage As Drawing.Bitmap = PrintedPage.PdfPages(sFolder & "INV0001.pdf")(0)
        ' Only the first page is rasterised and searched for ink.
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        Assert.True(PrintedPage.HasInk(bmpPage, 10, 50, 35, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub CreditIsNumberedAndReadBackWithItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The credit line names this charge only by ChargeTypeID, yet the GL account 41 is
        ' expected back on the line read below.
        Dim typCharge As New cls_ExtraCharge With {.Code = "FREIGHT", .Description = "Freight", .GLAccountID = 41}
        Assert.True(clsExtraCharge.InsertExtraCharge(typCharge, typConnection))
        Dim lConsignmentID As Long = SeedConsignment(typConnection, "CN000001")
        ' No Reference is set, so the insert has to supply one.
        Dim typCredit As New cls_TMS_CNCredit With {.CreditDate = #3/10/2026#, .ConsignmentID = lConsignmentID, .SubTotal = 20, .Tax = 2, .Total = 22, .Notes = "Late delivery"}
        typCredit.CreditLines = {New cls_TMS_CNCreditLine With {.ConsignmentID = lConsignmentID, .ChargeTypeID = typCharge.ID, .ChargeQuantity = 1, .ChargeRate = 20, .LineTotal = 20, .Tax = 2}}

        ' The insert returns the new credit's number, and on this database the first credit is
        ' expected to be CC0001.
        Assert.Equal("CC0001", clsCNCredit.InsertTMS_CNCredit(typCredit, typConnection))
        ' With True as the third argument, the credit's lines are expected to come back as well.
        Dim typRead As cls_TMS_CNCredit = clsCNCredit.GetTMS_CNCredit(typCredit.ID, typConnection, True)

        ' A credit saved without a reference takes its number as the reference.
        Assert.Equal("CC0001", typRead.Reference)
        Assert.Equal("Late delivery", typRead.Notes)
        Assert.Equal(22D, typRead.Total)
        Dim typLine As cls_TMS_CNCreditLine = Assert.Single(typRead.CreditLines)
        ' LineTotal is compared as a Double, while the credit's Total above is compared as a
        ' Decimal.
        Assert.Equal(20.0, typLine.LineTotal)
        Assert.Equal(41L, typLine._GLAccountID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PickupRequestIsNumberedSavedWithItsLinesAndMovesStatus()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' CN_PICKUP_REQ_STATUS rows carry the status's number in NumField1 (the enum names none of them).
        Dim eBooked As ePickupRequestStatus = CType(1, ePickupRequestStatus)
        Dim lBookedID As Long = TestDatabase.AddParam(typConnection, "CN_PICKUP_REQ_STATUS", "BOOKED", eBooked)
        ' Pickup requests are handled through an instance bound to the connection, not through
        ' shared methods.
        Dim clsRequests As New clsCNPickupRequest(typConnection)
        Dim typRequest As New cls_TMS_Consignment With {.Consignment_Date = #3/10/2026#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .PickupDate = #3/11/2026#}
        typRequest.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typRequest.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        ' A single line is given, and it is read back below through the separate line class.
        typRequest.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 3, .Weight = 45}}

        ' The insert writes the new number, PR0001, back into the object's Consignment_Number.
        Assert.True(clsRequests.InsertTMS_CNPickupRequest(typRequest))
        Assert.Equal("PR0001", typRequest.Consignment_Number)
        ' The status is set by its enum value and is read back as the Param ID whose NumField1
        ' holds that value.
        Assert.True(clsRequests.UpdatePickupRequestStatus(typRequest.ID, eBooked))
        Dim typRead As cls_TMS_Consignment = clsRequests.GetTMS_CNPickupRequest(typRequest.ID)

        Assert.Equal("Bolt Traders", typRead.ReceiverName)
        Assert.Equal("Shelbyville", typRead.ReceiverAddress.Suburb)
        Assert.Equal(lBookedID, typRead.PhysicalStatusID)
        Dim typLine As cls_TMS_ConsignmentLine = Assert.Single(New clsCNPickupRequestLine(typConnection).GetConsignmentLines(typRequest.ID))
        Assert.Equal("Cartons", typLine.Description)
        Assert.Equal(45D, typLine.Weight)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConfirmedPreDeliveryBooksTheConsignmentIn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' PREDELIVERY_CONFIRM_RESULT: 1 books the consignment in, 9 rejects it.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lConsignmentID As Long = SeedConsignment(typConnection, "CN000001")
        ' The booking's result is the row whose NumField1 is 1, the result that books the
        ' consignment in.
        Dim typBooking As New cls_TMS_CNPreDelivery With {.BookedWith = "Jo at the dock", .ConfirmationResultID = lConfirmedID, .BookinDate = #3/12/2026#, .DateCreated = #3/10/2026#}
        ' CNPreDeliveryLines is already a list on a new booking, so the line is added to it rather
        ' than assigned.
        typBooking.CNPreDeliveryLines.Add(New cls_TMS_CNPreDeliveryLine With {.ConsignmentID = lConsignmentID, .ConfirmedDeliveryDate = #3/12/2026#, .Notes = "Rear gate"})

        ' Besides the booking and its line, the insert is expected to stamp the consignment as
        ' completed and not rejected, with the book-in date.
        Assert.True(clsCNPreDelivery.InsertTMS_CNPreDelivery(typBooking, typConnection))

        Assert.Equal("Jo at the dock", clsCNPreDelivery.GetTMS_CNPreDelivery(typBooking.ID, typConnection).BookedWith)
        Dim typLine As cls_TMS_CNPreDeliveryLine = clsCNPreDeliveryLine.GetTMS_CNPreDeliveryLine(" WHERE [CNPreDeliveryID] = " & typBooking.ID, typConnection)
        Assert.Equal("Rear gate", typLine.Notes)
        ' These columns are read straight from the table so the check does not depend on any
        ' getter.
        Dim rConsignment As DataRow = typConnection.dbcConnector.GetDataSet("SELECT [PreDeliveryCompleted], [PreDeliveryBookinDate], [PreDeliveryRejected] FROM [TMS_Consignment] WHERE [ID] = " & lConsignmentID).Tables(0).Rows(0)
        Assert.Equal(1, CInt(rConsignment("PreDeliveryCompleted")))
        Assert.Equal(#3/12/2026#, CDate(rConsignment("PreDeliveryBookinDate")))
        Assert.Equal(0, CInt(rConsignment("PreDeliveryRejected")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WebBatchNumbersFollowOnAndTakeOnlyUnbatchedConsignments()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFirstID As Long = SeedConsignment(typConnection, "CN000001")
        Dim lSecondID As Long = SeedConsignment(typConnection, "CN000002")

        ' The prefix is WB and the web user is 5. The expected numbers show the prefix followed by
        ' an eight-digit counter starting at 1.
        Assert.True(clsCNWebBatch.StampNextBatchNumber(New List(Of Long) From {lFirstID}, "WB", 5, typConnection))
        ' The first consignment is batched already, so the next batch holds only the second.
        Assert.True(clsCNWebBatch.StampNextBatchNumber(New List(Of Long) From {lFirstID, lSecondID}, "WB", 5, typConnection))

        ' The first consignment keeps the batch it got first and is not moved into the second
        ' batch.
        Assert.Equal("WB00000001", clsCNWebBatch.GetMatchingWebBatch(lFirstID, typConnection).WebBatchNumber)
        Dim typSecond As cls_TMS_CNWebBatch = clsCNWebBatch.GetMatchingWebBatch(lSecondID, typConnection)
        Assert.Equal("WB00000002", typSecond.WebBatchNumber)
        Assert.Equal(5L, typSecond.CreatedByWebUserID)
        ' The second batch holds exactly one consignment, the second one.
        Assert.Equal(lSecondID, Assert.Single(clsCNWebBatch.GetConsignmentsInBatch(typSecond.ID, typConnection)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SingleScanFileIsSavedWithItsLinesAndMarksItsItemsScanned()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' FileServerStandIn takes the handler's server interface and keeps each saved file in
        ' SavedFiles for the check below.
        Dim clsServer As New FileServerStandIn
        typConnection.chlHandler.ServerInterface = clsServer
        Dim lConsignmentID As Long = SeedConsignment(typConnection, "CN000001")
        ' The item row is inserted without a Scanned value, and after the save it must read 1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_CNItemDetail] ([ConsignmentID], [ItemNo], [BarCode]) VALUES (@ID, 1, 'CN000001-1')", New Hashtable From {{"@ID", lConsignmentID}}))
        Dim lItemID As Long = typConnection.dbcConnector.Identity
        Dim typFile As New cls_TMS_CNBarcodeScanFile With {.Filename = "scan.txt", ._SingleScan = DBConnector.YesNoType.Yes}
        ' The file's content is the barcode text as ASCII bytes, and the file name matches the
        ' record's Filename.
        typFile.ScanFile = New SystemPublicInterface.cls_FileStructure With {.Filename = "scan.txt", .FileContent = System.Text.Encoding.ASCII.GetBytes("CN000001-1")}
        ' The scan line points at the item through CNItemDetailID. That link is how the save finds
        ' which item to mark scanned.
        typFile.CNBarcodeScanFileLines = New List(Of cls_TMS_CNBarcodeScanFileLines) From {New cls_TMS_CNBarcodeScanFileLines With {.CNItemDetailID = lItemID, .Barcode = "CN000001-1", .Scanned = DBConnector.YesNoType.Yes}}

        Assert.True(clsCNBarcodeScanFile.InsertCNBarcodeScanFile(typFile, typConnection))

        Assert.Equal("scan.txt", clsCNBarcodeScanFile.GetCNBarcodeScanFile(typFile.ID, typConnection).Filename)
        ' The file kept on the server takes the record's ID in front of its name.
        Assert.Equal(typFile.ID & ".scan.txt", Assert.Single(clsServer.SavedFiles).Filename)
        Assert.Equal("CN000001-1", clsCNBarcodeScanFileLines.GetTMS_CNBarcodeScanFileLines(" WHERE [CNBarcodeScanFileID] = " & typFile.ID, typConnection).Barcode)
        ' The item row is read directly, and its Scanned column is expected to hold 1.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataSet("SELECT [Scanned] FROM [TMS_CNItemDetail] WHERE [ID] = " & lItemID).Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentItemsAreListedWithTheirLine()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", ._UseSuppliedConsignmentNo = True, .Consignment_Date = #3/2/2026#}
        ' The line holds 2 items weighing 40. The two item rows below, at 1 item and 20 each, add
        ' up to that.
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 2, .Weight = 40}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        ' The insert fills in the line's ID, which the item rows then use as their
        ' ConsignmentLineID.
        Dim colItem As New Hashtable From {{"@LineID", typConsignment.ConsignmentLines(0).ID}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items], [Weight], [Barcode]) VALUES (@LineID, 1, 1, 20, 'CN000001-1'), (@LineID, 2, 1, 20, 'CN000001-2')", colItem))

        ' Each item row in the returned view carries its line's description.
        Dim dtvItems As DataView = clsCNItemLine.GetConsignmentItems(typConsignment.ID, typConnection)

        Assert.Equal(2, dtvItems.Count)
        Assert.Equal("Cartons", dtvItems(0)("Description"))
        ' The third argument picks the view's row. Row 1 is the second item, so ItemNo 2 is
        ' expected.
        Assert.Equal(2, clsCNItemLine.Populate_TMS_CNItemLine(dtvItems, typConnection, 1).ItemNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SalesOrderReferenceNamesEachConsignmentItsLinesAreOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The order starts with an empty reference, so the final text holds only what the two
        ' updates wrote.
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder] ([ConsignmentReference]) VALUES ('')"))
        Dim lOrderID As Long = dbc.Identity
        Dim lstLines As New List(Of cls_SalesOrderLine)
        For iLine As Integer = 1 To 3
            Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID]) VALUES (@OrderID)", New Hashtable From {{"@OrderID", lOrderID}}))
            lstLines.Add(New cls_SalesOrderLine With {.ID = dbc.Identity, .SalesOrderID = lOrderID})
        Next
        Dim lFirstID As Long = SeedConsignment(typConnection, "CN000001")
        Dim lSecondID As Long = SeedConsignment(typConnection, "CN000002")

        Assert.True(clsSalesOrder.UpdateSalesOrderConsignmentReference("CN000002", lSecondID, lstLines.Skip(2).ToList(), typConnection))
        Assert.True(clsSalesOrder.UpdateSalesOrderConsignmentReference("CN000001", lFirstID, lstLines.Take(2).ToList(), typConnection))

        ' Each consignment once, whichever order the lines were put on them.
        Assert.Equal("CN000001, CN000002", dbc.GetDataSet("SELECT [ConsignmentReference] FROM [SalesOrder] WHERE [ID] = @ID", New Hashtable From {{"@ID", lOrderID}}).Tables(0).Rows(0)(0).ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PreDeliveryAttemptIsCopiedIntoTheOrdersAndConsignmentsInstructions()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Setting the COPY_PRE_DELIVERY_LINES preference to Yes for group 0 turns on the copying
        ' this test checks.
        Assert.True(dbc.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'COPY_PRE_DELIVERY_LINES', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' This is the Param ID of the DateConfirmed result, looked up by the enum's number in
        ' NumField1.
        Dim lConfirmedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", CInt(clsPreDeliveryConfirmation.enumResult.DateConfirmed), ManageParameters.ReturnTypes.NumField1)
        ' A consignment as saved, with no instructions yet.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Instructions]) VALUES ('CN000001', '')"))
        Dim lConsignmentID As Long = dbc.Identity
        ' The order is tied to the consignment through ConsignmentID, which is how the consignment
        ' is reached from the confirmation line.
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [ConsignmentID]) VALUES ('SO1', @ConsignmentID)", New Hashtable From {{"@ConsignmentID", lConsignmentID}}))
        Dim lOrderID As Long = dbc.Identity
        Dim typConfirmation As New cls_TMS_PreDeliveryConfirmation With {.BookedWith = "Jo at the dock", .Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)}
        ' The line points at the customer order by document type and ID, and this is attempt
        ' number 1.
        typConfirmation.Lines.Add(New cls_TMS_PreDeliveryConfirmationLine With {.ReferenceTableTypeID = clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder, .ReferenceTableID = lOrderID,
                                                                                .ConfirmResultID = lConfirmedID, .ConfirmedDeliveryDate = #3/12/2026#, .Notes = "Rear gate", .AttemptNumber = 1})

        ' The message history is passed as the assertion's message, so a failure shows what was
        ' logged.
        Assert.True(clsPreDeliveryConfirmation.InsertOrUpdate_PreDeliveryConfirmation(typConfirmation, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The attempt as a line of text: the day it was made, the result, the date confirmed and the notes.
        Dim sAttempt As String = Today.ToString("dd/MM/yyyy") & " Date confirmed 12/03/2026 Rear gate" & vbCrLf
        Assert.Equal(sAttempt, dbc.GetDataSet("SELECT [Instructions] FROM [CustomerOrder] WHERE [ID] = @ID", New Hashtable From {{"@ID", lOrderID}}).Tables(0).Rows(0)(0).ToString)
        ' The same text must also land on the consignment, with nothing else in front of it.
        Assert.Equal(sAttempt, dbc.GetDataSet("SELECT [Instructions] FROM [TMS_Consignment] WHERE [ID] = @ID", New Hashtable From {{"@ID", lConsignmentID}}).Tables(0).Rows(0)(0).ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConfirmationRequestNamesTheReceiversOrdersOnTheManifestAndIsQueuedByEmail()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' New lines start Unknown (result 0); once e-mailed they read DetailsSentByEmail (10).
        Dim lEmailedID As Long = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", CInt(clsPreDeliveryConfirmation.enumResult.DetailsSentByEmail), ManageParameters.ReturnTypes.NumField1)
        ' The e-mail queue's statuses and run types, and a template for pre-delivery confirmations.
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(New cls_EmailDocumentTemplate With {.TemplateName = "Pre-delivery", .TemplateForID = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.PreDeliveryConfirmation, ManageParameters.ReturnTypes.NumField1), .Sender = "dispatch@example.test", .Subject = "Please confirm", .Active = 1, .Filename = "", .DefaultPath = ""}, typConnection))
        ' A receiver with a default e-mail address, and a manifest carrying one of its customer orders back to it.
        Assert.True(dbc.ExecSQL("INSERT INTO [SenderReceiver] ([Code], [Name], [PreDeliveryConfirmation]) VALUES ('R1', 'Bolt Traders', 1)"))
        Dim lReceiverID As Long = dbc.Identity
        ' The receiver's address is the default one for the SENDERRECEIVER reference type, with
        ' e-mail type 0.
        Assert.True(dbc.ExecSQL("INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress], [IsDefault]) VALUES (0, @ID, @Type, 'orders@bolt.example.test', 1)", New Hashtable From {{"@ID", lReceiverID}, {"@Type", CInt(ReferenceType.SENDERRECEIVER)}}))
        ' The consignment's ReceiverID is what links the manifest, through its line, to this
        ' receiver.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverID]) VALUES ('CN000001', @ID)", New Hashtable From {{"@ID", lReceiverID}}))
        Dim lConsignmentID As Long = dbc.Identity
        ' A BackOrderNo of 0 shows up in the note below as the "-0" after the order number.
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [BackOrderNo]) VALUES ('SO1', '0')"))
        Dim lOrderID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@ID)", New Hashtable From {{"@ID", lOrderID}}))
        ' The item line points at the order's line, so the chain from manifest line to item line
        ' to order line leads to order SO1.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([CustomerOrderLineID]) VALUES (@ID)", New Hashtable From {{"@ID", dbc.Identity}}))
        Dim lItemID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M00001')"))
        Dim lManifestID As Long = dbc.Identity
        ' The manifest line carries the consignment, the item line and the
        ' BackLoad_Order_NB_Delivery type together.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID], [ManifestType]) VALUES (@ManifestID, @ConsignmentID, @ItemID, @Type)",
                                New Hashtable From {{"@ManifestID", lManifestID}, {"@ConsignmentID", lConsignmentID}, {"@ItemID", lItemID}, {"@Type", CInt(e_ManifestType.BackLoad_Order_NB_Delivery)}}))

        Assert.True(clsPreDeliveryConfirmation.EmailConfirmationRequest(typConnection, lManifestID, lReceiverID, False), typConnection.chlHandler.GetMessageHistory())

        ' The confirmation is found by the manifest and the receiver the request was made for.
        Dim typRead As cls_TMS_PreDeliveryConfirmation = clsPreDeliveryConfirmation.GetTMS_PreDeliveryConfirmation(" WHERE ManifestID = " & lManifestID & " AND SenderReceiverID = " & lReceiverID, typConnection)
        Dim typLine As cls_TMS_PreDeliveryConfirmationLine = Assert.Single(typRead.Lines)
        Assert.Equal(CLng(clsPreDeliveryConfirmation.enumDocumentType.CustomerOrder), typLine.ReferenceTableTypeID)
        Assert.Equal(lOrderID, typLine.ReferenceTableID)
        Assert.Equal(lEmailedID, typLine.ConfirmResultID)
        Assert.Equal("Cust. Order SO1-0", typLine.Notes)
        ' The request waits in the e-mail queue under the receiver's code.
        Assert.Equal("R1", dbc.GetDataTable("SELECT [RefNo] FROM [EmailLogLines] WHERE [RefID] = @ID", New Hashtable From {{"@ID", typRead.ID}}).Rows(0)(0).ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RegisteredConsignmentNumberIsUsedByTheConsignmentThatTakesIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' CONSIGNMENT_NUMBER_STATUS rows keep the status in NumField1: 1 available, 2 used, 3 cancelled; the calling program reads them once.
        Dim clsStatuses As New clsConsignmentNumberStatus(typConnection)
        Dim lAvailableID As Long = clsConsignmentNumberStatus.Available.ID
        Dim typNumbers() As cls_CNRegister = {New cls_CNRegister With {.ConsignmentNumber = "ACM0001", .SenderReceiverID = 5, .StatusID = lAvailableID},
                                              New cls_CNRegister With {.ConsignmentNumber = "ACM0002", .SenderReceiverID = 5, .StatusID = lAvailableID}}
        ' Both numbers belong to sender/receiver 5, and both start as available.
        Assert.True(clsConsignmentNumber.InsertConsignmentNumber(typNumbers, typConnection))

        ' The ORDER BY makes ACM0001 the row that comes back first.
        Dim typFirst As cls_CNRegister = clsConsignmentNumber.GetConsignmentNumber(" WHERE [SenderReceiverID] = 5 AND [StatusID] = " & lAvailableID & " ORDER BY [ConsignmentNumber]", typConnection)
        Assert.Equal("ACM0001", typFirst.ConsignmentNumber)
        ' _CNRegisterID ties the new consignment to the register row. The insert is expected to
        ' store the consignment's ID on that row and mark it used.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = typFirst.ConsignmentNumber, ._CNRegisterID = typFirst.ID, .Consignment_Date = #3/9/2026#, .ExtraChargeLines = {}}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())
        Dim lSecondID As Long = clsConsignmentNumber.GetConsignmentNumber(" WHERE [ConsignmentNumber] = 'ACM0002'", typConnection).ID
        ' The second number is cancelled by its enum value, with no consignment ever having taken
        ' it.
        Assert.True(clsConsignmentNumber.UpdateConsignmentNumberStatus(lSecondID, eConsignmentNumberStatus.Cancelled, -1, typConnection))

        Assert.Equal(typConsignment.ID, clsConsignmentNumber.GetConsignmentNumber(typFirst.ID, typConnection).ConsignmentID)
        ' Assert.Same requires the very shared status objects to come back, not equal copies of
        ' them.
        Assert.Same(clsConsignmentNumberStatus.Used, clsConsignmentNumberStatus.GetConsignmentNumberStatus("ACM0001", typConnection))
        Assert.Same(clsConsignmentNumberStatus.Cancel, clsConsignmentNumberStatus.GetConsignmentNumberStatus("ACM0002", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentKeepsTheReferenceEnteredForItAndIsMarkedInterfaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' With _DefaultReference set, the given reference PO-77 must survive the insert on both
        ' the object and the saved row.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True, .ExtraChargeLines = {},
                                                              .Consignment_Reference = "PO-77", ._DefaultReference = True}

        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' Passing True is expected to set the consignment's LoadInterfaced to Yes.
        Assert.True(clsConsignment.UpdateConsigmmentInterfaced(typConnection, typConsignment.ID, True))

        Assert.Equal("PO-77", typConsignment.Consignment_Reference)
        Dim typRead As cls_TMS_Consignment = clsConsignment.GetConsignment(typConsignment.ID, typConnection, True)
        Assert.Equal("PO-77", typRead.Consignment_Reference)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.LoadInterfaced)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentKeepsItsPalletExchanges()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' _SaveConsignmentPallet is set so the insert also saves PalletDetail.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Number = "CN000001", .Consignment_Date = #3/9/2026#, ._UseSuppliedConsignmentNo = True, .ExtraChargeLines = {}, ._SaveConsignmentPallet = True}
        typConsignment.PalletDetail.Add(New cls_TMS_ConsignmentPallet With {.PalletCompanyID = 3, .QtyIn = 4, .QtyOut = 2, .PalletTransferNo = "PT-881"})

        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())

        Dim rPallet As DataRow = Assert.Single(clsTMS_ConsignmentPallet.GetConsignmentPallets(typConsignment, typConnection).Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal("PT-881", rPallet("PalletTransferNo"))
        Dim typPallet As cls_TMS_ConsignmentPallet = clsTMS_ConsignmentPallet.GetTMS_ConsignmentPallet(CLng(rPallet("ID")), typConnection)
        ' QtyIn is converted with CDbl so it can be compared with the Double 4.0.
        Assert.Equal(4.0, CDbl(typPallet.QtyIn))
        ' Saved again, its exchanges are replaced, not added to.
        typConsignment.PalletDetail.Clear()
        typConsignment.PalletDetail.Add(New cls_TMS_ConsignmentPallet With {.PalletCompanyID = 3, .QtyIn = 5, .PalletTransferNo = "PT-882"})
        ' The pallet save is called on its own here, and afterwards only PT-882 may remain.
        Assert.True(clsTMS_ConsignmentPallet.SaveConsignmentPallet(typConsignment, typConnection))
        Assert.Equal("PT-882", Assert.Single(clsTMS_ConsignmentPallet.GetConsignmentPallets(typConsignment, typConnection).Tables(0).Rows.Cast(Of DataRow)())("PalletTransferNo"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TemplateMakesTheDaysConsignmentWithItsLines()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' A template saved as its screen saves it: the header, then its lines for the new template (@ConsignmentID).
        Dim typTemplate As New cls_TMS_ConsignmentTemplate With {.Code = "WEEKLY", .Description = "Weekly delivery", .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .Instructions = "Leave at dock 3"}
        ' This call only builds the header's SQL. The test runs it and takes the new ID from
        ' Identity.
        Assert.True(dbc.ExecSQL(clsConsignmentTemplate.GetSQL_Insert_TMS_Consignment(typTemplate, typConnection)))
        typTemplate.ID = dbc.Identity
        typTemplate.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}
        ' The line SQL uses the @ConsignmentID parameter, which is bound here to the template's
        ' ID.
        Assert.True(dbc.ExecSQL(clsConsignmentTemplateLine.SaveConsignmentLines(typTemplate, typConnection), New Hashtable From {{"@ConsignmentID", typTemplate.ID}}))
        ' The code exists overall, but with the template's own ID excluded it does not count as a
        ' duplicate.
        Assert.True(clsConsignmentTemplate.IsExist_ConsignmentTemplate("WEEKLY", typConnection))
        Assert.False(clsConsignmentTemplate.IsExist_ConsignmentTemplate("WEEKLY", typConnection, typTemplate.ID))

        ' One template ID is passed and a count of 1 is expected. The date given becomes the new
        ' consignment's date.
        Assert.Equal(1L, clsConsignmentTemplate.CreateConsignment(New List(Of Long) From {typTemplate.ID}, #3/16/2026#, typConnection))

        ' The consignment made from the template is expected to get the first number, CN000001.
        Dim lConsignmentID As Long = clsConsignment.FindFirstConsignment("CN000001", typConnection)
        Dim typMade As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, typConnection)
        Assert.Equal(#3/16/2026#, typMade.Consignment_Date)
        Assert.Equal("Bolt Traders", typMade.ReceiverName)
        Assert.Equal("Leave at dock 3", typMade.Instructions)
        Assert.Equal(120.5D, Assert.Single(clsConsignmentLine.GetConsignmentLines(lConsignmentID, typConnection)).Weight)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SplitConsignmentGoingInTransitClosesEachItemLineAtItsDestination()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' This is the Param ID of the warehouse/depot location type, used for the planning rows
        ' below.
        Dim lWarehouseID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot)
        Dim lConsignmentID As Long = SeedConsignment(typConnection, "CN000001")
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID]) VALUES (@ID)", New Hashtable From {{"@ID", lConsignmentID}}))
        Dim lLineID As Long = dbc.Identity
        ' Two items of the line, both arrived at the delivery depot (5).
        Dim lstItemIDs As New List(Of Long)
        For iItem As Integer = 1 To 2
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo]) VALUES (@LineID, @ItemNo)", New Hashtable From {{"@LineID", lLineID}, {"@ItemNo", iItem}}))
            lstItemIDs.Add(dbc.Identity)
            ' Each item has an actual planning row at location 5 of the warehouse type.
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentPlanning] ([ConsignmentID], [CNItemLineID], [LocationReferenceTypeID], [LocationReferenceID], [InActualFlag]) VALUES (@ID, @ItemID, @TypeID, 5, 1)",
                                    New Hashtable From {{"@ID", lConsignmentID}, {"@ItemID", dbc.Identity}, {"@TypeID", lWarehouseID}}))
        Next
        ' Delivery depot 5 matches where the items already are, and the in-transit-full status is
        ' given both as a value and as a Param ID.
        Dim typConsignment As New cls_TMS_Consignment With {.ID = lConsignmentID, .DeliveryDepotID = 5, ._PhysicalStatusValue = eConsignOperStatus.InTransitFull,
            .PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.InTransitFull), .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.ID = lLineID}}}

        ' Saving the lines under this status is expected to add a destination planning row for
        ' each item line.
        Assert.True(clsConsignmentLine.SaveConsignmentLines(typConsignment, typConnection), typConnection.chlHandler.GetMessageHistory())

        ' The destination location type comes from the tracking parameters, not from a fixed ID.
        Dim tblDestinations As DataTable = dbc.GetDataTable("SELECT [CNItemLineID] FROM [TMS_ConsignmentPlanning] WHERE [LocationReferenceTypeID] = @TypeID ORDER BY [CNItemLineID]",
                                                            New Hashtable From {{"@TypeID", New clsTrackingParams(typConnection).DestinationLocationID}})
        ' The list must match exactly, in item order, which means one destination row per item and
        ' no extra rows.
        Assert.Equal(lstItemIDs, tblDestinations.Rows.Cast(Of DataRow)().Select(Function(r) CLng(r("CNItemLineID"))).ToList())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
