' Tests for printouts, header texts and printing options, run against a test database. Each test
' seeds rows with direct SQL or the insert methods, calls one print, label or option method, and
' checks what comes back. PDFs are written to a fresh temporary folder from NewFolder.
' PdfPageCount counts their pages, and PrintedPage rasterises them so a test can check that a
' region carries ink. Text is checked through PrintDocument(False), whose page strings hold the
' layout markup. ConnectWithCompany adds saved company details and a signed-in user before the
' receipt, quote, request, payment and pallet printouts. Every test ends by asserting that the
' handler's message history is empty, so any message raised by the code under test fails it.
Imports System.Text.RegularExpressions

''' <summary>
''' The printouts of receipts, quotes, requests, manual invoices and summaries to PDF, laid out from their
''' print format parameters (a section a Code, its layout in TextField4, its height in NumField1 and the page
''' height in NumField2) or from a named print layout; and the report header texts; on the stand-in database.
''' </summary>
Public Class PrintJobsTests

    ''' <summary>
    ''' Counts the page objects in a PDF by scanning its raw content for "/Type /Page" entries. The
    ''' file is read with code page 28591 (Latin-1), which maps every byte to exactly one character,
    ''' so binary stream data still decodes. The negative lookahead rejects "/Pages", the page-tree
    ''' node, and any longer name. A one-page file therefore counts 1 even though its tree node also
    ''' begins with "/Type /Page".
    ''' </summary>
    Private Shared Function PdfPageCount(sFile As String) As Integer
        Return Regex.Matches(File.ReadAllText(sFile, System.Text.Encoding.GetEncoding(28591)), "/Type\s*/Page(?![s\w])").Count
    End Function

    ''' <summary>
    ''' Creates an empty folder under the system temp path with a GUID in its name. The "N" format
    ''' gives 32 hex digits with no hyphens, so repeated or parallel tests get separate folders. The
    ''' returned path ends in a directory separator, which is why tests build file paths by plain
    ''' concatenation, such as sFolder &amp; "RC0001.pdf". Each test deletes its folder recursively
    ''' at its end.
    ''' </summary>
    Friend Shared Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "PrintJobsTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>The company's details, saved as the suite saves them.</summary>
    Private Shared Function ConnectWithCompany() As clsConnectionVars
        ' Starts from the connection built in ServicesTests and adds what the printouts read. It
        ' sets the multilingual processor on the handler, saves company details with both a postal
        ' and an operating address, and creates a security object for a signed-in user.
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        Dim typInfo As New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .ABN = "12 345 678 901"}
        typInfo.PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}
        typInfo.OperationAddress = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        Assert.True(clsCompanyInfo.SaveCompanyInfo(typInfo, typConnection))
        ' The user who prints is signed in, as in the suite's programs.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        ' The security object receives dbc.Identity, which is the ID of the User row inserted just
        ' above. No insert may run between these two lines, or a different ID would be passed.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.dbcConnector.Identity)
        Return typConnection
    End Function

    ''' <summary>Cash receipt RC0001 of debtor D007 (Acme Stores), paid by EFT, with one line against invoice INV0001; returns the receipt's ID.</summary>
    Friend Shared Function SeedCashReceipt(typConnection As clsConnectionVars) As Long
        ' Rows are seeded in dependency order. The debtor comes first, then an invoice and a
        ' receipt header that both point to it, then a receipt line that points to both. Each ID
        ' is read from dbc.Identity straight after its own insert, before the next insert replaces
        ' it.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The document reference type and payment method are stored as Param row IDs. GetID finds
        ' the row whose NumField1 holds the enum value, so the header and line carry row IDs
        ' rather than raw enum numbers.
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lPaymentTypeID As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.EFT_Manual, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        Dim lDebtorID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [DateField1], [CustID], [TotalAmount]) VALUES ('INV0001', '2026-03-10', @DebtorID, 1)", New Hashtable From {{"@DebtorID", lDebtorID}}))
        Dim lInvoiceID As Long = dbc.Identity
        ' The header's total of 1 matches the AmountPaid of its single line below.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [PaymentMethodID], [TotalAmount]) VALUES ('RC0001', '', '', '2026-03-15', @DebtorID, @PaymentTypeID, 1)",
                                New Hashtable From {{"@DebtorID", lDebtorID}, {"@PaymentTypeID", lPaymentTypeID}}))
        Dim lReceiptID As Long = dbc.Identity
        ' DocRefTypeID and DocRefID together identify the invoice, and
        ' ACashReceiptPrintsToPdfWithItsDebtorAndLines looks for INV0001 on the printed page.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ReceiptID, @DocTypeID, @InvoiceID, 1)",
                                New Hashtable From {{"@ReceiptID", lReceiptID}, {"@DocTypeID", lInvoiceDocTypeID}, {"@InvoiceID", lInvoiceID}}))
        Return lReceiptID
    End Function

    ''' <summary>Prompt payment PP0001 to Quick Plumbing with one invoice line and the number words; returns its ID.</summary>
    Friend Shared Function SeedPromptPayment(typConnection As clsConnectionVars) As Long
        ' Every listed text column is given a value, with empty strings for the bank, tax and
        ' branch fields. PP0001, the payee, INV 55 and Washer are the texts
        ' APromptPaymentPrintsToPdf later looks for on the page.
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_PromptPayment] ([PaymentNo], [PayeeName], [Amount], [PaymentRef], [PaymentDate], [DateEntered], [Notes], [DDEFT_BankAccountName], [DDEFTBSB], [DDEFTAccountNo], [DDEFTLodgementReference], [TaxID], [CompBranch]) VALUES ('PP0001', 'Quick Plumbing', 1, '000100', '2026-03-12', '2026-03-12', '', '', '', '', '', '', '')"))
        Dim lPaymentID As Long = dbc.Identity
        ' The line refers to the payment through the ID read from Identity before this insert.
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_PromptPaymentLine] ([PromptPaymentID], [Reference], [Description], [Amount], [GSTAmount], [InvoiceDate]) VALUES (@ID, 'INV 55', 'Washer', 1, 0, '2026-03-10')", New Hashtable From {{"@ID", lPaymentID}}))
        Return lPaymentID
    End Function

    ''' <summary>
    ''' Prints an invoice that has no designed form to a PDF, using the plain connection with no
    ''' company details saved. It checks for one page, ink in the top-right region, the printed flag
    ''' set, and no handler messages.
    ''' </summary>
    <Fact>
    Public Sub AManualInvoicePrintsToPdfForItsEmailAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES ('INV0001', 0)"))
        Dim lInvoiceID As Long = dbc.Identity
        Dim sFolder As String = NewFolder()

        ' No designed form is set up, so the invoice goes to the manual invoice printout (clsManualInvoicePrint).
        Assert.True(clsEmail_Invoice.PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.Fin_DebtorManualInvoice, sFolder, "INV0001.pdf", typConnection))

        Assert.Equal(1, PdfPageCount(sFolder & "INV0001.pdf"))
        ' PdfPages rasterises the file. HasInk is given the first page and the same top-right
        ' region that the other printouts check.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "INV0001.pdf")(0), 150, 10, 55, 6))
        ' The count runs over the whole table, and this test's invoice is the only row. A result
        ' of 1 therefore means the print set InvoicePrintedFlag on that invoice.
        Assert.Equal(1, CInt(dbc.GetDataSet("SELECT COUNT(*) FROM [FMS_InvoiceHeader] WHERE [InvoicePrintedFlag] = 1").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ACashReceiptPrintsToPdfWithItsDebtorAndLines()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim lReceiptID As Long = SeedCashReceipt(typConnection)
        Dim sFolder As String = NewFolder()

        ' Writes the receipt seeded by SeedCashReceipt to a PDF in the temporary folder.
        Assert.True(clsPrintCashReceipt.PrintCashReceiptToPDF(lReceiptID, sFolder, "RC0001.pdf", typConnection))

        Assert.Equal(1, PdfPageCount(sFolder & "RC0001.pdf"))
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "RC0001.pdf")(0), 150, 10, 50, 7))
        ' The PDF can only be checked for ink, so the receipt is laid out again through
        ' PrintDocument(False) to check its text. Each returned string is one page's markup, and a
        ' field's text stands between > and <.
        Dim sPages() As String = New clsPrintCashReceipt(clsCashReceipt.GetCashReceiptDetail(lReceiptID, typConnection), typConnection).PrintDocument(False)
        ' Matching ">RC0001<" rather than "RC0001" requires the number to be a whole label's
        ' content, not part of a longer string.
        Assert.Contains(">RC0001<", sPages(0))
        Assert.Contains(">Acme Stores<", sPages(0))
        Assert.Contains(">INV0001<", sPages(0))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' Checks header strings built from a code range and from a pair of date pickers with check
    ''' boxes.
    ''' </summary>
    <Fact>
    Public Sub AReportHeaderNamesItsCodeRangeAndDates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The From picker is checked and tagged "d". The To picker starts unchecked, so it is left
        ' out of the first date string.
        Dim dtpFrom As New AdvancedTextBox.StdDatePicker With {.ShowCheckBox = True, .Checked = True, .Value = #3/1/2026#, .Tag = "d"}
        Dim dtpTo As New AdvancedTextBox.StdDatePicker With {.ShowCheckBox = True, .Checked = False, .Value = #3/31/2026#}

        ' Two different codes produce both halves, each written as "label:code - description".
        Assert.Equal("From:A1 - Alpha To:B2 - Beta", clsReportHeaderFunctions.FromToHeaderString(typConnection, "A1", "B2", "Alpha", "Beta", "From", "To"))
        ' When the from and to codes are equal, only the From half is written.
        Assert.Equal("From:A1 - Alpha", clsReportHeaderFunctions.FromToHeaderString(typConnection, "A1", "A1", "Alpha", "Alpha", "From", "To"))
        ' With an empty from code, only the To half is written, and the empty description leaves
        ' it ending at the dash.
        Assert.Equal("To:B2 -", clsReportHeaderFunctions.FromToHeaderString(typConnection, "", "B2", "", "", "From", "To"))
        ' The expected text is built with ToString("d"), so the check follows the test machine's
        ' culture instead of a fixed date format.
        Assert.Equal("Invoice date from " & #3/1/2026#.ToString("d"), clsReportHeaderFunctions.GenerateDateStringFromToPlusDateTypeCombo(dtpFrom, dtpTo, "Invoice date", "from", "to", typConnection))
        ' Each date takes its own picker's pattern.
        dtpTo.Checked = True
        dtpTo.Tag = "yyyy-MM-dd"
        ' Checking the To picker adds the "to" half. Its yyyy-MM-dd Tag gives the fixed
        ' year-month-day form, while the From date stays in the culture's short form.
        Assert.Equal("Invoice date from " & #3/1/2026#.ToString("d") & " to 2026-03-31", clsReportHeaderFunctions.GenerateDateStringFromToPlusDateTypeCombo(dtpFrom, dtpTo, "Invoice date", "from", "to", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A debtor and a widget sold by the 12-piece carton, with stock in warehouse 4; returns the widget's ID.</summary>
    Private Shared Function SeedQuotedWidget(ByVal dbc As DBConnector.iDatabaseInterface, ByRef lDebtorID As Long, ByRef lCartonID As Long) As Long
        ' Inserts a debtor, a product, an alternative unit of 12 per carton, and 500 on hand in
        ' warehouse 4 for principal -1. The debtor and carton IDs are returned through the ByRef
        ' parameters, each read from Identity right after its own insert.
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D012', 'Harbour Traders')"))
        lDebtorID = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('WIDGET', 'Widget')"))
        Dim lProductID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [Description], [ConversionQty]) VALUES (@ProductID, 'Carton', 12)", New Hashtable From {{"@ProductID", lProductID}}))
        lCartonID = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 4, 500)", New Hashtable From {{"@ProductID", lProductID}}))
        Return lProductID
    End Function

    <Fact>
    Public Sub ASalesQuotePrintsToPdf()
        ' Inserts a one-line quote through the quote insert method, prints it, and checks for a
        ' single page with ink top right.
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lDebtorID, lCartonID As Long
        Dim lProductID As Long = SeedQuotedWidget(dbc, lDebtorID, lCartonID)
        Dim typQuote As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = lDebtorID, .CustomerReference = "RFQ-12", .WarehouseID = 4,
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' Five cartons at 2.5 each give the line extension of 12.5. The carton unit ID ties the
        ' line to the 12-per-carton unit seeded above.
        typQuote.SalesOrderLines = {New cls_SalesOrderLine With {.LineNumber = "1", .ProductID = lProductID, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 5, .ProductUOMID = lCartonID, .UnitPrice = 2.5, .LineExtension = 12.5}}
        typQuote.SalesOrderExtraCharges = {}
        ' As the first quote in a fresh database it is numbered SQ0001. The insert also sets
        ' typQuote.ID, which the print call below uses.
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Dim sFolder As String = NewFolder()

        Assert.True(clsSalesQuotePrint.PrintQuoteToPDF(typQuote.ID, sFolder, "SQ0001.pdf", typConnection))

        Assert.Equal(1, PdfPageCount(sFolder & "SQ0001.pdf"))
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "SQ0001.pdf")(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ASalesQuoteTooLongForAPagePrintsEveryPage()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lDebtorID, lCartonID As Long
        Dim lProductID As Long = SeedQuotedWidget(dbc, lDebtorID, lCartonID)
        ' Builds the same quote header without a customer reference; only its line count differs
        ' from the single-page test.
        Dim typQuote As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = lDebtorID, .WarehouseID = 4, .SalesOrderExtraCharges = {},
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' 40 lines of 6 mm do not fit between the 50 mm header and the 35 mm footer of one page.
        typQuote.SalesOrderLines = Enumerable.Range(1, 40).Select(Function(i) New cls_SalesOrderLine With {.LineNumber = i.ToString, .ProductID = lProductID, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 1, .ProductUOMID = lCartonID, .UnitPrice = 2.5, .LineExtension = 2.5}).ToArray()
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Dim sFolder As String = NewFolder()

        Assert.True(clsSalesQuotePrint.PrintQuoteToPDF(typQuote.ID, sFolder, "SQ0001.pdf", typConnection))

        ' Working the sizes from the comment above on a 297 mm page, as in the receipt layout: 297
        ' − 50 − 35 leaves 212 mm, room for 35 rows of 6 mm. Rows 36 to 40 therefore go to a
        ' second page and no third page is needed.
        Assert.Equal(2, PdfPageCount(sFolder & "SQ0001.pdf"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub APurchaseRequestPrintsToPdf()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        ' The request is marked sundry, and its single line names no product: only a description,
        ' with 12 requested and 10 approved.
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop gloves", .RequestDate = New Date(2026, 5, 4), ._IsSundry = True,
                                                        .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"}}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves, size L", .QtyRequested = 12, .QtyApproved = 10}}
        Assert.Equal("PR0001", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))
        Dim sFolder As String = NewFolder()

        Dim bPrinted As Boolean
        ' The print object is built from the request as read back from the database, and Using
        ' disposes it once the PDF is written. The request ID and connection are also passed to
        ' the print method itself.
        Using objPrint As New clsPrintPurchaseRequest(clsPurchaseRequest.GetPurchaseRequest(typRequest.ID, typConnection), typConnection)
            bPrinted = objPrint.PrintPurchaseRequestToPDF(typRequest.ID, sFolder, "PR0001.pdf", typConnection)
        End Using

        Assert.True(bPrinted)
        Assert.Equal(1, PdfPageCount(sFolder & "PR0001.pdf"))
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "PR0001.pdf")(0), 150, 10, 55, 6))
        ' Marked printed, so a later print carries the reprint marker.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataSet("SELECT [PrintedFlag] FROM [PurchaseRequest]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' Prints the same request but with notes holding a link that has no spaces, on a worker task
    ''' with a time limit.
    ''' </summary>
    <Fact>
    Public Sub APurchaseRequestWhoseNotesHoldALongLinkPrintsToPdf()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        ' The link runs past a notes row (85 characters) with no space to break at.
        Dim sLink As String = "https://supplier.example.test/catalogue/safety/gloves/workshop-gloves-nitrile-size-large-box-of-100"
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop gloves", .RequestDate = New Date(2026, 5, 4), ._IsSundry = True, .RequestNotes = sLink,
                                                        .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"}}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves, size L", .QtyRequested = 12, .QtyApproved = 10}}
        Assert.Equal("PR0001", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))
        Dim sFolder As String = NewFolder()

        Dim bPrinted As Boolean
        ' Running the print on a task lets the test wait for a bounded time. If laying out the
        ' unbroken link never finishes, Wait returns False after 120 seconds and the test fails
        ' instead of hanging.
        Dim tskPrint As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Run(
            Sub()
                Using objPrint As New clsPrintPurchaseRequest(clsPurchaseRequest.GetPurchaseRequest(typRequest.ID, typConnection), typConnection)
                    bPrinted = objPrint.PrintPurchaseRequestToPDF(typRequest.ID, sFolder, "PR0001.pdf", typConnection)
                End Using
            End Sub)

        Assert.True(tskPrint.Wait(TimeSpan.FromSeconds(120)), "The print did not finish.")
        ' bPrinted is read only after Wait has returned True, so the task has finished assigning
        ' it by then.
        Assert.True(bPrinted)
        Assert.Equal(1, PdfPageCount(sFolder & "PR0001.pdf"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub APromptPaymentPrintsToPdf()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim lPaymentID As Long = SeedPromptPayment(typConnection)
        Dim sFolder As String = NewFolder()

        ' Prints the payment seeded by SeedPromptPayment, then checks its page count, its ink and
        ' the texts of its header and line.
        Assert.True(clsPrintPromptPayment.PrintPromptPaymentToPDF(lPaymentID, sFolder, "PP0001.pdf", typConnection))

        Assert.Equal(1, PdfPageCount(sFolder & "PP0001.pdf"))
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sFolder & "PP0001.pdf")(0), 150, 10, 50, 7))
        ' The text is checked by laying the payment out again, as in the receipt test.
        Dim sPages() As String = New clsPrintPromptPayment(clsPromptPayment.GetFMS_PromptPayment(lPaymentID, typConnection, True), typConnection).PrintDocument(False)
        Assert.Contains(">PP0001<", sPages(0))
        Assert.Contains(">Quick Plumbing<", sPages(0))
        Assert.Contains(">INV 55<", sPages(0))
        Assert.Contains(">Washer<", sPages(0))
        ' With adjustments printed, each adjustment row stands a row below the one before it.
        TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_FIELDS", "CRPAY_ADJUSTMENTS", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'CRPAY_ADJUSTMENTS', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
        ' The AdjustmentsDetail section follows the print format rule. Its markup in TextField4
        ' places each adjustment code at the row position %LineY1%, and NumField1 sets the row
        ' height to 6.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField4], [NumField1], [LastUpdated]) VALUES ('PROMPT_PAYMENT_PRINT_FORMAT', 'AdjustmentsDetail', 'Adjustment', '<BODY><LABEL X=""10"" Y=""%LineY1%"">%AdjCode%</LABEL></BODY>', 6, GETDATE())"))
        Dim typPayment As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPaymentID, typConnection, True)
        ' The two adjustments exist only in memory on the reloaded payment. The printout takes
        ' them from the object it is given, not from the database.
        typPayment.Adjustments.AddRange({New cls_PaymentAdjustments With {._AdjustmentTypeCode = "ADJ1"}, New cls_PaymentAdjustments With {._AdjustmentTypeCode = "ADJ2"}})
        sPages = New clsPrintPromptPayment(typPayment, typConnection).PrintDocument(False)
        ' Captures the Y attribute of every label whose text is ADJ followed by one digit. Exactly
        ' ADJ1 and ADJ2 must match, in the order they appear on the page.
        Dim iRowY() As Integer = Regex.Matches(sPages(0), "Y=""(\d+)"">ADJ\d<").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).ToArray()
        Assert.Equal(2, iRowY.Length)
        ' With a row height of 6, if ADJ1 stands at 120 then ADJ2 must stand at 126.
        Assert.Equal(iRowY(0) + 6, iRowY(1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AWebBatchSummaryPrintsToPdfFromItsLayout()
        ' Prints a web batch summary on the plain connection. The batch has one consignment,
        ' joined to it through a single batch line.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverName]) VALUES ('CN0001', 'Bolt Traders')"))
        Dim lConsignmentID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNWebBatch] ([WebBatchNumber]) VALUES ('WB7')"))
        Dim lBatchID As Long = dbc.Identity
        ' The batch line is the only link between the batch and its consignment, so it supplies
        ' the row checked below the header.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNWebBatchLine] ([TMS_CNWebBatchID], [ConsignmentID]) VALUES (@BatchID, @ConsignmentID)", New Hashtable From {{"@BatchID", lBatchID}, {"@ConsignmentID", lConsignmentID}}))
        Dim sFolder As String = NewFolder()

        Assert.True(clsPrintWebBatch.PrintWebBatchSummaryToPDF(lBatchID, sFolder, "WB7.pdf", typConnection))

        Assert.Equal(1, PdfPageCount(sFolder & "WB7.pdf"))
        ' The batch's number at the top right, its consignment's below the header.
        Dim bmpPage As Drawing.Bitmap = PrintedPage.PdfPages(sFolder & "WB7.pdf")(0)
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        Assert.True(PrintedPage.HasInk(bmpPage, 10, 50, 35, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub APalletLoadPrintsToPdfWithItsPallets()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' The status is the PALLET_LOAD_STATUS row whose NumField1 is 1.
        Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "PALLET_LOAD_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D012', 'Harbour Traders')"))
        Dim lDebtorID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo]) VALUES ('P-77')"))
        Dim typLoad As New cls_WMS_PalletLoad With {.EnteredDate = #3/12/2026#, .StatusID = lEnteredID, .NumPallets = 1, .WarehouseID = 2, .CustomerID = lDebtorID,
                                                    .EnteredByID = CLng(dbc.GetDataSet("SELECT [ID] FROM [User] WHERE [Username] = 'ANNA'").Tables(0).Rows(0)(0))}
        ' Only a query runs after the WMS_Package insert, so Identity is taken as the pallet's ID,
        ' and the load's one line points to P-77.
        typLoad.PalletLines.Add(New cls_WMS_PalletLoadLine With {.PackageID = dbc.Identity})
        ' The insert sets typLoad.ID, which the print call uses. The output file name is chosen by
        ' the test.
        Assert.True(clsPalletLoad.InsertWMS_PalletLoad(typLoad, typConnection))
        Dim sFolder As String = NewFolder()

        Dim bPrinted As Boolean
        ' The print object takes no constructor arguments. The load ID and connection go to the
        ' print method instead.
        Using objPrint As New clsPalletLoadPrint
            bPrinted = objPrint.PrintPalletLoadToPDF(typLoad.ID, sFolder, "PL0001.pdf", typConnection)
        End Using

        Assert.True(bPrinted)
        Assert.Equal(1, PdfPageCount(sFolder & "PL0001.pdf"))
        Dim bmpPage As Drawing.Bitmap = PrintedPage.PdfPages(sFolder & "PL0001.pdf")(0)
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        ' The pallet's row, below the header.
        Assert.True(PrintedPage.HasInk(bmpPage, 10, 50, 30, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AManifestsBulkSlipGoesToItsOrdersStillBeingPicked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim dicStatus As New Dictionary(Of Integer, Long)
        ' Status row IDs are looked up once, for NumField1 values 3 to 6, so AddOrder can store
        ' the row ID for each status.
        For Each iStatus As Integer In {3, 4, 5, 6}
            dicStatus(iStatus) = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", iStatus, ManageParameters.ReturnTypes.NumField1)
        Next
        ' AddOrder inserts an order in warehouse 2 with the given status and bulk slip ID, and
        ' returns the new order's ID.
        Dim AddOrder = Function(iStatus As Integer, lSlipID As Long) As Long
                           Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrder] ([OperationalStatusID], [BulkPickSlipID], [WarehouseID]) VALUES (@Status, @Slip, 2)", New Hashtable From {{"@Status", dicStatus(iStatus)}, {"@Slip", lSlipID}}))
                           Return dbc.Identity
                       End Function
        ' Manifest 5 carries order A through its consignment's item line and order B through the consignment itself.
        Dim lOrderA As Long = AddOrder(3, 0), lOrderB As Long = AddOrder(4, 0)
        Dim lOrderC As Long = AddOrder(5, 9), lOrderD As Long = AddOrder(6, 9)
        Assert.True(dbc.ExecSQL("INSERT INTO [CustomerOrderLine] ([CustomerOrderID]) VALUES (@OrderID)", New Hashtable From {{"@OrderID", lOrderA}}))
        ' This consignment names order 0, so order A can be reached only through the item line
        ' inserted next.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([CustomerOrderID]) VALUES (0)"))
        Dim lConsignmentA As Long = dbc.Identity
        ' MAX(ID) picks A's line, which is the only order line in the table.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([CustomerOrderLineID]) SELECT MAX([ID]) FROM [CustomerOrderLine]"))
        ' The Hashtable is built before ExecSQL runs, so dbc.Identity here is still the item
        ' line's ID.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (5, @ConsignmentID, @ItemLineID)", New Hashtable From {{"@ConsignmentID", lConsignmentA}, {"@ItemLineID", dbc.Identity}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([CustomerOrderID]) VALUES (@OrderID)", New Hashtable From {{"@OrderID", lOrderB}}))
        ' CNItemLineID 0 means this manifest line reaches B only through its consignment, whose ID
        ' Identity holds from the insert above.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [CNItemLineID]) VALUES (5, @ConsignmentID, 0)", New Hashtable From {{"@ConsignmentID", dbc.Identity}}))

        ' The order IDs are sorted so the comparison below does not depend on the row order the
        ' query returns.
        Dim lstOrders As List(Of Long) = clsPrintManifestBulkSlip.GetCustOrderManifestOrders(5, typConnection).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CustomerOrderID"))).OrderBy(Function(l) l).ToList
        clsPrintManifestBulkSlip.UpdatesCustomerOrderPickSlip(lstOrders, 9, typConnection)

        Assert.Equal({lOrderA, lOrderB}, lstOrders)
        ' Slip 9 moves to the manifest's orders; an order still being picked that is not on it loses the slip, a despatched one keeps it.
        Dim dtsSlips As DataSet = dbc.GetDataSet("SELECT [ID], [BulkPickSlipID] FROM [CustomerOrder] ORDER BY [ID]")
        ' Trace through the update: A and B go from 0 to 9, C at status 5 goes from 9 to 0, and D
        ' at status 6 stays at 9.
        Assert.Equal({9L, 9L, 0L, 9L}, dtsSlips.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("BulkPickSlipID"))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PrintedPackageLabelsAreMarkedPrinted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lstIDs As New List(Of Long)
        For Each sPallet As String In {"P-1", "P-2", "P-3"}
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo]) VALUES (@Pallet)", New Hashtable From {{"@Pallet", sPallet}}))
            lstIDs.Add(dbc.Identity)
        Next

        ' Three packages start unprinted, and only the first and third IDs are passed to the
        ' update.
        Assert.True(clsPackagePrint.UpdateIsPrintedFlag(New List(Of Long) From {lstIDs(0), lstIDs(2)}, typConnection))

        ' The middle row stays at 0, which shows that the update touches only the listed IDs.
        Assert.Equal({1L, 0L, 1L}, dbc.GetDataSet("SELECT [IsPrinted] FROM [WMS_Package] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAusPostLabelsCode128BarcodeHoldsOneSymbolAPairOfDigits()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' Eight digits pack into four digit pairs in code set C.
        Dim imgBarcode As Drawing.Image = clsBarCode.GetAusPostBarcodeImage("12345678", typConnection)

        ' Standing on its side: 100 pixels wide, and 5 pixels a module along its length (plus one) for
        ' the start, four digit pairs in set C and the check symbol of 11 modules each, and the stop of 13.
        Assert.Equal(100, imgBarcode.Width)
        ' Worked out: 11 + 44 + 11 + 13 = 79 modules, times 5 is 395 pixels, plus 1 gives 396.
        Assert.Equal(1 + 5 * (11 + 4 * 11 + 11 + 13), imgBarcode.Height)
        ' Turned upright, each reads back as its text: the leading (F1) is the GS1 mark, not a character.
        For Each sData As String In {"(F1)0193", "12345A", "1.5", "AB1.25"}
            imgBarcode = clsBarCode.GetAusPostBarcodeImage(sData, typConnection)
            ' The image is generated lying on its side, and a 90-degree turn stands it upright for
            ' the reader.
            imgBarcode.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
            Assert.Equal(sData.Replace("(F1)", ""), WarehouseBarcodeImageAndRecordTests.ReadBarcode(imgBarcode))
        Next
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACashReceiptsEmailAndFileAreNamedFromItsDebtorsTemplate()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim sFolder As String = NewFolder()
        ' The directory type is looked up by its Code EMAIL_TEMPLATE. Saving it with the temporary
        ' folder makes that folder the template directory, where the body file is written below.
        Dim lDirectoryTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lDirectoryTypeID, .DirectoryPath = sFolder}, typConnection))
        ' The mailing types: the debtor's statement, whose template the receipts share, and the invoice, whose name the templates need.
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [Value] = CASE [NumField1] WHEN @Statement THEN 'Statement' ELSE 'Invoice' END WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] IN (@Statement, @Invoice)",
                                New Hashtable From {{"@Statement", EnumEmailAndExportType.DebtorStatement}, {"@Invoice", EnumEmailAndExportType.Invoice}}))
        Dim lMailTypeID As Long = EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.DebtorStatement, "MAILMERGE_DEBTOR_STATEMENT")
        EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.Invoice, "MAILMERGE_INVOICE")
        Dim lAccountsID As Long = TestDatabase.AddParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        Dim lDebtorID As Long = dbc.Identity
        ' The debtor is given an address of the ACCOUNTS email type, which is the type the
        ' template names as its receiver.
        Assert.True(dbc.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = lAccountsID, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test"}, typConnection)))
        ' The template belongs to the statement mailing type. Its subject and file name use the
        ' <<RECEIPTNO>> and <<CUSTOMERNO>> placeholders.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Receipt", .TemplateForID = lMailTypeID, .Sender = "accounts@example.test", .ReceiverEmailTypeID = lAccountsID,
                                                               .Subject = "Receipt <<RECEIPTNO>> for <<CUSTOMERNO>>", .Active = 1, .Filename = "<<CUSTOMERNO>>_<<RECEIPTNO>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body is an RTF file named after the template's ID, which InsertEmailTemplate set,
        ' and it sits in the template directory.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".rtf"), "{\rtf1\ansi Thank you for your payment.}")
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [TotalAmount]) VALUES ('RC0001', '', '', '2026-03-15', @DebtorID, 1)", New Hashtable From {{"@DebtorID", lDebtorID}}))

        ' Identity is the receipt header inserted just above. The receipt has no lines, and the
        ' option lookup needs only the header.
        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorCashReceiptPrintingOption(dbc.Identity, typConnection)

        ' Both placeholders are filled, RECEIPTNO with RC0001 and CUSTOMERNO with D007, the same
        ' way in the subject and in the file name. The file name carries no extension.
        Assert.Equal("Receipt RC0001 for D007", typOptions.Email.Subject)
        Assert.Equal("accounts@acme.test", typOptions.Email.Receiver)
        Assert.Contains("Thank you for your payment.", typOptions.Email.Body)
        Assert.Equal("D007_RC0001", typOptions.ExportOptions.Filename)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ACashReceiptsLinesRunOnToANewPageUnderTheHeaderWithTheirPageNumbers()
        Dim typConnection As clsConnectionVars = ConnectWithCompany()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        Dim lInvoiceDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        Dim lDebtorID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [TotalAmount]) VALUES ('RC0001', '', '', '2026-03-15', @DebtorID, 1)", New Hashtable From {{"@DebtorID", lDebtorID}}))
        Dim lReceiptID As Long = dbc.Identity
        ' One line more than a page of the shipped layout holds (297 less a header of 50 and a footer of 25 leaves 37 lines of 6).
        For Each sInvoiceNo As String In Enumerable.Range(1, 38).Select(Function(i) "INV" & i.ToString("0000"))
            Assert.True(dbc.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [DateField1], [CustID], [TotalAmount]) VALUES (@No, '2026-03-10', @DebtorID, 1)", New Hashtable From {{"@No", sInvoiceNo}, {"@DebtorID", lDebtorID}}))
            ' Identity is the invoice inserted on the line above, so each receipt line pays its
            ' own invoice of 1.
            Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CashReceiptsLines] ([CashReceiptsHeaderID], [DocRefTypeID], [DocRefID], [AmountPaid]) VALUES (@ReceiptID, @DocTypeID, @InvoiceID, 1)",
                                    New Hashtable From {{"@ReceiptID", lReceiptID}, {"@DocTypeID", lInvoiceDocTypeID}, {"@InvoiceID", dbc.Identity}}))
        Next

        Dim sPages() As String = New clsPrintCashReceipt(clsCashReceipt.GetCashReceiptDetail(lReceiptID, typConnection), typConnection).PrintDocument(False)

        ' At 37 rows a page, 38 lines give exactly two pages.
        Assert.Equal(2, sPages.Length)
        Assert.Contains(">RC0001<", sPages(0))
        ' Page 1 ends at the 37th line and carries "Continued". Page 2 repeats the receipt number
        ' in its header, holds the 38th line, and as the last page has no "Continued".
        Assert.Contains(">Page 1 of 2<", sPages(0))
        Assert.Contains(">INV0037<", sPages(0))
        Assert.DoesNotContain(">INV0038<", sPages(0))
        Assert.Contains(">Continued<", sPages(0))
        Assert.Contains(">RC0001<", sPages(1))
        Assert.Contains(">Page 2 of 2<", sPages(1))
        Assert.Contains(">INV0038<", sPages(1))
        Assert.DoesNotContain(">Continued<", sPages(1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
