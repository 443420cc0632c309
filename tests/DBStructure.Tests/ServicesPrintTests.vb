' Drives the services area's print jobs through their preview paths and checks both the page
' markup they produce and the database state they leave. ConnectAsSuperUser builds a connection
' with company details and a signed-in super user, for whom jobs show the page markup before the
' preview. PreviewMarkups hooks Application.Idle so that, while a job waits on a modal window,
' markup windows are read and cancelled and preview windows are counted and closed. Tests seed
' rows by SQL, run the job inside PreviewMarkups, and then assert on markup split at <!--PAGE-->
' markers, on rendered pages, on flags and statuses, and on the message history. Shared static
' state such as PrintPreview.ErrorException, SuppressErrors and cached layouts is reset around the
' calls that touch it.
Imports DBConnector

''' <summary>
''' The services area's print jobs on their preview paths (lib/Print_Preview's modal preview, closed from Application.Idle,
''' with the page markup read first where the job offers it to a super user), on the stand-in database.
''' </summary>
Partial Public Class ServicesPrintTests

    ''' <summary>A connection with the company's details and a signed-in super user, who sees the page markup before the preview.</summary>
    Friend Shared Function ConnectAsSuperUser() As clsConnectionVars
        ' ServicesTests supplies the base connection. Giving the message handler the connection's
        ' multilingual processor makes messages go through it, and the handler's message history
        ' is what every test reads last.
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        ' Layouts that print company details read what is saved here, as the consignment quote
        ' test does with the company name and tax number joined in one label.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .ABN = "12 345 678 901",
            .PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"},
            .OperationAddress = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}}, typConnection))
        ' The user row is flagged SuperUser = 1. Its new ID, read from Identity on the very next
        ' line, becomes the security object's user; any insert in between would change that ID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name], [SuperUser]) VALUES ('ANNA', 'Anna Lee', 1)"))
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.dbcConnector.Identity)
        Return typConnection
    End Function

    ''' <summary>
    ''' Runs actPrint, keeping the markup of each page shown before a preview and closing the previews; returns the markups
    ''' (one entry a preview that offered it) and the number of previews shown.
    ''' </summary>
    Friend Shared Function PreviewMarkups(actPrint As Action, ByRef iPreviews As Integer) As List(Of String)
        ' Cleared first so that a later check on ErrorException sees only a fault from this run,
        ' not one left over from an earlier test.
        Print_Preview.PrintPreview.ErrorException = Nothing
        Dim lstMarkup As New List(Of String)
        Dim iShown As Integer
        ' The handler runs on each idle pass of the message loop, including the loop of a modal
        ' window the job is waiting on; that is how this code gets control while the job blocks.
        Dim hdlIdle As EventHandler = Sub()
                                          ' OpenForms is copied with ToList first, because closing
                                          ' a form inside the loop changes the collection being
                                          ' walked.
                                          For Each frmOpen As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                              ' Idle fires many times while a form stays open, so
                                              ' the Tag marks a form already handled; without it
                                              ' one preview would be counted and closed more than
                                              ' once. The Visible check skips a preview form that
                                              ' is not yet shown.
                                              If (TypeOf frmOpen Is Windows.Forms.PrintPreviewDialog OrElse TypeOf frmOpen Is DevExpress.XtraPrinting.Preview.PrintPreviewFormEx) AndAlso frmOpen.Visible AndAlso frmOpen.Tag Is Nothing Then
                                                  frmOpen.Tag = "closed"
                                                  iShown += 1
                                                  frmOpen.Close()
                                              ElseIf frmOpen.Text = "Page markup" AndAlso frmOpen.Tag Is Nothing Then
                                                  frmOpen.Tag = "read"
                                                  lstMarkup.Add(frmOpen.Controls.OfType(Of Windows.Forms.TextBox).Single().Text)
                                                  ' Setting DialogResult ends the modal dialog. The
                                                  ' job then carries on to its preview, which a later
                                                  ' idle pass counts and closes.
                                                  frmOpen.DialogResult = Windows.Forms.DialogResult.Cancel
                                              End If
                                          Next
                                      End Sub
        ' The handler is added just before the job starts and removed in Finally. A job that
        ' throws therefore leaves nothing attached to the process-wide Idle event to act on later
        ' tests' forms.
        AddHandler Windows.Forms.Application.Idle, hdlIdle
        Try
            actPrint()
        Finally
            RemoveHandler Windows.Forms.Application.Idle, hdlIdle
        End Try
        ' iShown is a local captured by the lambda, because a VB lambda cannot capture a ByRef
        ' parameter; it is copied out only after the job has returned.
        iPreviews = iShown
        Return lstMarkup
    End Function

    <Fact>
    Public Sub ABankDepositSlipListsItsChequesAndTotalsAndTheDepositIsRecordedOnTheReceipts()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' Both payment-type IDs are looked up in the parameter table by their enum values, so the
        ' receipts below carry the IDs the deposit slip tells apart.
        Dim lCheque As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.Cheque_Manual, ManageParameters.ReturnTypes.NumField1)
        Dim lCash As Long = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", ePaymentType.Cash, ManageParameters.ReturnTypes.NumField1)
        Assert.True(dbc.ExecSQL("INSERT INTO [FMS_BankAccount] ([Code], [BSBNo], [AccountNo], [AccountName]) VALUES ('CBA', '062-000', '1234 5678', 'Acme Operating')"))
        Dim lAccountID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')"))
        Dim lDebtorID As Long = dbc.Identity
        Dim lReceipts As New List(Of Long)
        ' There are two receipts: a cheque of 120 with cheque number 000451 and cash of 30 with no
        ' cheque number. The slip should give Cheques 120, Cash 30 and Total 120 + 30 = 150.
        For Each oReceipt In {New With {.No = "RC1", .Method = lCheque, .Amount = 120D, .Cheque = "000451"}, New With {.No = "RC2", .Method = lCash, .Amount = 30D, .Cheque = ""}}
            Assert.True(dbc.ExecSQL("INSERT INTO [FMS_CashReceiptsHeader] ([ReceiptNo], [FolioNo], [BatchReferenceNo], [ReceiptDate], [CustomerID], [PaymentMethodID], [TotalAmount], [DDChequeReferenceNo], [DDPayeeName], [DDChequeBank]) VALUES (@No, '', '', '2026-03-15', @DebtorID, @Method, @Amount, @Cheque, 'J Smith', 'Westpac')",
                                    New Hashtable From {{"@No", oReceipt.No}, {"@DebtorID", lDebtorID}, {"@Method", oReceipt.Method}, {"@Amount", oReceipt.Amount}, {"@Cheque", oReceipt.Cheque}}))
            ' Identity is read right after each insert, so lReceipts holds the receipt IDs in
            ' insertion order for the print call.
            lReceipts.Add(dbc.Identity)
        Next

        Dim iPreviews As Integer
        ' Both receipt IDs are passed as an array together with the bank account seeded above.
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsBankDepositPrint.PrintBankDeposit(lReceipts.ToArray(), lAccountID, True, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        ' The shipped layout: the account, a row a cheque and the totals of cheques, cash and all.
        Assert.Contains(">Acme Operating<", sPage)
        ' The BSB and the account number are printed joined by one space in a single label.
        Assert.Contains(">062-000 1234 5678<", sPage)
        Assert.Contains(">000451<", sPage)
        ' The cheque's payee name and bank also share one label, separated by a space.
        Assert.Contains(">J Smith Westpac<", sPage)
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(120.0, "Currency") & "<", sPage)
        Assert.Contains(">Cheques " & typConnection.mlpProcessor.FormatNumber(120.0, "Currency") & "<", sPage)
        Assert.Contains(">Cash " & typConnection.mlpProcessor.FormatNumber(30.0, "Currency") & "<", sPage)
        Assert.Contains(">Total " & typConnection.mlpProcessor.FormatNumber(150.0, "Currency") & "<", sPage)
        Assert.Contains(">Page 1 of 1<", sPage)
        ' The user confirmed the deposit: it is numbered and both receipts point at it.
        Dim dtbDeposit As DataTable = dbc.GetDataTable("SELECT [ID], [DepositNo], [BankAccountID] FROM [FMS_BankDeposit]")
        Assert.Equal("DEP0001", CStr(Assert.Single(dtbDeposit.Rows)("DepositNo")))
        ' The count is taken over the receipts pointing at the new deposit's ID; 2 means both
        ' receipts were linked, not only the cheque.
        Assert.Equal(2, CInt(dbc.GetDataTable("SELECT COUNT(*) FROM [FMS_CashReceiptsHeader] WHERE [BankDepositID] = " & CLng(dtbDeposit.Rows(0)("ID"))).Rows(0)(0)))
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        ' Only the question and the deposit's number were put to the user.
        Dim sMessages() As String = typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sMessages.Length)
        ' The entries are matched by how they end, the message key and for the second its
        ' argument, so any prefix the history adds to an entry is ignored.
        Assert.EndsWith(" clsBankDepositPrint_1", sMessages(0))
        Assert.EndsWith(" clsBankDepositPrint_2: DEP0001", sMessages(1))
    End Sub

    ''' <summary>A manual invoice (printed on the shipped TMS_ManualInvoice layout); returns its ID.</summary>
    Private Shared Function AddManualInvoice(typConnection As clsConnectionVars) As Long
        ' Only the invoice number and type are set; every other column takes its default.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [Type_InvCred]) VALUES ('INV0001', 0)"))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub AManualInvoiceIsPreviewedAndMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim lInvoiceID As Long = AddManualInvoice(typConnection)

        ' This job is checked through rendered bitmaps from
        ' PrintLayoutsWarehouseManufacturingTests.PreviewPages rather than through page markup.
        Dim lstPages As List(Of Drawing.Bitmap) = PrintLayoutsWarehouseManufacturingTests.PreviewPages(typConnection, Sub() clsDebtorInvoicePrinting.ManualInvoice.PrintInvoice(lInvoiceID, typConnection), Nothing)

        ' One preview, the invoice number where the shipped layout puts it.
        Assert.True(PrintedPage.HasInk(Assert.Single(lstPages), 150, 10, 50, 7))
        ' The job sets InvoicePrintedFlag after previewing, so the only invoice row reads 1.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataTable("SELECT [InvoicePrintedFlag] FROM [FMS_InvoiceHeader]").Rows(0)(0)))
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' To the printer (clsPrinting.PrintToPrinter): this machine has none, so the device's refusal is kept in
    ''' PrintPreview.ErrorException (errors suppressed) and the invoice is still marked printed, as the job does after sending.
    ''' </summary>
    <Fact>
    Public Sub AManualInvoiceSentToAMissingPrinterKeepsTheDevicesFaultAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim lInvoiceID As Long = AddManualInvoice(typConnection)
        ' SuppressErrors is static and shared by every test, so its value is saved here and put
        ' back in Finally.
        Dim bSuppress As Boolean = Print_Preview.PrintPreview.SuppressErrors
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing
        Try
            ' Passing PrinterSettings sends the invoice to a printer instead of a preview, so no
            ' idle handler is needed around this call.
            clsDebtorInvoicePrinting.ManualInvoice.PrintInvoice(lInvoiceID, typConnection, New Drawing.Printing.PrinterSettings)
            ' This is asserted inside the Try so that the Finally still restores both statics when
            ' the assertion fails.
            Assert.NotNull(Print_Preview.PrintPreview.ErrorException)
        Finally
            Print_Preview.PrintPreview.SuppressErrors = bSuppress
            ' ErrorException is cleared again so the printer fault cannot show up in a later
            ' test's check.
            Print_Preview.PrintPreview.ErrorException = Nothing
        End Try

        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataTable("SELECT [InvoicePrintedFlag] FROM [FMS_InvoiceHeader]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PackageLabelsArePreviewedAPageAPackageAndMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lstIDs As New List(Of Long)
        ' Each pallet gets a package number row first; the package insert then takes that row's ID
        ' from Identity, and the package's own ID is kept for printing.
        For Each sPallet As String In {"P-1", "P-2"}
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PackageNumber] ([PackageNumber]) VALUES (@Pallet)", New Hashtable From {{"@Pallet", sPallet}}))
            Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [Barcode], [PackageNumberID]) VALUES (@Pallet, @Pallet, @NumberID)", New Hashtable From {{"@Pallet", sPallet}, {"@NumberID", dbc.Identity}}))
            lstIDs.Add(dbc.Identity)
        Next
        ' P-3 is left out of lstIDs, so it must stay unprinted. It also has no barcode and no
        ' package number.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo]) VALUES ('P-3')"))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPackagePrint.PrintPackages(lstIDs, False, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        ' A multi-page job's markup arrives as one text with <!--PAGE--> between pages. Splitting
        ' gives one label per listed package, in list order.
        Dim sPages() As String = Assert.Single(lstMarkup).Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.Contains(">P-1<", sPages(0))
        Assert.Contains(">P-2<", sPages(1))
        ' The shipped 100 x 50 mm label puts the pallet number at its top left.
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPages(1))(0), 5, 4, 40, 5, 100))
        ' IsPrinted in ID order: the two listed packages read 1 and the unlisted P-3 reads 0.
        Assert.Equal({1L, 1L, 0L}, dbc.GetDataTable("SELECT [IsPrinted] FROM [WMS_Package] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APackageSheetListsThePackagesLinesUnderItsPalletNumber()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES ('WIDGET', 'Widget', 'Widget')"))
        Dim lProductID As Long = dbc.Identity
        ' This package has a barcode but no package number row, unlike the labels above.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Package] ([PalletNo], [Barcode]) VALUES ('P-7', '0093000000000000071')"))
        Dim lPackageID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [SerialBatch], [Quantity]) VALUES (@PackageID, @ProductID, 'LOT9', 24)", New Hashtable From {{"@PackageID", lPackageID}, {"@ProductID", lProductID}}))

        Dim iPreviews As Integer
        ' The job's Boolean result is asserted inside the lambda. If it fails, the exception
        ' passes out of actPrint, and PreviewMarkups still removes its idle handler in Finally.
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() Assert.True(clsPackageSheetPrint.PrintPackage(lPackageID, False, typConnection)), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">P-7<", sPage)
        ' The product's row starts under the shipped header (50 mm).
        Assert.Contains("<LABEL Y=""50"" X=""10"">WIDGET<", sPage)
        ' The batch and the quantity 24 each print as whole labels on the product's row.
        Assert.Contains(">LOT9<", sPage)
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(24.0, "Decimal") & "<", sPage)
        ' The page count label starts with 1/1 followed by a space and more text, so only that
        ' start is matched.
        Assert.Contains(">1/1 ", sPage)
        ' The markup is rendered to a bitmap by PrintLayoutsTransportServicesTests.PreviewPages,
        ' and PrintedPage.HasInk checks that something was drawn in the given region.
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An entered purchase credit of one product line (2 credited, 2 despatched); returns its ID.</summary>
    Private Shared Function AddPurchaseCredit(typConnection As clsConnectionVars) As Long
        ' One credited line: 2 at 10 gives 20, plus 2 tax gives 22. The header carries the same
        ' SubTotal of 20 and TotalAmount of 22, with the credit in Entered status.
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES ('PALLET', 'Pallet', 'Wooden pallet')"))
        Dim lProductID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseCredit] ([CreditNo], [Reference], [WarehouseID], [PrincipalID], [StatusID], [SubTotal], [TotalAmount]) VALUES ('PC0001', 'Damaged', 1, -1, @StatusID, 20, 22)",
                                New Hashtable From {{"@StatusID", clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Entered, typConnection)}}))
        Dim lCreditID As Long = dbc.Identity
        ' QtyDespatched equals QtyCredited here; the picking slip test below sets it to 0 to leave
        ' the line out.
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseCreditLine] ([LineNumber], [PurchaseCreditID], [ProductID], [QtyCredited], [QtyDespatched], [UnitCost], [LineExtendedCost], [Tax], [LineTotal], [ProductDesc]) VALUES ('1', @CreditID, @ProductID, 2, 2, 10, 20, 2, 22, 'Wooden pallet')",
                                New Hashtable From {{"@CreditID", lCreditID}, {"@ProductID", lProductID}}))
        Return lCreditID
    End Function

    <Fact>
    Public Sub APurchaseCreditRequestListsItsLinesAndTheEnteredCreditBecomesRequested()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim lCreditID As Long = AddPurchaseCredit(typConnection)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintPurchaseCreditRequest.PrintPurchaseCredit(lCreditID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">PC0001<", sPage)
        ' The reference is matched after a leading space because it prints after other text within
        ' its label.
        Assert.Contains(" Damaged<", sPage)
        ' Four consecutive labels: code, description, quantity 2 in Decimal format and line total
        ' 22 in Currency format.
        Assert.Matches(">PALLET</LABEL><LABEL [^>]*>Wooden pallet</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(2.0, "Decimal")) & "</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(22.0, "Currency")) & "<", sPage)
        Assert.Contains(">Total " & typConnection.mlpProcessor.FormatNumber(22.0, "Currency") & "<", sPage)
        Assert.Contains(">1/1<", sPage)
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        Dim rowCredit As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [RequestPrinted], [StatusID] FROM [PurchaseCredit]").Rows(0)
        Assert.Equal(1, CInt(rowCredit("RequestPrinted")))
        ' Printing the request moves the credit from Entered to Requested, with both IDs looked up
        ' through clsPurchaseCreditStatusVar.
        Assert.Equal(clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Requested, typConnection), CLng(rowCredit("StatusID")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APurchaseCreditPickingSlipListsItsLinesAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim lCreditID As Long = AddPurchaseCredit(typConnection)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintPurchaseCreditPickSlip.PrintPurchaseCreditPickSlip(lCreditID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">PC0001<", sPage)
        Assert.Matches(">PALLET</LABEL><LABEL [^>]*>Wooden pallet</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(2.0, "Decimal")) & "<", sPage)
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        ' PickingSlipPrinted is the flag the docket test expects to stay 0; this job is the one
        ' that sets it.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataTable("SELECT [PickingSlipPrinted] FROM [PurchaseCredit]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APurchaseCreditPickingSlipLeavesOutALineWithNothingDespatched()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lCreditID As Long = AddPurchaseCredit(typConnection)
        ' None of the pallet goes back; a drum, on the line after it, does.
        Assert.True(dbc.ExecSQL("UPDATE [PurchaseCreditLine] SET [QtyDespatched] = 0"))
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription]) VALUES ('DRUM', 'Drum', 'Steel drum')"))
        ' The product ID comes from Identity right after the DRUM product insert above, so the
        ' order of these two statements matters.
        Assert.True(dbc.ExecSQL("INSERT INTO [PurchaseCreditLine] ([LineNumber], [PurchaseCreditID], [ProductID], [QtyCredited], [QtyDespatched], [UnitCost], [LineExtendedCost], [Tax], [LineTotal], [ProductDesc]) VALUES ('2', @CreditID, @ProductID, 1, 1, 10, 10, 1, 11, 'Steel drum')",
                                New Hashtable From {{"@CreditID", lCreditID}, {"@ProductID", dbc.Identity}}))

        Dim iPreviews As Integer
        Dim sPage As String = Assert.Single(PreviewMarkups(Sub() clsPrintPurchaseCreditPickSlip.PrintPurchaseCreditPickSlip(lCreditID, typConnection), iPreviews))

        ' DRUM must appear as a whole label exactly once, and PALLET, whose despatched quantity is
        ' 0, must not appear anywhere in the markup.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(sPage, ">DRUM<").Count)
        Assert.DoesNotContain("PALLET", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The consignment quote (through the forms printing's legacy path): its lines fill the numbered slots with a unit price
    ''' of line total over items (the total itself when there are no items), unused slots are cleared, and its extra charges,
    ''' weight total and company details come from their own tables of the ConsignmentQuote layout.
    ''' </summary>
    <Fact>
    Public Sub AConsignmentQuoteFillsItsLineSlotsWithUnitPricesAndClearsTheRest()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Consignment_Date]) VALUES ('CN100', 'Q-7', '2026-08-03')"))
        Dim lConsignmentID As Long = dbc.Identity
        ' Worked example: R1 has 3 items and a total of 100, so its unit price is 100 / 3, printed
        ' as 33.33. R2 has 0 items, so its unit price is its total of 40 rather than a division by
        ' zero.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [LineNumber], [Reference], [Description], [Items], [Weight], [LineTotal]) VALUES (@ID, 1, 'R1', 'Cartons', 3, 40, 100), (@ID, 2, 'R2', 'Crate', 0, 60, 40)", New Hashtable From {{"@ID", lConsignmentID}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentExtraCharges] ([ConsignmentID], [Description], [Total]) VALUES (@ID, 'Tailgate', 15)", New Hashtable From {{"@ID", lConsignmentID}}))
        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsCNQuotePrinting.PrintQuote(lConsignmentID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        ' Only the first page of the split markup is checked.
        Dim sPage As String = Assert.Single(lstMarkup).Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)(0)
        ' The shipped layout's slots: R1's unit price is its total over its items, R2 (no items) its total; the third slot is cleared.
        Assert.Contains(">CN100<", sPage)
        Assert.Contains(">Acme Logistics Pty Ltd 12 345 678 901<", sPage)
        ' Two labels of any text sit between R1's description and its unit price, and the {2}
        ' group skips them; the line total of 100 follows the unit price.
        Assert.Matches(">R1</LABEL><LABEL [^>]*>Cartons</LABEL>(<LABEL [^>]*>[^<]*</LABEL>){2}<LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(33.33, "Currency")) & "</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(100.0, "Currency")) & "<", sPage)
        ' R2's description and the two labels after it are skipped by the {3} group before its
        ' unit price of 40.
        Assert.Matches(">R2</LABEL>(<LABEL [^>]*>[^<]*</LABEL>){3}<LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(40.0, "Currency")) & "<", sPage)
        ' The third slot's %Reference3% placeholder must not survive, so unused slots are emptied
        ' rather than printed as raw tokens.
        Assert.DoesNotContain("%Reference3%", sPage)
        Assert.Contains(">Tailgate<", sPage)
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(15.0, "Currency") & "<", sPage)
        ' The second extra-charge slot is cleared the same way, since only one extra charge
        ' exists.
        Assert.DoesNotContain("%ExtraCharges.Description2%", sPage)
        ' The weight total is 40 + 60 = 100, formatted as Decimal after a 'Weight ' prefix.
        Assert.Contains(">Weight " & typConnection.mlpProcessor.FormatNumber(100.0, "Decimal") & "<", sPage)
        Assert.Contains(">1 / 1<", sPage)
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APurchaseOrderIsPreviewedWithItsLinesAndMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('WIDGET', 'Widget')"))
        Dim lProductID As Long = dbc.Identity
        ' AddParam adds a UOM parameter row, and the alternate unit row below links it to the
        ' product with a conversion quantity of 12.
        Dim lUOMID As Long = TestDatabase.AddParam(typConnection, "UOM", "CTN", 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 12)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lUOMID}}))
        Dim typOrder As New cls_PurchaseOrder With {.SupplierID = 7, .SupplierName = "Acme Supplies", .WarehouseID = 1, .OrderDate = #2026-04-01#, .Reference = "Q-1",
                                                    .OrderTypeID = TestDatabase.AddParam(typConnection, "PURCHASE_ORDER_TYPE", "STD", 0), .EnteredByID = 1,
                                                    .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        ' 3 ordered at 2.5 gives 7.5 for both the extended and the local extended cost.
        typOrder.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID, .QtyOrdered = 3, .UnitCost = 2.5, .LineExtendedCost = 7.5, .LocalExtendedCost = 7.5}}
        ' The order number is checked only for its start, so the whole returned string is what the
        ' markup must contain below.
        Dim sOrderNo As String = clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection)
        Assert.StartsWith("PO0001", sOrderNo)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintPurchaseOrder.PrintPurchaseOrder(typOrder.ID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">" & sOrderNo & "<", sPage)
        Assert.Contains(">WIDGET<", sPage)
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(3.0, "Decimal") & "<", sPage)
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        ' The query has no filter because the order is the only row; PrintedFlag must be 1 after
        ' the preview.
        Assert.Equal(1, CInt(dbc.GetDataTable("SELECT [PrintedFlag] FROM [PurchaseOrder]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The withholding tax certificate: a page a copy name; lines of a tax of a numbered type are summed into one row at that
    ''' type's place, a tax of no type gets its own row (with its description) at the "other" line's place; a company payee's
    ''' tax ID fills the company boxes and leaves the personal ones blank; the rows sit at the shipped places under the header, the total
    ''' tax is spelt in the shipped number words.
    ''' </summary>
    <Fact>
    Public Sub AWithholdingTaxCertificatePrintsACopyAPageWithItsTaxesSummedByLineType()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' The ID of the Line1 withholding tax type is read from NumField1 of its parameter row.
        Dim lLine1 As Long = clsParamVar.GetID(typConnection, "WTAX_TYPE", eWTTaxType.Line1, ManageParameters.ReturnTypes.NumField1)
        ' AddParamRow stores the type in NumField2: SAL points at Line1, while RENT gets 0,
        ' meaning no type.
        Dim lSalary As Long = AddParamRow(typConnection, "WTAX", "SAL", 0, lLine1)
        Dim lRent As Long = AddParamRow(typConnection, "WTAX", "RENT", 0, 0)
        ' The two copy names give two pages. Per the test's summary they print in order of
        ' description, so Copy comes before Original.
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('WTAX_COPYNAMES', 'O', 'Original'), ('WTAX_COPYNAMES', 'C', 'Copy')"))
        ' The site shows the tax ID boxes too, which the shipped plain layout leaves out: its header takes one more label.
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [TextField4] = REPLACE([TextField4], '</HEADER>', @Boxes) WHERE [Param] = 'WTAX_PRINTFORMAT' AND [Code] = 'DOCUMENT_HEADER'",
                                New Hashtable From {{"@Boxes", "<LABEL X=""10"" Y=""28"">%WrTaxID1%%WrTaxID13% [%WdPerID1%] %WdTaxID1%%WdTaxID13%</LABEL></HEADER>"}}))
        ' Worked numbers: SAL lines of 100/5 and 50/2.5 plus RENT 20/1 give total tax 5 + 2.5 + 1
        ' = 8.5, which is also set as TotalTaxAmt.
        Dim typForm As New cls_WTFormPrintDetail With {.FormNo = "WT-9", .WithholderName = "Acme", .WithholderTaxID = "1-2345-67890-12-3", .WithholderAddress = New cls_Address,
            .WithheldName = "Lessor Co", .WithheldType = eWTWithheldType.Other_than_Individual, .WithheldTaxID = "0-1055-12345-67-8", .WithheldAddress = New cls_Address,
            .DatePaid = #3/31/2026#, .TotalTaxAmt = 8.5, .WTLines = New List(Of cls_FMS_WithholdingTax) From {
                New cls_FMS_WithholdingTax With {.TaxID = lSalary, .PaymentAmount = 100, .WTAmount = 5}, New cls_FMS_WithholdingTax With {.TaxID = lSalary, .PaymentAmount = 50, .WTAmount = 2.5},
                New cls_FMS_WithholdingTax With {.TaxID = lRent, .PaymentAmount = 20, .WTAmount = 1}}}

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String)
        ' A layout kept from an earlier print would hide the site's own.
        PrintLayoutsOrdersFinanceTests.ForgetLayouts(GetType(clsPrintWTForm), "_hstPrintFormats")
        Try
            ' The job's output depends on the site layout written above, so it runs between the
            ' two ForgetLayouts calls.
            lstMarkup = PreviewMarkups(Sub() clsPrintWTForm.PrintWTForm(typForm, typConnection), iPreviews)
        Finally
            ' The print keeps this layout for the process; later prints read the shipped one again.
            PrintLayoutsOrdersFinanceTests.ForgetLayouts(GetType(clsPrintWTForm), "_hstPrintFormats")
        End Try

        Assert.Equal(1, iPreviews)
        Dim sPages() As String = Assert.Single(lstMarkup).Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        ' One page per copy-name row: two rows, two pages, all in one markup text.
        Assert.Equal(2, sPages.Length)
        ' The copy names in their parameter order (by description).
        Assert.Contains(">Withholding tax Copy<", sPages(0))
        Assert.Contains(">Withholding tax Original<", sPages(1))
        Assert.Contains(">WT-9<", sPages(0))
        Assert.Contains(">Acme<", sPages(0))
        Assert.Contains(">Lessor Co<", sPages(0))
        ' A company payee: its tax ID fills the company boxes and leaves the personal ones blank.
        Assert.Contains(">13 [ ] 08<", sPages(0))
        Dim Money As Func(Of Double, String) = Function(d) typConnection.mlpProcessor.FormatNumber(d, "Currency")
        ' The shipped places: line 1's row under the 50 mm header, the untyped tax's at the "other" line's place (134).
        Assert.Contains("<LABEL X=""10"" Y=""50""></LABEL>", sPages(0))
        Assert.Contains("<LABEL X=""140"" Y=""50"">" & Money(150) & "</LABEL><LABEL X=""175"" Y=""50"">" & Money(7.5) & "<", sPages(0))
        ' RENT has no type, so it gets its own row at Y 134, printing its description, which
        ' AddParamRow set to the code.
        Assert.Contains("<LABEL X=""10"" Y=""134"">RENT<", sPages(0))
        Assert.Contains("<LABEL X=""140"" Y=""134"">" & Money(20) & "</LABEL><LABEL X=""175"" Y=""134"">" & Money(1) & "<", sPages(0))
        ' The total tax in the shipped number words.
        Assert.Contains(">Eight Dollars and Fifty Cents<", sPages(0))
        Dim bmpPage As Drawing.Bitmap = PrintLayoutsTransportServicesTests.PreviewPages(sPages(0))(0)
        Assert.True(PrintedPage.HasInk(bmpPage, 150, 10, 55, 6))
        Assert.True(PrintedPage.HasInk(bmpPage, 140, 50, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Adds a Param row with NumField1 and NumField2 and returns its ID.</summary>
    Private Shared Function AddParamRow(typConnection As clsConnectionVars, sParam As String, sCode As String, dNum1 As Decimal, dNum2 As Decimal) As Long
        ' Description is set to the code, so wherever a layout prints the description it prints
        ' the code.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2]) VALUES (@Param, @Code, @Code, @Num1, @Num2)",
                                                       New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Num1", dNum1}, {"@Num2", dNum2}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The formula printout for a quantity: its lines under their mix, scaled from the formula's base quantity.</summary>
    <Fact>
    Public Sub AFormulaPrintsItsLinesUnderTheirMixScaledToTheQuantityAsked()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        ' Three products are seeded through FormulaTests.SeedProduct: PAINT is made from RESIN and
        ' SOLVENT.
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 0)
        ' The first alternate unit row of PAINT is the unit in which the quantity of 200 is asked.
        Dim lPaintKG As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [ProdAltUOM] WHERE [ProductID] = " & lPaint).Rows(0)(0))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsFormulaPrint.PrintFormula(New cls_FormulaPrintCriteria With {.ProductID = lPaint, .FormulaID = typFormula.ID, .Quantity = 200, .UOMID = lPaintKG}, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">PAINT<", sPage)
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(200.0, "Decimal") & " ", sPage)
        Assert.Contains(">Mix<", sPage)
        ' RESIN prints 120 and SOLVENT 80 in Round_3 format, together making up the 200 asked,
        ' each followed by a space and more text.
        Assert.Matches(">RESIN</LABEL><LABEL [^>]*>[^<]*</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(120.0, "Round_3")) & " ", sPage)
        Assert.Matches(">SOLVENT</LABEL><LABEL [^>]*>[^<]*</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(80.0, "Round_3")) & " ", sPage)
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A formula line prints its product's storage unit when the product has no alternate unit row for it.</summary>
    <Fact>
    Public Sub AFormulaLinePrintsItsStorageUnitThatHasNoAlternateUnitRow()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        ' DRUM is added as a unit parameter but never given an alternate unit row for any product.
        Dim lDrum As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "DRUM", 0)
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT"), lResin As Long = FormulaTests.SeedProduct(typConnection, "RESIN"), lSolvent As Long = FormulaTests.SeedProduct(typConnection, "SOLVENT")
        ' Only RESIN's storage unit is set to DRUM, so that line has a storage unit with no
        ' alternate unit row behind it.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Product] SET [Storage_UOMID] = @Drum WHERE [ID] = @ID", New Hashtable From {{"@Drum", lDrum}, {"@ID", lResin}}))
        ' The formula layout's product line gets an extra label after the percent, on the same
        ' %LineY1% row, showing %STORAGE_UOM%.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [TextField4] = REPLACE([TextField4], '%FML_Percent%</LABEL>', '%FML_Percent%</LABEL><LABEL X=""190"" Y=""%LineY1%"">%STORAGE_UOM%</LABEL>') WHERE [Param] = 'FORMULA_PRINT_FORMAT' AND [Code] = 'ProductLine'"))
        Dim typFormula As cls_FML_Formula = FormulaTests.SavePaintFormula(typConnection, lPaint, lResin, lSolvent, 0)
        Dim lPaintKG As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [ProdAltUOM] WHERE [ProductID] = " & lPaint).Rows(0)(0))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsFormulaPrint.PrintFormula(New cls_FormulaPrintCriteria With {.ProductID = lPaint, .FormulaID = typFormula.ID, .Quantity = 200, .UOMID = lPaintKG}, typConnection), iPreviews)

        Dim sPage As String = Assert.Single(lstMarkup)
        ' Three labels of any text sit between RESIN's code and the DRUM label the layout change
        ' added.
        Assert.Matches(">RESIN</LABEL>(<LABEL [^>]*>[^<]*</LABEL>){3}<LABEL [^>]*>DRUM</LABEL>", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A proof of delivery: its consignments under the driver and receiver, each with its pallets (commodity flagged as
    ''' pallet) and cartons counted, laid out from the sections of the TMS_POD layout.
    ''' </summary>
    <Fact>
    Public Sub AProofOfDeliveryListsItsConsignmentsWithTheirPalletsAndCartons()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([Name], [FirstName], [Surname]) VALUES ('Bob Ray', 'Bob', 'Ray')"))
        ' The POD's DriverID comes from Identity right after the driver insert.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_POD] ([DriverID], [ReceivedBy], [DateSigned]) VALUES (@DriverID, 'J Citizen', '2026-08-03T14:30:00')", New Hashtable From {{"@DriverID", dbc.Identity}}))
        Dim lPODID As Long = dbc.Identity
        Dim lPallet As Long = AddParamRow(typConnection, "COMMODITY", "PLT", 0, 0), lCarton As Long = AddParamRow(typConnection, "COMMODITY", "CTN", 0, 0)
        ' FlagField1 is 1 only for PLT, marking it as the pallet commodity; CTN and any other
        ' COMMODITY rows get 0.
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [FlagField1] = CASE WHEN [ID] = @Pallet THEN 1 ELSE 0 END WHERE [Param] = 'COMMODITY'", New Hashtable From {{"@Pallet", lPallet}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo], [PODID]) VALUES ('CN100', 'REF-100', '', '', '', '', '', @PODID)", New Hashtable From {{"@PODID", lPODID}}))
        ' The pallet line gives 2 pallets, and the two carton lines give 5 + 3 = 8 cartons summed
        ' in one count.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [CommodityID], [Items]) VALUES (@ID, @Pallet, 2), (@ID, @Carton, 5), (@ID, @Carton, 3)",
                                New Hashtable From {{"@ID", dbc.Identity}, {"@Pallet", lPallet}, {"@Carton", lCarton}}))

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() bPrinted = clsPODPrint.PrintPOD(lPODID, 0, typConnection), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">Bob Ray<", sPage)
        Assert.Contains(">J Citizen<", sPage)
        Assert.Contains(">1/1<", sPage)
        Assert.Contains(">REF-100<", sPage)
        Assert.Contains(">2 PALLET<", sPage)
        Assert.Contains(">8 CARTON<", sPage)
        ' The receiver at the top right of the shipped layout.
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A consignment signed for as a whole counts its lines' items once, whatever item lines they have.</summary>
    <Fact>
    Public Sub AProofOfDeliveryOfAWholeConsignmentCountsItsLinesItemsOnceWhateverItsItemLines()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([Name], [FirstName], [Surname]) VALUES ('Bob Ray', 'Bob', 'Ray')"))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_POD] ([DriverID], [ReceivedBy], [DateSigned]) VALUES (@DriverID, 'J Citizen', '2026-08-03T14:30:00')", New Hashtable From {{"@DriverID", dbc.Identity}}))
        Dim lPODID As Long = dbc.Identity
        Dim lPallet As Long = AddParamRow(typConnection, "COMMODITY", "PLT", 0, 0), lCarton As Long = AddParamRow(typConnection, "COMMODITY", "CTN", 0, 0)
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [FlagField1] = CASE WHEN [ID] = @Pallet THEN 1 ELSE 0 END WHERE [Param] = 'COMMODITY'", New Hashtable From {{"@Pallet", lPallet}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo], [PODID]) VALUES ('CN100', 'REF-100', '', '', '', '', '', @PODID)", New Hashtable From {{"@PODID", lPODID}}))
        Dim lCNID As Long = dbc.Identity
        ' Each line has an item line an item: 2 pallets and 3 cartons.
        For Each kvLine As KeyValuePair(Of Long, Integer) In {New KeyValuePair(Of Long, Integer)(lPallet, 2), New KeyValuePair(Of Long, Integer)(lCarton, 3)}
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [CommodityID], [Items]) VALUES (@ID, @CommodityID, @Items)", New Hashtable From {{"@ID", lCNID}, {"@CommodityID", kvLine.Key}, {"@Items", kvLine.Value}}))
            Dim lLineID As Long = dbc.Identity
            For iItem As Integer = 1 To kvLine.Value
                ' Each item line holds 1 item, so a line's item lines add up to its own Items.
                ' Counting both would double the totals, which the asserts rule out.
                Assert.True(dbc.ExecSQL("INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ItemNo], [Items]) VALUES (@LineID, @ItemNo, 1)", New Hashtable From {{"@LineID", lLineID}, {"@ItemNo", iItem}}))
            Next
        Next

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() bPrinted = clsPODPrint.PrintPOD(lPODID, 0, typConnection), iPreviews)

        Assert.True(bPrinted)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">2 PALLET<", sPage)
        Assert.Contains(">3 CARTON<", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A proof of delivery sent to a printer goes to that printer and opens no preview: this machine has none, so the
    ''' device's refusal is what the job reports.
    ''' </summary>
    <Fact>
    Public Sub AProofOfDeliverySentToAPrinterOpensNoPreview()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([Name], [FirstName], [Surname]) VALUES ('Bob Ray', 'Bob', 'Ray')"))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_POD] ([DriverID], [ReceivedBy], [DateSigned]) VALUES (@DriverID, 'J Citizen', '2026-08-03T14:30:00')", New Hashtable From {{"@DriverID", dbc.Identity}}))
        Dim lPODID As Long = dbc.Identity
        Dim lCarton As Long = AddParamRow(typConnection, "COMMODITY", "CTN", 0, 0)
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo], [PODID]) VALUES ('CN100', 'REF-100', '', '', '', '', '', @PODID)", New Hashtable From {{"@PODID", lPODID}}))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [CommodityID], [Items]) VALUES (@ID, @Carton, 5)", New Hashtable From {{"@ID", dbc.Identity}, {"@Carton", lCarton}}))
        Dim iPreviews As Integer
        ' The printer path takes its connection from PrintPOD, so the POD is previewed first.
        PreviewMarkups(Sub() clsPODPrint.PrintPOD(lPODID, 0, typConnection), iPreviews)
        Assert.Equal(1, iPreviews)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        Dim bPrinted As Boolean
        ' Default PrinterSettings on a machine with no printer. iPreviews is reused and
        ' overwritten by this second PreviewMarkups call.
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() bPrinted = clsPODPrint.PrintPODToPrinter(lPODID, 0, New Drawing.Printing.PrinterSettings), iPreviews)

        Assert.True(bPrinted)
        ' Neither a preview nor a markup window opened on the printer path.
        Assert.Equal(0, iPreviews)
        Assert.Empty(lstMarkup)
        ' The device's error reaches the message handler and is matched by the start of its text.
        Assert.Contains("PrintDocument: No pri", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A proof of delivery too long for one page keeps its first page when the second opens.</summary>
    <Fact>
    Public Sub AProofOfDeliveryTooLongForAPageKeepsEveryPage()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Driver] ([Name], [FirstName], [Surname]) VALUES ('Bob Ray', 'Bob', 'Ray')"))
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_POD] ([DriverID], [ReceivedBy], [DateSigned]) VALUES (@DriverID, 'J Citizen', '2026-08-03T14:30:00')", New Hashtable From {{"@DriverID", dbc.Identity}}))
        Dim lPODID As Long = dbc.Identity
        Dim lCarton As Long = AddParamRow(typConnection, "COMMODITY", "CTN", 0, 0)
        ' The carton commodity is explicitly not a pallet, so every line counts as cartons.
        Assert.True(dbc.ExecSQL("UPDATE [Param] SET [FlagField1] = 0 WHERE [ID] = @Carton", New Hashtable From {{"@Carton", lCarton}}))
        ' Thirteen consignments of a carton line: the A4 layout holds twelve on its first page.
        For iCN As Integer = 1 To 13
            ' Numbers and references are zero-padded to two digits, giving REF-01 to REF-13.
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [Consignment_Reference], [Instructions], [CustomerName], [CustomerAddress], [CustomerContactName], [SealNo], [PODID]) VALUES (@No, @Ref, '', '', '', '', '', @PODID)",
                                    New Hashtable From {{"@No", "CN" & iCN.ToString("00")}, {"@Ref", "REF-" & iCN.ToString("00")}, {"@PODID", lPODID}}))
            Assert.True(dbc.ExecSQL("INSERT INTO [TMS_ConsignmentLine] ([ConsignmentID], [CommodityID], [Items]) VALUES (@ID, @Carton, 4)", New Hashtable From {{"@ID", dbc.Identity}, {"@Carton", lCarton}}))
        Next

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() bPrinted = clsPODPrint.PrintPOD(lPODID, 0, typConnection), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        Dim sPages() As String = Assert.Single(lstMarkup).Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sPages.Length)
        Assert.Contains(">1/2<", sPages(0))
        Assert.Contains(">REF-01<", sPages(0))
        ' Twelve consignments fill the first page, so REF-12 is the last one on it.
        Assert.Contains(">REF-12<", sPages(0))
        Assert.Contains(">2/2<", sPages(1))
        Assert.Contains(">REF-13<", sPages(1))
        Assert.Contains(">4 CARTON<", sPages(1))
        ' REF-12 must not repeat on page 2, so the second page starts with the thirteenth
        ' consignment only.
        Assert.DoesNotContain(">REF-12<", sPages(1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A batch pick job's slip names the job, its batch card and the card's product and work centre WIP bin.</summary>
    <Fact>
    Public Sub ABatchPickSlipNamesItsJobAndBatchCard()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        Dim lPaint As Long = FormulaTests.SeedProduct(typConnection, "PAINT")
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_BinLocation] ([Code]) VALUES ('WIP1')"))
        ' The warehouse takes the new bin's ID from Identity as its WIP bin, and the slip prints
        ' this bin's code.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [WIPBinLocationID]) VALUES ('MAIN', @BinID)", New Hashtable From {{"@BinID", dbc.Identity}}))
        Dim lWarehouseID As Long = dbc.Identity
        ' The card's unit is the product's stock-on-hand unit, read from the Product row.
        Dim typCard As New cls_FML_BatchCard With {.ProductID = lPaint, .Quantity = 200, .StatusID = CLng(clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)),
                                                   .UOMID = CLng(dbc.GetDataTable("SELECT [SOH_UOMID] FROM [Product] WHERE [ID] = " & lPaint).Rows(0)(0)),
                                                   .WarehouseID = lWarehouseID, .ScheduledDate = #1/6/2027#, .ScheduledEndDate = #1/6/2027 4:00:00 PM#, .EnteredDate = #1/5/2027#, .BatchProcLines = {}}
        typCard.BatchLines = {New cls_FML_BatchCardLine With {.ProductID = FormulaTests.SeedProduct(typConnection, "RESIN"), .StdQuantity = 120, .MixName = "Mix", ._SOHConvQty = 1}}
        ' The message history is passed as the assertion's failure message, so a failed insert
        ' shows what the job reported.
        Assert.True(clsBatchCard.InsertFML_BatchCard(typCard, Nothing, typConnection, bIsTopMostBC:=True), typConnection.chlHandler.GetMessageHistory())
        ' The pick job's notes print after the WIP bin code in one label, as 'WIP1 Dock 2'.
        Assert.True(dbc.ExecSQL("INSERT INTO [FML_BatchPickJob] ([PickNumber], [BatchCardID], [WarehouseID], [Notes]) VALUES ('P0001', @CardID, @WarehouseID, 'Dock 2')", New Hashtable From {{"@CardID", typCard.ID}, {"@WarehouseID", lWarehouseID}}))
        Dim lPickJobID As Long = dbc.Identity

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsBatchPickJobPrint.PrintPickSlip(lPickJobID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">P0001<", sPage)
        ' B0001 is the number the card insert gave the first batch card.
        Assert.Contains(">B0001<", sPage)
        Assert.Contains(">PAINT ", sPage)
        Assert.Contains(">WIP1 Dock 2<", sPage)
        Assert.Contains(">1 / 1 ", sPage)
        Assert.True(PrintedPage.HasInk(PrintLayoutsTransportServicesTests.PreviewPages(sPage)(0), 150, 10, 55, 6))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
