' Runs transport, services, CRM, audit, manifest and purchase-order printouts on a freshly
' connected database and checks two things: the preview's markup, where each value must appear as
' a whole element text, and the rendered pages, where boxes given in millimetres must carry ink.
' PreviewPages renders captured markup to a temporary PDF and reads its pages back.
' NamedLayoutPages prints a named layout with one placeholder bound to a record ID.
' SharedPreviewMarkup puts clsPrinting's shared preview into editing mode for one print and
' restores it. Each test seeds rows by SQL, calls the print, then requires an empty message
' history on the connection's handler.
Imports System.Drawing
Imports DBConnector

''' <summary>
''' The transport, services and shared printouts on the print layouts db/schema.sql ships: each printout, run from its
''' public call on a fresh database, gives pages that carry the document's own values where the shipped layout puts them.
''' </summary>
Public Class PrintLayoutsTransportServicesTests

    ''' <summary>The pages of a preview's markup (pages split as the preview splits them), laid out by lib/Print_Preview.</summary>
    Friend Shared Function PreviewPages(sMarkup As String) As List(Of Bitmap)
        ' A fresh GUID in the name keeps concurrent calls from writing to the same temporary file.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "PrintLayouts-" & Guid.NewGuid().ToString("N") & ".pdf")
        ' ErrorException is shared by the whole process, so it is cleared first; otherwise a
        ' failure left by an earlier print would make the Assert.Null below fail here.
        Print_Preview.PrintPreview.ErrorException = Nothing
        Dim prvPages As New Print_Preview.PrintPreview(False)
        ' The markup is split on the same page marker the preview uses; RemoveEmptyEntries drops
        ' empty pieces, so "A<!--PAGE-->B<!--PAGE-->" gives two pages, not three.
        prvPages.PrintToPDF(sFile, sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries), Nothing, New Hashtable)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' The pages are read before the file is deleted on the next line; deleting first would
        ' leave nothing to read.
        Dim lstPages As List(Of Bitmap) = PrintedPage.PdfPages(sFile)
        File.Delete(sFile)
        Return lstPages
    End Function

    ''' <summary>
    ''' The pages a named print layout gives for the condition its printout passes, through clsPrinting.PrintToPDF (for the
    ''' printouts that only preview a layout over its data, whose pages the preview shows but does not hand on).
    ''' </summary>
    Private Shared Function NamedLayoutPages(typConnection As clsConnectionVars, sName As String, sKey As String, lID As Long) As List(Of Bitmap)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "PrintLayouts-" & Guid.NewGuid().ToString("N") & ".pdf")
        ' The single-entry table binds the layout's placeholder, such as "%NotesID%", to the
        ' record's ID; a False result fails the test before any pages are read.
        Assert.True(clsPrinting.PrintToPDF(sFile, sName, typConnection, New Hashtable From {{sKey, lID}}))
        Dim lstPages As List(Of Bitmap) = PrintedPage.PdfPages(sFile)
        File.Delete(sFile)
        Return lstPages
    End Function

    ''' <summary>Runs a printout that previews through clsPrinting's shared preview, with its page markup offered first.</summary>
    Private Shared Function SharedPreviewMarkup(actPrint As Action) As String
        ' EditingMode lives on a shared object, so its current value is saved and put back in
        ' Finally, even when an assertion below throws, and later tests see what they expect.
        Dim bEditing As Boolean = clsPrinting.PrintPreviewObject.EditingMode
        clsPrinting.PrintPreviewObject.EditingMode = True
        Try
            Dim iPreviews As Integer
            ' Assert.Single requires exactly one captured markup, and the next line requires
            ' exactly one preview shown.
            Dim sMarkup As String = Assert.Single(ServicesPrintTests.PreviewMarkups(actPrint, iPreviews))
            Assert.Equal(1, iPreviews)
            Return sMarkup
        Finally
            clsPrinting.PrintPreviewObject.EditingMode = bEditing
        End Try
    End Function

    <Fact>
    Public Sub ACrmNoteIsPreviewedWithItsNumberAndText()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        ' Identity is read right after the insert, so it is this note's ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [CRM_Notes] ([TxnNo], [TxnDate], [Contact], [Detail]) VALUES ('N0001', '2026-08-03', 'Jo Smith', 'Call back about the late delivery.')"))
        Dim lNoteID As Long = typConnection.dbcConnector.Identity

        Dim sMarkup As String = SharedPreviewMarkup(Sub() clsCRM_Notes.Print(lNoteID, typConnection))

        ' The surrounding ">" and "<" make each value match a whole element text rather than part
        ' of a longer one.
        Assert.Contains(">N0001<", sMarkup)
        Assert.Contains(">Call back about the late delivery.<", sMarkup)
        ' The note's number at the top right, its text under the header.
        Dim bmpPage As Bitmap = PreviewPages(sMarkup)(0)
        ' HasInk's arguments read as left, top, width and height in millimetres: the number's box
        ' is 150 mm across and 10 mm down, the text's box starts 34 mm down.
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        Assert.True(PrintedPage.HasInk(bmpPage, 7, 34, 60, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAuditLogEntryIsPreviewedWithItsUserActionAndDescription()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The user is found by name; if no ANNA row existed, the subquery would give NULL and the
        ' ">ANNA<" check would fail. The enum values are passed as integers, and the printout
        ' turns them into the ">Debtor journal<" and ">Edit<" texts checked below.
        Assert.True(dbc.ExecSQL("INSERT INTO [AuditLog] ([SourceEnum], [ActionEnum], [ReferenceCode], [Description], [UserID], [AuditTime]) VALUES (@Source, @Edit, 'WIDGET', 'Price changed from 2.50 to 2.75', (SELECT [ID] FROM [User] WHERE [Username] = 'ANNA'), '2026-08-03T10:15:00')",
                                New Hashtable From {{"@Source", CInt(EnumAuditLog_SourceName.Debtor_Journal)}, {"@Edit", CInt(EnumAuditLog_Action.Edit)}}))
        Dim lLogID As Long = dbc.Identity

        ' Starts False, so a print that never reaches the assignment inside the lambda still fails
        ' the check below.
        Dim bPrinted As Boolean = False
        Dim sMarkup As String = SharedPreviewMarkup(Sub() bPrinted = clsAuditLog.Print(lLogID, typConnection))

        Assert.True(bPrinted)
        Assert.Contains(">ANNA<", sMarkup)
        Assert.Contains(">Debtor journal<", sMarkup)
        Assert.Contains(">Edit<", sMarkup)
        Assert.Contains(">Price changed from 2.50 to 2.75<", sMarkup)
        Assert.Contains(">Acme Logistics Pty Ltd<", sMarkup)
        Assert.True(PrintedPage.HasInk(PreviewPages(sMarkup)(0), 7, 34, 60, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The support note's report is previewed over its layout's data; the same layout, for the same note, pages its number and lines.</summary>
    <Fact>
    Public Sub ASupportNoteIsPreviewedAndItsLayoutCarriesTheNoteAndItsLines()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Support_Notes] ([TxnNo], [TxnDate], [NoteDescription]) VALUES ('SN-1', '2026-08-03', 'Printer offline')"))
        Dim lNoteID As Long = dbc.Identity
        ' One line with the note's ID; the ink at 10, 50 checked below is where the layout puts
        ' it.
        Assert.True(dbc.ExecSQL("INSERT INTO [SupportLine] ([SupportNoteID], [LineDetail], [Hours]) VALUES (@ID, 'Reset the spooler', 1)", New Hashtable From {{"@ID", lNoteID}}))

        Dim iPreviews As Integer
        ' The captured markup is discarded; only the preview count matters here, because the pages
        ' are checked through NamedLayoutPages instead.
        ServicesPrintTests.PreviewMarkups(Sub() clsSupport_Notes.Print(lNoteID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' Assert.Single requires the note and its one line to fit on a single page of the
        ' Support_Report layout.
        Dim bmpPage As Bitmap = Assert.Single(NamedLayoutPages(typConnection, "Support_Report", "%NotesID%", lNoteID))
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        Assert.True(PrintedPage.HasInk(bmpPage, 10, 50, 60, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A consignment's labels are previewed; their layout gives a 100 x 50 mm label a line of the consignment, its number at the top.</summary>
    <Fact>
    Public Sub AConsignmentsLabelsArePreviewedALabelALine()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [ReceiverName]) VALUES ('CN0001', 'PO77', 'Corner Store')"))
        Dim lConsignmentID As Long = dbc.Identity
        ' Both rows reuse the same @ID parameter, giving the consignment two lines and so two
        ' labels.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [LineNumber], [Reference]) VALUES (@ID, 1, 'L1'), (@ID, 2, 'L2')", New Hashtable From {{"@ID", lConsignmentID}}))

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ServicesPrintTests.PreviewMarkups(Sub() bPrinted = clsConsignmentLabel.Print(lConsignmentID, typConnection, 0), iPreviews)

        ' The handler's message history is the failure message, so a False result shows what the
        ' print reported.
        Assert.True(bPrinted, typConnection.chlHandler.GetMessageHistory())
        Assert.Equal(1, iPreviews)
        Dim lstLabels As List(Of Bitmap) = NamedLayoutPages(typConnection, "Consignment_Label", "%CONNOTEID%", lConsignmentID)
        ' Two pages means one label a line; the check on index 1 confirms that the second label,
        ' not just the first, carries its number at the top.
        Assert.Equal(2, lstLabels.Count)
        Assert.True(PrintedPage.HasInk(lstLabels(1), 5, 4, 40, 5, 100))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWebConsignmentPrintsToPdfAsItsOriginalAndItsCopy()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [SenderName], [ReceiverName]) VALUES ('CN0001', 'PO77', 'Acme Foods', 'Corner Store')"))
        Dim lConsignmentID As Long = dbc.Identity
        Dim sFolder As String = PrintJobsTests.NewFolder()

        ' The file name is joined to the folder, so the folder path must end with a separator for
        ' the read below to find it.
        Assert.True(clsConsignmentPrintWeb.PrintConsignmentToPDF(lConsignmentID, sFolder, "CN0001.pdf", typConnection))

        Dim lstPages As List(Of Bitmap) = PrintedPage.PdfPages(sFolder & "CN0001.pdf")
        ' Two pages, the original and its copy; the All check requires both to carry the number
        ' box and the box 22 mm down.
        Assert.Equal(2, lstPages.Count)
        Assert.True(lstPages.All(Function(bmp) PrintedPage.HasInk(bmp, 150, 10, 55, 6) AndAlso PrintedPage.HasInk(bmp, 10, 22, 50, 6)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A return request is previewed over its layout's data; the same layout, for the same request, pages its number.</summary>
    <Fact>
    Public Sub AReturnRequestsLayoutCarriesTheRequestsNumber()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The request's ID is bound below to the layout's "%consignmentid%" placeholder, spelled
        ' as the layout expects it.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNPickupRequest] ([Consignment_Number], [Consignment_Reference], [SenderName]) VALUES ('RR0001', 'RET9', 'Corner Store')"))
        Dim lRequestID As Long = dbc.Identity

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ServicesPrintTests.PreviewMarkups(Sub() bPrinted = clsConsignmentPrint.PrintConsignReturnRequest(lRequestID, typConnection), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        Dim bmpPage As Bitmap = Assert.Single(NamedLayoutPages(typConnection, "TMS_Consignment_ReturnRequest", "%consignmentid%", lRequestID))
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        Assert.True(PrintedPage.HasInk(bmpPage, 10, 22, 50, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Text printed to PDF takes the TEXT_TO_PDF_PRINT_FORMAT layout (TextField4), not the name the layout is found by.</summary>
    <Fact>
    Public Sub TextIsPrintedToPdfOnItsLayout()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "PrintLayouts-" & Guid.NewGuid().ToString("N") & ".pdf")

        ' The call returns nothing checked here, so the ink found at 5, 5 on the single page is
        ' the only evidence the text was printed.
        clsCommonFunctions.PrintTextFileToPDF(sFile, "Manifest M100 closed: all consignments delivered.", typConnection)

        Assert.True(PrintedPage.HasInk(Assert.Single(PrintedPage.PdfPages(sFile)), 5, 5, 60, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        File.Delete(sFile)
    End Sub

    ''' <summary>A local manifest's tally sheet lists each consignment under the account or COD customers (by the debtor's trading terms).</summary>
    <Fact>
    Public Sub ATallySheetListsTheManifestsConsignmentsByCustomer()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' Insert's result is used as the new row's ID, here the driver's ID for the manifest.
        Dim lDriver As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [TMS_Driver] ([Name]) VALUES ('Bob Ray')", Nothing)
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered], [DriverID]) VALUES ('M200', '2026-08-03', @Driver)", New Hashtable From {{"@Driver", lDriver}}))
        Dim lManifestID As Long = dbc.Identity
        ' D001 is inserted with no terms and D002 with the COD terms, so the tally sheet must
        ' place one under account customers and the other under COD customers.
        Dim lCOD As Long = TestDatabase.AddParam(typConnection, "TRADING_TERMS", "COD", 0)
        Dim lAccount As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D001', 'Acme Stores')", Nothing)
        ' lCOD is a Long, so concatenating it into the SQL gives a plain number.
        Dim lCash As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [TermsID]) VALUES ('D002', 'Cash Mart', " & lCOD & ")", Nothing)
        ' dbc.Identity is read inside the ManifestLine insert's parameters, right after the
        ' consignment insert, so each manifest line points to the consignment just added;
        ' reordering the two inserts would break that link.
        For Each kvp In New Dictionary(Of String, Long) From {{"CN201", lAccount}, {"CN202", lCash}}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID]) VALUES (@No, @Debtor)", New Hashtable From {{"@No", kvp.Key}, {"@Debtor", kvp.Value}}))
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@M, @C)", New Hashtable From {{"@M", lManifestID}, {"@C", dbc.Identity}}))
        Next

        Dim iPreviews As Integer
        Dim sMarkup As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() clsPrintManifestTallySheet.PrintTallySheet(lManifestID, typConnection), iPreviews))

        Assert.Equal(1, iPreviews)
        Assert.Contains(">M200<", sMarkup)
        ' The trailing space with no "<" means the driver's name begins an element that carries
        ' more text after it.
        Assert.Contains(">Bob Ray ", sMarkup)
        ' (?s) lets .* cross line breaks; the pattern requires CN201 beside Acme Stores to come
        ' before CN202 beside Cash Mart, matching the two customer groups.
        Assert.Matches("(?s)>CN201</LABEL><LABEL [^>]*>Acme Stores<.*>CN202</LABEL><LABEL [^>]*>Cash Mart<", sMarkup)
        Assert.True(PrintedPage.HasInk(PreviewPages(sMarkup)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An order of the laboratory test type (NumField1 3) with no format of its own prints on the laboratory test order's layout.</summary>
    <Fact>
    Public Sub ALaboratoryTestOrderIsPreviewedOnItsOwnLayout()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        ' The order is built with an empty line array, so the page carries only the header and the
        ' lab test title.
        Dim typOrder As New cls_PurchaseOrder With {.SupplierID = 7, .SupplierName = "Test Labs", .WarehouseID = 1, .OrderDate = #2026-04-01#, .Reference = "Q-1",
                                                    .OrderTypeID = TestDatabase.AddParam(typConnection, "PURCHASE_ORDER_TYPE", "LAB", 3), .EnteredByID = 1,
                                                    .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection)), .PurchaseOrderLines = {}}
        ' InsertPurchaseOrder returns the order number it assigned, and the markup below must show
        ' that number.
        Dim sOrderNo As String = clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection)

        Dim iPreviews As Integer
        Dim sPage As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() clsPrintPurchaseOrder.PrintPurchaseOrder(typOrder.ID, typConnection), iPreviews))

        Assert.Equal(1, iPreviews)
        Assert.Contains(">Laboratory test order<", sPage)
        Assert.Contains(">" & sOrderNo & "<", sPage)
        Assert.True(PrintedPage.HasInk(PreviewPages(sPage)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A sales orders' bulk picking slip lists a row a bin and product to pick, with the orders it goes to under it.</summary>
    <Fact>
    Public Sub ASalesBulkPickingSlipListsItsBinsAndTheirOrders()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lManifestID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber], [DateEntered]) VALUES ('M300', '2026-08-03')", Nothing)
        ' Each insert takes the ID returned by the one before it, linking slip to manifest, order
        ' to slip, line to order and product, and batch bin to bin.
        Dim lSlipID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [SalesOrderBulkSlip] ([SlipNumber], [DateWanted], [WarehouseID], [ManifestID]) VALUES ('BS0001', '2026-08-03', 1, " & lManifestID & ")", Nothing)
        Dim lOrderID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo], [BulkPickSlipID]) VALUES ('SO0001', '00', " & lSlipID & ")", Nothing)
        Dim lProductID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES ('WIDGET', 'Widget', 'Widget')", Nothing)
        Dim lLineID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [SalesOrderLine] ([SalesOrderID], [LineNumber], [ProductID]) VALUES (" & lOrderID & ", '1', " & lProductID & ")", Nothing)
        Dim lBinID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [WMS_BinLocation] ([Code]) VALUES ('A-01')", Nothing)
        Dim lBatchBinID As Long = ServerQueueTests.Insert(typConnection, "INSERT INTO [WMS_ProdWHBatchBin] ([BinLocationID]) VALUES (" & lBinID & ")", Nothing)
        ' The batch detail ties the order line to the batch bin in bin A-01 with 5 ordered and 5
        ' shipped, which gives the slip its one row to pick.
        Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProdWHBatchBinID], [QtyOrdered], [QtyShipped]) VALUES (@Order, @Line, @BatchBin, 5, 5)",
                                New Hashtable From {{"@Order", lOrderID}, {"@Line", lLineID}, {"@BatchBin", lBatchBinID}}))

        Dim iPreviews As Integer
        Dim sMarkup As String = Assert.Single(ServicesPrintTests.PreviewMarkups(Sub() clsBulkSalesPickSipPrint.PrintBulkPickSlip(New List(Of Long) From {lOrderID}, lSlipID, False, typConnection), iPreviews))

        Assert.Equal(1, iPreviews)
        Assert.Contains(">BS0001<", sMarkup)
        ' The bin code's label must be followed directly by the product code's label, one row a
        ' bin and product.
        Assert.Matches(">A-01</LABEL><LABEL [^>]*>WIDGET<", sMarkup)
        ' The order's number and back-order number are joined by a hyphen, followed by " 1".
        Assert.Contains(">SO0001-00 1<", sMarkup)
        ' One order is counted; the item count follows the trailing space and is not checked.
        Assert.Contains(">Orders 1 Items ", sMarkup)
        Assert.True(PrintedPage.HasInk(PreviewPages(sMarkup)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
