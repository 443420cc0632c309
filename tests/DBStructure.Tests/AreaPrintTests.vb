' Tests that run the transport, invoice, payment, warehouse and batch-card print jobs and check
' what they produced, read in one of four ways: page markup captured from the markup dialog,
' rendered preview or PDF pages checked for ink in a region, flags and counts written back to the
' database, or the exception left in the shared PrintPreview.ErrorException. PreviewMarkup drives
' any modal dialogs from the WinForms Idle event while a job runs. PrintPreview.SuppressErrors and
' ErrorException are static and shared across tests, so each test that expects a device failure
' reads that exception and then clears it. Each test connects its own database and, with one
' exception, ends by asserting that no message was logged.
Imports DBConnector
Imports System.IO

''' <summary>The print jobs of transport, warehouse and manufacturing, run to preview (page markup read first) or PDF, on the stand-in database.</summary>
Public Class AreaPrintTests

    ''' <summary>Signs in a super user, runs actPrint, and returns the page markup shown, closing each preview (bPreviewShown when one came) and answering OK to a print dialog.</summary>
    Friend Shared Function PreviewMarkup(typConnection As clsConnectionVars, actPrint As Action, ByRef bPreviewShown As Boolean) As String
        ' The super user is inserted here because clsSecurity below is built from dbc.Identity,
        ' which must still hold this row's ID.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name], [SuperUser]) VALUES ('ANNA', 'Anna Lee', 1)"))
        ' Nothing may run on dbc between the insert and this line, or Identity would name another
        ' row.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, dbc.Identity)
        ' Cleared so a failure left by an earlier test is not taken for this job's.
        Print_Preview.PrintPreview.ErrorException = Nothing
        ' Stays Nothing when no markup dialog opens; VB's & treats Nothing as an empty string, so
        ' the first append simply yields that dialog's text.
        Dim sMarkup As String = Nothing
        Dim bShown As Boolean
        ' Application.Idle also fires inside the message loops of modal dialogs the job opens, so
        ' this handler can answer them while actPrint is still blocked in ShowDialog.
        Dim hdlIdle As EventHandler = Sub()
                                          ' The list is copied first because closing a form
                                          ' removes it from OpenForms, which would break a live
                                          ' enumeration.
                                          For Each frmOpen As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                              If TypeOf frmOpen Is Windows.Forms.PrintPreviewDialog Then
                                                  bShown = True
                                                  frmOpen.Close()
                                              ElseIf frmOpen.Text = "Print" AndAlso frmOpen.GetType().Name = "DialogForm" Then
                                                  frmOpen.DialogResult = Windows.Forms.DialogResult.OK
                                              ElseIf frmOpen.Text = "Page markup" Then
                                                  ' Texts are appended, so an action that runs two
                                                  ' jobs returns both reports one after another;
                                                  ' Single throws if the dialog holds zero or several
                                                  ' text boxes.
                                                  sMarkup &= frmOpen.Controls.OfType(Of Windows.Forms.TextBox).Single().Text
                                                  frmOpen.DialogResult = Windows.Forms.DialogResult.Cancel
                                              End If
                                          Next
                                      End Sub
        ' Attached only for the job itself and removed in Finally, so a job that throws cannot
        ' leave the handler answering dialogs in later tests.
        AddHandler Windows.Forms.Application.Idle, hdlIdle
        Try
            actPrint()
        Finally
            RemoveHandler Windows.Forms.Application.Idle, hdlIdle
        End Try
        ' The lambda sets a local because VB lambdas cannot capture a ByRef parameter; the result
        ' is copied out after the job returns.
        bPreviewShown = bShown
        Return sMarkup
    End Function

    ''' <summary>
    ''' The report is an A4-sized page (210 by 297) whose header holds one label with sLabel as its
    ''' text. sLabel may carry its own markup: the record-label test closes the label, adds a
    ''' PICTURE and opens a new LABEL so that the closing tag written here still balances. The query
    ''' is wrapped in the start and end markers of a block named Table.
    ''' </summary>
    Private Shared Sub AddFormat(typConnection As clsConnectionVars, sName As String, sLabel As String, sSQL As String)
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = sName, .LastUpdated = Now,
            .Report = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LABEL X=""10"" Y=""5"" WIDTH=""190"" HEIGHT=""6"">" & sLabel & "</LABEL></HEADER><FOOTER HEIGHT=""10""/></REPORT>",
            .SQL_Statement = "<|START|=Table>" & sSQL & "<|END|>"}, typConnection))
    End Sub

    ''' <summary>
    ''' First column of the first row; if the query returns no rows, Rows(0) throws, so callers that
    ''' filter on a flag also prove that some row carries it.
    ''' </summary>
    Private Shared Function Scalar(typConnection As clsConnectionVars, sSQL As String) As Object
        Return typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows(0)(0)
    End Function

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no hyphens; the trailing separator lets callers
        ' append a file name with & alone.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "AreaPrintTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    <Fact>
    Public Sub AConsignmentPreviewsWithItsFreightTypeAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' AddParam returns the new parameter's ID, which the consignment stores as its freight
        ' type.
        Dim lRoadID As Long = TestDatabase.AddParam(typConnection, "FREIGHT_TYPE", "ROAD", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo], [FreightTypeID]) VALUES ('CN0001', 'PO77', '', '', '', '', @FreightTypeID)", New Hashtable From {{"@FreightTypeID", lRoadID}}))
        ' Read straight after the insert, before any other statement changes Identity.
        Dim lConsignmentID As Long = dbc.Identity
        Dim bShown As Boolean
        Dim bResult As Boolean
        ' The format and its data go to the preview as they are (no page markup to read first).
        PreviewMarkup(typConnection, Sub() bResult = clsConsignmentPrint.PrintConsignment(lConsignmentID, typConnection), bShown)

        Assert.True(bResult)
        Assert.True(bShown)
        ' Filtering on PrintedFlag = 1 makes this check both that the consignment is flagged and
        ' that its count went up to exactly 1.
        Assert.Equal(1, CInt(Scalar(typConnection, "SELECT [PrintCount] FROM [TMS_Consignment] WHERE [PrintedFlag] = 1")))
        ' An empty history means the job logged no message of any kind.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReturnRequestPreviewsAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNPickupRequest] ([Consignment_Number], [Consignment_Reference]) VALUES ('RR0001', 'RET9')"))
        Dim lRequestID As Long = dbc.Identity
        Dim bShown As Boolean
        Dim bResult As Boolean
        PreviewMarkup(typConnection, Sub() bResult = clsConsignmentPrint.PrintConsignReturnRequest(lRequestID, typConnection), bShown)

        Assert.True(bResult)
        Assert.True(bShown)
        ' As with consignments, the request must be flagged and counted exactly once.
        Assert.Equal(1, CInt(Scalar(typConnection, "SELECT [PrintCount] FROM [TMS_CNPickupRequest] WHERE [PrintedFlag] = 1")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnOnlinePickupRequestPrintsToPdfInItsOwnFormatWhenTheWebDefaultAsks()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' With this preference set to Yes, the consignment is printed in the pickup request's own
        ' format rather than the ordinary one.
        ProductTests.AddPreference(typConnection, "WEB", "PRINT_ONLINE_PICKUP_REQUEST", clsYesNoVar.Yes(typConnection))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number]) VALUES ('CN0001')"))
        Dim lConsignmentID As Long = dbc.Identity
        Dim sFolder As String = NewFolder()

        ' Folder and file name are passed separately, so the folder must end in a separator, which
        ' NewFolder provides.
        Assert.True(clsConsignmentPrint.PrintOnline_Pickup_RequestToPDF(lConsignmentID, sFolder, "CN0001.pdf", typConnection))

        ' The consignment's number at the top right of the pickup request's own layout.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "CN0001.pdf")(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' Reached only when every assertion above passes.
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AWebConsignmentPreviewsItsOriginalAndCopy()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference]) VALUES ('CN0001', 'PO77')"))
        Dim lConsignmentID As Long = dbc.Identity
        Dim bShown As Boolean
        Dim bResult As Boolean
        ' The web print needs no customer or freight columns; only the number and reference are
        ' filled in.
        PreviewMarkup(typConnection, Sub() bResult = clsConsignmentPrintWeb.PrintConsignment(lConsignmentID, typConnection), bShown)

        Assert.True(bResult)
        Assert.True(bShown)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AWebQuotePreviewsItsLinesChargesAndTotals()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The total of 121 is what the regex further down expects to find formatted with two
        ' decimals.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Consignment_Date], [Total]) VALUES ('CN0001', 'PO77', '2027-01-06', 121)"))
        Dim lConsignmentID As Long = dbc.Identity
        ' One line only, so the layout's second line slot has no data to show.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [LineNumber], [Reference], [Items], [Weight]) VALUES (@ID, 1, 'R1', 3, 5)", New Hashtable From {{"@ID", lConsignmentID}}))
        ' A single extra charge, whose description must show up in the markup.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentExtraCharges] ([ConsignmentID], [Description], [Total]) VALUES (@ID, 'Tailgate', 10)", New Hashtable From {{"@ID", lConsignmentID}}))
        Dim bShown As Boolean
        Dim bResult As Boolean
        Dim sMarkup As String = PreviewMarkup(typConnection, Sub() bResult = clsConsignmentPrintWeb.PrintWebQuote(lConsignmentID, typConnection), bShown)

        Assert.True(bResult)
        Assert.True(bShown)
        ' The shipped layout's slots: the first line's, the unused second line's blanked, the charge's, the total.
        Assert.Contains(">CN0001<", sMarkup)
        Assert.Contains(">R1<", sMarkup)
        Assert.Contains(">3<", sMarkup)
        ' The second line's placeholder is missing, so the empty slot was blanked rather than
        ' printed raw.
        Assert.DoesNotContain("%Reference2%", sMarkup)
        Assert.Contains(">Tailgate<", sMarkup)
        ' \S* lets a currency symbol or sign come straight before the amount, so both ">Total
        ' 121.00<" and ">Total $121.00<" match.
        Assert.Matches(">Total \S*121\.00<", sMarkup)
        ' The preview page rendered from the markup must carry ink in the same top-right region
        ' that the PDF tests check.
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sMarkup)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DriverAndSubcontractorPaymentsPrintToPdfAsRecipientCreatedInvoices()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Driver and subcontractor payments sit in separate tables, so each ID is read straight
        ' after its own insert.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_DriverPaymtHeader] ([PaymentNo], [TotalAmount]) VALUES ('DP0007', 110)"))
        Dim lDriverPaymentID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [SubcontractorPaymentHeader] ([PaymentNo], [TotalAmount]) VALUES ('SP0008', 220)"))
        Dim lSubcontractorPaymentID As Long = dbc.Identity
        Dim sFolder As String = NewFolder()

        ' Unlike the pickup request, these calls take the complete file path.
        Assert.True(clsDriverPaymt.PrintPaymentToPDF(lDriverPaymentID, sFolder & "D7.pdf", typConnection))
        Assert.True(clsSubcontractorPayment.PrintPaymentToPDF(lSubcontractorPaymentID, sFolder & "S8.pdf", typConnection))

        ' The one shipped layout serves both: each page carries its own payment's number at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "D7.pdf")(0), 150, 10, 55, 6))
        ' Only the first page of each PDF is checked.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "S8.pdf")(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AStockMovementPreviewsItsLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The indexes used here are the seed's warehouse (0), product (3) and unit (4).
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        With typConnection.dbcConnector
            ' The same warehouse is the source and the target, so both warehouse slots print the
            ' same code.
            Assert.True(.ExecSQL("INSERT INTO [StockMovement] ([StockMovementNo], [StockMovementDate], [FromWarehouseID], [ToWarehouseID], [Reference]) VALUES ('SM0001', '2027-01-06', @WarehouseID, @WarehouseID, 'Tidy')", New Hashtable From {{"@WarehouseID", lIDs(0)}}))
            Dim lMovementID As Long = .Identity
            ' The line moves 4 of the 10 units on hand.
            Assert.True(.ExecSQL("INSERT INTO [StockMovementLine] ([StockMovementID], [ProductID], [UOMID], [TransferQty], [SOHQuantity]) VALUES (@MovementID, @ProductID, @UOMID, 4, 10)", New Hashtable From {{"@MovementID", lMovementID}, {"@ProductID", lIDs(3)}, {"@UOMID", lIDs(4)}}))
            Dim sMarkup As String = Nothing
            ' The helper renders the preview pages and passes the captured markup back through its
            ' ByRef argument.
            Dim lstPages As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsStockMovementPrint.PrintStockMovement(lMovementID, False, typConnection), sMarkup)

            ' The shipped layout: the movement's number at the top right, its reference and warehouses, and a row a line.
            Assert.Contains(">SM0001<", sMarkup)
            ' No percent sign may remain, so every placeholder in the layout was substituted.
            Assert.DoesNotContain("%", sMarkup)
            ' Without (?s), "." does not match a newline, so the reference and the warehouse code
            ' must appear on the same line of markup.
            Assert.Matches(" Tidy<.*>WH4 ", sMarkup)
            ' Accepts the quantity whether it is printed as 4 or with trailing zeros, such as
            ' 4.00, followed by the unit code.
            Assert.Matches(">NUT Nut<.*>4(\.0+)? EACH ", sMarkup)
            ' Single also asserts that the movement fits on one page.
            Assert.True(PrintedPage.HasInk(lstPages.Single(), 150, 9, 50, 5))
        End With
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ConsignmentLabelsSentToAPrinterMeetOnlyTheMissingPrinter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerReference]) VALUES ('CN0001', 'PO77', 'C9')"))
        Dim lConsignmentID As Long = dbc.Identity
        ' A user without the super-user flag, unlike the one PreviewMarkup creates.
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, dbc.Identity)

        ' The call returns True even though the device fails, which the history below records.
        Assert.True(clsConsignmentLabel.PrintToPrinter(lConsignmentID, New Drawing.Printing.PrinterSettings, typConnection, 1))

        ' The labels were laid out; the device is all that failed (this machine has no printer).
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        ' The pattern matches each history entry that starts with a date stamp, so Single asserts
        ' that exactly one message was logged.
        Assert.Single(Text.RegularExpressions.Regex.Matches(sHistory, "^\d{4}-\d\d-\d\d ", Text.RegularExpressions.RegexOptions.Multiline))
        Assert.Contains("PrintLabel: No printers are installed.", sHistory)
    End Sub

    <Fact>
    Public Sub AStockLabelPreviewsItsProductAndBatch()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs() As Long = WarehouseTests.SeedTenInBinA(typConnection)
        ' Only the seed's one batch-bin row exists, so the update needs no filter and the Scalar
        ' below finds that row.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [WMS_ProdWHBatchBin] SET [Serial_Batch] = 'LOT7'"))
        Dim lBatchBinID As Long = CLng(Scalar(typConnection, "SELECT [ID] FROM [WMS_ProdWHBatchBin]"))
        Dim sMarkup As String = Nothing
        ' The trailing 100 and 50 give the label size used to render the preview, in place of the
        ' helper's page defaults.
        Dim lstPages As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsStockOrderReceiptLabels.PrintLabelsForStock(lBatchBinID, typConnection), sMarkup, 100, 50)

        ' The shipped label: the product, and the batch where the layout puts it; no use-by date is held.
        Assert.Contains(">NUT<", sMarkup)
        Assert.Contains(">LOT7<", sMarkup)
        ' The markup must contain a slot whose text begins with three dots.
        Assert.Contains(">...", sMarkup)
        Assert.True(PrintedPage.HasInk(lstPages.Single(), 5, 16, 30, 4, 100))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub RecordLabelsSentToAPrinterAreLaidOutAndMeetOnlyTheMissingPrinter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The label is "Record " and then the record's barcode text, followed by a barcode
        ' picture; the query returns a single constant row, so the format prints once for each
        ' record.
        AddFormat(typConnection, "RMS_Barcode_Label", "Record %BarCode%</LABEL><PICTURE X=""10"" Y=""12"" WIDTH=""60"" HEIGHT=""20"">BARCODE</PICTURE><LABEL>", "SELECT 1 AS One")
        ' The barcode settings the record labels are drawn with, stored under the code
        ' RMS_RECORDLABEL.
        Assert.True(clsBarCodeInfo.InsertBarCodeInfo(New cls_BarCodeInfo With {.Code = "RMS_RECORDLABEL", .Name = "Record", .Symbology = 2, .CharSet = 2, .ModuleWidth = 0.3D, .Width = 60, .Height = 20, .Font = "Arial", .FontSize = 8}, typConnection))
        ' PrintLabels fills this table with the barcode image of each label.
        Dim hstImages As New Hashtable
        ' The suite's callers keep printing failures from message boxes while messages are suppressed.
        Print_Preview.PrintPreview.SuppressErrors = True
        ' Reset so the assertion below sees only this job's failure.
        Print_Preview.PrintPreview.ErrorException = Nothing

        ' The default printer: under Mono, naming a printer on a machine that has none already fails in PrinterSettings.
        clsRMS_Records.PrintLabels(New Dictionary(Of Long, String) From {{1, "R0001"}, {2, "R0002"}}, 2, "", hstImages, Nothing, typConnection)
        ' Each record's label has its own barcode image.
        Assert.Equal({"R0001", "R0002"}, hstImages.Values.OfType(Of Drawing.Image)().Select(AddressOf WarehouseBarcodeImageAndRecordTests.ReadBarcode).OrderBy(Function(s) s))

        ' The job hands the device's failure to no one: it stays in PrintPreview.ErrorException.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        ' Cleared so later tests do not meet this failure.
        Print_Preview.PrintPreview.ErrorException = Nothing
        ' Checked again after clearing, to show that the failure was never passed to the message
        ' handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AManualTransportInvoicePreviewsAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Type_InvCred 0 is the value this test stores for a manual invoice.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES ('INV0001', 0)"))
        Dim lInvoiceID As Long = dbc.Identity

        ' Nothing is passed for the markup argument because only the rendered page is checked.
        Dim lstPages As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsTMSInvoicePrint_Detail.PrintInvoice_Manual(lInvoiceID, typConnection), Nothing)

        ' Previewed on the shipped layout, the invoice number alone at the top right.
        Assert.True(PrintedPage.HasInk(Assert.Single(lstPages), 150, 10, 50, 7))
        Assert.Equal(1, CInt(Scalar(typConnection, "SELECT COUNT(*) FROM [FMS_InvoiceHeader] WHERE [InvoicePrintedFlag] = 1")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ABatchOfManualTransportInvoicesGoesToThePrinterChosenAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Maps each new invoice ID, read from Identity right after its insert, to its number.
        Dim dicInvoices As New Dictionary(Of Long, String)
        For Each sInvoiceNo As String In {"INV0001", "INV0002"}
            Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES (@No, 0)", New Hashtable From {{"@No", sInvoiceNo}}))
            dicInvoices.Add(dbc.Identity, sInvoiceNo)
        Next
        ' The suite's callers keep printing failures from message boxes while messages are suppressed.
        Print_Preview.PrintPreview.SuppressErrors = True
        ' Only needed to satisfy PreviewMarkup's ByRef argument; no preview is expected.
        Dim bShown As Boolean
        ' The printer is chosen in the print dialog (answered OK).
        PreviewMarkup(typConnection, Sub() clsTMSInvoicePrint_Detail.PrintBatchManualInvoice(dicInvoices, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection), bShown)

        ' Both invoices in the batch are flagged, not just the first.
        Assert.Equal(2, CInt(Scalar(typConnection, "SELECT COUNT(*) FROM [FMS_InvoiceHeader] WHERE [InvoicePrintedFlag] = 1")))
        ' The invoices were laid out; the device is all that failed (this machine has no printer), and the job hands that on to no one.
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        ' Cleared so later tests do not meet this failure.
        Print_Preview.PrintPreview.ErrorException = Nothing
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A saved invoice of one consignment, which has two notes (a line framed in asterisks is not printed). Returns the invoice's ID.</summary>
    Private Shared Function SavedTransportInvoice(typConnection As clsConnectionVars) As Long
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The message handler is given the connection's multilingual processor before the invoice
        ' is saved and printed.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo]) VALUES ('CN0001', 'PO77', '', '', '', '')"))
        Dim lConsignmentID As Long = dbc.Identity
        ' A single statement inserts both notes against the consignment; the framed one must be
        ' left off the print.
        Assert.True(dbc.ExecSQL("INSERT INTO [CRM_Notes] ([DocReferenceID], [Detail]) VALUES (@ID, '**** system ****'), (@ID, 'Call before delivery')", New Hashtable From {{"@ID", lConsignmentID}}))
        ' The amounts agree: a subtotal of 100 plus 10 tax equals the total of 110, which is also
        ' the line amount below.
        Dim typInvoice As New cls_FMS_InvoiceHeader With {.CustID = 7, .CustName = "Acme Stores", .DateField1 = #1/6/2027#, .SubTotal = 100, .TotalTax = 10, .TotalAmount = 110, .ExchangeRate = 1}
        ' The line links to the consignment through its ID in NumField1 and its number in
        ' TextField1, which is how the detailed print finds the notes.
        typInvoice.InvoiceLines = {New cls_FMS_InvoiceLines With {.Qty = 1, .Amount = 110, .LineID = 1, .NumField1 = lConsignmentID, .TextField1 = "CN0001"}}
        typInvoice.InvoiceDistributions = {}
        ' The second argument is the message shown if the save fails, so a failure reports what
        ' was logged.
        Assert.True(clsInvoice.SaveInvoice(typInvoice, typConnection), typConnection.chlHandler.GetMessageHistory())
        ' SaveInvoice fills in the ID on the object it was given.
        Return typInvoice.ID
    End Function

    <Fact>
    Public Sub ADetailedTransportInvoicePreviewsItsConsignmentNotesAndRemittance()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceID As Long = SavedTransportInvoice(typConnection)
        Dim bShown As Boolean
        Dim sMarkup As String = PreviewMarkup(typConnection, Sub() clsTMSInvoicePrint_Detail.PrintInvoice_Detail(lInvoiceID, typConnection), bShown)

        Assert.True(bShown)
        Assert.Contains(">INV0001<", sMarkup)
        ' \s* allows trailing whitespace after the note inside the label.
        Assert.Matches(">Call before delivery\s*<", sMarkup)
        ' The text of the framed note must be absent everywhere.
        Assert.DoesNotContain("system", sMarkup)
        ' The saved total of 110, with room for a currency sign before it.
        Assert.Matches(">Total \S*110\.00<", sMarkup)
        Assert.Contains(">Remittance INV0001 ", sMarkup)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnInvoicePreviewedAfterADetailedOneTakesItsOwnLayout()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceID As Long = SavedTransportInvoice(typConnection)
        ' The plain layout is older than the detailed one, which is kept (shared) once read.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [LastUpdated] = @Date WHERE [Param] = 'INVOICE_PRINTING_FORMAT'", New Hashtable From {{"@Date", #1/1/2026#}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [LastUpdated] = @Date WHERE [Param] = 'INVOICE_PRINTING_FORMAT_DETAIL'", New Hashtable From {{"@Date", Now}}))
        Dim bShown As Boolean
        Dim sMarkup As String = PreviewMarkup(typConnection, Sub()
                                                                 clsTMSInvoicePrint_Detail.PrintInvoice_Detail(lInvoiceID, typConnection)
                                                                 clsTMSInvoicePrint_Detail.PrintInvoice(lInvoiceID, typConnection)
                                                             End Sub, bShown)

        ' (?s) lets "." cross lines, and ^[^<]* requires the markup to start at the first report:
        ' the detailed report with its own title must come first, then the plain report with its
        ' own title, each showing the invoice number.
        Assert.Matches("(?s)^[^<]*<REPORT.*>Invoice detail</LABEL><LABEL [^>]*>INV0001<.*</REPORT>\s*<REPORT.*>Tax invoice</LABEL><LABEL [^>]*>INV0001<", sMarkup)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnInvoicePreviewedAfterAnotherInvoicesDetailKeepsItsOwnCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDetailedID As Long = SavedTransportInvoice(typConnection)
        ' The first invoice's consignment is addressed by hand to another customer.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_Consignment] SET [CustomerManAddress] = 1, [CustomerName] = 'Bay Traders'"))
        ' The second call inserts a fresh consignment with the default customer fields, untouched
        ' by the update.
        Dim lPlainID As Long = SavedTransportInvoice(typConnection)
        Dim bShown As Boolean
        Dim sMarkup As String = PreviewMarkup(typConnection, Sub()
                                                                 clsTMSInvoicePrint_Detail.PrintInvoice_Detail(lDetailedID, typConnection)
                                                                 clsTMSInvoicePrint_Detail.PrintInvoice(lPlainID, typConnection)
                                                             End Sub, bShown)

        ' Names appear in capitals in the markup, so the hand-entered customer name is matched in
        ' upper case.
        Assert.Contains("BAY TRADERS", sMarkup)
        ' Takes the markup from the plain report's title to the end; if that title were missing,
        ' LastIndexOf would give -1 and Substring would throw.
        Dim sPlain As String = sMarkup.Substring(sMarkup.LastIndexOf(">Tax invoice<"))
        ' The plain invoice must show its own saved customer, not the name entered by hand on the
        ' detailed invoice's consignment.
        Assert.Contains("ACME STORES", sPlain)
        Assert.DoesNotContain("BAY TRADERS", sPlain)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The application server as the third-party invoice print meets it: it holds one file at a path named with Windows separators.</summary>
    Private Class InvoiceDocumentServer
        Implements SystemPublicInterface.iPublicInterface
        ''' <summary>
        ''' Every path requested is recorded, so the test can assert that exactly one fetch was
        ''' made, and which.
        ''' </summary>
        Public ReadOnly Asked As New List(Of String)
        Public Function GetFile(sPath As String) As SystemPublicInterface.cls_FileStructure Implements SystemPublicInterface.iPublicInterface.GetFile
            Asked.Add(sPath)
            ' Any other path gets an empty file structure, with no name and no content.
            If sPath <> "D:\ConInv\CN0001\INV77.png" Then Return New SystemPublicInterface.cls_FileStructure
            ' Three bytes are enough content for the job to write a local copy and delete it
            ' again.
            Return New SystemPublicInterface.cls_FileStructure With {.Filename = "INV77.png", .FileContent = {1, 2, 3}}
        End Function
        ''' <summary>
        ''' Fixed failure or empty results; the test asserts on GetFile alone.
        ''' </summary>
        Public Function SaveFile(typFile As SystemPublicInterface.cls_FileStructure) As Boolean Implements SystemPublicInterface.iPublicInterface.SaveFile
            Return False
        End Function
        Public Function DeleteFile(sPath As String) As Boolean Implements SystemPublicInterface.iPublicInterface.DeleteFile
            Return False
        End Function
        Public Function GetDocumentStorage(lDocStorageID As Long, lUserID As Long, sDatabaseCode As String) As SystemPublicInterface.cls_FileStructure Implements SystemPublicInterface.iPublicInterface.GetDocumentStorage
            Return Nothing
        End Function
        Public Function GetErrorMessage() As String Implements SystemPublicInterface.iPublicInterface.GetErrorMessage
            Return ""
        End Function
        Public Function IsOkClosePeriod(sDatabaseCode As String, sGLPeriod As String) As SystemPublicInterface.cls_IsOkToClosePeriod_Result Implements SystemPublicInterface.iPublicInterface.IsOkClosePeriod
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub AThirdPartyInvoiceIsFetchedFromTheServerForThePrinterAndItsCopyRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Registers the folder for the consignment invoice directory type by looking up that
        ' type's parameter ID.
        Assert.True(dbc.ExecSQL("INSERT INTO [DirectoryConfig] ([DirectoryTypeID], [DirectoryPath]) SELECT [ID], 'D:\ConInv' FROM [Param] WHERE [Param] = 'DIRECTORY_TYPE' AND [Code] = 'CN_INVOICE_DOCUMENT'"))
        ' Consignment 5 is the ID passed to PrintInvoice below; the configured folder, FolderName
        ' and Filename join into the one path the server answers.
        Assert.True(dbc.ExecSQL("INSERT INTO [ConsignmentInvoiceDocument] ([Reference], [Filename], [ConsignmentID], [FolderName]) VALUES ('INV77', 'INV77.png', 5, 'CN0001')"))
        Dim clsServer As New InvoiceDocumentServer
        ' The job fetches the file through this server interface rather than from disk.
        typConnection.chlHandler.ServerInterface = clsServer
        ' The local copy goes to the user's TMP folder, which Windows always names.
        If Environment.GetEnvironmentVariable("TMP") Is Nothing Then Environment.SetEnvironmentVariable("TMP", Path.GetTempPath())

        ' Returns True even though no printer exists and the server's file is not a real image.
        Assert.True(clsTMS_ThirdPartyInvoice.PrintInvoice(5, New Drawing.Printing.PrinterSettings, typConnection))

        ' Exactly one request, using Windows separators even when run on another platform.
        Assert.Equal({"D:\ConInv\CN0001\INV77.png"}, clsServer.Asked)
        ' The local copy in TMP must be gone once the job has finished.
        Assert.False(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("TMP"), "INV77.png")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APalletLoadsDespatchDocketsGoToThePrinterOnceAnOrderAndAreCounted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PalletLoad] ([LoadNo]) VALUES ('PL0001')"))
        Dim lLoadID As Long = dbc.Identity
        ' Two orders: the first with two lines on the load, the second with one.
        For Each sOrderNo As String In {"SO0001", "SO0002"}
            Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo]) VALUES (@No)", New Hashtable From {{"@No", sOrderNo}}))
            Dim lOrderID As Long = dbc.Identity
            For iLine As Integer = If(sOrderNo = "SO0001", 1, 2) To 2
                Assert.True(dbc.ExecSQL("INSERT INTO [SalesOrderLine] ([SalesOrderID]) VALUES (@ID)", New Hashtable From {{"@ID", lOrderID}}))
                ' dbc.Identity here is still the ID of the sales order line inserted just before.
                Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PalletLoadLine] ([PalletLoadID], [SalesOrderLineID]) VALUES (@LoadID, @LineID)", New Hashtable From {{"@LoadID", lLoadID}, {"@LineID", dbc.Identity}}))
            Next
        Next
        ' The format's query picks up each order's ID through the %SalesOrderID% placeholder, so
        ' there is one docket per order.
        AddFormat(typConnection, clsSalesOrderPickSlip.DespatchDocketFormat, "Docket %OrderNo%", "SELECT [OrderNo] FROM [SalesOrder] WHERE [ID] = %SalesOrderID%")
        ' The suite's callers keep printing failures from message boxes while messages are suppressed.
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing

        ' Nothing is returned; the outcome is read from the database and from ErrorException.
        clsPalletLoad.PrintDespatchDockets(lLoadID, New Windows.Forms.ProgressBar, New Windows.Forms.Label, typConnection)

        ' Two orders flagged from three load lines shows the dockets went per order, not per line.
        Assert.Equal(2, CInt(Scalar(typConnection, "SELECT COUNT(*) FROM [SalesOrder] WHERE [DespatchDockedPrinted] = 1")))
        ' The dockets were laid out; the device is all that failed (this machine has no printer), and the job hands that on to no one.
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        ' Cleared so later tests do not meet this failure.
        Print_Preview.PrintPreview.ErrorException = Nothing
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An entered card for 200 of paint by its formula (resin and solvent), with the pick job layout; returns the card's ID.</summary>
    Private Shared Function EnteredPaintBatchCard(typConnection As clsConnectionVars) As Long
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' Cached status lists are dropped so the status IDs are read from this test's database.
        ManufacturingJobsTests.ForgetCachedLists(GetType(clsBatchCardStatusVar))
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN")
        ' The formula mixes resin and solvent into paint; the card below lists only the resin
        ' line.
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, FormulaTests.SeedProduct(typConnection, "SOLVENT"), 0D)
        ' Products are stored in their stock unit (the slip splits stock into storage units).
        Assert.True(dbc.ExecSQL("UPDATE [Product] SET [Storage_UOMID] = [SOH_UOMID]"))
        ' The card is for 200 of paint in its stock unit, in Entered status, so the print can be
        ' seen moving it on.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .FormulaID = typFormula.ID, .FormulaQty = 200, .UOMID = CLng(Scalar(typConnection, "SELECT [SOH_UOMID] FROM [Product] WHERE [Code] = 'PAINT'")),
                                                   .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)), .WarehouseID = 3, .ScheduledDate = #1/6/2027#, .ScheduledEndDate = #1/6/2027 4:00:00 PM#, .EnteredDate = #1/5/2027#}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = lResin, .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        typCard.BatchProcLines = {}
        ' bIsTopMostBC is passed as True, and the save must succeed before the card's ID is
        ' returned.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True))
        ' The suite's callers keep printing failures from message boxes while messages are suppressed.
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing
        Return typCard.ID
    End Function

    <Fact>
    Public Sub BatchCardPickSlipsGoToThePrinterAndPutTheCardsInProgress()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCardID As Long = EnteredPaintBatchCard(typConnection)

        ' True selects the pick-slip print for existing cards; the history is the failure message
        ' if the call returns False.
        Assert.True(clsBatchPickJob.BulkPrintBatchPickJobs(New List(Of Long) From {lCardID}, True, typConnection, New Drawing.Printing.PrinterSettings), typConnection.chlHandler.GetMessageHistory())

        ' Only one card exists, so the single StatusID must now be InProgress.
        Assert.Equal(CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)), CLng(Scalar(typConnection, "SELECT [StatusID] FROM [FML_BatchCard]")))
        ' The slips were laid out; the device is all that failed (this machine has no printer), and the job hands that on to no one.
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        Print_Preview.PrintPreview.ErrorException = Nothing
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub BatchCardsPickJobsAreMadeAndGoToThePrinter()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lCardID As Long = EnteredPaintBatchCard(typConnection)

        ' False asks the call to make the pick jobs as well as print them; both resin and solvent
        ' are expected on the job, although the card lists only the resin.
        Assert.True(clsBatchPickJob.BulkPrintBatchPickJobs(New List(Of Long) From {lCardID}, False, typConnection, New Drawing.Printing.PrinterSettings), typConnection.chlHandler.GetMessageHistory())

        ' One pick job for the card, picking its resin and solvent.
        Assert.Equal(2, CInt(Scalar(typConnection, "SELECT COUNT(*) FROM [FML_BatchPickJobLine] L INNER JOIN [FML_BatchPickJob] J ON J.[ID] = L.[BatchPickJobID] WHERE J.[BatchCardID] = " & lCardID)))
        ' The device fails here as in the other printer tests, and the job logs nothing about it.
        Assert.IsType(Of Drawing.Printing.InvalidPrinterException)(Print_Preview.PrintPreview.ErrorException)
        ' Cleared so later tests do not meet this failure.
        Print_Preview.PrintPreview.ErrorException = Nothing
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
