' Builds sales-order invoices and credit notes as page markup strings filled from section
' templates stored as parameters, then sends the pages to a preview, a printer, a PDF file or a
' memory stream. The constructor gathers everything a page needs into fields: sales order and
' lines, debtor, addresses, company and bank details, the chosen template set, translated labels
' and the invoice balance. PrintDocument then builds one page per loop pass from the header, a
' block of invoice lines, the instructions on the last page and a footer. GetLines and its
' sub-section helpers share counters and continuation flags, so each new page resumes where the
' previous one stopped. PrintInvoice, PrintInvoicePDF and PrintBatchInvoices create a fresh
' instance for every invoice they render.
Imports System.Text
Imports CentralHandlerLibrary
Imports DBConnector
Imports DBConnector.DBConstant
Imports ICS_Security
Imports ManageParameters
Imports Print_Preview
Imports DevExpress.XtraPrinting
Imports CommonLibrary

''' <summary>
''' Each instance renders one invoice. PrintDocument keeps its page number, line counters and page
''' builder in fields and never resets them, which is why every entry point below builds a new
''' instance per invoice.
''' </summary>
Public Class clsSalesOrderPrint
    Implements IDisposable

    ''' <summary>
    ''' Raised once per invoice inside PrintBatchInvoices, after the progress bar and label have
    ''' been updated, so a listener can react to each invoice in turn.
    ''' </summary>
    Event InvoicePrinted(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Total page height in template position units. GetHeader replaces the starting value with the
    ''' DocumentHeader template's page height (NumField2) when that height is non-zero.
    ''' PrintDocument subtracts the used height and the footer reservation from it to get the space
    ''' left for lines.
    ''' </summary>
    Private _decPageHeight As Decimal = 210

    ''' <summary>
    ''' The template set in use, keyed by section name (the parameter Code). The constructor picks
    ''' the credit-note set, an alternative set or the standard set, and GetReportXML reads only
    ''' from this table.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the standard template rows. clsCommonFunctions.IsUpdatedSince
    ''' compares against it to decide whether the standard set must be reloaded.
    ''' </summary>
    Private _dteLastUpdated As Date
    ''' <summary>
    ''' Invoice message and generic line message parameter rows. GetFooter prints TextField4 of the
    ''' first row of each dataset.
    ''' </summary>
    Private _dtsMessages As DataSet
    Private _dtsGenericMessages As DataSet
    ''' <summary>
    ''' Language the standard templates were loaded for. It is compared with the current language so
    ''' that a language change forces a reload.
    ''' </summary>
    Private _lCurrentLanguageID As Object
    ''' <summary>
    ''' Translated captions looked up by code in TRANSLATIONS. GetHeader uses them for the titles
    ''' and labels that differ between invoices and credit notes.
    ''' </summary>
    Private _sReprint As String
    Private _sTaxInvoice As String
    Private _sAdjustmentNote As String
    ''' <summary>
    ''' Parameter ID of the credit-note invoice record type. Comparing an invoice's Type_InvCred
    ''' with it selects the credit-note titles and labels in GetHeader.
    ''' </summary>
    Private _lCreditNoteTypeID As Long
    Private _sCreditNo As String
    Private _sCreditReason As String
    Private _sInvoiceNo As String
    Private _sIntOrderNo As String
    Private _sInvoiceRef As String
    ''' <summary>
    ''' Cache of TAX parameters keyed by the line's tax ID (NumField8). GetLines fills it on first
    ''' use so that each tax rate is fetched only once per document.
    ''' </summary>
    Private _hstTax As Hashtable
    ''' <summary>
    ''' Customer-specific product code and description keyed by product ID.
    ''' LoadCustomerProductDescription rebuilds it, and GetCustProdDescLines reads it for each line.
    ''' </summary>
    Private _hstCustProdDesc As New Hashtable
    ''' <summary>
    ''' Settings groups for POS, SALES_ORDER and INVOICE. Each is created once by the constructor
    ''' and queried throughout printing.
    ''' </summary>
    Private _typDefaultValueVar_POS As clsDefaultValueVar
    Private _typDefaultValueVar_SO As clsDefaultValueVar
    Private _typDefaultValueVar_INV As clsDefaultValueVar

    'Alternative Print Format
    Private _hstStandardFormats As Hashtable
    ''' <summary>
    ''' Cache used by GetAlternatePrintFormat. It holds the alternative template set, its newest
    ''' timestamp, its language and the field, link and format parameters and IDs last resolved, so
    ''' an unchanged chain can skip reloading.
    ''' </summary>
    Private _hstAlternativeFormats As Hashtable
    Private _dteAltLastUpdated As Date
    Private _lAltCurrentLanguageID As Long
    Private _typPrintField As cls_Param
    Private _typAltFormatLink As cls_Param
    Private _typAltFormat As cls_Param
    Private _lAltFieldID As Long
    Private _lAltFormatID As Long
    ''' <summary>
    ''' Parameter name of the alternative or credit-note template set currently loaded. It is
    ''' compared with the wanted name to decide whether a reload is needed.
    ''' </summary>
    Private _sFormatName As String = ""
    Private _typConnection As clsConnectionVars
    Private _dtvProducts As DataView
    ''' <summary>
    ''' Markup of the page being built. PrintDocument and MakeMultipleCopies also reuse it as
    ''' scratch space when replacing placeholders on finished pages.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages in order. It grows one entry per page and later holds the extra copies that
    ''' MakeMultipleCopies appends.
    ''' </summary>
    Private _sPages() As String
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index of the next invoice line to print. It persists between GetLines calls, so each page
    ''' resumes at the line where the previous page stopped.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index of the next batch subline within the current invoice line. GetBatchBinLines resets it
    ''' to 0 only once all sublines of that line are printed.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Count of line details actually printed. It is used as the line number when zero-quantity
    ''' lines are filtered out.
    ''' </summary>
    Private _iSelectedLineCount As Integer = 0
    ''' <summary>
    ''' Set by any section that runs out of room. It drives PrintDocument's page loop and chooses
    ''' the page footer over the document footer.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' True when part of the current line was already printed on an earlier page. GetLines then
    ''' skips the line detail and prints only the remaining parts.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Height already used on the current page. It is reset for each new page and passed to
    ''' GetLines as the starting Y position.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typInvoice As cls_FMS_InvoiceHeader
    Private _typCustAddress As New cls_Address
    Private _typDestAddress As New cls_Address
    ''' <summary>
    ''' Code of the sales order's destination, resolved in the constructor only when a destination
    ''' is set.
    ''' </summary>
    Private _sDestCode As String = ""
    ''' <summary>
    ''' Images referenced by the pages, gathered after the pages are built. It is exposed through
    ''' Images so that batch printing can merge the images of several invoices.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _typBankAccount As cls_FMS_BankAccount
    Private _sTerms As String
    Private _sTermsDesc As String
    Private _typDebtor As New cls_Debtor
    Private _typDebtorDelivRun As cls_DeliveryRun
    ''' <summary>
    ''' Unprinted tail of a line's notes that was split across a page break. GetLines prints it
    ''' first on the next page.
    ''' </summary>
    Private _sRemainingNotes As String
    ''' <summary>
    ''' The sales order delivery date, or the invoice's DateField2 when the delivery date is unset.
    ''' </summary>
    Private _dteDateWanted As Date
    Private _typSalesOrder As cls_SalesOrder
    Private _typEmployee As cls_Employee
    ''' <summary>
    ''' Description of the rounding extra charge. An invoice line with exactly this description does
    ''' not get a line detail.
    ''' </summary>
    Private _sRoundingChargeDesc As String
    ''' <summary>
    ''' True when the SO_VEHICLE setting equals the Yes parameter ID. GetHeader then fills the
    ''' vehicle placeholders.
    ''' </summary>
    Private _bSO_VehicleOn As Boolean
    Private _dtsAgeings As DataSet
    ''' <summary>
    ''' Totals over inventory lines only, summed in the constructor and printed by GetFooter.
    ''' </summary>
    Private _decTotalItems As Decimal
    Private _decTotalQtyOrdered As Decimal = 0
    Private _decTotalQtyShipped As Decimal = 0
    Private _decTotalCartons As Decimal = 0
    ''' <summary>
    ''' Amount still owed on this invoice, computed by GetInvoiceBalance. GetFooter derives payments
    ''' received from it.
    ''' </summary>
    Private _decInvoiceCurrentBalance As Decimal

    ''' <summary>
    ''' Returns the live image table rather than a copy, so it should be read after PrintDocument
    ''' has collected the images.
    ''' </summary>
    Public ReadOnly Property Images As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' Renders one invoice without preview. PrintDocument prefers the PDF path over the stream, so
    ''' a non-empty folder and filename write a PDF file and leave the returned stream empty.
    ''' Otherwise the pages are exported into the stream. The folder and filename are joined with no
    ''' separator added. The result is Nothing after an exception, or when nothing was written and
    ''' no path was given.
    ''' </summary>
    Public Function PrintInvoicePDF(lInvoiceID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing) As System.IO.MemoryStream
        Dim msStream As New System.IO.MemoryStream
        Try
            Dim dr As clsSalesOrderPrint
            If typInvoice Is Nothing Then
                ' The invoice header is fetched only when the caller did not supply one.
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If
            dr = New clsSalesOrderPrint(typInvoice, typConnection)

            dr.PrintDocument(False, , sPdfOutputFolder & sFilename, msStream)
            ' The stream is dropped only when nothing was written to it and no PDF path was given.
            ' With a path, the empty stream is still returned.
            If msStream.Length = 0 And (sPdfOutputFolder & sFilename) = "" Then
                msStream = Nothing
            End If
            dr.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            msStream = Nothing
        End Try
        Return msStream
    End Function

    ''' <summary>
    ''' With printer settings, the pages go straight to that printer. Without them, PrintDocument is
    ''' called in preview mode, which shows the preview because no settings are passed.
    ''' </summary>
    Public Sub PrintInvoice(lInvoiceID As Long, typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing, Optional pstPrinterSettings As Drawing.Printing.PrinterSettings = Nothing)
        Try
            Dim dr As clsSalesOrderPrint
            If typInvoice Is Nothing Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If
            dr = New clsSalesOrderPrint(typInvoice, typConnection)

            If pstPrinterSettings IsNot Nothing Then
                dr.PrintDocument(False, pstPrinterSettings)
            Else
                dr.PrintDocument(True)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the printer once and then renders each invoice with its own instance, appending its
    ''' pages to a buffer. The buffer is sent as one print job whenever it reaches the page limit,
    ''' and whatever is left is printed at the end. Images from all invoices are merged, so every
    ''' page in a job can find its images. Progress controls are updated after each invoice.
    ''' </summary>
    Public Sub PrintBatchInvoices(dicInvoiceIDs As Dictionary(Of Long, String), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars)

        Try
            Dim lInvoiceID As Long
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim typSOPrint As clsSalesOrderPrint
            Dim asPages() As String
            Dim iAdd As Integer
            Dim i, iTotal As Integer
            Dim hstImages, hstImagesTmp As Hashtable
            Dim pstPrinterSettings As New Drawing.Printing.PrinterSettings
            hstImages = New Hashtable
            Dim prvPreview = New PrintPreview(False)
            ' Settings group PRINTING supplies MaxPagePerPrintJob.
            Dim typDefaultValueVar_INV As New clsDefaultValueVar(typConnection, "PRINTING")
            ' Cancelling the printer dialog ends the batch before any invoice is rendered or
            ' marked printed.
            If prvPreview.ShowPrintDialog(pstPrinterSettings) <> DialogResult.OK Then
                Exit Sub
            End If
            ' Val returns 0 for a blank or non-numeric setting, which the next lines turn into a
            ' limit of 10 pages.
            Dim iPageLimit As Integer = Val(typDefaultValueVar_INV.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If iPageLimit = 0 Then
                iPageLimit = 10
            End If
            ' ReDim to -1 gives an empty array, so Length starts at 0 and the first append begins
            ' at index 0.
            ReDim asPages(-1)
            Dim iPrintJobs As Integer = 0
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicInvoiceIDs.Count

            For Each lInvoiceID In dicInvoiceIDs.Keys
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
                typSOPrint = New clsSalesOrderPrint(typInvoice, typConnection)
                ' With no printer settings, PDF path or stream, PrintDocument matches none of its
                ' output branches. It only builds the pages, collects the images and marks the
                ' invoice printed, and returns the pages for this buffer.
                Dim s() As String = typSOPrint.PrintDocument(False)
                hstImagesTmp = typSOPrint.Images
                Dim sKey As String

                ' Merge images into one if do not exist only
                If hstImages Is Nothing Then
                    hstImages = hstImagesTmp
                Else
                    ' Copies each image of this invoice into the shared table. A key that is
                    ' already present is overwritten by this invoice's image.
                    For Each sKey In hstImagesTmp.Keys
                        hstImages(sKey) = hstImagesTmp.Item(sKey)
                    Next
                End If
                iPrintJobs += 1
                ' Appends this invoice's pages after those already buffered. Example: 8 buffered
                ' pages and 3 new ones give iTotal 8, a resize to 11 entries and copies into
                ' indexes 8 to 10.
                iTotal = asPages.Length
                ReDim Preserve asPages(asPages.Length + s.Length - 1)
                For i = 0 To s.Length - 1
                    asPages(iTotal + i) = s(i)
                Next
                ' The limit is checked only after a whole invoice has been appended, so an invoice
                ' is never split across jobs and a job can exceed the limit. Example: limit 10,
                ' with 8 buffered pages and a 3-page invoice, prints one 11-page job.
                If asPages.Length >= iPageLimit Then
                    ' Jobs sent in mid-batch pass Nothing as the application object, while the
                    ' final job passes the handler's ApplicationObject.
                    prvPreview.PrintToPrinter(asPages, Nothing, pstPrinterSettings, hstImages)
                    ' When errors are suppressed, the preview keeps the last exception in the
                    ' shared ErrorException instead of showing it. It is logged and then cleared
                    ' so that the next job's check starts clean.
                    If PrintPreview.SuppressErrors Then
                        If PrintPreview.ErrorException IsNot Nothing Then
                            typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException.ToString)
                            PrintPreview.ErrorException = Nothing
                        End If
                    End If

                    ' Empties the buffer once it has been printed, so the next invoice starts a
                    ' new job.
                    ReDim asPages(-1)
                End If
                prgProgress.Increment(1)
                iAdd += 1
                lblProgress.Text = iAdd & " / " & dicInvoiceIDs.Count
                ' Lets the progress bar and label repaint while the loop keeps the UI thread busy.
                Application.DoEvents()
                RaiseEvent InvoicePrinted(Me, New EventArgs)
            Next
            prgProgress.Value = prgProgress.Maximum

            ' Prints the pages left after the last full job. Nothing is sent when the last invoice
            ' exactly triggered a flush.
            If asPages.Length > 0 Then
                prvPreview.PrintToPrinter(asPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, hstImages)
                If PrintPreview.SuppressErrors Then
                    If PrintPreview.ErrorException IsNot Nothing Then
                        typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException.ToString)
                        PrintPreview.ErrorException = Nothing
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "Alternative Print Format"

    ''' <summary>
    ''' Loads every row of the parameter group sParamName into a table keyed by Code. Each value is
    ''' a cls_Param built by PopulateParam, whose TextField4 is section markup and whose NumField1
    ''' to NumField3 are sizes. Through ByRef it also returns the newest LastUpdated and the
    ''' language current at load time. An empty or failed dataset gives an empty table and leaves
    ''' dteLastUpdated unchanged.
    ''' </summary>
    Private Function LoadFormats(sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long) As Hashtable
        Dim typParam As cls_Param
        Dim stbItems() As String
        Dim lValue As Long
        Dim dtsFormat As DataSet
        Dim iIndex As Integer
        Dim hstFormat As New Hashtable
        Dim dtvSortedByLastUpdated As DataView

        Try
            dtsFormat = _typConnection.prmParameters.GetParamDataset(sParamName, True)
            ' False means the dataset has rows, so processing continues. An error is reported and
            ' an empty dataset is skipped silently. Both jump to HasError with an empty table.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFormat)
                Case DBConnector.TrueFalseErrorType.False
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GoTo HasError
                Case Else
                    GoTo HasError
            End Select

            hstFormat = New Hashtable
            For iIndex = 0 To dtsFormat.Tables(0).Rows.Count - 1
                typParam = _typConnection.prmParameters.PopulateParam(dtsFormat, iIndex)
                ' Rows sharing a Code overwrite one another, so the last such row read wins.
                hstFormat(dtsFormat.Tables(0).Rows(iIndex)("Code")) = typParam
            Next

            dtvSortedByLastUpdated = New DataView(dtsFormat.Tables(0))
            ' Sorting descending puts the newest timestamp in row 0. That row is the cut-off
            ' IsUpdatedSince later checks against.
            dtvSortedByLastUpdated.Sort = "LastUpdated DESC"
            dteLastUpdated = dtvSortedByLastUpdated(0)("LastUpdated")
' Both the normal path and the error paths pass through here, so the language ID is recorded even
' when no templates were loaded.
HasError:

            lCurrentLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        LoadFormats = hstFormat

    End Function

    ''' <summary>
    ''' Chooses the template set named by an alternative-format chain, starting from the FIELD_NAMES
    ''' entry given by ALT_PRINT_FIELD. Only CUSTGROUP is handled. The debtor's custom group ID
    ''' finds an ALT_SO_INVOICE_FORMAT_LINK row, whose NumField2 finds an ALT_SO_INVOICE_FORMATS
    ''' row, whose TextField1 names the template group to load. Any missing step, zero ID, empty
    ''' name or empty template set falls back to the standard templates. An exception is reported
    ''' and leaves the result Nothing.
    ''' </summary>
    Private Function GetAlternatePrintFormat(lAltPrintFieldID As Long) As Hashtable
        Try
            Dim lAltFieldValueID As Long
            Dim bIsFormatUpdated As Boolean = False

            'No Alternative Print Field
            If lAltPrintFieldID = 0 Then
                GetAlternatePrintFormat = _hstStandardFormats
                Exit Function
            End If

            'Compare Field
            If _typPrintField Is Nothing Then
                ' The field parameter is fetched once per instance and then reused, even if a
                ' later call passes a different field ID.
                _typPrintField = _typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)
            End If

            Select Case _typPrintField.Code
                Case "CUSTGROUP"
                    ' Reads the debtor loaded by the constructor, which loads _typDebtor before it
                    ' calls this function.
                    lAltFieldValueID = _typDebtor.CustomGroupID
                Case Else
                    GetAlternatePrintFormat = _hstStandardFormats
                    Exit Function
            End Select

            If lAltFieldValueID = 0 Then
                GetAlternatePrintFormat = _hstStandardFormats
                Exit Function
            End If

            'Get Format Link
            If lAltFieldValueID = _lAltFieldID Then
                bIsFormatUpdated = True
            Else
                _lAltFieldID = lAltFieldValueID
                _typAltFormatLink = _typConnection.prmParameters.GetParamClass("ALT_SO_INVOICE_FORMAT_LINK", SearchParam_SortByTypes.ID, lAltFieldValueID)
            End If
            ' When the group ID is unchanged, this tests the link fetched on an earlier call.
            If _typAltFormatLink.ID = 0 Then
                GetAlternatePrintFormat = _hstStandardFormats
                Exit Function
            End If
            If _typAltFormatLink.NumField2 = _lAltFormatID Then
                bIsFormatUpdated = True
            Else
                _lAltFormatID = _typAltFormatLink.NumField2
                _typAltFormat = _typConnection.prmParameters.GetParamClass("ALT_SO_INVOICE_FORMATS", _lAltFormatID)
            End If
            If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then
                GetAlternatePrintFormat = _hstStandardFormats
                Exit Function
            End If

            If _sFormatName = _typAltFormat.TextField1 Then
                bIsFormatUpdated = True
            Else
                _sFormatName = _typAltFormat.TextField1
            End If

            'Populate Print Format
            If bIsFormatUpdated = False Or _hstAlternativeFormats Is Nothing Or _lAltCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Loads the named group and refreshes the alternative timestamp and language
                ' through the ByRef fields.
                _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, _typConnection) Then
                _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
            End If

            ' A named group with no rows falls back to the standard templates, so the page never
            ' has to print without templates.
            If _hstAlternativeFormats.Count = 0 Then
                GetAlternatePrintFormat = _hstStandardFormats
                Exit Function
            End If

            GetAlternatePrintFormat = _hstAlternativeFormats

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Loads no data. It is only useful for calling the entry points above, which build their own
    ''' loaded instances per invoice.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gathers everything a document needs before PrintDocument runs. The order matters: the
    ''' connection is stored first because every helper reads it. The sales order comes before its
    ''' lines and totals, the debtor before the alternative-format lookup that reads its group, and
    ''' the invoice before GetInvoiceBalance. Any exception is reported and leaves the instance
    ''' partly loaded.
    ''' </summary>
    Public Sub New(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars)
        Try
            Dim lSOID As Long
            Dim typSenderRec As New clsSenderReceiver
            ' The invoice header's NumField1 is passed on as the sales order ID, both here and to
            ' GetProducts.
            lSOID = typInvoice.NumField1

            _typConnection = typConnection

            _typSalesOrder = clsSalesOrder.GetSalesOrder(lSOID, typConnection, True)

            If _typSalesOrder.DestinationID > 0 Then
                ' The destination code is looked up only when the sales order has a destination.
                ' Otherwise %DestCode% prints empty.
                typSenderRec.GetDetails(_typSalesOrder.DestinationID, _sDestCode, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
            End If

            _typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lSOID, typConnection)

            'line items to update
            For Each typSoLine As cls_SalesOrderLine In _typSalesOrder.SalesOrderLines
                ' Only lines with both non-inventory markers at 0 count towards the totals.
                ' Example: inventory lines ordered 4 and 3 and shipped 2 and 3 give items 5,
                ' ordered 7 and shipped 5. A non-inventory line adds nothing.
                If typSoLine._NonInventory = 0 And typSoLine.NonInventory = 0 Then
                    _decTotalItems += typSoLine.QtyShipped
                    _decTotalQtyOrdered += typSoLine.QtyOrdered
                    _decTotalQtyShipped += typSoLine.QtyShipped
                End If
            Next

            _decTotalCartons = _typSalesOrder.TotalCartons

            _typEmployee = clsEmployee.GetEmployee(_typSalesOrder.EmployeeID, typConnection)

            _typInvoice = typInvoice
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            _typBankAccount = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

            ' Fills the address objects created with the fields, so %CustDetails% and %DelDetails%
            ' stay blank when no address is found.
            clsAddress.GetAddress(_typConnection, typInvoice.CustAddrID, _typCustAddress)
            clsAddress.GetAddress(_typConnection, typInvoice.ReceiverAddrID, _typDestAddress)
            ' Prepares the dangerous-goods product view that GetProductDGLines filters for each
            ' line.
            GetProducts(typInvoice.NumField1)

            _typDebtor = clsDebtor.GetDebtor(_typInvoice.CustID, _typConnection, True)
            _typDebtorDelivRun = clsDeliveryRun.GetDeliveryRun(_typDebtor.DeliveryRunID, _typConnection)

            ' Terms are shown by their TRADING_TERMS description, looked up from the debtor's
            ' terms ID.
            _sTerms = _typConnection.prmParameters.GetParamID("TRADING_TERMS", SearchParam_Types.ID, _typDebtor.TermsID, SearchParam_SortByTypes.Description)
            _sTermsDesc = _typConnection.prmParameters.GetParamID("TRADING_TERMS", SearchParam_Types.ID, _typDebtor.TermsID, SearchParam_SortByTypes.Description)

            _dteDateWanted = _typSalesOrder.DeliveryDate
            ' Year 1 is an unset Date, so the invoice's DateField2 is used instead.
            If _dteDateWanted.Year = 1 Then
                _dteDateWanted = _typInvoice.DateField2
            End If

            ' Fields start empty on each new instance, so this branch loads the standard
            ' templates, the message datasets, the translated captions and a fresh tax cache. The
            ' Else branch only reloads the standard templates when newer rows exist.
            If _hstStandardFormats Is Nothing Or _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                _hstStandardFormats = LoadFormats("SALES_ORD_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)

                ' An empty message dataset is acceptable and just prints no message. Only a
                ' database error is reported.
                _dtsMessages = _typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.Error Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                _dtsGenericMessages = _typConnection.prmParameters.GetParamDataset("GENERIC_LINE_MESSAGE", True, True)
                If _typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = DBConnector.TrueFalseErrorType.Error Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' Each caption is found by its code in TRANSLATIONS, and the description is
                ' returned as the text printed in the current language.
                _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint", SearchParam_SortByTypes.Description)
                _sTaxInvoice = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "TAX INVOICE", SearchParam_SortByTypes.Description)
                _sAdjustmentNote = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "ADJUSTMENT NOTE", SearchParam_SortByTypes.Description)
                _sCreditNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Credit No", SearchParam_SortByTypes.Description)
                _sInvoiceNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Invoice No", SearchParam_SortByTypes.Description)
                _sIntOrderNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Int. Order No", SearchParam_SortByTypes.Description)
                _sInvoiceRef = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Invoice Ref", SearchParam_SortByTypes.Description)
                _sCreditReason = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Credit Reason", SearchParam_SortByTypes.Description)

                _hstTax = New Hashtable
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_ORD_PRINT_FORMAT", typConnection) Then
                    _hstStandardFormats = LoadFormats("SALES_ORD_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                End If
            End If

            ' The settings groups are created only when missing. They are read by the steps below
            ' and by every later rendering method.
            If _typDefaultValueVar_SO Is Nothing Then
                _typDefaultValueVar_SO = New clsDefaultValueVar(_typConnection, "SALES_ORDER")
            End If

            If _typDefaultValueVar_POS Is Nothing Then
                _typDefaultValueVar_POS = New clsDefaultValueVar(_typConnection, "POS")
            End If

            If _typDefaultValueVar_INV Is Nothing Then
                _typDefaultValueVar_INV = New clsDefaultValueVar(_typConnection, "INVOICE")
            End If

            Dim sFormatName As String

            ' A credit note uses SALES_CREDIT_PRINT_FORMAT when USE_ALT_CREDIT_NOTE_FORMAT is Yes.
            ' This path has no fallback to the standard templates.
            If _typDefaultValueVar_SO.GetValue_DefaultValue("USE_ALT_CREDIT_NOTE_FORMAT") = clsYesNoVar.Yes(_typConnection) And _typSalesOrder.IsCreditNote = YesNoType.Yes Then
                sFormatName = "SALES_CREDIT_PRINT_FORMAT"
                ' Reloads when the loaded set has another name, which is always the case on a new
                ' instance because the name starts empty, or when the set has newer rows. The
                ' alternative timestamp and language fields are reused for the credit set.
                If _sFormatName <> sFormatName OrElse clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, typConnection) Then
                    _hstPrintFormats = LoadFormats(sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                ElseIf _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                    _hstPrintFormats = LoadFormats(sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                End If
                _sFormatName = sFormatName
            Else
                'Alternative Print Format
                Dim lAltPrintFieldID As Long
                ' ALT_PRINT_FIELD holds a FIELD_NAMES parameter ID. Zero or a non-numeric value
                ' means the standard templates are used.
                lAltPrintFieldID = Val(_typDefaultValueVar_SO.GetValue("ALT_PRINT_FIELD", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                If lAltPrintFieldID > 0 Then
                    _hstPrintFormats = GetAlternatePrintFormat(lAltPrintFieldID)
                Else
                    _hstPrintFormats = _hstStandardFormats
                End If
            End If

            If _lCreditNoteTypeID = 0 Then
                ' Finds the INVOICE_RECORD_TYPE row whose NumField1 equals the CreditNotes enum
                ' value and keeps its ID. The result is resolved only while the field is still 0.
                _lCreditNoteTypeID = Val(_typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, CStr(eInvoiceRecordType.CreditNotes), SearchParam_SortByTypes.ID))
            End If

            Dim lGLAccountRounding As Long = Val(_typDefaultValueVar_POS.GetValue("GLACCOUNT_ROUNDING", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            ' An unset setting (0) becomes -1, so the extra-charge lookup is not made with ID 0.
            If lGLAccountRounding = 0 Then lGLAccountRounding = -1
            _sRoundingChargeDesc = _typConnection.prmParameters.GetParamID("SALES_EXTRA_CHARGES", SearchParam_Types.ID, CStr(lGLAccountRounding), SearchParam_SortByTypes.Description)

            ' The setting's numeric value is compared with the ID of the Yes parameter, not with
            ' the text Yes.
            _bSO_VehicleOn = Val(_typDefaultValueVar_SO.GetValue("SO_VEHICLE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)

            If _typDefaultValueVar_SO.GetValue_DefaultValue("PRINT_AGING_ON_INVOICE") = clsYesNoVar.Yes(typConnection) Then
                ' Ageing is loaded only when PRINT_AGING_ON_INVOICE is Yes. The period is the
                ' current year and month as six digits. Without it, _dtsAgeings stays Nothing and
                ' the footer prints a zero current balance.
                _dtsAgeings = clsDebtorTransaction.GetAgeings(typInvoice.CustID, Now.ToString("yyyyMM"), False, _typConnection)
            End If

            ' Must run after _typInvoice is set, because the balance queries use its ID, totals
            ' and type.
            GetInvoiceBalance()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Sets _decInvoiceCurrentBalance, the amount still owed on the invoice, which GetFooter prints
    ''' along with payments received (total minus this balance). A database error is reported and
    ''' leaves the balance at its previous value, 0 on a fresh instance.
    ''' </summary>
    Private Sub GetInvoiceBalance()

        Try
            Dim sSQL As String = ""
            Dim dts As DataSet
            Dim eDBreturn As DBConnector.TrueFalseErrorType

            'Get invoice balance in case of 
            'if its partially updated then get balance from pro forma invoice
            'if its not updated then get ending balance from the invoice
            'check if it has credit note, if yes then set it to alance to be 0, else continue sql  
            If _typInvoice.InvoiceUpdated = YesNoType.No Then
                ' Not yet updated: outstanding is the total minus the sum of matching receipts on
                ' the pro forma invoice. Example: total 500 and receipts of 200 give 300. When no
                ' receipt matches, SUM is NULL and the full total is outstanding.
                sSQL = "SELECT SUM(TotalAmount) AS TotalReceived FROM FMS_CashReceiptsHeader "
                sSQL &= "WHERE ProFormaInvoiceID = " & _typInvoice.ID
                ' Only receipts whose StatusID equals the ID that clsParamVar.GetID returns for
                ' CASH_RECEIPT_STATUS with 0 are summed.
                sSQL &= " AND StatusID = " & clsParamVar.GetID(_typConnection, ICS_Enums.enumParameters.CASH_RECEIPT_STATUS, 0)

                dts = _typConnection.dbcConnector.GetDataSet(sSQL)
                eDBreturn = _typConnection.dbcConnector.DatasetIsEmpty(dts)
                If eDBreturn = DBConnector.TrueFalseErrorType.Error Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Else
                    If Not IsDBNull(dts.Tables(0).Rows(0)("TotalReceived")) Then
                        _decInvoiceCurrentBalance = dts.Tables(0).Rows(0)("TotalReceived")
                        _decInvoiceCurrentBalance = _typInvoice.TotalAmount - _decInvoiceCurrentBalance
                    Else
                        _decInvoiceCurrentBalance = _typInvoice.TotalAmount
                    End If
                End If
            Else
                ' An invoice linked to a credit note is treated as fully settled, with a balance
                ' of 0.
                If _typInvoice.CreditNotesInvoiceID > 0 Then
                    _decInvoiceCurrentBalance = 0
                Else
                    ' Takes the closing balance of this document's newest debtor transaction.
                    ' Sorting by RecordDate and then ID descending makes TOP 1 the latest entry
                    ' and breaks ties by the higher ID. Example: total 500 and closing balance 120
                    ' print 380 as received and 120 as outstanding.
                    sSQL = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction WHERE DocumentTypeID = "
                    Dim iInvoiceRecordType As Integer = clsParamVar.GetEnum(_typConnection, ICS_Enums.enumParameters.INVOICE_RECORD_TYPE, _typInvoice.Type_InvCred, ManageParameters.ReturnTypes.NumField1)
                    ' Credit notes are matched on the DOCUMENT_REF_TYPE entry resolved with 4, and
                    ' all other types on the entry resolved with 1.
                    If iInvoiceRecordType = eInvoiceRecordType.CreditNotes Then
                        sSQL &= clsParamVar.GetID(_typConnection, ICS_Enums.enumParameters.DOCUMENT_REF_TYPE, 4, ManageParameters.ReturnTypes.NumField1)
                    Else
                        sSQL &= clsParamVar.GetID(_typConnection, ICS_Enums.enumParameters.DOCUMENT_REF_TYPE, 1, ManageParameters.ReturnTypes.NumField1)
                    End If
                    sSQL &= " AND DocumentReferenceID = " & _typInvoice.ID
                    sSQL &= " ORDER BY RecordDate DESC, ID DESC"

                    dts = _typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(dts)
                        Case DBConnector.TrueFalseErrorType.False
                            _decInvoiceCurrentBalance = dts.Tables(0).Rows(0)("ClosingBalanceAmount")
                        Case DBConnector.TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' No matching transaction leaves the balance unchanged.
                        Case Else
                    End Select
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds all pages, fills the page and copy placeholders, collects the images, marks the
    ''' invoice printed and then outputs the pages. The pages are returned including extra copies.
    ''' The result is an empty array after an exception, and Nothing when a forced print dialog is
    ''' cancelled, because that exit happens before the result is assigned.
    ''' </summary>
    Public Function PrintDocument(bPreview As Boolean, Optional pstPrinterSettings As Drawing.Printing.PrinterSettings = Nothing, Optional sPDFPath As String = "", Optional ByVal msStream As System.IO.MemoryStream = Nothing) As String()
        Try
            Dim sPage As String = ""
            Dim iAvailableSpace, iHeight As Integer
            Dim prvPreview As PrintPreview
            Dim bUsePrintPreview As Boolean

            prvPreview = New PrintPreview(False)

            ' With INVOICE_FORCE_PRINT on Yes, the printer dialog is always shown, the copies are
            ' forced to 1 with a warning if more were requested, and preview is turned off.
            If _typDefaultValueVar_INV.GetValue_DefaultValue("INVOICE_FORCE_PRINT") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                If prvPreview.ShowPrintDialog(pstPrinterSettings) <> DialogResult.OK Then Exit Function
                If pstPrinterSettings.Copies > 1 Then
                    _typConnection.chlHandler.MLMsg_Handler("clsManualInvoicePrint_1", MsgBoxStyle.Exclamation)
                End If
                pstPrinterSettings.Copies = 1
                bPreview = False
            End If

            ' Starts the page list empty. Each finished page is appended as the loop below
            ' advances.
            ReDim _sPages(-1)

            ' The header is built once and repeated on every page. iHeight receives its section
            ' height. GetHeader may also replace _decPageHeight from the template's page height.
            sPage = GetHeader(iHeight)
            ' This first call only measures the footer, and its markup is discarded. _bMoreToCome
            ' is still False here, so the DocumentFooter height is what gets reserved at the
            ' bottom of every page.
            Call GetFooter(iAvailableSpace)

            _bMoreToCome = True

            ' Each pass builds one page. Any section that runs out of room sets _bMoreToCome,
            ' which brings another pass.
            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the previous page is stored and the builder and used
                ' height are reset before the new page starts.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(sPage)
                _iCurrPageHeight += iHeight
                Dim iSectionHeight As Integer = 0
                ' Space for lines equals page height minus height used minus the footer
                ' reservation. Example: page 210, header 60 and footer 40 leave 110 for lines.
                ' Convert.ToInt32 rounds any fractional result to the nearest whole number.
                _stbCurrentPage.Append(GetLines(Convert.ToInt32(_decPageHeight - _iCurrPageHeight - iAvailableSpace), iSectionHeight))
                _iCurrPageHeight += iSectionHeight
                iSectionHeight = 0
                ' Instructions are attempted only once all lines have fitted. If they do not fit,
                ' they set _bMoreToCome and move to a further page that carries the header and the
                ' instructions.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetInstructionsLine(Convert.ToInt32(_decPageHeight - _iCurrPageHeight - iAvailableSpace), iSectionHeight))
                    _iCurrPageHeight += iSectionHeight
                    iSectionHeight = 0
                End If
                ' The footer is built after the lines, so _bMoreToCome chooses between PageFooter,
                ' with its %Continued% text, on pages that have a follower and DocumentFooter on
                ' the last page.
                _stbCurrentPage.Append(GetFooter(iAvailableSpace))
            End While

            ' Stores the last page, which the loop leaves in the builder.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' These placeholders are filled only now, because the page count is known only at this
            ' point. Example: in a 3-page invoice, page 2 shows 2 for %PageNo% and 3 for
            ' %NumPages%. The copies added later by MakeMultipleCopies repeat these numbers.
            For iIndex As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iIndex))
                _stbCurrentPage.Replace("%PageNo%", iIndex + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _stbCurrentPage.Replace("%INVOICE_ID%", _typInvoice.ID)
                _sPages(iIndex) = _stbCurrentPage.ToString
            Next

            ' Scans every page for the images it references and adds them to _hstImages. Output
            ' and batch merging need them there.
            For Each sPageText As String In _sPages
                Call clsPrinting.GetPrintingImages(sPageText, _hstImages, _typConnection)
            Next

            If clsSignatureModule.SignatureModuleInstalled(_typConnection) Then
                ' Adds the invoice's signature image under the key INVOICE_SIGNATURE_ followed by
                ' the invoice ID.
                clsInvoice.SetInvoiceSignature(_typInvoice.ID, _hstImages, "INVOICE_SIGNATURE_" & _typInvoice.ID, _typConnection)
            End If

            ' Copies are made after the page numbers are filled, so each copy is numbered from 1
            ' again.
            MakeMultipleCopies()
            ' The invoice is marked printed before output, in preview mode too. The %Reprint%
            ' marker on these pages therefore reflects the flag as it was before this call.
            clsInvoice.UpdatePrintedFlag(_typInvoice.ID, YesNoType.Yes, _typConnection)

            ' SuppressErrors is shared by all PrintPreview uses and is not set back here. It stays
            ' on for later output in the same process.
            If _typConnection.chlHandler.SuppressMessages Or (Not bPreview) Then
                PrintPreview.SuppressErrors = True
            End If

            If bPreview Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    prvPreview.EditingMode = True
                End If

                bUsePrintPreview = (_typDefaultValueVar_POS.GetValue_DefaultValue("USE_PRINT_PREVIEW") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID))
                ' The preview is shown when the caller passed no printer settings or
                ' USE_PRINT_PREVIEW is Yes. In preview mode with settings and USE_PRINT_PREVIEW
                ' not Yes, nothing is output.
                If (bPreview And pstPrinterSettings Is Nothing) Or bUsePrintPreview Then
                    Dim typPrintingOption As New PrintingOptions

                    ' Printing options are loaded for invoices and credit notes. Any other record
                    ' type keeps the default options.
                    Select Case clsInvoice.GetInvoiceRecordType_ByTypeID(_typInvoice.Type_InvCred, _typConnection)
                        Case eInvoiceRecordType.Invoice
                            typPrintingOption = clsPrintingOption.GetDebtorInvoicePrintingOption(_typInvoice.ID, _typConnection)
                        Case eInvoiceRecordType.CreditNotes
                            typPrintingOption = clsPrintingOption.GetDebtorCreditNotesPrintingOption(_typInvoice.ID, _typConnection)
                    End Select

                    prvPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOption)
                End If
            Else
                ' Output order of precedence: a PDF path, then a stream, then printer settings.
                ' With none of them, the pages are only built and returned, which batch printing
                ' relies on.
                If sPDFPath <> "" Then
                    prvPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages)
                ElseIf msStream IsNot Nothing Then
                    prvPreview.PrintTo(EnumExportType.ExportToStream, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, "", msStream)
                ElseIf pstPrinterSettings IsNot Nothing Then
                    prvPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                End If
            End If

            ' With messages suppressed, a stored preview error is reported through the handler.
            ' Otherwise, for non-preview output with suppressed errors, it is only logged.
            If _typConnection.chlHandler.SuppressMessages And (PrintPreview.ErrorException IsNot Nothing) Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
            ElseIf (bPreview = False) And PrintPreview.SuppressErrors And (Not PrintPreview.ErrorException Is Nothing) Then
                _typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException.ToString)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Discards any partial pages, so callers get an empty array instead of half a
            ' document.
            ReDim _sPages(-1)
        End Try

        PrintDocument = _sPages

    End Function

    ''' <summary>
    ''' With MULTIPLE_SO_INVOICE on Yes, each SO_INVOICE_COPIES row defines one copy whose
    ''' Description replaces %CopyType%. The first N-1 rows go to clones and the last row to the
    ''' original pages, which stay first. Example: rows A, B and C with 2 pages give the order C1,
    ''' C2, A1, A2, B1, B2. With no rows the pages are left untouched, %CopyType% included. With one
    ''' row only the original pages are labelled.
    ''' </summary>
    Private Sub MakeMultipleCopies()
        Try
            Dim i, j, iPagesPerCopy, iTotalPages, iCopiesAvailable, iCopiesBeingMade As Integer
            Dim asPages(-1)() As String
            Dim sCopyType As String = ""
            Dim dts As DataSet

            If _typDefaultValueVar_SO.GetValue_DefaultValue("MULTIPLE_SO_INVOICE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                dts = _typConnection.prmParameters.GetParamDataset("SO_INVOICE_COPIES", True, True)
                If _typConnection.dbcConnector.DatasetIsEmpty(dts) = DBConnector.TrueFalseErrorType.Error Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                End If

                iCopiesAvailable = dts.Tables(0).Rows.Count
                If iCopiesAvailable = 0 Then iCopiesAvailable = 1

                If iCopiesAvailable > 1 Then
                    ' Creates one clone array for each copy beyond the first, that is N-1 arrays
                    ' for N rows.
                    ReDim asPages(iCopiesAvailable - 2)
                    For i = 0 To iCopiesAvailable - 2
                        ' Each clone starts with the same page strings. The replacements below
                        ' build new strings, so the copies do not affect one another.
                        ReDim asPages(i)(_sPages.Length - 1)
                        Array.Copy(_sPages, 0, asPages(i), 0, _sPages.Length)
                    Next
                End If

                For i = 0 To dts.Tables(0).Rows.Count - 1
                    iCopiesBeingMade += 1
                    sCopyType = dts.Tables(0).Rows(i)("Description").ToString
                    For j = 0 To _sPages.Length - 1
                        ' The last row labels the original pages, and each earlier row labels the
                        ' clone at its own index.
                        If iCopiesBeingMade = iCopiesAvailable Then
                            _stbCurrentPage = New StringBuilder(_sPages(j))
                            _stbCurrentPage.Replace("%CopyType%", sCopyType)
                            _sPages(j) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New StringBuilder(asPages(iCopiesBeingMade - 1)(j))
                            _stbCurrentPage.Replace("%CopyType%", sCopyType)
                            asPages(iCopiesBeingMade - 1)(j) = _stbCurrentPage.ToString
                        End If
                    Next
                Next

                If iCopiesAvailable > 1 Then
                    iPagesPerCopy = _sPages.Length
                    ' After the loop, iCopiesBeingMade equals the number of rows, so the array
                    ' grows to pages × copies. Example: 2 pages and 3 rows give 6 entries.
                    iTotalPages = iPagesPerCopy * iCopiesBeingMade
                    ReDim Preserve _sPages(iTotalPages - 1)

                    ' Clone k is placed after the original block, starting at (k + 1) × pages.
                    ' Example: with 2 pages, clone 0 fills indexes 2 and 3 and clone 1 fills 4 and
                    ' 5.
                    For iCopiesBeingMade = 0 To asPages.Length - 1
                        For i = 0 To iPagesPerCopy - 1
                            _sPages((iCopiesBeingMade + 1) * iPagesPerCopy + i) = asPages(iCopiesBeingMade)(i)
                        Next
                    Next
                End If
            End If

            Exit Sub
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the DocumentHeader template with company, customer, delivery, order, credit and
    ''' vehicle values. iSectionHeight receives the template's section height, and a non-zero
    ''' template page height replaces _decPageHeight. Values are HTML-encoded because the page
    ''' markup is parsed later. An exception is reported and returns Nothing.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sHeader As String = "", sDelArea As String = ""
        Dim sDelDetails As String = "", sCustomerDetails As String = ""
        Dim sDelRun As String = "", sCarrier As String = ""
        Dim sCompanyAddr As String = "", sCompanyOPAddr As String = ""
        Dim sSalesman As String = ""
        Dim sChassisNo As String = "", sStockCode As String = ""
        Dim sPickTo As String = ""
        Dim oBinLoc As New clsBinLocation
        Dim oWarehouse As New cls_WMS_Warehouse
        Dim oMFGChassis As New clsMFGChassis
        Dim oFloorplan As cls_MFG_FloorPlan
        Dim oEmail As New cls_Email
        Dim oDelRun As New cls_DeliveryRun
        Dim dteOrderTime As Date
        Dim iHeight As Integer = 0
        Dim stb As New StringBuilder

        Try
            ' A credit note's linked invoice code is looked up only when it is not already loaded,
            ' because %OrderNo% shows it below.
            If _typInvoice._CreditNotesInvoiceCode = "" And _typInvoice.CreditNotesInvoiceID > 0 Then
                Call New clsInvoice().GetDetails(_typInvoice.CreditNotesInvoiceID, _typInvoice._CreditNotesInvoiceCode, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
            End If

            stb.Append(GetReportXML("DocumentHeader", iSectionHeight, iHeight))
            If iHeight > 0 Then
                _decPageHeight = iHeight
            End If

            ' Credit notes show the adjustment-note caption as the document and adjustment title
            ' with an empty invoice title. Invoices do the reverse.
            If _typInvoice.Type_InvCred = _lCreditNoteTypeID Then
                stb.Replace("%DocumentTitle%", Web.HttpUtility.HtmlEncode(_sAdjustmentNote))
                stb.Replace("%InvoiceTitle%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%AdjNoteTitle%", Web.HttpUtility.HtmlEncode(_sAdjustmentNote))
            Else
                stb.Replace("%DocumentTitle%", Web.HttpUtility.HtmlEncode(_sTaxInvoice))
                stb.Replace("%InvoiceTitle%", Web.HttpUtility.HtmlEncode(_sTaxInvoice))
                stb.Replace("%AdjNoteTitle%", Web.HttpUtility.HtmlEncode(""))
            End If

            ' A previously printed invoice (flag 1) shows the translated Reprint caption. This
            ' value is inserted without HTML encoding.
            If _typInvoice.InvoicePrintedFlag = 1 Then
                stb.Replace("%Reprint%", _sReprint)
            Else
                stb.Replace("%Reprint%", "")
            End If

            'Insurance repair
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Insurance_Repair, _typConnection) Then
                With _typCompanyInfo
                    With .PostalAddress
                        sCompanyAddr = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With
                    With .OperationAddress
                        sCompanyOPAddr = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With
                End With

                'Customer Address
                With _typCustAddress
                    sCustomerDetails = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With

                'Destination Address
                With _typDestAddress
                    sDelDetails = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
            Else
                With _typCompanyInfo
                    With .PostalAddress
                        sCompanyAddr = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                    With .OperationAddress
                        sCompanyOPAddr = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                    End With
                End With

                'Customer Address
                With _typCustAddress
                    sCustomerDetails = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With

                'Destination Address
                With _typDestAddress
                    sDelDetails = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If

            ' The chassis number comes from the sales order's NumField1, the floor plan from
            ' NumField2 and the delivery run from the sales order itself. The debtor's own run is
            ' printed separately as %CustDelRun%.
            oMFGChassis.GetDetails(_typSalesOrder.NumField1, sChassisNo, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
            oFloorplan = clsMFGFloorPlan.GetMFG_FloorPlan(_typSalesOrder.NumField2, _typConnection)
            oDelRun = clsDeliveryRun.GetDeliveryRun(_typSalesOrder.DeliveryRunID, _typConnection)
            sDelRun = oDelRun.Code

            stb.Replace("%CompanyABN%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stb.Replace("%CompanyName%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stb.Replace("%CompanyBranch%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
            stb.Replace("%CompanyDetails%", Web.HttpUtility.HtmlEncode(sCompanyAddr))
            stb.Replace("%OperationalAddress%", Web.HttpUtility.HtmlEncode(sCompanyOPAddr))
            stb.Replace("%PostalAddress%", Web.HttpUtility.HtmlEncode(sCompanyAddr))
            stb.Replace("%CompanyPhone%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stb.Replace("%CompanyFax%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stb.Replace("%WebAddress%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            stb.Replace("%EmailAddress%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            ' The #.#### pattern prints up to four decimals and drops trailing zeros. Example:
            ' 12.5 prints as 12.5 and 0 prints as empty text.
            stb.Replace("%TotalCartons%", Web.HttpUtility.HtmlEncode(Format(_decTotalCartons, "#.####")))

            oWarehouse = clsWarehouse.GetWarehouse(_typConnection, _typSalesOrder.WarehouseID)
            stb.Replace("%Warehouse%", Web.HttpUtility.HtmlEncode(oWarehouse.Description))

            stb.Replace("%CustNo%", Web.HttpUtility.HtmlEncode(_typInvoice.CustCode))
            stb.Replace("%CustName%", Web.HttpUtility.HtmlEncode(_typInvoice.CustName))
            stb.Replace("%CustDetails%", Web.HttpUtility.HtmlEncode(sCustomerDetails))
            stb.Replace("%Contact%", Web.HttpUtility.HtmlEncode(_typDebtor.PostalContactPerson))
            oEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, _typDebtor.ID, _typConnection)
            stb.Replace("%CustomerEmail%", Web.HttpUtility.HtmlEncode(oEmail.EmailAddress))
            stb.Replace("%DebtorABN%", Web.HttpUtility.HtmlEncode(_typDebtor.ABN))
            stb.Replace("%DebtorBranch%", Web.HttpUtility.HtmlEncode(_typDebtor.CompBranch))

            Dim sCreditReasonDescription As String
            ' For credit notes the labels switch to Credit No and Invoice Ref, and the order
            ' number becomes the linked invoice code. The credit reason is shown only when the
            ' sales order has one (ID above 0).
            If _typInvoice.Type_InvCred = _lCreditNoteTypeID Then
                stb.Replace("%InvoiceLabel%", Web.HttpUtility.HtmlEncode(_sCreditNo))
                stb.Replace("%OrderLabel%", Web.HttpUtility.HtmlEncode(_sInvoiceRef))
                stb.Replace("%OrderNo%", Web.HttpUtility.HtmlEncode(_typInvoice._CreditNotesInvoiceCode))
                If _typSalesOrder.CreditReasonID > 0 Then
                    sCreditReasonDescription = ""
                    sCreditReasonDescription = _typConnection.prmParameters.GetParamID("SALES_CREDIT_REASON", SearchParam_Types.ID, _typSalesOrder.CreditReasonID, SearchParam_SortByTypes.Description)
                    stb.Replace("%CreditReasonText%", Web.HttpUtility.HtmlEncode(_sCreditReason))
                    stb.Replace("%CreditReasonDesc%", Web.HttpUtility.HtmlEncode(sCreditReasonDescription))
                Else
                    stb.Replace("%CreditReasonText%", Web.HttpUtility.HtmlEncode(""))
                    stb.Replace("%CreditReasonDesc%", Web.HttpUtility.HtmlEncode(""))
                End If
            Else
                stb.Replace("%InvoiceLabel%", Web.HttpUtility.HtmlEncode(_sInvoiceNo))
                stb.Replace("%OrderLabel%", Web.HttpUtility.HtmlEncode(_sIntOrderNo))
                stb.Replace("%OrderNo%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField1))
                stb.Replace("%CreditReasonText%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%CreditReasonDesc%", Web.HttpUtility.HtmlEncode(""))
            End If

            stb.Replace("%ReleaseNo%", Web.HttpUtility.HtmlEncode(_typSalesOrder.TextField1))
            stb.Replace("%FloorplanNo%", Web.HttpUtility.HtmlEncode(oFloorplan.Code))
            stb.Replace("%FloorplanSecDesc%", Web.HttpUtility.HtmlEncode(oFloorplan.SecondDescription))

            ' Combines chassis number and stock code. Example: chassis C1 and stock S9 give C1 /
            ' S9. With only one of them present, that value alone is printed.
            sStockCode = _typSalesOrder.TextField3.Trim
            If sStockCode.Trim <> "" Then
                If sChassisNo.Trim <> "" Then
                    stb.Replace("%ChassisNo%", Web.HttpUtility.HtmlEncode(sChassisNo & " / " & sStockCode))
                Else
                    stb.Replace("%ChassisNo%", Web.HttpUtility.HtmlEncode(sStockCode))
                End If
            Else
                stb.Replace("%ChassisNo%", Web.HttpUtility.HtmlEncode(sChassisNo))
            End If
            stb.Replace("%CustomerName%", Web.HttpUtility.HtmlEncode(_typSalesOrder.TextField2))
            stb.Replace("%InvoiceNo%", Web.HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
            stb.Replace("%DestCode%", Web.HttpUtility.HtmlEncode(_sDestCode))
            stb.Replace("%DelName%", Web.HttpUtility.HtmlEncode(_typInvoice.ReceiverCode))
            stb.Replace("%DelDetails%", Web.HttpUtility.HtmlEncode(sDelDetails))
            stb.Replace("%DeliveryContact%", Web.HttpUtility.HtmlEncode(_typSalesOrder.DestinationContactName))
            stb.Replace("%DeliveryPhone%", Web.HttpUtility.HtmlEncode(_typSalesOrder.DestinationTelephoneNo))
            stb.Replace("%PrintDate%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_Short")))
            stb.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField11))
            stb.Replace("%Reference%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField6))
            stb.Replace("%CustRef%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField5))
            stb.Replace("%ConsignRef%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField7))
            stb.Replace("%DelArea%", Web.HttpUtility.HtmlEncode(sDelArea))
            stb.Replace("%DelRun%", Web.HttpUtility.HtmlEncode(sDelRun))
            stb.Replace("%CustDelRun%", Web.HttpUtility.HtmlEncode(_typDebtorDelivRun.Code))
            stb.Replace("%OrderDate%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField3, "DATE_Short")))
            stb.Replace("%DelDate%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField2, "DATE_Short")))
            stb.Replace("%DateWanted%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteDateWanted, "DATE_Short")))
            oBinLoc.GetDetails(_typInvoice.NumField7, sPickTo, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
            stb.Replace("%PickTo%", Web.HttpUtility.HtmlEncode(sPickTo))
            sSalesman = _typConnection.prmParameters.GetParamID("SALESMAN", SearchParam_Types.ID, _typInvoice.NumField2, SearchParam_SortByTypes.Description)
            stb.Replace("%SalesmanName%", Web.HttpUtility.HtmlEncode(sSalesman))

            sCarrier = _typConnection.prmParameters.GetParamID("CARRIER", SearchParam_Types.ID, _typInvoice.NumField8, SearchParam_SortByTypes.Description)
            stb.Replace("%Carrier%", Web.HttpUtility.HtmlEncode(sCarrier))
            stb.Replace("%AccountCode%", Web.HttpUtility.HtmlEncode(_typInvoice.CustCode))
            stb.Replace("%Terms%", Web.HttpUtility.HtmlEncode(_sTerms))
            stb.Replace("%TermsDesc%", Web.HttpUtility.HtmlEncode(_sTermsDesc))
            ' The print time is the sales order's last update time in 12-hour form. Example: 14:05
            ' prints as 02:05 PM.
            dteOrderTime = _typSalesOrder.LastUpdated
            stb.Replace("%PrintTime%", Web.HttpUtility.HtmlEncode(Format(dteOrderTime, "hh:mm tt")))

            'Fleet / Vehicle
            If _bSO_VehicleOn And _typSalesOrder.NumField1 > 0 Then
                With _typSalesOrder.Fleet
                    Dim sMake As String = "", sModel As String = ""
                    Dim sVehicleType As String = "", sFuelType As String = ""

                    sMake = _typConnection.prmParameters.GetParamClass("VEHICLE_MAKE", .VehicleMakeID).Description
                    sModel = _typConnection.prmParameters.GetParamClass("VEHICLE_MODEL", .VehicleModelID).Description
                    sFuelType = _typConnection.prmParameters.GetParamClass("VEHICLE_MODEL", .VehicleModelID).Description
                    sVehicleType = clsVehicleType.GetTMS_VehicleType(.VehicleModelID, _typConnection).Description

                    stb.Replace("%VehCode%", Web.HttpUtility.HtmlEncode(.FleetNo))
                    stb.Replace("%VehRego%", Web.HttpUtility.HtmlEncode(.RegistrationNo))
                    stb.Replace("%VehMake%", Web.HttpUtility.HtmlEncode(sMake))
                    stb.Replace("%VehModel%", Web.HttpUtility.HtmlEncode(sModel))
                    stb.Replace("%VehYear%", Web.HttpUtility.HtmlEncode(.YearManufacture))
                    stb.Replace("%VehType%", Web.HttpUtility.HtmlEncode(sVehicleType))
                    stb.Replace("%VehVIN%", Web.HttpUtility.HtmlEncode(.ChassisNo))
                    stb.Replace("%VehOdometer%", Web.HttpUtility.HtmlEncode(.OdometerIndicated))
                    stb.Replace("%VehFuelType%", Web.HttpUtility.HtmlEncode(sFuelType))
                End With
            Else
                stb.Replace("%VehCode%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehRego%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehMake%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehModel%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehYear%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehType%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehVIN%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehOdometer%", Web.HttpUtility.HtmlEncode(""))
                stb.Replace("%VehFuelType%", Web.HttpUtility.HtmlEncode(""))
            End If

            GetHeader = stb.ToString

            Exit Function
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds PageFooter on pages that have a follower (with the translated Continued text) and
    ''' DocumentFooter on the last page, chosen by _bMoreToCome at call time. It fills totals,
    ''' terms, due date, bank details, ageing, payments received and quantity totals. iSectionHeight
    ''' receives the chosen template's height. Placeholders that a template does not contain are
    ''' simply not replaced.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Try
            Dim stb As New StringBuilder
            Dim dteAccountPaymentDueDate As Date
            Dim sSalesman As String = ""
            Dim decSubTotalandExtras As Decimal = 0
            Dim decAgeingTotalOut As Decimal = 0

            If _bMoreToCome Then
                stb.Append(GetReportXML("PageFooter", iSectionHeight))
                stb.Replace("%Continued%", _typConnection.chlHandler.GetMLMessage("Continued"))
            Else
                stb.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            ' Only the first message row's TextField4 is printed. With no rows, the placeholder is
            ' blanked.
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.False Then
                stb.Replace("%InvMessage%", Web.HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0)("TextField4").ToString))
            Else
                stb.Replace("%InvMessage%", "")
            End If
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = DBConnector.TrueFalseErrorType.False Then
                stb.Replace("%GenericLineMessage%", Web.HttpUtility.HtmlEncode(_dtsGenericMessages.Tables(0).Rows(0)("TextField4").ToString))
            Else
                stb.Replace("%GenericLineMessage%", "")
            End If

            'subtotal, total extras, total tax amout, total amount 
            stb.Replace("%Terms%", Web.HttpUtility.HtmlEncode(_sTerms))
            stb.Replace("%TermsDesc%", Web.HttpUtility.HtmlEncode(_sTermsDesc))

            stb.Replace("%SubTotal%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.SubTotal), clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection))))
            stb.Replace("%TotalExtras%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalExtras), clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection))))

            ' Subtotal plus extras is computed here. Example: 100 and 15 print 115.
            decSubTotalandExtras = _typInvoice.SubTotal + _typInvoice.TotalExtras
            stb.Replace("%SubTotalExtras%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(decSubTotalandExtras), clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection))))
            stb.Replace("%TotalTax%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalTax), clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection))))
            stb.Replace("%TotalAmount%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalAmount), clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection))))

            stb.Replace("%AccountCode%", Web.HttpUtility.HtmlEncode(_typInvoice.CustCode))
            ' The due date is derived from the invoice date (DateField1) for this customer by
            ' clsDocumentAgeing.
            dteAccountPaymentDueDate = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection)
            stb.Replace("%PaymentDue%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteAccountPaymentDueDate, "DATE_Short")))
            sSalesman = _typConnection.prmParameters.GetParamID("SALESMAN", SearchParam_Types.ID, _typInvoice.NumField2, SearchParam_SortByTypes.Description)
            stb.Replace("%SalesmanName%", Web.HttpUtility.HtmlEncode(sSalesman))

            stb.Replace("%InvoiceNo%", Web.HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
            stb.Replace("%CounterStaff%", Web.HttpUtility.HtmlEncode(_typEmployee.Name))
            stb.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField11))
            stb.Replace("%Reference%", Web.HttpUtility.HtmlEncode(_typInvoice.TextField6))

            stb.Replace("%EmailAddress%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            stb.Replace("%CompanyPhone%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stb.Replace("%CompanyFax%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stb.Replace("%WebAddress%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))

            stb.Replace("%BankAccountNo%", Web.HttpUtility.HtmlEncode(_typBankAccount.AccountNo))
            stb.Replace("%BankAccountName%", Web.HttpUtility.HtmlEncode(_typBankAccount.AccountName))
            stb.Replace("%BankAccountBSB%", Web.HttpUtility.HtmlEncode(_typBankAccount.BSBNo))

            'ageing
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsAgeings) = DBConnector.TrueFalseErrorType.False Then
                decAgeingTotalOut = _dtsAgeings.Tables(0).Rows(0)("Balance")
            End If

            stb.Replace("%CurrentBalance%", _typConnection.mlpProcessor.FormatNumber(CDbl(decAgeingTotalOut), "Currency"))

            'payment received and invoice balance outstanding

            stb.Replace("%PaymentsReceived%", _typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalAmount - _decInvoiceCurrentBalance), "Currency"))
            stb.Replace("%InvoiceBalanceOutstanding%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decInvoiceCurrentBalance), "Currency"))

            'total qty ordered and shipped
            'count of items and tototal of qty ordered qty shipped
            stb.Replace("%NumItems%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decTotalItems), "DecimalFloat"))
            stb.Replace("%QtyOrderedTotal%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decTotalQtyOrdered), "DecimalFloat"))
            stb.Replace("%QtyShipTotal%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decTotalQtyShipped), "DecimalFloat"))

            GetFooter = stb.ToString

            Exit Function
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Prints invoice lines from _iLineCounter until the space iAvailable runs out. It returns the
    ''' markup and adds the height used to iSectionHeight. Each line gets its detail (unless already
    ''' continued), then the customer product text, dangerous-goods details, wrapped notes and batch
    ''' sublines, each drawn at the running Y position iHeight. A section that does not fit sets
    ''' _bMoreToCome and leaves the counters so the next page resumes at the same line.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim stb As New StringBuilder
        Dim sLineDetail As String = ""
        Dim iHeight As Integer
        Dim sNotes As String = ""
        Dim sLineCustProdDescDetail As String = ""
        Dim sRemainingNotes As String = ""
        Dim iWordWrapWidth As Integer = 0
        Dim iSubSectionHeight As Integer = 0
        Dim iNotesHeader As Integer = 0
        Dim iCustProdDesc As Integer = 0
        Dim iTempHeight As Integer
        Dim iTintHeight As Integer = 0
        Dim dteSizeF As Drawing.SizeF
        Dim oProduct As New cls_Product
        Dim oCustomerProduct As cls_WMS_CustomerProduct
        Dim sCataloguePriceItem As String = ""
        Dim iLineHeight As Integer = 0
        Dim decTax As Decimal
        Dim bPrintZeroQtyLines As Boolean
        Dim decVal As Decimal
        Dim lBrirelorCreditReason As Long
        Dim decUnitPriceDiscPerc As Decimal
        Dim decSystemPrice As Decimal
        Dim decExclusions As Decimal
        Dim sUOM As String = ""
        Dim sConsignment As String = ""
        Dim lTaxID As Long = 0
        Dim dblLineHeight As Double
        Dim typTax As ManageParameters.cls_Param
        Dim sTaxCode As String
        Dim lProductID As Long
        Dim typSalesOrderLine As New cls_SalesOrderLine
        Dim sTint As String = ""

        Try
            ' Y positions start below whatever is already on the page.
            iHeight = _iCurrPageHeight

            sNotes = GetReportXML("LineNotes", iNotesHeader)
            sLineCustProdDescDetail = GetReportXML("LineCustProdDetails", iCustProdDesc)

            ' A DevExpress printing system in millimetres with Arial 10 is used only to measure
            ' how much note text fits in a given height.
            dteSizeF = New Drawing.SizeF
            Dim objPrintingSystem As PrintingSystem
            Dim objGraph As BrickGraphics
            objPrintingSystem = New PrintingSystem
            objGraph = objPrintingSystem.Graph
            objGraph.PageUnit = Drawing.GraphicsUnit.Millimeter
            Dim drawFont As New Drawing.Font("Arial", 10, Drawing.FontStyle.Regular)

            ' When PRINT_ZERO_QTY_LINES equals the No ID, invoice lines with a zero NumField4 and
            ' sales order lines with zero QtyShipped are dropped. Filtering again on a later page
            ' gives the same arrays, so _iLineCounter stays valid. Invoice and sales order lines
            ' are paired by position.
            If CLng(Val(_typDefaultValueVar_SO.GetValue("PRINT_ZERO_QTY_LINES", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(_typConnection, YesNoType.No, ManageParameters.ReturnTypes.ID) Then
                bPrintZeroQtyLines = False
                _typInvoice.InvoiceLines = _typInvoice.InvoiceLines.Where(Function(value) value.NumField4 <> 0).ToArray
                _typSalesOrder.SalesOrderLines = _typSalesOrder.SalesOrderLines.Where(Function(value) value.QtyShipped <> 0).ToArray
            Else
                bPrintZeroQtyLines = True
            End If

            ' An unset setting becomes -1, so a sales order with no credit reason (0) does not
            ' match it.
            lBrirelorCreditReason = Val(_typDefaultValueVar_SO.GetValue("BRIRELOR_CREDITREASON", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lBrirelorCreditReason = 0 Then
                lBrirelorCreditReason = -1
            End If
            ' The loop counter is the field itself. It resumes where the previous page stopped and
            ' keeps the unfinished line's index when the loop exits early.
            For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
                'Sales Order Line
                sTint = ""
                ' The sales order line at the same index supplies tint, consignment, pricing and
                ' weight details. With no such line, those fields print empty.
                If _typSalesOrder.SalesOrderLines.Length > _iLineCounter Then
                    typSalesOrderLine = _typSalesOrder.SalesOrderLines(_iLineCounter)
                    sTint = typSalesOrderLine.Tint.Trim
                Else
                    typSalesOrderLine = Nothing
                End If

                iTempHeight = 0

                'Line detail
                If sTint <> "" Then
                    sLineDetail = GetReportXML("LineTintDetail", iLineHeight)
                    ' A tinted line uses the tint template, and its second Y coordinate sits 8
                    ' below the first.
                    iTintHeight = 8                 'line detail + tint section
                Else
                    ' The fourth argument receives the template's NumField3 into iTempHeight,
                    ' which is then passed to GetLineHeight. For tinted lines iTempHeight stays 0.
                    sLineDetail = GetReportXML("LineDetail", iLineHeight, , iTempHeight)
                    iTintHeight = 0
                End If

                'Line detail height
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' A continued line already printed its detail earlier, so only the remaining parts
                ' follow.
                If _bLineContinued = False Then 'Not Continued Line
                    _iSelectedLineCount += 1
                    With _typInvoice.InvoiceLines(_iLineCounter)
                        ' The rounding charge line gets no line detail. When the rounding
                        ' description is empty, every line gets one.
                        If .TextField2 <> _sRoundingChargeDesc Or _sRoundingChargeDesc = "" Then
                            ' Measures the wrapped description height and may set _bMoreToCome
                            ' through its ByRef argument when the description does not fit.
                            dblLineHeight = clsCommonFunctions.GetLineHeight(_typConnection, _bMoreToCome, .TextField2, iWordWrapWidth, iTempHeight, iAvailable, iLineHeight, 9)

                            If _bMoreToCome Then
                                ' Takes back the count added above, since this line is deferred to
                                ' the next page.
                                _iSelectedLineCount -= 1
                                Exit For
                            Else
                                stb.Append(sLineDetail)

                                ' Fetches each tax parameter once and then serves it from _hstTax.
                                If _hstTax.Item(.NumField8) Is Nothing Then
                                    typTax = _typConnection.prmParameters.GetParamClass("TAX", .NumField8)
                                    _hstTax(.NumField8) = typTax
                                Else
                                    typTax = CType((_hstTax.Item(.NumField8)), ManageParameters.cls_Param)
                                End If

                                sCataloguePriceItem = ""
                                If (Not typSalesOrderLine Is Nothing) AndAlso typSalesOrderLine.CataloguePrice = YesNoType.Yes Then
                                    sCataloguePriceItem = "#"
                                End If

                                'Consignment No
                                sConsignment = ""
                                If Not (typSalesOrderLine Is Nothing) Then
                                    If typSalesOrderLine.ConsignmentID > 0 And typSalesOrderLine.ExternalConsignmentReference = "" Then
                                        sConsignment = clsConsignment.GetConsignment(typSalesOrderLine.ConsignmentID, _typConnection).Consignment_Number
                                    Else
                                        sConsignment = typSalesOrderLine.ExternalConsignmentReference
                                    End If
                                End If

                                lTaxID = .NumField8
                                decTax = CDec(_typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ID, lTaxID, SearchParam_SortByTypes.ID))

                                lProductID = _typInvoice.InvoiceLines(_iLineCounter).NumField9
                                oProduct = clsProduct.GetProduct(_typConnection, lProductID)
                                stb.Replace("%ProductShortDes%", Web.HttpUtility.HtmlEncode(oProduct.ShortDescription))

                                stb.Replace("%CataloguePriceItem%", Web.HttpUtility.HtmlEncode(sCataloguePriceItem))
                                stb.Replace("%LineTintNote%", Web.HttpUtility.HtmlEncode(sTint))
                                ' %LineY1% and %LineY2% are the running Y position, plus the tint
                                ' offset for the second.
                                stb.Replace("%LineY1%", CStr(iHeight))
                                stb.Replace("%LineY2%", CStr(iHeight + iTintHeight))
                                ' The DUP placeholders repeat the same positions shifted down by
                                ' 148.
                                stb.Replace("%LineY1DUP%", CStr(iHeight + 148))
                                stb.Replace("%LineY2DUP%", CStr(iHeight + iTintHeight + 148))

                                If bPrintZeroQtyLines Then
                                    stb.Replace("%LineNo%", Web.HttpUtility.HtmlEncode(.TextField4))
                                Else
                                    stb.Replace("%LineNo%", Web.HttpUtility.HtmlEncode(_iSelectedLineCount))
                                End If
                                stb.Replace("%Product%", Web.HttpUtility.HtmlEncode(.TextField1))
                                stb.Replace("%Description%", Web.HttpUtility.HtmlEncode(.TextField2))
                                stb.Replace("%UOM%", Web.HttpUtility.HtmlEncode(.TextField3))
                                sUOM = .TextField3
                                stb.Replace("%Consignment%", Web.HttpUtility.HtmlEncode(sConsignment))
                                stb.Replace("%QtyOrd%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField7, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection))))

                                ' When the Not IsCreditNote test passes and the order's credit
                                ' reason equals the BRIRELOR_CREDITREASON setting, the ordered
                                ' quantity (NumField7) is shown as supplied. Otherwise NumField4
                                ' is shown. The chosen quantity is also kept for %LineWeight%.
                                If Not _typSalesOrder.IsCreditNote And _typSalesOrder.CreditReasonID = lBrirelorCreditReason Then
                                    decExclusions = .NumField7
                                    stb.Replace("%QtySupplied%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField7, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection))))
                                Else
                                    decExclusions = .NumField4
                                    stb.Replace("%QtySupplied%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField4, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection))))
                                End If

                                stb.Replace("%QtyBackOrd%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField10, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection))))
                                stb.Replace("%Quantity%", Web.HttpUtility.HtmlEncode(.NumField4))
                                stb.Replace("%PackQty%", Web.HttpUtility.HtmlEncode(.TextField6))
                                stb.Replace("%UnitPrice%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField5, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection))))

                                If (Not typSalesOrderLine Is Nothing) Then
                                    stb.Replace("%PackSize%", _typConnection.mlpProcessor.FormatNumber(typSalesOrderLine._PackSize, "Decimal"))
                                Else
                                    stb.Replace("%PackSize%", "")
                                End If
                                If typSalesOrderLine Is Nothing Then
                                    stb.Replace("%DiscountPct%", "")
                                    stb.Replace("%PricePreDiscount%", "")

                                Else
                                    ' Discount percentage and system price are rounded to two
                                    ' places before formatting.
                                    decUnitPriceDiscPerc = Mod_GlobalVariables.gcmlFunction.RoundNumber(typSalesOrderLine.UnitPriceDiscPerc, 2)
                                    decSystemPrice = Mod_GlobalVariables.gcmlFunction.RoundNumber(typSalesOrderLine.SystemPrice, 2)

                                    stb.Replace("%DiscountPct%", _typConnection.mlpProcessor.FormatNumber(CDbl(decUnitPriceDiscPerc), "Decimal"))
                                    stb.Replace("%PricePreDiscount%", _typConnection.mlpProcessor.FormatNumber(CDbl(decSystemPrice), clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection)))
                                End If

                                ' The discounted unit price is the extension divided by the
                                ' quantity, left blank for zero quantity. Example: 90 over 3 gives
                                ' 30.
                                If .NumField4 <> 0 Then
                                    stb.Replace("%UnitDiscPrice%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber((.NumField3 / .NumField4), clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection))))
                                Else
                                    stb.Replace("%UnitDiscPrice%", "")
                                End If
                                If .NumField6 = 0 Then
                                    stb.Replace("%Discount%", "")
                                Else
                                    stb.Replace("%Discount%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField6, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection))))
                                End If

                                stb.Replace("%Tax%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField2, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection))))
                                ' Unit tax is the line tax divided by the quantity, rounded to
                                ' three places. Example: 10 over 3 gives 3.333. Zero quantity
                                ' gives 0.
                                If .NumField4 <> 0 Then
                                    decVal = Mod_GlobalVariables.gcmlFunction.RoundNumber(.NumField2 / .NumField4, 3)
                                Else
                                    decVal = 0
                                End If
                                stb.Replace("%UnitTax%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(decVal), clsFormat.FormatNumericValue("SALES_INV_UNIT_TAX_AMT", _typConnection, "DecimalTwo"))))
                                stb.Replace("%UnitPriceInclTax%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "DecimalTwo"))))

                                sTaxCode = ""
                                ' TextField5, when present, is put in front of the tax code with a
                                ' space between.
                                If .TextField5 <> "" Then
                                    sTaxCode = .TextField5 & " "
                                End If
                                sTaxCode &= typTax.Code
                                stb.Replace("%TaxCode%", Web.HttpUtility.HtmlEncode(sTaxCode))

                                'line weight
                                If (Not typSalesOrderLine Is Nothing) AndAlso typSalesOrderLine.KiloPriced = YesNoType.Yes Then
                                    If typSalesOrderLine.TotalWeightEntered = 0 Then typSalesOrderLine.TotalWeightEntered = typSalesOrderLine.TotalWeight
                                    stb.Replace("%LineWeight%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(typSalesOrderLine.TotalWeightEntered), 2)))
                                    stb.Replace("%WeightUOM%", "KG")
                                Else
                                    stb.Replace("%LineWeight%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(decExclusions), clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection))))
                                    stb.Replace("%WeightUOM%", sUOM)
                                End If
                                ' Zero or negative tax prints a single space instead of a
                                ' percentage.
                                If decTax > 0 Then
                                    stb.Replace("%TaxPct%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(decTax), 2)))
                                Else
                                    stb.Replace("%TaxPct%", " ")
                                End If

                                stb.Replace("%Extension%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection))))
                                stb.Replace("%LineTotal%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection))))
                            End If
                        End If
                        ' Every line that is not continued, the rounding line included, is checked
                        ' for a customer product. A match is printed 5 below the line's Y
                        ' position, and its template height is added before the line's own height.
                        oCustomerProduct = clsCustomerProduct.GetWMS_CustomerProduct(_typInvoice.CustID, .NumField9, _typConnection)
                        If oCustomerProduct.ID > 0 Then
                            stb.Append(sLineCustProdDescDetail)
                            stb.Replace("%LineY1%", CStr(iHeight + 5))
                            stb.Replace("%ProdCode%", Web.HttpUtility.HtmlEncode(oCustomerProduct.ProductCode))
                            stb.Replace("%ProdDesc%", Web.HttpUtility.HtmlEncode(oCustomerProduct.ProductDescription))
                            iSectionHeight += iCustProdDesc
                            iHeight += iCustProdDesc
                            iAvailable -= iCustProdDesc
                        End If
                    End With

                    ' Advances by the measured description height, so the sections below are
                    ' placed under this line.
                    iSectionHeight += dblLineHeight
                    iHeight += dblLineHeight
                    iAvailable -= dblLineHeight
                End If

                iSubSectionHeight = 0
                ' Each sub-section gets the remaining space and current Y, and reports its height
                ' through iSubSectionHeight. The caller then advances Y and reduces the space,
                ' since the helpers receive these values by value.
                stb.Append(GetCustProdDescLines(iAvailable, iHeight, iSubSectionHeight))

                iSectionHeight += iSubSectionHeight
                iHeight += iSubSectionHeight
                iAvailable -= iSubSectionHeight

                iSubSectionHeight = 0
                stb.Append(GetProductDGLines(iAvailable, iHeight, iSubSectionHeight))

                iSectionHeight += iSubSectionHeight
                iHeight += iSubSectionHeight
                iAvailable -= iSubSectionHeight

                ' A continued line prints the saved tail of its notes. A new line starts from its
                ' full notes.
                If _bLineContinued And _sRemainingNotes <> "" Then
                    sRemainingNotes = _sRemainingNotes
                ElseIf _bLineContinued = False Then
                    sRemainingNotes = _typInvoice.InvoiceLines(_iLineCounter).Notes
                End If

                If sRemainingNotes <> "" Then
                    ' If not even the notes header fits, all of the notes move to the next page
                    ' and the line is marked continued.
                    If iAvailable < iNotesHeader Then
                        _sRemainingNotes = sRemainingNotes
                        _bLineContinued = True
                        _bMoreToCome = True
                        Exit For
                    Else
                        Dim iTotalWrapText As Integer
                        'wrapping
                        Dim dLineTotalHeight As Double = 0
                        Dim dWordWrapWidth As Double
                        Dim sTmp As String

                        ' Notes wrap at a fixed width of 180. The first pass allows the notes
                        ' template height, each further pass adds 3, and GetWrapText reports
                        ' through iTotalWrapText how many characters fit.
                        dWordWrapWidth = 180
                        dblLineHeight = 0.0
                        iTotalWrapText = 0

                        While iTotalWrapText < sRemainingNotes.Length And Not _bMoreToCome
                            ' A zero template height would never grow dblLineHeight, so the loop
                            ' stops instead of repeating without end.
                            If iNotesHeader = 0 Then
                                Exit While
                            End If

                            If dblLineHeight = 0 Then
                                dblLineHeight += iNotesHeader
                            Else
                                dblLineHeight += 3
                            End If

                            dLineTotalHeight = dblLineHeight

                            sTmp = PrintPreview_CommonFunction.GetWrapText(dteSizeF, sRemainingNotes, dWordWrapWidth, dLineTotalHeight, objGraph, drawFont, iTotalWrapText)

                            If iTotalWrapText < sRemainingNotes.Length Then 'WordWrapping exceeds limit
                                ' When the text still does not fit and the space left after this
                                ' height is less than one line detail, the part that fits is
                                ' printed and the rest is saved. Example: space 30, line height 5
                                ' and notes height 26 leave 4, which is less than 5, so the notes
                                ' split.
                                If iAvailable - dblLineHeight < iLineHeight Then

                                    stb.Append(sNotes)
                                    stb.Replace("%LineY1%", CStr(iHeight))
                                    stb.Replace("%LineHeight%", CStr(dblLineHeight))
                                    stb.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(sRemainingNotes.Substring(0, iTotalWrapText)))
                                    iSectionHeight += dblLineHeight

                                    _sRemainingNotes = sRemainingNotes.Substring(iTotalWrapText)

                                    _bLineContinued = True
                                    _bMoreToCome = True
                                    ' Leaves the loop directly with the line marked continued. The
                                    ' batch sublines of this line are not printed on this page.
                                    GoTo Skip
                                End If
                            End If
                        End While

                        ' All the notes fit, so they print in full at the height reached by the
                        ' wrap loop.
                        stb.Append(sNotes)
                        stb.Replace("%LineY1%", CStr(iHeight))
                        stb.Replace("%LineHeight%", CStr(dblLineHeight))
                        stb.Replace("%LineNotes%", Web.HttpUtility.HtmlEncode(sRemainingNotes))
                        iSectionHeight += dblLineHeight
                        iHeight += dblLineHeight
                        iAvailable -= dblLineHeight
                    End If
                End If

                iSubSectionHeight = 0
                stb.Append(GetBatchBinLines(iAvailable, iHeight, iSubSectionHeight))

                iSectionHeight += iSubSectionHeight
                iHeight += iSubSectionHeight
                iAvailable -= iSubSectionHeight

                ' Cleared before the end-of-page check, so flags set by the sub-section helpers do
                ' not carry over. Only the notes split, which jumps to Skip, leaves the flag True.
                _bLineContinued = False
                ' _iLineCounter still points at this line, so the next page resumes with it.
                If _bMoreToCome Then
                    Exit For
                End If
            Next
Skip:  'here we skipped once the page has exceeded the word wrapping length
            GetLines = stb.ToString
            drawFont.Dispose()
            objPrintingSystem.Dispose()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Prints the customer's own code and description for the current line's product, wrapped in
    ''' brackets, when the LineDetail_CustProdDesc template exists. Example: code AB1 and
    ''' description Widget print as (AB1 - Widget), or as (Widget) with no code. Without room, it
    ''' sets the continuation flags and prints nothing.
    ''' </summary>
    Private Function GetCustProdDescLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim stb As New StringBuilder
        Dim sLineCustProdDescDetail As String = ""
        Dim iLineCustProdDescDetailHeight As Integer
        Dim sCustProdDesc As String = ""
        Dim oCP As cls_WMS_CustomerProduct

        GetCustProdDescLines = ""
        Try
            sLineCustProdDescDetail = GetReportXML("LineDetail_CustProdDesc", iLineCustProdDescDetailHeight)

            If Trim(sLineCustProdDescDetail) <> "" Then
                ' Reloads the customer product table on every call, once per line. Without the
                ' template, the table is never filled and nothing is printed.
                Call LoadCustomerProductDescription(_typInvoice.CustID, _typInvoice.ID)
            End If

            If Not IsNothing(_hstCustProdDesc.Item(CLng(_typInvoice.InvoiceLines(_iLineCounter).NumField9))) Then
                oCP = CType(_hstCustProdDesc.Item(CLng(_typInvoice.InvoiceLines(_iLineCounter).NumField9)), cls_WMS_CustomerProduct)

                sCustProdDesc = oCP.ProductCode
                If sCustProdDesc <> "" Then
                    sCustProdDesc &= " - "
                End If
                sCustProdDesc &= oCP.ProductDescription

                If sCustProdDesc <> "" Then
                    If iAvailable < iLineCustProdDescDetailHeight Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit Function
                    Else
                        sCustProdDesc = "(" & sCustProdDesc & ")"
                        stb.Append(sLineCustProdDescDetail)
                        stb.Replace("%LineY1%", iHeight)
                        stb.Replace("%CustProdDesc%", Web.HttpUtility.HtmlEncode(sCustProdDesc))

                        iSectionHeight += iLineCustProdDescDetailHeight
                        iHeight += iLineCustProdDescDetailHeight
                        iAvailable -= iLineCustProdDescDetailHeight
                    End If
                End If
            End If
            GetCustProdDescLines = stb.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Prints dangerous-goods details (class, UN number, packing group, total weight) for the
    ''' current line's product, using the first matching row of the product view. Total weight is
    ''' the supplied quantity times the unit weight read to six decimals. Example: 4 × 2.5 gives 10.
    ''' When the section does not fit, it reports zero height and sets the continuation flags.
    ''' </summary>
    Private Function GetProductDGLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim stb As New StringBuilder
        Dim dtr As DataRowView
        Dim decTotalWeight As Decimal
        Dim sInvoiceSeparator As String = ""

        Try
            ' The view is Nothing only when the product query failed. An empty result still gives
            ' a view, which the count check handles.
            If _dtvProducts Is Nothing Then
                GetProductDGLines = ""
                Exit Function
            End If

            ' The filter stays on the shared view, so it is set again for every line.
            _dtvProducts.RowFilter = "ProductID = " & _typInvoice.InvoiceLines(_iLineCounter).NumField9

            If _dtvProducts.Count = 0 Then
                GetProductDGLines = ""
                Exit Function
            End If

            Dim sDGDetail As String = GetReportXML("LineDGDetails", iSectionHeight)
            If iAvailable < iSectionHeight Then
                iSectionHeight = 0
                _bMoreToCome = True
                _bLineContinued = True
                GetProductDGLines = ""
                Exit Function
            End If

            stb.Append(sDGDetail)

            dtr = _dtvProducts.Item(0)
            stb.Replace("%LineY1%", iHeight)
            stb.Replace("%Class%", Web.HttpUtility.HtmlEncode(dtr("DGClassCode").ToString))
            stb.Replace("%UNNum%", Web.HttpUtility.HtmlEncode(dtr("DGUNIDNumber").ToString))
            stb.Replace("%PckGrp%", Web.HttpUtility.HtmlEncode(dtr("DGPackGroupCode").ToString))
            decTotalWeight = _typInvoice.InvoiceLines(_iLineCounter).NumField4
            decTotalWeight = decTotalWeight * Mod_GlobalVariables.gcmlFunction.GetValue(dtr("Weight").ToString, 6)
            stb.Replace("%TotWeight%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(decTotalWeight), "Decimal")))

            ' The pack quantity is shown in brackets. Example: 6x prints as (6x). It is left empty
            ' when there is none.
            If _typInvoice.InvoiceLines(_iLineCounter).TextField6 <> "" Then
                sInvoiceSeparator = "("
                stb.Replace("%PackQty%", Web.HttpUtility.HtmlEncode(sInvoiceSeparator & _typInvoice.InvoiceLines(_iLineCounter).TextField6) & ")")
            Else
                stb.Replace("%PackQty%", "")
            End If
            GetProductDGLines = stb.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Prints the current line's batch sublines (batch, use-by, grade, quantity), one template row
    ''' each, starting at _iBatchLineCounter. Each row spans from Y to Y plus its height minus 1.
    ''' The counter returns to 0 only after all sublines are printed. Otherwise the next page
    ''' continues from the first one that did not fit.
    ''' </summary>
    Private Function GetBatchBinLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Try
            Dim stb As New StringBuilder
            Dim sBatchBinDetail As String = ""
            Dim iLineHeight As Integer

            sBatchBinDetail = GetReportXML("Line Batch Detail", iLineHeight)

            For _iBatchLineCounter = _iBatchLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                Else
                    With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iBatchLineCounter)
                        stb.Append(sBatchBinDetail)
                        stb.Replace("%LineY1%", iHeight)
                        stb.Replace("%LineY2%", CInt(iHeight + iLineHeight - 1))
                        stb.Replace("%Batch%", Web.HttpUtility.HtmlEncode(.TextField1))
                        ' The use-by text is inserted without HTML encoding, unlike the other
                        ' fields.
                        stb.Replace("%UseBy%", .TextField3)
                        stb.Replace("%Grade%", Web.HttpUtility.HtmlEncode(.TextField2))
                        stb.Replace("%BatchQty%", Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField2, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection))))

                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable -= iLineHeight
                    End With
                End If
                If _bMoreToCome Then
                    Exit For
                End If
            Next
            ' Reset only after all sublines are printed, so the next invoice line starts from its
            ' first subline.
            If Not _bMoreToCome Then _iBatchLineCounter = 0

            GetBatchBinLines = stb.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Prints the invoice instructions (TextField11) once, under a header, after all lines. When
    ''' they do not fit, it sets _bMoreToCome and returns nothing, so the whole block moves to the
    ''' next page. Leaving early returns Nothing, which StringBuilder.Append treats as adding no
    ''' text.
    ''' </summary>
    Private Function GetInstructionsLine(iAvailable As Integer, iSectionHeight As Integer) As String
        Dim stb As New StringBuilder
        Dim sInstructionsLine As String = ""
        Dim sInstructionsHeader As String = ""
        Dim iInstructionsLineHeight As Integer
        Dim iInstructionsHeaderHeight As Integer
        Dim sWordWrap As String
        Dim iWordWrapWidth As Double
        Dim dteSizeF As Drawing.SizeF
        Dim dLineHeight As Double = 0
        Dim iHeight As Integer = 0
        Dim sRemainingNotes As String = ""
        Dim objPrintingSystem As PrintingSystem
        Dim objGraph As BrickGraphics
        Dim drawFont As Drawing.Font

        Try
            ' No instructions means no section. The Finally block still runs, and its Nothing
            ' checks cover the objects not yet created.
            If _typInvoice.TextField11.Trim = "" Then
                Exit Function
            End If

            dteSizeF = New Drawing.SizeF
            objPrintingSystem = New PrintingSystem
            objGraph = objPrintingSystem.Graph
            objGraph.PageUnit = Drawing.GraphicsUnit.Millimeter
            drawFont = New Drawing.Font("Arial", 10, Drawing.FontStyle.Regular)

            sInstructionsLine = GetReportXML("InstructionsLine", iInstructionsLineHeight, , iWordWrapWidth)
            sInstructionsHeader = GetReportXML("InstructionsHeader", iInstructionsHeaderHeight)

            ' The wrap width comes from the line template's NumField3, with 150 when it is 0.
            If iWordWrapWidth = 0 Then
                iWordWrapWidth = 150
            End If

            If sInstructionsLine = "" Then
                Exit Function
            End If

            ' Requires room for the header plus 3 before the wrapped text is even measured.
            If iAvailable < iInstructionsHeaderHeight + 3 Then
                _bMoreToCome = True
                Exit Function
            End If

            dLineHeight = 0.0
            iHeight = 0
            sWordWrap = _typInvoice.TextField11
            ' Starts from the line template height, and each pass adds 3. Example: height 5 tries
            ' 8, 11 and so on. With space 20, the text moves to the next page once the remaining
            ' space falls under 3.
            dLineHeight = iInstructionsLineHeight
            While iHeight < sWordWrap.Length And Not _bMoreToCome
                dLineHeight += 3

                sRemainingNotes = PrintPreview_CommonFunction.GetWrapText(dteSizeF, sWordWrap, iWordWrapWidth, dLineHeight, objGraph, drawFont, iHeight)

                If iHeight < sWordWrap.Length Then 'WordWrapping exceeds limit
                    If iAvailable - (dLineHeight) < 3 Then
                        _bMoreToCome = True
                        Exit Function
                    End If
                Else
                    ' Once all the text fits, the full instructions are printed and not just the
                    ' last wrapped piece.
                    sRemainingNotes = sWordWrap
                End If
            End While

            With stb
                .Append(sInstructionsHeader)
                ' Header and line positions are set from the page's used height, with the line
                ' placed below the header.
                clsCommonFunctions.SetXMLPosition(stb, "LineYPlus", _iCurrPageHeight, _typConnection)

                .Append(sInstructionsLine)
                .Replace("%Instructions%", Web.HttpUtility.HtmlEncode(sRemainingNotes))
                .Replace("%LineHeight%", dLineHeight)

                clsCommonFunctions.SetXMLPosition(stb, "LineYPlus", _iCurrPageHeight + iInstructionsHeaderHeight, _typConnection)

                iSectionHeight += iInstructionsHeaderHeight
                iSectionHeight += dLineHeight

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If drawFont IsNot Nothing Then drawFont.Dispose()
            If objPrintingSystem IsNot Nothing Then objPrintingSystem.Dispose()
        End Try

        GetInstructionsLine = stb.ToString

    End Function

    ''' <summary>
    ''' Looks up a section template by name in the active set. It returns the markup (TextField4)
    ''' and passes out the section height (NumField1), page height (NumField2) and wrap width
    ''' (NumField3). For a missing section it returns empty text and leaves the ByRef outputs
    ''' unchanged, so a caller's variables keep their earlier values.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0, Optional ByRef iWordWrapWidth As Integer = 0) As String
        Try
            Dim typReportXML As ManageParameters.cls_Param

            GetReportXML = ""
            typReportXML = _hstPrintFormats.Item(sReportName)
            If typReportXML Is Nothing Then
                Exit Function
            End If

            GetReportXML = typReportXML.TextField4
            iSectionHeight = typReportXML.NumField1
            iPageHeight = typReportXML.NumField2
            iWordWrapWidth = typReportXML.NumField3
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the customer product table with one entry per product on this invoice that has a
    ''' customer-specific code for this customer. GROUP BY collapses repeated lines of the same
    ''' product. A database error is reported and leaves the new, empty table in place.
    ''' </summary>
    Private Function LoadCustomerProductDescription(lCustomerID As Long, lInvoiceID As Long)
        Try
            Dim dtsCustomerProduct As DataSet
            Dim dtaCustomerProduct As DataTable
            Dim eDBreturn As DBConnector.TrueFalseErrorType
            Dim sSQL As String = ""
            Dim i As Integer
            Dim oCP As cls_WMS_CustomerProduct

            _hstCustProdDesc = New Hashtable
            sSQL = " SELECT "
            sSQL &= "  CP.ProductID "
            sSQL &= " ,CP.ProductCode "
            sSQL &= " ,CP.ProductDescription "
            sSQL &= " FROM "
            sSQL &= "  [FMS_InvoiceLines] AS [IL] "
            sSQL &= "  INNER JOIN "
            sSQL &= "  [WMS_CustomerProduct] [CP] ON (IL.Numfield9 = CP.ProductID AND CP.CustomerID = " & lCustomerID & ") "
            sSQL &= " WHERE "
            sSQL &= "  IL.InvoiceHeaderID = " & lInvoiceID
            sSQL &= " GROUP BY "
            sSQL &= "  CP.ProductID "
            sSQL &= " ,CP.ProductCode "
            sSQL &= " ,CP.ProductDescription "

            With _typConnection.dbcConnector
                dtsCustomerProduct = .GetDataSet(sSQL)
                eDBreturn = .DatasetIsEmpty(dtsCustomerProduct)
                Select Case eDBreturn
                    Case DBConnector.TrueFalseErrorType.False
                        dtaCustomerProduct = dtsCustomerProduct.Tables(0)
                        For i = 0 To dtaCustomerProduct.Rows.Count - 1
                            oCP = New cls_WMS_CustomerProduct
                            oCP.ProductID = Val(dtaCustomerProduct.Rows(i)("ProductID").ToString)
                            oCP.ProductCode = dtaCustomerProduct.Rows(i)("ProductCode").ToString
                            oCP.ProductDescription = dtaCustomerProduct.Rows(i)("ProductDescription").ToString
                            _hstCustProdDesc(oCP.ProductID) = oCP
                        Next
                    Case DBConnector.TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Exit Function
                End Select

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a view of the distinct dangerous-goods products (DGClassID above 0) on the sales
    ''' order, with the weight of the alternative unit that matches the product's stock-on-hand
    ''' unit. The WHERE condition on Product also drops order lines that have no matching product.
    ''' An empty result still produces a view, and only an error leaves it Nothing.
    ''' </summary>
    Private Sub GetProducts(lSalesOrderID As Long)
        Try
            Dim dts As DataSet
            Dim sSQL As String = ""

            _dtvProducts = Nothing

            sSQL = "SELECT DISTINCT "
            sSQL += "  Product.ID AS ProductID "
            sSQL += ", Product.DGClassID "
            sSQL += ", Product.DGUNIDNumber "
            sSQL += ", ProdAltUOM.Weight "
            sSQL += ", P_DGClass.Code AS DGClassCode "
            sSQL += ", P_PackGroup.Code AS DGPackGroupCode "
            sSQL += " FROM SalesOrderLine "
            sSQL += " LEFT JOIN Product ON Product.ID = SalesOrderLine.ProductID "
            sSQL += " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSQL += " AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSQL += " LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSQL += " LEFT JOIN Param AS P_PackGroup ON P_PackGroup.ID = Product.DGPackGroupID "
            sSQL += " WHERE SalesOrderLine.SalesOrderID = " & lSalesOrderID
            sSQL += " AND Product.DGClassID > 0 "

            dts = _typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Case Else
                    _dtvProducts = New DataView(dts.Tables(0))
            End Select

            Exit Sub
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' Set after the first Dispose call, so a repeated call clears nothing more.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only sets fields to Nothing. None of the referenced objects are disposed here.
        If Not Me.disposedValue Then
            _hstPrintFormats = Nothing
            _dtsMessages = Nothing
            _dtsGenericMessages = Nothing
            _hstTax = Nothing
            _hstCustProdDesc = Nothing
            _typDefaultValueVar_POS = Nothing
            _typDefaultValueVar_SO = Nothing
            _hstStandardFormats = Nothing
            _hstAlternativeFormats = Nothing
            _typPrintField = Nothing
            _typAltFormatLink = Nothing
            _typAltFormat = Nothing
            _dtvProducts = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _typInvoice = Nothing
            _typCustAddress = Nothing
            _typDestAddress = Nothing
            _hstImages = Nothing
            _typCompanyInfo = Nothing
            _typDebtor = Nothing
            _typSalesOrder = Nothing
            _typEmployee = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
