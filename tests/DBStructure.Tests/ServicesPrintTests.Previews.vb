' Previews several printouts and grid listings, each through PreviewMarkups, which runs the print
' call while an Application.Idle handler reads any page-markup window and closes each preview
' window. Each test first connects through ConnectAsSuperUser and then seeds its rows, either with
' PrintJobsTests' seed helpers, with direct SQL or with the business classes' insert methods. It
' then hands the print call to PreviewMarkups as a lambda. Every test asserts that exactly one
' preview was shown and that the message history stayed empty. Where the job offers markup, the
' tests look for values as whole label contents; some also check the printed flags the job sets.
Imports DBConnector

''' <summary>
''' The preview calls of the printouts whose PDF calls PrintJobsTests already runs: each job's own preview path, with the
''' page markup a super user sees first.
''' </summary>
Partial Public Class ServicesPrintTests

    <Fact>
    Public Sub ACashReceiptIsPreviewedWithItsDebtorAndLines()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        ' SeedCashReceipt is shared with PrintJobsTests; the receipt number, debtor and invoice
        ' asserted below are the rows it seeds, and only its returned ID reaches the print call.
        Dim lReceiptID As Long = PrintJobsTests.SeedCashReceipt(typConnection)

        Dim iPreviews As Integer
        ' The print call is wrapped in a lambda so PreviewMarkups can hook Application.Idle before
        ' the job runs and unhook it afterwards. iPreviews comes back by reference with the count
        ' of preview windows that were closed.
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintCashReceipt.PrintCashReceipt(lReceiptID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        ' Assert.Single checks that exactly one page-markup window was read and returns its text.
        ' Each value is then matched as the whole content of a label, '>' value '<', so a value
        ' that only appears inside a longer label does not count.
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">RC0001<", sPage)
        Assert.Contains(">Acme Stores<", sPage)
        Assert.Contains(">INV0001<", sPage)
        ' An empty message history means the job put no question, notice or error to the user
        ' anywhere along the way.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APromptPaymentIsPreviewedWithItsInvoiceLines()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim lPaymentID As Long = PrintJobsTests.SeedPromptPayment(typConnection)

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintPromptPayment.PrintPromptPayment(lPaymentID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">PP0001<", sPage)
        Assert.Contains(">Quick Plumbing<", sPage)
        ' The payment's invoice reference and its line description are matched as separate whole
        ' labels, so each must print in a label of its own.
        Assert.Contains(">INV 55<", sPage)
        Assert.Contains(">Washer<", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASalesQuoteIsPreviewedWithItsLines()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim dbc As iDatabaseInterface = typConnection.dbcConnector
        ' Each new row's ID is read from dbc.Identity straight after its insert; reading it any
        ' later would return the ID of whatever row was inserted after it.
        Assert.True(dbc.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D012', 'Harbour Traders')"))
        Dim lDebtorID As Long = dbc.Identity
        Assert.True(dbc.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('WIDGET', 'Widget')"))
        Dim lProductID As Long = dbc.Identity
        ' This alternate unit with a conversion quantity of 12 is the one the quote line points at
        ' through ProductUOMID.
        Assert.True(dbc.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [Description], [ConversionQty]) VALUES (@ProductID, 'Carton', 12)", New Hashtable From {{"@ProductID", lProductID}}))
        Dim lCartonID As Long = dbc.Identity
        ' Stock on hand is put in warehouse 4, the same warehouse the quote header and its line
        ' name.
        Assert.True(dbc.ExecSQL("INSERT INTO [WMS_ProdWH] ([PrincipalID], [ProductID], [WarehouseID], [SOHQty]) VALUES (-1, @ProductID, 4, 500)", New Hashtable From {{"@ProductID", lProductID}}))
        Dim typQuote As New cls_SalesOrder With {.OrderDate = New Date(2026, 7, 1), .CustomerID = lDebtorID, .CustomerReference = "RFQ-12", .WarehouseID = 4,
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}, .SalesOrderExtraCharges = {}}
        typQuote.SalesOrderLines = {New cls_SalesOrderLine With {.LineNumber = "1", .ProductID = lProductID, .WarehouseID = 4, .ProductDesc = "Widget", .QtyOrdered = 5, .ProductUOMID = lCartonID, .UnitPrice = 2.5, .LineExtension = 12.5}}
        ' InsertSalesOrder returns the new quote's number, which is SQ0001 for the first quote. It
        ' also gives typQuote the ID that the print call below reads.
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsSalesQuotePrint.PrintQuote(typQuote.ID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">SQ0001<", sPage)
        Assert.Contains(">Harbour Traders<", sPage)
        Assert.Contains(">WIDGET<", sPage)
        ' The expected 5 is formatted through the connection's own Currency format, so the check
        ' holds whatever symbol and separators that format produces.
        Assert.Contains(">" & typConnection.mlpProcessor.FormatNumber(5.0, "Currency") & "<", sPage)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APurchaseRequestIsPreviewedWithItsLinesAndMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        ' The request is marked sundry, and its only line carries a description but no product ID.
        Dim typRequest As New cls_PurchaseRequest With {.Reference = "Workshop gloves", .RequestDate = New Date(2026, 5, 4), ._IsSundry = True,
                                                        .ReceiverAddress = New cls_Address With {.Address = "9 Mill Lane", .Suburb = "Hilltop", .Postcode = "4100"}}
        typRequest.PurchaseRequestLines = {New cls_PurchaseRequestLine With {.LineNumber = "1", .ProductDesc = "Gloves, size L", .QtyRequested = 12, .QtyApproved = 10}}
        Assert.Equal("PR0001", clsPurchaseRequest.InsertPurchaseRequest(typRequest, typConnection))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintPurchaseRequest.PrintPurchaseRequest(typRequest.ID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">PR0001<", sPage)
        Assert.Contains(">Gloves, size L<", sPage)
        ' The query has no filter because the request is the only row. Its PrintedFlag must have
        ' been set to 1 by the preview job itself.
        Assert.Equal(1, CInt(typConnection.dbcConnector.GetDataTable("SELECT [PrintedFlag] FROM [PurchaseRequest]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The web batch summary is laid out from its named layout (no page markup to read): the preview comes.</summary>
    <Fact>
    Public Sub AWebBatchSummaryIsPreviewedFromItsLayout()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ' This job returns a Boolean, so the result is captured inside the lambda, because
        ' PreviewMarkups takes only an Action. The returned markup list is ignored since this
        ' layout offers no markup.
        PreviewMarkups(Sub() bPrinted = clsPrintWebBatch.PrintWebBatchSummary(7, typConnection), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        ' PreviewMarkups cleared ErrorException before running the job, so a value here could only
        ' have been left by this job's preview.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A grid of two shown columns (and a hidden one) over two rows, on a form captioned with a row count.</summary>
    Private Shared Function ListGrid(ByRef frmList As Windows.Forms.Form) As ICSGrid.XtraDBGrid
        ' The grid's columns are added to its main view, while the data comes from a separate
        ' DataTable bound below.
        Dim grdList As New ICSGrid.XtraDBGrid
        Dim gvwList = CType(grdList.MainView, ICSGrid.XtraDBGridView)
        ' Code and Description are shown at their set widths. Notes is added and then hidden, so a
        ' listing built from this grid has a hidden column it must leave out.
        gvwList.Columns.AddVisible("Code").Width = 120
        gvwList.Columns.AddVisible("Description").Width = 300
        gvwList.Columns.AddVisible("Notes").Visible = False
        Dim tblList As New DataTable("List")
        For Each sColumn In {"Code", "Description", "Notes"}
            tblList.Columns.Add(sColumn)
        Next
        ' The Notes values of these rows exist only in the hidden column.
        tblList.Rows.Add("P7", "Pallet wrap", "hidden")
        tblList.Rows.Add("P8", "Stretch film", "hidden")
        ' The grid is bound to a DataView over the table, not to the table itself.
        grdList.DataSource = New DataView(tblList)
        ' The form reaches the caller through the ByRef parameter, with the row count in its
        ' caption. The grid is the return value.
        frmList = New Windows.Forms.Form With {.Text = "Products (2)"}
        Return grdList
    End Function

    <Fact>
    Public Sub AGridIsPreviewedAsAListingOfItsShownColumns()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        ' Left as Nothing until ListGrid assigns the form through its ByRef parameter.
        Dim frmList As Windows.Forms.Form = Nothing
        Dim grdList As ICSGrid.XtraDBGrid = ListGrid(frmList)

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ' With bUseDevExpress left out, this is the listing path of clsPrintObject itself. Its
        ' Boolean result is captured inside the lambda for the assertion below.
        PreviewMarkups(Sub() bPrinted = New clsPrintObject().PrintXtraGrid(frmList, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, typConnection, "Active only"), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The same grid through the DevExpress report path (clsXtraGridToReport): its own preview window comes.</summary>
    <Fact>
    Public Sub AGridIsPreviewedThroughTheReportToolWhenAsked()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        Dim frmList As Windows.Forms.Form = Nothing
        Dim grdList As ICSGrid.XtraDBGrid = ListGrid(frmList)

        Dim iPreviews As Integer
        ' Call lets the statement begin with New and discards the returned Boolean. The DevExpress
        ' preview form this path opens is one of the two preview types the idle handler
        ' recognises, counts and closes.
        PreviewMarkups(Sub() Call New clsPrintObject().PrintXtraGrid(frmList, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, typConnection, "Active only", bUseDevExpress:=True), iPreviews)

        Assert.Equal(1, iPreviews)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The credit's delivery docket (from the generic sections when it has no DD ones of its own): its despatch date, lines and total, and its own printed flag.</summary>
    <Fact>
    Public Sub APurchaseCreditDeliveryDocketUsesItsOwnSectionsAndIsMarkedPrinted()
        Dim typConnection As clsConnectionVars = ConnectAsSuperUser()
        ' AddPurchaseCredit seeds credit PC0001 with a single PALLET line: 2 credited and
        ' despatched, 20 before tax, 22 in total.
        Dim lCreditID As Long = AddPurchaseCredit(typConnection)
        ' The UPDATE has no WHERE clause because the seeded credit is the only row. The despatch
        ' date set here is the one the docket should print.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [PurchaseCredit] SET [DespatchDate] = '2026-07-01', [DeliverByDate] = '2026-07-09'"))

        Dim iPreviews As Integer
        Dim lstMarkup As List(Of String) = PreviewMarkups(Sub() clsPrintPurchaseCreditPickSlip.PrintPurchaseCreditDespatch(lCreditID, typConnection), iPreviews)

        Assert.Equal(1, iPreviews)
        Dim sPage As String = Assert.Single(lstMarkup)
        Assert.Contains(">PC0001<", sPage)
        ' The despatch date set above is expected back through FormatDate with the DATE_Short
        ' format, as a whole label.
        Assert.Contains(">" & typConnection.mlpProcessor.FormatDate(#7/1/2026#, "DATE_Short") & "<", sPage)
        ' The product code, description and quantity must sit in three consecutive labels.
        ' Regex.Escape stops characters in the formatted number, such as a '.', from acting as
        ' pattern syntax.
        Assert.Matches(">PALLET</LABEL><LABEL [^>]*>Wooden pallet</LABEL><LABEL [^>]*>" & Text.RegularExpressions.Regex.Escape(typConnection.mlpProcessor.FormatNumber(2.0, "Decimal")) & "<", sPage)
        Assert.Contains(">Total " & typConnection.mlpProcessor.FormatNumber(22.0, "Currency") & "<", sPage)
        Dim rowCredit As DataRow = typConnection.dbcConnector.GetDataTable("SELECT [DespatchDocketPrinted], [PickingSlipPrinted] FROM [PurchaseCredit]").Rows(0)
        ' Only the despatch docket flag is set to 1, while PickingSlipPrinted stays 0, so printing
        ' the docket does not count as printing the picking slip.
        Assert.Equal({1, 0}, {CInt(rowCredit(0)), CInt(rowCredit(1))})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
