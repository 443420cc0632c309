' Builds printable invoice and credit-note pages from markup templates stored as parameter rows,
' fills their %...% placeholders with invoice, company, debtor and consignment data, and either
' previews the pages, returns them, or sends a batch to the printer. Each shared entry point
' prepares the shared consignment, creates an instance (whose constructor loads or reuses the
' shared template cache) and calls PrintDocument. PrintDocument loops page by page: header,
' invoice or credit lines, summary, price calculation, remittance block, then footer. Any section
' that does not fit sets _bMoreToCome, and the line and subline counters keep their positions so
' the next page resumes there. Manual-form printing bypasses the templates and hands an ID
' replacement table to clsPrinting.
Imports System.Text
Imports CommonLibrary.ProductLand
Imports System.Runtime.InteropServices
Imports System.Web

''' <summary>
''' Holds the paging state for one invoice print. The constructor is private, so instances come only
''' from the shared entry points, and each instance prints once because its counters and flags are
''' never reset.
''' </summary>
Public Class clsTMSInvoicePrint_Detail
    'A4 paper is 210mm x 297mm, A5 = 148mm x 210mm
    ''' <summary>
    ''' The height of an A4 page.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _dPageHeight As Double = 297

    ''' <summary>
    ''' The page currently being added to - when this page is filled to capacity the contents are appended to
    ''' _sPages.
    ''' </summary>
    ''' <remarks></remarks>
    Private _stbCurrentPage As New StringBuilder

    ''' <summary>
    ''' If the invoice is large enough to span multiple pages, each page is here. When the invoice is looped
    ''' through and printed, each page is processed in turn before being concatenated with the rest.
    ''' </summary>
    ''' <remarks></remarks>
    Private _sPages() As String

    ''' <summary>
    ''' Only compared with zero, to decide whether the previous page must be flushed into _sPages
    ''' before a new one starts. It is incremented once per pass of the PrintDocument loop.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' The images gathered for printing
    ''' </summary>
    ''' <remarks></remarks>
    Private _hstImages As New Hashtable()

    ''' <summary>
    ''' The amount of "height" the footer takes up.
    ''' </summary>
    ''' <remarks></remarks>
    Private _iFooterHeight As Integer
    Private _lCurrentID As Long
    ''' <summary>
    ''' Index into _typInvoice.InvoiceLines. GetLines and GetCreditLines use this field directly as
    ''' their For loop variable. After an Exit For it still points at the line that did not fit, so
    ''' the next page resumes there. After a full pass it equals the line count, so later calls
    ''' render nothing.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index into the current line's InvoiceSublines, used as the loop variable in
    ''' GetConsignmentLines and GetCreditDetails so a line split across pages continues at the right
    ''' subline. It is set back to 0 only when a line with a new ID begins.
    ''' </summary>
    Private _iSubLineCounter As Integer = -1
    ''' <summary>
    ''' Cleared at the start of every page in PrintDocument. Any section method that finds less room
    ''' than it needs sets it again, which makes the loop run one more page.
    ''' </summary>
    Private _bMoreToCome As Boolean 'Set to 1 if there are more lines to show than fit on one page
    ''' <summary>
    ''' Running height used on the current page. Section methods use it as the starting Y value for
    ''' their placeholders. PrintDocument sets it back to 0 whenever a finished page is flushed.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    ''' <summary>
    ''' Set in the constructor. Every section reads it; its ID is also used to mark the invoice as
    ''' printed after output.
    ''' </summary>
    Private _typInvoice As cls_FMS_InvoiceHeader
    ''' <summary>
    ''' Company details for the header. The summary also uses its bank account ID to look up payment
    ''' details.
    ''' </summary>
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Loaded from the invoice's CustID. It supplies the payment-detail ID for the financed flag,
    ''' the terms ID, and the ABN and branch header placeholders.
    ''' </summary>
    Private _typDebtor As cls_Debtor

    ' The totals for this week
    Private _decCurTotal, _decGSTTotal As Decimal

    ' The total for current and overdue
    Private _decOverDue, _decExistDue As Decimal
    ''' <summary>
    ''' ID of the invoice line most recently started. GetLines compares each line's ID against it to
    ''' emit the consignment header only once per line and to reset the subline counter. A line
    ''' continued on a new page keeps the same ID, so its sublines carry on rather than restart.
    ''' </summary>
    Private _lLastLineID As Long
    ''' <summary>
    ''' All but _bIsCreditNote are set in the constructor from settings and parameters.
    ''' _bIsCreditNote is set in PrintDocument before the header is built, because GetHeader picks
    ''' the credit template from it.
    ''' </summary>
    Private _bUseFinMess, _bUseRemitDetails, _bUseTradingName, _bFinanced, _bIsCreditNote As Boolean

    'Flag to indicate if this is the last footer (even special footers such as Financial Services), since there is not enough room at the bottom of the page for the last footer.
    Private _bFinalFooter As Boolean

    ''' <summary>
    ''' Filled by GetCRMNotes with up to a set number of non-system note lines joined by line feeds.
    ''' GetSummaryDetails then encodes it into %CRMNotes%.
    ''' </summary>
    Private _sCRMNotes As String
    ''' <summary>
    ''' Trading-terms parameter looked up by the debtor's TermsID. Its Code and Description fill the
    ''' %Terms% and %TermsDesc% placeholders in the header, footer and summary.
    ''' </summary>
    Private _typTerms As ManageParameters.cls_Param

    ''' <summary>
    ''' Computed in GetHeader as the Friday on or after the invoice date. The summary and remittance
    ''' sections rely on it, so GetHeader must run before them.
    ''' </summary>
    Private _dteWeekEnd As Date
    ''' <summary>
    ''' Connection bundle giving access to the database connector, parameters, formatting processor
    ''' and error handler. Almost every method reads it.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Set only after a summary has been rendered successfully. GetSummaryDetails checks it first,
    ''' so a later page in the same loop gets an empty summary with zero height.
    ''' </summary>
    Private _bHasPrintedSummary As Boolean 'Prevents summary lines from being printed more than once when printing multiple pages
    ''' <summary>
    ''' Increased in GetConsignmentLines each time a subline's charge text is exactly "Fuel Levy".
    ''' It is never reset, so it covers all lines of the document.
    ''' </summary>
    Private _decTotalFuelLevy As Decimal 'holds total fuellevy for display in summary

    ''' <summary>
    ''' The format cache is shared. It is reloaded when empty, when another format set is asked for,
    ''' when the UI language changes, or when the format rows were updated after _dteLastUpdated.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    ''' <summary>
    ''' Language ID recorded at the last template load. A different current language forces a reload
    ''' in the constructor.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Name of the format set last loaded. Asking for another set, for example the detail set after
    ''' the standard one, reloads the shared cache.
    ''' </summary>
    Private Shared _sLastFormatName As String
    ''' <summary>
    ''' Newest LastUpdated value among the loaded format rows. It is passed to
    ''' clsCommonFunctions.IsUpdatedSince to decide whether the cache is stale.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Translated "Reprint" text, read in each constructor. GetHeader inserts it when the invoice
    ''' has already been flagged as printed.
    ''' </summary>
    Private Shared _sReprint As String
    ''' <summary>
    ''' Shared across all instances. The detail entry points load it and the standard ones empty
    ''' it; header, line and summary code of every instance read it.
    ''' </summary>
    Private Shared _typConsignment As New cls_TMS_Consignment

    ''' <summary>
    ''' Reset to zero at the start of each GetConsignmentLines call and summed there from the
    ''' detail-mode cubic and weight values. The summary prints the values left after the last call.
    ''' </summary>
    Private _decVolTotal As Decimal
    Private _decWgtTotal As Decimal
    ''' <summary>
    ''' Reset and summed in GetSummaryDetails over up to four extra-charge lines. It is subtracted
    ''' from the line totals to give the subtotal.
    ''' </summary>
    Private _decExtraChargesTotal As Decimal
    ''' <summary>
    ''' Quote number of the consignment when it has a quote ID, otherwise empty. Set while building
    ''' the header.
    ''' </summary>
    Private _sConsignmentQuote As String

    ''' <summary>
    ''' Returns the array of images in this module for the company using this software. These images can be either conditionally
    ''' or individually included in this module, at the user's choice.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            ' Filled by PrintDocument from image references found in the finished page markup.
            ' PrintBatchInvoices merges these tables from several invoices into one before
            ' printing.
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' This is the default User Defined formatting for this file. Any fields encased within %'s in this will
    ''' be looked up against the User-Defined Formatting table, and if there is a name match, the value stored against
    ''' this name will be substituted into the format. As with all other formatting variables, case is irrelevant, but
    ''' spelling and order of identifiers is crucial.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _sInvoiceFileFormat As String = "%INVOICENO% - %CUSTOMERNAME%"

    ''' <summary>
    '''Prints the specified invoice. All associated invoice lines that relate to invoice sub-lines will also be shown
    '''</summary>
    '''<param name="lInvoiceID">The ID of the invoice to print (eg. 493 where 493 = ID of the invoice header in FMS_DebtorInvoices </param>
    Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing)
        ' Standard format: the shared consignment is replaced with an empty one so header and line
        ' code read blank consignment values instead of whatever a previous detail print left
        ' behind.
        Try
            ' The invoice header is loaded only when the caller did not pass one in.
            If typInvoice Is Nothing Then typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            _typConsignment = New cls_TMS_Consignment
            ' The format name selects which template rows LoadFormats puts in the shared cache.
            Dim c = New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT")
            ' Preview on, detail mode off. PrintDocument also marks the invoice as printed.
            c.PrintDocument(True, False)

        Catch ex As Exception
            ' Errors are reported through the connection's handler and not rethrown, so the caller
            ' gets no sign of failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''Prints the specified invoice. All associated invoice lines that relate to invoice sub-lines will also be shown
    '''</summary>
    '''<param name="lInvoiceID">The ID of the invoice to print (eg. 493 where 493 = ID of the invoice header in FMS_DebtorInvoices </param>
    Public Shared Sub PrintInvoice_Detail(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing)
        ' Detail format: before the instance is built, the shared consignment is loaded from the
        ' NumField1 of the first invoice line, together with its consignment lines and extra
        ' charges. GetHeader, GetConsignmentLines and the summary all read these values.
        Try
            If typInvoice Is Nothing Then typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            ' With no invoice lines, the shared consignment is left as it was.
            If typInvoice.InvoiceLines.Length > 0 Then
                _typConsignment = clsConsignment.GetConsignment(CLng(typInvoice.InvoiceLines(0).NumField1), typConnection, False)
                _typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(_typConsignment.ID, typConnection, clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine, False)
                Dim typExtras As DataSet
                typExtras = clsConsignmentExtraCharge.GetConsignmentExtraCharges(_typConsignment, typConnection, clsConsignmentExtraCharge.EnumConsignmentExtraChargesTable.ConsignmentExtraCharges, False)
                clsConsignmentExtraCharge.PopulateExtraChargeLines(typExtras, _typConsignment, typConnection)
            End If
            Dim c = New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT_DETAIL")
            ' Preview on and detail mode on. In detail mode the per-line consignment header comes
            ' back empty and item values come from the consignment lines.
            c.PrintDocument(True, True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''Prints the specified invoice. All associated invoice lines that relate to invoice sub-lines will also be shown
    '''</summary>
    '''<param name="lInvoiceID">The ID of the invoice to print (eg. 493 where 493 = ID of the invoice header in FMS_DebtorInvoices </param>
    Public Shared Function GetInvoiceDetail_PrintPages(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing) As String()
        ' Starts as an empty array, so a caller whose call fails still gets a zero-length result
        ' rather than Nothing.
        Dim sPrintPages() As String = {}
        Try
            If typInvoice Is Nothing Then typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            If typInvoice.InvoiceLines.Length > 0 Then
                ' Same consignment loading as PrintInvoice_Detail; only the consignment of the
                ' first invoice line is loaded.
                _typConsignment = clsConsignment.GetConsignment(CLng(typInvoice.InvoiceLines(0).NumField1), typConnection, False)
                _typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(_typConsignment.ID, typConnection, clsConsignmentLine.EnumConsignmentLineTable.ConsignmentLine, False)
                Dim typExtras As DataSet
                typExtras = clsConsignmentExtraCharge.GetConsignmentExtraCharges(_typConsignment, typConnection, clsConsignmentExtraCharge.EnumConsignmentExtraChargesTable.ConsignmentExtraCharges, False)
                clsConsignmentExtraCharge.PopulateExtraChargeLines(typExtras, _typConsignment, typConnection)
            End If
            Dim c = New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT_DETAIL")
            ' No preview: the finished page markup is returned for the caller to output.
            ' PrintDocument still sets the printed flag.
            sPrintPages = c.PrintDocument(bPreview:=False, bIsDetailInvoice:=True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sPrintPages
    End Function

    ''' <summary>
    '''Prints the specified invoice with manual form.
    '''</summary>
    Public Shared Sub PrintInvoice_Manual(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars)
        Try
            ' Placeholder keys for the named print definition. The invoice ID and the credit-note
            ' and quote record-type values are passed so the definition can tell those documents
            ' apart.
            Dim htReplacements As New Hashtable
            htReplacements("%invoiceid%") = lInvoiceID
            htReplacements("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
            htReplacements("%type_enum_quote%") = eInvoiceRecordType.Quote

            Dim ppOptions = clsPrintingOption.GetInvoicePrintingOption(lInvoiceID, typConnection)
            ' Prints through the "TMS_ManualInvoice" definition with the options stored for this
            ' invoice, instead of through the template pages built by this class.
            clsPrinting.Print("TMS_ManualInvoice", typConnection, htReplacements, ppOptions)

            ' Reached only if the print call did not throw, so a failed print leaves the flag
            ' unchanged.
            clsInvoice.UpdatePrintedFlag(lInvoiceID, DBConnector.YesNoType.Yes, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''Given an entire contents of a text or recordset field that holds multiple lines of information (such as
    '''invoice lines) and the delimiter used to separate "one line" from the next, returns a valid PDF name.
    '''</summary>
    Private Shared Function GetPdfFilename(ByVal sDelimitedContent As String, ByVal chrDelimiter As Char, ByVal typConnection As clsConnectionVars) As String
        ' Splits the dictionary value on the delimiter and builds "<part 0> - <part 2>.PDF". For
        ' example, parts "7", "N-1" and "Customer" give "7 - Customer.PDF" before invalid filename
        ' characters are handled. With fewer than three parts the result is an empty string.
        Dim sPdfFilename As String = ""
        Try
            Dim sLines() As String = sDelimitedContent.Split(chrDelimiter)
            ' Split always returns an array, so the part count check below is what decides whether
            ' a name is built.
            If IsArray(sLines) Then
                'Assume that line 0 = Invoice ID, Line 1 = invoice No., and line 2 = customer name.
                If sLines.Length > 2 Then
                    sPdfFilename = sLines(0) & " - " & sLines(2).ToString
                    sPdfFilename &= ".PDF"

                    'Now ensure that the filename contains no illegal characters
                    sPdfFilename = clsCommonFunctions.GetValidFilename(sPdfFilename, typConnection)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sPdfFilename
    End Function

    ''' <summary>
    '''Prints an array of invoice IDs as manual invoice. The IDs are passed in a dictionary collection as the KEY, where the dictionary value for each key is a delimited string of (at least) invoice ID, invoice number and customer name. This string is used to name the created PDF document.
    '''</summary>
    ''' <param name="dicInvoiceIDs">The key is the invoice ID, the value is the delimited string of ID, invoice number and customer name. </param>
    Public Shared Sub PrintBatchManualInvoice(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPDF As Boolean = False, Optional sPdfOutputFolder As String = "")
        Try
            'We create a new print for each invoice in a loop. This is very inefficient, but none the less...
            Dim htReplacements As New Hashtable
            ' Filled by the print dialog and used only when printing to paper.
            Dim prPrinter As New Drawing.Printing.PrinterSettings()
            Dim sPdfFilename As String = ""

            ' Created here only to show the printer dialog.
            Dim c = New Print_Preview.PrintPreview(False)

            'the printer settings are only needed if the printing will happen on paper, otherwise this is not needed
            If bPrintToPDF = False AndAlso c.ShowPrintDialog(prPrinter) <> Windows.Forms.DialogResult.OK Then Exit Sub

            ' The progress bar maximum equals the number of invoices, so each finished invoice
            ' moves it one step.
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicInvoiceIDs.Count

            Dim iCounter As Integer = 0
            ' One print job per invoice. The replacement table is reused, and each pass overwrites
            ' the same three keys.
            For Each lKey As Long In dicInvoiceIDs.Keys
                htReplacements("%invoiceid%") = lKey
                htReplacements("%type_enum_creditnotes%") = eInvoiceRecordType.CreditNotes
                htReplacements("%type_enum_quote%") = eInvoiceRecordType.Quote
                If bPrintToPDF Then
                    'Want the PDF document name (assuming a print to PDF) to be INVOICE_NO - CUSTOMER_NAME.PDF
                    'We keep the delimited values with their ID as a dictionary value. Essentially InvoiceID, InvoiceNo and CustomerName and (since the invoice number could contain an illegal character like a /) need to
                    'convert that to be a valid filename...
                    sPdfFilename = GetPdfFilename(dicInvoiceIDs(lKey), ChrW(1), typConnection)

                    ' An invoice whose value does not yield a filename is not written, but the
                    ' printed flag below is still set for it.
                    If sPdfFilename <> "" Then
                        ' The folder and filename are joined directly, so the folder string must
                        ' already end with a path separator.
                        clsPrinting.PrintToPDF(sPdfOutputFolder & sPdfFilename, "TMS_ManualInvoice", typConnection, htReplacements)
                    End If
                Else
                    clsPrinting.PrintToPrinter("TMS_ManualInvoice", prPrinter, typConnection, htReplacements)
                End If

                ' Each invoice is flagged right after its own output, so invoices handled before
                ' an exception stay flagged.
                clsInvoice.UpdatePrintedFlag(lKey, DBConnector.YesNoType.Yes, typConnection)

                prgProgress.Increment(1)
                iCounter += 1
                lblProgress.Text = iCounter & " / " & dicInvoiceIDs.Count
                ' Lets the form repaint the progress bar and label while the loop runs on the UI
                ' thread.
                Application.DoEvents()
            Next
            prgProgress.Value = prgProgress.Maximum

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''Prints an array of invoice IDs as invoices
    '''</summary>
    Public Shared Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars)
        ' Renders each invoice to page markup without preview, appends all pages into one array,
        ' merges every invoice's image table into one replacement table, and then sends everything
        ' to the printer as one job.
        Try
            'We create a new InvoicePrint_Detail for each invoice and then build up an entire array of docs to be added to the main one. This is used to print them all out in 1 go
            Dim htReplacements As New Hashtable()
            Dim sTotalPages() As String = {}
            Dim sNextPages() As String
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicInvoiceIDs.Count

            Dim iCurrLength As Integer
            Dim iCounter As Integer = 0

            For Each lKey As Long In dicInvoiceIDs.Keys
                Dim typInvoice = clsInvoice.GetInvoiceDetail(lKey, typConnection)
                ' Each invoice uses the standard format, so the shared consignment is cleared
                ' before the instance is created.
                _typConsignment = New cls_TMS_Consignment

                Dim typTMSInvoicePrint_Detail As New clsTMSInvoicePrint_Detail(typInvoice, typConnection, "INVOICE_PRINTING_FORMAT")

                ' PrintDocument marks each invoice as printed here, before the combined print job
                ' further down runs.
                sNextPages = typTMSInvoicePrint_Detail.PrintDocument(False, False)
                For Each oKey As Object In typTMSInvoicePrint_Detail.Images.Keys
                    ' Images are keyed by their reference. A later invoice with the same key
                    ' overwrites the earlier entry, which is harmless as long as equal keys mean
                    ' the same image.
                    htReplacements(oKey) = typTMSInvoicePrint_Detail.Images(oKey)
                Next

                ' Appends by growing the array. For example, 3 pages so far plus 2 new pages:
                ' ReDim to 5 slots, then the new pages are copied into slots 3 and 4.
                iCurrLength = sTotalPages.Length
                ReDim Preserve sTotalPages(sTotalPages.Length + sNextPages.Length - 1)
                For i = 0 To sNextPages.Length - 1
                    sTotalPages(iCurrLength + i) = sNextPages(i)
                Next
                prgProgress.Increment(1)
                iCounter += 1
                lblProgress.Text = iCounter & " / " & dicInvoiceIDs.Count
                Application.DoEvents()
            Next
            prgProgress.Value = prgProgress.Maximum
            ' Nothing is sent to the printer when no invoice produced pages.
            If sTotalPages.Length > 0 Then
                Dim c = New Print_Preview.PrintPreview(False)
                c.PrintToPrinter(sTotalPages, typConnection.chlHandler.ApplicationObject, htReplacements, True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    '''Sets the formatting for this invoice type (eg. main invoice, call-out invoices etc.)
    '''</summary>
    Private Sub LoadFormats(ByVal sInvoicePrintingFormat As String)
        ' Reads all parameter rows for the format set and caches them by their Code column.
        ' GetReportXML later uses each row's TextField4 as the template markup and its NumField1
        ' as the section height.
        Try
            Dim dstFormats As DataSet = _typConnection.prmParameters.GetParamDataset(sInvoicePrintingFormat, True, False)
            ' On a query error the cache is left untouched. On an empty result nothing is changed
            ' either, so the previous set, or Nothing, stays in place.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstFormats)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Case DBConnector.TrueFalseErrorType.False
                    Dim typFormat As ManageParameters.cls_Param
                    Dim i As Integer

                    ' Replaces the shared cache for every instance, not only this one.
                    _hstFormats = New Hashtable()
                    For i = 0 To dstFormats.Tables(0).Rows.Count - 1
                        typFormat = _typConnection.prmParameters.PopulateParam(dstFormats, i)
                        _hstFormats(dstFormats.Tables(0).Rows(i).Item("Code")) = typFormat
                    Next

                    'Get the latest date that this, or any of the records below, was updated       
                    Dim dtvFormats As New DataView(dstFormats.Tables(0))
                    ' Sorting by newest LastUpdated makes row 0 the most recent change. That value
                    ' becomes the baseline the constructor compares against on later prints.
                    dtvFormats.Sort = "LastUpdated DESC"
                    _dteLastUpdated = dtvFormats(0).Item("LastUpdated")
                    ' Language and format name are recorded together with the date. These three
                    ' are the keys the constructor checks to decide whether to reload.
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
                    _sLastFormatName = sInvoicePrintingFormat
            End Select

            Exit Sub

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub New(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars, Optional ByVal sInvoiceFormatName As String = "INVOICE_PRINTING_FORMAT")
        Try
            ' Settings group whose values decide the financial-message, remittance and
            ' trading-name flags further down.
            Dim typCMVar As New clsDefaultValueVar(typConnection, "CONSIGN_INVOICE_PRINTING")

            ' Must be assigned first, because everything below, including LoadFormats and the
            ' error handler, reads _typConnection.
            _typConnection = typConnection
            _typInvoice = typInvoice

            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            ' The debtor must be loaded before the financed flag and the terms, since both use its
            ' IDs.
            _typDebtor = clsDebtor.GetDebtor(_typInvoice.CustID, _typConnection, True, False)
            _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Reprint", ManageParameters.SearchParam_SortByTypes.Description)
            ' The debtor counts as financed when the payment-detail parameter found by its
            ' PaymentDetailID yields 1 after Val. Text that is not numeric gives 0, so the flag
            ' stays False.
            If CInt(Val(_typConnection.prmParameters.GetParamID("PAYMENT_DETAIL", ManageParameters.SearchParam_Types.ID, CStr(_typDebtor.PaymentDetailID), ManageParameters.SearchParam_SortByTypes.ID))) = 1 Then _bFinanced = True

            _typTerms = _typConnection.prmParameters.GetParamClass("TRADING_TERMS", _typDebtor.TermsID)

            ' Reloads when there is no cache yet, when a different format set is asked for, or
            ' when the UI language changed since the last load.
            If _hstFormats Is Nothing Or _sLastFormatName <> sInvoiceFormatName Or _lLastLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                LoadFormats(sInvoiceFormatName)
            Else
                ' Even with matching keys, the cache is reloaded when the format rows changed
                ' after the stored LastUpdated value.
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, sInvoiceFormatName, typConnection) Then LoadFormats(sInvoiceFormatName)
            End If

            ' Settings hold the ID of a yes/no parameter, so they are compared with the ID of
            ' "Yes". A missing or non-numeric value gives 0 and leaves the feature off.
            If CLng(Val(typCMVar.GetValue("USE_FINANCIAL_MESSAGE", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then _bUseFinMess = True

            ' The setting is phrased in the negative: "Yes" turns the remittance block off, and
            ' any other value, including an empty one, turns it on.
            If CLng(Val(typCMVar.GetValue("NO_REMITTANCE_DETAILS", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                _bUseRemitDetails = False
            Else
                _bUseRemitDetails = True
            End If

            If CLng(Val(typCMVar.GetValue("USE_TRADING_NAME", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then _bUseTradingName = True

        Catch ex As Exception
            ' If construction fails part-way, the error is reported and the half-initialised
            ' instance is still returned to the caller.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the header markup once per document, and PrintDocument reuses the same string on
    ''' every page. It returns the header height through the ByRef argument and, as a side effect,
    ''' sets _dteWeekEnd for the summary and remittance sections.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sHeader As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sCustomerName As String = ""
            Dim sCustomerAddress As String = ""
            Dim sCompanyInfo As String = ""
            Dim sCompanyName As String = ""
            Dim sCompanyABN As String = ""
            Dim sPostAddress As String = ""
            Dim sPostOneLine As String = ""
            Dim sOperAddress As String = ""
            Dim sOperaOneLine As String = ""
            Dim sCompanyPhone As String = ""
            Dim sCompanyFax As String = ""
            Dim sCompanyABNOnly As String = ""
            Dim sCompanyEmail As String = ""
            Dim typCustAddress As New cls_Address
            Dim iDay As Integer
            Dim iWeek As Integer
            Dim sCRDBNumber As String = ""
            Dim sCRDBLabel As String = ""
            Dim sPostState As String = ""
            Dim sOperState As String = ""
            Dim sPartyDetail As String = ""

            ' Week of the year, rounding up: day 14 gives 14\7 = 2 with no remainder, so week 2;
            ' day 15 gives 2 with remainder 1, so week 3.
            iWeek = _typInvoice.DateField1.DayOfYear \ 7
            If _typInvoice.DateField1.DayOfYear Mod 7 > 0 Then iWeek += 1
            ' Days forward to the next Friday (DayOfWeek 5). A Wednesday (3) gives 2. A Saturday
            ' (6) gives -1, which is replaced by 7 - 6 + 5 = 6, the following Friday. A Friday
            ' gives 0, the same day.
            iDay = 5 - _typInvoice.DateField1.DayOfWeek
            If iDay < 0 Then iDay = 7 - _typInvoice.DateField1.DayOfWeek + 5
            _dteWeekEnd = _typInvoice.DateField1.AddDays(iDay)

            'DebtorAddress
            clsAddress.GetAddress(_typConnection, _typInvoice.CustAddrID, typCustAddress)
            ' When the consignment flags a manual customer address, its own name and address are
            ' printed. Otherwise the invoice's customer name and the stored address record are
            ' used.
            If _typConsignment.CustomerManAddress = 1 Then
                sCustomerName = _typConsignment.CustomerName.ToUpper
                sCustomerAddress = _typConsignment.CustomerAddress.ToUpper
            Else
                sCustomerName = _typInvoice.CustName.ToUpper
                sCustomerAddress = typCustAddress.Address & vbCrLf & typCustAddress.Suburb.ToUpper & " "
                sCustomerAddress = sCustomerAddress & typCustAddress._StateCode.ToUpper & " " & typCustAddress.Postcode
            End If

            'CompanyDetails
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Envoy, _typConnection, False) Then
                sCRDBLabel = "Tax ID"
                sPostState = _typCompanyInfo.PostalAddress._StateDescription.ToUpper
                sOperState = _typCompanyInfo.OperationAddress._StateDescription.ToUpper
            Else
                sCRDBLabel = "ABN"
                sPostState = _typCompanyInfo.PostalAddress._StateCode.ToUpper
                sOperState = _typCompanyInfo.OperationAddress._StateCode.ToUpper
            End If

            ' The trading-name branch fills only name, ABN line, postal address on one line,
            ' phone, fax and email. The multi-line company block, ABN-only value, operation
            ' address and one-line address variables stay empty, so their placeholders print
            ' blank.
            If _bUseTradingName Then
                With _typCompanyInfo
                    sCompanyName = .TradingName
                    sCompanyABN = sCRDBLabel & " " & .ABN
                    With .PostalAddress
                        sPostAddress = .Address & ", " & .Suburb.ToUpper & " " & sPostState & " " & .Postcode
                    End With
                    sCompanyPhone = .TelephoneNo
                    sCompanyFax = .FaxNo
                    sCompanyEmail = .EmailAddress
                End With
            Else
                With _typCompanyInfo
                    sCompanyName = .Name
                    sCompanyABN = .Name & "  " & sCRDBLabel & ":- " & .ABN & vbCrLf
                    sCompanyABNOnly = .ABN
                    sCompanyPhone = .TelephoneNo
                    sCompanyFax = .FaxNo
                    sCompanyEmail = .EmailAddress
                    sCompanyInfo = .Name & vbCrLf & sCRDBLabel & " " & .ABN & vbCrLf
                    With .PostalAddress
                        sCompanyInfo &= .Address & vbCrLf & .Suburb.ToUpper & " " & sPostState & " " & .Postcode
                    End With
                    sCompanyInfo = sCompanyInfo & vbCrLf & "Phone No. " & .TelephoneNo
                    sCompanyInfo = sCompanyInfo & vbCrLf & "Fax No. " & .FaxNo

                    With .PostalAddress
                        sPostAddress = .Address & vbCrLf & .Suburb.ToUpper & ", " & sPostState & " " & .Postcode
                        ' Line breaks inside the street address become ", " so the whole address
                        ' fits on a single printed line.
                        sPostOneLine = .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper & " " & sPostState & " " & .Postcode
                    End With
                    With .OperationAddress
                        sOperAddress = .Address & vbCrLf & .Suburb.ToUpper & ", " & sOperState & " " & .Postcode
                        sOperaOneLine = .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper & ", " & sOperState & " " & .Postcode
                    End With
                End With
            End If

            ' For a document linked to another invoice, the linked invoice number is fetched into
            ' sCRDBNumber through the ByRef argument for %CreditInvoiceNo%.
            If _typInvoice.CreditNotesInvoiceID > 0 Then
                Dim clsSI As New clsInvoice
                clsSI.GetDetails(_typInvoice.CreditNotesInvoiceID, sCRDBNumber, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)
            End If
            ' _bIsCreditNote must already be set, which PrintDocument does before it calls this
            ' method.
            If _bIsCreditNote Then
                stbBuilder.Append(GetReportXML("CreditDocumentHeader", iSectionHeight))
            Else
                stbBuilder.Append(GetReportXML("DocumentHeader", iSectionHeight))
            End If
            ' Consignment-based placeholders sit in their own Try. An exception here ends this
            ' block silently, so placeholders after the failing one stay in the text, while the
            ' company, debtor and invoice replacements below still run.
            Try
                stbBuilder.Replace("%Consignment_Reference%", _typConsignment.Consignment_Reference)
                stbBuilder.Replace("%Cons_CustomerReference%", HttpUtility.HtmlEncode(_typConsignment.CustomerReference))
                stbBuilder.Replace("%InvDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_Short")))
                stbBuilder.Replace("%ConDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typConsignment.PickupDate, "DATE_Short")))
                With _typConsignment.SenderAddress
                    ' Sender block is the name, then the street address, then "SUBURB, state
                    ' postcode" on its own line. HtmlEncode keeps characters such as & from
                    ' breaking the markup.
                    sPartyDetail = _typConsignment.SenderName & vbCrLf
                    sPartyDetail &= .Address & vbCrLf & .Suburb.ToUpper & ", " & ._StateCode & " " & .Postcode
                    stbBuilder.Replace("%HeaderSender%", HttpUtility.HtmlEncode(sPartyDetail))
                End With

                With _typConsignment.ReceiverAddress
                    sPartyDetail = _typConsignment.ReceiverName & vbCrLf
                    sPartyDetail = sPartyDetail & .Address & vbCrLf & .Suburb.ToUpper & ", " & ._StateCode & " " & .Postcode
                    stbBuilder.Replace("%HeaderReceiver%", HttpUtility.HtmlEncode(sPartyDetail))
                End With

                ' Due date from the debtor's ageing rules, applied to the invoice date.
                Dim dteDueDate = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection, 1, 0)
                stbBuilder.Replace("%DueDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))
                stbBuilder.Replace("%TermsDesc%", HttpUtility.HtmlEncode(_typTerms.Description))

                _sConsignmentQuote = ""
                ' Without a quote ID the quote placeholder becomes an empty string.
                If _typConsignment.CNQuoteID > 0 Then _sConsignmentQuote = clsConsignment.GetCNQuoteNo(_typConsignment.CNQuoteID, _typConnection)
                stbBuilder.Replace("%QuoteNo%", HttpUtility.HtmlEncode(_sConsignmentQuote))
                stbBuilder.Replace("%Cons_ServiceType%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamClass("FREIGHT_TYPE", _typConsignment.FreightTypeID).Description))

            Catch ex As Exception

            End Try

            stbBuilder.Replace("%CompanyDets%", sCompanyInfo)
            stbBuilder.Replace("%CompanyName%", HttpUtility.HtmlEncode(sCompanyName))
            stbBuilder.Replace("%CompanyABN%", sCompanyABN)
            stbBuilder.Replace("%CompanyABNOnly%", sCompanyABNOnly)
            stbBuilder.Replace("%CompanyInfo.ABN%", "ABN: " & sCompanyABNOnly)
            stbBuilder.Replace("%CompanyBranch%", HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
            stbBuilder.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(sPostAddress))
            stbBuilder.Replace("%PostAddressOneLine%", HttpUtility.HtmlEncode(sPostOneLine))
            stbBuilder.Replace("%CompanyOpAddress%", HttpUtility.HtmlEncode(sOperAddress))
            stbBuilder.Replace("%OperAddressOneLine%", HttpUtility.HtmlEncode(sOperaOneLine))
            stbBuilder.Replace("%CompanyEmail%", sCompanyEmail)
            stbBuilder.Replace("%CompanyPhone%", sCompanyPhone)
            stbBuilder.Replace("%CompanyFax%", sCompanyFax)
            'DebtorDetails
            stbBuilder.Replace("%CustName%", HttpUtility.HtmlEncode(sCustomerName & vbCrLf & sCustomerAddress))
            stbBuilder.Replace("%DebtorABN%", HttpUtility.HtmlEncode(_typDebtor.ABN))
            stbBuilder.Replace("%DebtorBranch%", HttpUtility.HtmlEncode(_typDebtor.CompBranch))

            'Invoice
            stbBuilder.Replace("%PeriodEnd%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))
            stbBuilder.Replace("%Week%", HttpUtility.HtmlEncode(iWeek & "/" & _typInvoice.DateField1.Year))
            stbBuilder.Replace("%AccountNo%", HttpUtility.HtmlEncode(_typInvoice.CustCode))
            stbBuilder.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
            stbBuilder.Replace("%InvoiceDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField1, "DATE_DDMMYY")))
            stbBuilder.Replace("%CreditInvoiceNo%", HttpUtility.HtmlEncode(sCRDBNumber))

            'Reprint information
            If _typInvoice.InvoicePrintedFlag = DBConnector.YesNoType.Yes Then
                stbBuilder.Replace("%Reprint%", HttpUtility.HtmlEncode(_sReprint))
            Else
                stbBuilder.Replace("%Reprint%", "")
            End If

            sHeader = stbBuilder.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Chooses the footer template. If more pages follow, it is PageFooter. On the last page it is
    ''' FinancedMessage when financial messages are enabled and the debtor is financed, and
    ''' otherwise DocumentFooter. The chosen template's height is returned through the ByRef
    ''' argument.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sFooter As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sReportName As String = ""

            If _bUseFinMess Then
                If _bMoreToCome Then
                    sReportName = "PageFooter"
                ElseIf _bFinanced Then
                    sReportName = "FinancedMessage"
                Else
                    sReportName = "DocumentFooter"
                End If
            ElseIf _bMoreToCome Then
                sReportName = "PageFooter"
            Else
                sReportName = "DocumentFooter"
            End If
            stbBuilder.Append(GetReportXML(sReportName, iSectionHeight))

            ' If the last-page footer does not fit, a further page is forced. For example, with
            ' 297 available, 250 used and a 60-high footer, 47 < 60. The builder then holds the
            ' chosen footer followed by a PageFooter, and _bFinalFooter makes the next page carry
            ' only the header and the closing footer.
            If Not _bMoreToCome And _dPageHeight - _iCurrPageHeight < iSectionHeight Then
                _bMoreToCome = True
                _bFinalFooter = True
                stbBuilder.Append(GetReportXML("PageFooter", iSectionHeight))
            End If

            ' The footer's first line is placed right below whatever the body used on this page.
            stbBuilder.Replace("%LineY1%", _iCurrPageHeight)
            stbBuilder.Replace("%Terms%", HttpUtility.HtmlEncode(_typTerms.Code))
            stbBuilder.Replace("%TermsDesc%", HttpUtility.HtmlEncode(_typTerms.Description))
            stbBuilder.Replace("%TotalAmt%", _typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalAmount), "Currency"))

            sFooter = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sFooter
    End Function

    ''' <summary>
    ''' Drives pagination and returns the finished page markup. Each pass of the loop starts a page,
    ''' adds the header, adds whatever body sections fit in the room left above the footer, and ends
    ''' with the footer. Once all pages exist, page-number placeholders are filled, images are
    ''' collected, an optional preview is shown and the invoice is flagged as printed.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal bIsDetailInvoice As Boolean) As String()
        Try
            Dim iHeaderHeight, iPriceCalculation_Y As Integer
            Dim sHeader As String = ""
            Dim htImages As New Hashtable()
            Dim i As Integer

            ' Starts with no pages; finished pages are appended as the loop flushes them.
            _sPages = {}
            _bIsCreditNote = False
            'We check to ensure that there are invoice lines on this invoice...
            If Not _typInvoice.InvoiceLines Is Nothing Then
                'See if it's a credit note
                If _typInvoice.InvoiceLines(0).NumField7 = 2 Then _bIsCreditNote = True
            End If

            ' Set to True so the measuring call to GetFooter below picks the PageFooter height and
            ' the loop runs at least once.
            _bMoreToCome = True

            ' The header is built once. Its height is added to every page.
            sHeader = GetHeader(iHeaderHeight)
            ' Called only to measure _iFooterHeight so body sections can reserve space for it; the
            ' returned markup is discarded.
            GetFooter(_iFooterHeight)
            While _bMoreToCome
                ' Cleared at the start of each page. Any section that runs out of room sets it
                ' again.
                _bMoreToCome = False
                ' From the second pass onward, the previous page is saved into _sPages and the
                ' height count starts again from zero.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight

                Dim iSectionHeight As Integer = 0
                ' On the extra page forced by GetFooter, no body sections are added.
                If Not _bFinalFooter Then
                    If (_bIsCreditNote) Then
                        ' Room for the body is the page height minus what has been used minus the
                        ' footer. For example, 297 - 60 header - 20 footer = 217.
                        _stbCurrentPage.Append(GetCreditLines(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight))
                        _iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    Else
                        ' GetLines also passes back, through its ByRef argument, the Y position
                        ' where the price-calculation block should start.
                        _stbCurrentPage.Append(GetLines(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight, bIsDetailInvoice, iPriceCalculation_Y))
                        _iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    End If
                    ' The summary is attempted only after every line has fitted. Because it runs
                    ' at most once, a page that resumes later gets nothing from it.
                    If Not _bMoreToCome Then
                        _stbCurrentPage.Append(GetSummaryDetails(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight))
                        _iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    End If
                    If Not _bMoreToCome Then
                        ' Uses the Y position handed back by GetLines.
                        _stbCurrentPage.Append(GetConsignmentPriceCalcDetail(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight, bIsDetailInvoice, iPriceCalculation_Y))
                        _iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    End If

                    ' The remittance block is added only for invoices (not credit notes), only
                    ' when the setting allows it, and only after all earlier sections have fitted.
                    If _bUseRemitDetails And Not _bIsCreditNote And Not _bMoreToCome Then
                        If Not _bMoreToCome Then
                            _stbCurrentPage.Append(GetRemittanceDetails(_dPageHeight - _iCurrPageHeight - _iFooterHeight, iSectionHeight))
                            _iCurrPageHeight += iSectionHeight
                            iSectionHeight = 0
                        End If
                    End If
                End If 'If not bFinalFooter
                ' Every page ends with a footer. Passing _iFooterHeight ByRef updates it to the
                ' height of the template just chosen.
                _stbCurrentPage.Append(GetFooter(_iFooterHeight))
            End While

            ' The loop leaves the last page unsaved, so it is appended here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Placeholders are filled only now, once the total is known. With 3 pages, the second
            ' page gets %PageNo% = 2 and %NumPages% = 3.
            For i = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                'Replace both PageNo and NumPages
                _stbCurrentPage.Replace("%PageNo%", i + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(i) = _stbCurrentPage.ToString
            Next

            ' Scans each page's markup for image references and collects them in _hstImages, which
            ' the preview needs and the Images property exposes.
            For Each sPage As String In _sPages
                clsPrinting.GetPrintingImages(sPage, _hstImages, _typConnection)
            Next

            Dim c = New Print_Preview.PrintPreview(False)
            ' The preview's error setting is shared, so suppression applies to every later use of
            ' the preview class as well.
            If _typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True

            If bPreview Then
                ' Super users get the preview in editing mode.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then c.EditingMode = True
                c.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If
            ' The preview stores its error in a shared field. It is reported here and then cleared
            ' so a later print does not report it again.
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, vbCritical)
            End If
            Print_Preview.PrintPreview.ErrorException = Nothing

            ' Runs whether or not a preview was shown, so callers that only collect pages also
            ' mark the invoice as printed.
            clsInvoice.UpdatePrintedFlag(_typInvoice.ID, DBConnector.YesNoType.Yes, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        ' Returns whatever pages exist, which after an exception may be incomplete.
        Return _sPages
    End Function

    ''' <summary>
    ''' Renders invoice lines starting at _iLineCounter: a consignment header when a new line
    ''' begins, that line's sublines, then its footer. It adds the height used to iSectionHeight and
    ''' stops, setting _bMoreToCome, as soon as something does not fit in iAvailable.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal bIsDetailInvoice As Boolean, ByRef iPriceCalculation_Y As Integer) As String
        Dim sLine As String = ""
        Dim iSybLineLength As Integer
        Dim iLineHeight As Integer
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sLineSection As String = ""
            Dim bEndHeader As Boolean
            Dim iSubLineHeight As Integer
            ' Y positions are absolute on the page, starting right below what has been used so
            ' far.
            Dim cur_Y1 As Integer = _iCurrPageHeight

            ' Fetched for its height, which serves as the least room a line needs before it is
            ' started. The markup is what GetConsignmentHeader fills.
            sLineSection = GetReportXML("ConsignmentHeader", iSybLineLength)
            ' The field itself is the loop variable, so an Exit For leaves it on the unfinished
            ' line for the next page.
            For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
                bEndHeader = False
                'If current length is less than last page height then all lines have been printed 
                If iAvailable < iSybLineLength Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' A new line ID triggers the header and resets the subline position. A line
                ' continued from the previous page keeps its ID and skips both.
                If _lLastLineID <> _typInvoice.InvoiceLines(_iLineCounter).ID Then
                    stbBuilder.Append(GetConsignmentHeader(sLineSection, cur_Y1, bIsDetailInvoice))

                    _lLastLineID = _typInvoice.InvoiceLines(_iLineCounter).ID
                    'Reset the sublines if it's a new line
                    _iSubLineCounter = 0
                    bEndHeader = True
                End If

                iSubLineHeight = 0
                stbBuilder.Append(GetConsignmentLines(iAvailable, cur_Y1, iSubLineHeight, bIsDetailInvoice, iPriceCalculation_Y))
                ' A newly started line is charged at least the header height, even if its sublines
                ' are shorter. For example, header 12 and sublines 8 gives 12, while sublines 15
                ' gives 15. A continued line is charged only its sublines.
                If iSubLineHeight > iSybLineLength Or Not bEndHeader Then
                    iSectionHeight += iSubLineHeight
                    iAvailable -= iSubLineHeight
                Else
                    iSectionHeight += iSybLineLength
                    iAvailable -= iSybLineLength
                End If
                ' Only the sublines move the Y position here; the header overlaps the same rows.
                cur_Y1 += iSubLineHeight

                ' The last argument is the absolute bottom so far; GetConsignmentFooter adds its
                ' own height to it for %LineY2%.
                stbBuilder.Append(GetConsignmentFooter(iAvailable, cur_Y1, iLineHeight, _iCurrPageHeight + iSectionHeight))

                ' Stops when the sublines or the footer ran out of room; the line index stays put
                ' for the next page.
                If _bMoreToCome Then Exit For
                iSectionHeight += iLineHeight
                ' The next line starts below everything added so far, measured from the top of
                ' this section.
                cur_Y1 = _iCurrPageHeight + iSectionHeight
                iAvailable -= iLineHeight
            Next _iLineCounter

            sLine = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sLine
    End Function

    ''' <summary>
    ''' Fills the container/fleet placeholders from the first row of the database function
    ''' dbo.GetCNContainerOrFleetInfo for the consignment. If there is no row, the text fields print
    ''' empty and the length prints 0. It returns True unless an exception occurs.
    ''' </summary>
    Private Function SetContainerOrFleetDetail(ByRef stbBuilder As System.Text.StringBuilder, ByVal lConsignmentID As Long) As Boolean
        Dim bOK As Boolean = False
        Dim sContainerOrFleet As String = ""
        Dim sContainerOrFleetNo As String = ""
        Dim decContainerLength As Decimal = 0
        Dim dstData As DataSet
        Dim iError As DBConnector.TrueFalseErrorType

        Try
            With _typConnection.dbcConnector
                ' The ID is a Long, so only digits are concatenated into the SQL.
                dstData = .GetDataSet("SELECT * FROM dbo.GetCNContainerOrFleetInfo(" & lConsignmentID & ")")
                iError = .DatasetIsEmpty(dstData)
                If iError = DBConnector.TrueFalseErrorType.Error Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, vbCritical)
                ElseIf iError = DBConnector.TrueFalseErrorType.False Then
                    With dstData.Tables(0)
                        sContainerOrFleet = .Rows(0)("FleetOrContainer").ToString
                        sContainerOrFleetNo = .Rows(0)("FleetOrContainerNo").ToString
                        decContainerLength = Val(.Rows(0)("Length").ToString)
                    End With
                End If
            End With

            stbBuilder.Replace("%ContainerOrFleet%", HttpUtility.HtmlEncode(sContainerOrFleet))
            stbBuilder.Replace("%ContainerOrFleetNo%", HttpUtility.HtmlEncode(sContainerOrFleetNo))
            stbBuilder.Replace("%ContainerLength%", decContainerLength)
            bOK = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Adds one copy of the PriceCalculation template for each non-blank line of the consignment's
    ''' charge text, with %DETAIL% set to that line. Each copy adds 3 to the section height.
    ''' </summary>
    Private Function GetConsignmentPriceCalcDetail(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal bIsDetailInvoice As Boolean, ByVal iPriceCalculation_Y As Integer) As String
        Dim sPriceString As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sLineSection As String = ""
            Dim iSybLineLength As Integer
            Dim bEndHeader As Boolean
            ' The block starts 10 units below the Y position handed back from the consignment
            ' lines.
            Dim iPriceCalcLine_Y As Integer = iPriceCalculation_Y + 10
            Dim sEachLine As String = ""

            sLineSection = GetReportXML("PriceCalculation", iSybLineLength)

            bEndHeader = False
            'If current length is less than last page height then all lines have been printed 
            If iAvailable < iSybLineLength Then
                _bMoreToCome = True
                Return sPriceString
            End If

            Dim iPriceCalcBreakCount As Integer = 3
            Dim arrPriceCalc() As String = clsConsignment.GetConsignmentCharges(_typConsignment, _typConnection).Split(vbCrLf)

            If IsArray(arrPriceCalc) Then
                For i As Integer = 0 To arrPriceCalc.Length - 1
                    If Trim(arrPriceCalc(i)) <> "" Then
                        sEachLine = vbCrLf & sLineSection.Replace("%PriceCalculation_LineY%", iPriceCalcLine_Y)
                        sEachLine = sEachLine.Replace("%DETAIL%", arrPriceCalc(i))
                        stbBuilder.Append(sEachLine)
                        ' Either branch adds the fixed step of 3 to the height and takes it from
                        ' the room left.
                        If iPriceCalcBreakCount > iSybLineLength Or Not bEndHeader Then
                            iSectionHeight += iPriceCalcBreakCount
                            iAvailable -= iPriceCalcBreakCount
                        Else
                            iSectionHeight += iPriceCalcBreakCount
                            iAvailable -= iPriceCalcBreakCount
                        End If
                        If i > 0 Then
                            iPriceCalcLine_Y += iPriceCalcBreakCount
                        End If
                    End If
                Next
            End If

            sPriceString = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sPriceString
    End Function

    ''' <summary>
    ''' Credit-note version of GetLines. For each line from _iLineCounter it appends a
    ''' CreditNoteHeader filled from the line, then the subline details, then a CreditNoteFooter,
    ''' and stops with _bMoreToCome set when a part does not fit.
    ''' </summary>
    Private Function GetCreditLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLine As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sLineSection As String = ""
            Dim iSybLineLength As Integer
            Dim cur_Y1 As Integer = _iCurrPageHeight

            sLineSection = GetReportXML("CreditNoteHeader", iSybLineLength)
            For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
                'If current length is less than last page height then all lines have been printed 
                If iAvailable < iSybLineLength Then
                    _bMoreToCome = True
                    Exit For
                End If
                ' The template is appended before the replacements, and Replace works on the whole
                ' builder. That is safe because earlier copies no longer contain any placeholders,
                ' so only the new copy is filled.
                stbBuilder.Append(sLineSection)
                ' The subline position resets only for a new line ID. A line resumed on the next
                ' page reprints its header but continues its sublines.
                If _lLastLineID <> _typInvoice.InvoiceLines(_iLineCounter).ID Then
                    'Reset the sublines if it's a new line
                    _iSubLineCounter = 0
                End If

                _lLastLineID = _typInvoice.InvoiceLines(_iLineCounter).ID

                With _typInvoice.InvoiceLines(_iLineCounter)
                    ' The header's top rule is drawn 1 above the row, and its bottom sits one
                    ' header height below.
                    stbBuilder.Replace("%LineY1%", cur_Y1 - 1)
                    stbBuilder.Replace("%LineY2%", cur_Y1)
                    stbBuilder.Replace("%LineY3%", cur_Y1 + iSybLineLength)
                    stbBuilder.Replace("%ConDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_DDMMYY")))
                    stbBuilder.Replace("%ConReference%", HttpUtility.HtmlEncode(.TextField1))
                    stbBuilder.Replace("%ConNumber%", HttpUtility.HtmlEncode(.TextField8))
                    stbBuilder.Replace("%CustReference%", HttpUtility.HtmlEncode(.TextField9))
                    stbBuilder.Replace("%ConCreditHeaderNote%", HttpUtility.HtmlEncode(.Notes))

                    ' The header always takes its full height, whatever the sublines use.
                    iSectionHeight += iSybLineLength
                    iAvailable -= iSybLineLength
                    cur_Y1 += iSybLineLength
                End With

                Dim iSubLineHeight As Integer = 0
                stbBuilder.Append(GetCreditDetails(iAvailable, cur_Y1, iSubLineHeight))
                iSectionHeight += iSubLineHeight
                cur_Y1 += iSubLineHeight
                iAvailable -= iSubLineHeight

                ' When the details ran out of room, the footer is left for the next page, where
                ' the same line's header is printed again.
                If _bMoreToCome Then Exit For
                iSubLineHeight = 0
                stbBuilder.Append(GetCreditFooter(iAvailable, cur_Y1, iSubLineHeight))
                iSectionHeight += iSubLineHeight
                cur_Y1 += iSubLineHeight
                iAvailable -= iSubLineHeight

                If _bMoreToCome Then Exit For
            Next _iLineCounter

            sLine = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sLine
    End Function

    ''' <summary>
    ''' Renders credit sublines from _iSubLineCounter onward. iHeight is the starting Y position,
    ''' and each row moves it, and the ByRef section height, by one template height. It stops with
    ''' _bMoreToCome when the next row does not fit.
    ''' </summary>
    Private Function GetCreditDetails(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLine As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sLineSection As String = ""
            Dim iSybLineLength As Integer

            sLineSection = GetReportXML("CreditLineDetail", iSybLineLength)
            For _iSubLineCounter = _iSubLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
                If iAvailable < iSybLineLength Then
                    _bMoreToCome = True
                    Exit For
                End If
                stbBuilder.Append(sLineSection)
                With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iSubLineCounter)
                    stbBuilder.Replace("%LineY1%", iHeight)
                    ' The inner rule sits 3 above the bottom of the row.
                    stbBuilder.Replace("%LineY11%", iHeight + iSybLineLength - 3)
                    stbBuilder.Replace("%LineY2%", iHeight + iSybLineLength)
                    stbBuilder.Replace("%LineY3%", iHeight)
                    stbBuilder.Replace("%ConsignmentNo%", HttpUtility.HtmlEncode(.TextField1))
                    stbBuilder.Replace("%ConsignmentRef%", HttpUtility.HtmlEncode(.TextField2))
                    stbBuilder.Replace("%CustomerRef%", HttpUtility.HtmlEncode(.TextField3))
                    stbBuilder.Replace("%ConsignmentCreditLineNote%", HttpUtility.HtmlEncode(.TextField4))
                    stbBuilder.Replace("%ChargeDetails%", HttpUtility.HtmlEncode(.TextField5))
                    stbBuilder.Replace("%ChargeAmount%", _typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency"))

                    iHeight += iSybLineLength
                    iSectionHeight += iSybLineLength
                    iAvailable -= iSybLineLength
                End With
            Next _iSubLineCounter

            sLine = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sLine
    End Function

    ''' <summary>
    ''' Adds the CreditNoteFooter for the current line when it fits, fills the GST and total
    ''' placeholders, and adds the line's NumField3 and Amount into the running totals used by the
    ''' summary and remittance sections.
    ''' </summary>
    Private Function GetCreditFooter(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLine As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sLineSection As String = ""
            Dim iSybLineLength As Integer

            sLineSection = GetReportXML("CreditNoteFooter", iSybLineLength)
            If iAvailable < iSybLineLength Then
                _bMoreToCome = True
                Return sLine
            End If

            stbBuilder.Append(sLineSection)
            With _typInvoice.InvoiceLines(_iLineCounter)
                'Below has to be 2 lines - because above the printing of the report background is only drawn to the next 1 pixel.
                stbBuilder.Replace("%LineY1%", iHeight)
                stbBuilder.Replace("%LineY2%", iHeight + iSybLineLength)
                stbBuilder.Replace("%LineY3%", iHeight)
                stbBuilder.Replace("%LineY31%", iHeight + 4)

                stbBuilder.Replace("%ChargeAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                stbBuilder.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, "Currency")))
                stbBuilder.Replace("%TotalGST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalTax), "Currency")))
                ' The pre-GST figure is the line Amount minus the invoice's total tax. For
                ' example, 110 - 10 gives 100.
                stbBuilder.Replace("%TotalAmountBeforeGST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount - CDbl(_typInvoice.TotalTax), "Currency")))
                ' The totals are only added here, after the fit check, so a footer pushed to the
                ' next page is not counted twice.
                _decGSTTotal += .NumField3
                _decCurTotal += .Amount
                iSectionHeight += iSybLineLength
            End With

            sLine = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sLine
    End Function

    ''' <summary>
    ''' Fills the ConsignmentHeader template for the current invoice line at the given Y. Sender and
    ''' receiver blocks are built from the names in TextField6 and TextField7 and from the address
    ''' records whose IDs are in NumField5 and NumField6.
    ''' </summary>
    Private Function GetConsignmentHeader(ByVal sConsignmentHeader As String, ByVal iPageHeight As Integer, ByVal bIsDetailInvoice As Boolean) As String
        Try
            Dim stbBuilder As New System.Text.StringBuilder(sConsignmentHeader)
            Dim sSender As String = ""
            Dim sReceiver As String = ""
            Dim typAddress As New cls_Address
            Dim typAddressReceiver As New cls_Address
            Dim sConRef As String = ""

            With _typInvoice.InvoiceLines(_iLineCounter)
                ' Fixed offsets from the line's top Y. For example, Y 100 gives 99, 100, 104, 106,
                ' 109 and 108 for %LineY1% to %LineY55%.
                stbBuilder.Replace("%LineY1%", iPageHeight - 1)
                stbBuilder.Replace("%LineY2%", iPageHeight)
                stbBuilder.Replace("%LineY3%", iPageHeight + 4)
                stbBuilder.Replace("%LineY4%", iPageHeight + 6)
                stbBuilder.Replace("%LineY5%", iPageHeight + 9)
                stbBuilder.Replace("%LineY55%", iPageHeight + 8)

                clsAddress.GetAddress(_typConnection, CLng(.NumField5), typAddress)
                clsAddress.GetAddress(_typConnection, CLng(.NumField6), typAddressReceiver)
                sSender = .TextField6 & vbCrLf
                sSender &= typAddress.Suburb & vbCrLf & typAddress._StateCode
                sSender &= " " & typAddress.Postcode

                sReceiver = .TextField7 & vbCrLf
                sReceiver &= typAddressReceiver.Suburb & vbCrLf & typAddressReceiver._StateCode
                sReceiver &= " " & typAddressReceiver.Postcode

                sConRef = .TextField8

                ' Detail mode takes the header fields from the shared consignment; standard mode
                ' takes them from the invoice line's own fields.
                If bIsDetailInvoice Then
                    With _typConsignment
                        stbBuilder.Replace("%PickupDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.PickupDate, "DATE_DDMMYY")))
                        stbBuilder.Replace("%ConsignmentNo%", HttpUtility.HtmlEncode(.Consignment_Number))
                        stbBuilder.Replace("%ValrolixRef%", HttpUtility.HtmlEncode(.Consignment_Reference))
                        stbBuilder.Replace("%CustomerRef%", HttpUtility.HtmlEncode(.CustomerReference))
                        stbBuilder.Replace("%FreightType%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamClass("FREIGHT_TYPE", .FreightTypeID).Code))
                        stbBuilder.Replace("%SenderDetail%", HttpUtility.HtmlEncode(sSender))
                        stbBuilder.Replace("%ReceiverDetail%", HttpUtility.HtmlEncode(sReceiver))
                        ' The Boolean result is ignored; on failure the container placeholders may
                        ' stay in the text.
                        SetContainerOrFleetDetail(stbBuilder, _typConsignment.ID)

                        stbBuilder.Replace("%ConDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typConsignment.DateEntered, "DATE_DDMMYY")))
                        stbBuilder.Replace("%ConNumber%", HttpUtility.HtmlEncode(_typConsignment.Consignment_Number))
                        stbBuilder.Replace("%CustReference%", HttpUtility.HtmlEncode(_typConsignment.CustomerReference))
                        stbBuilder.Replace("%ConReference%", HttpUtility.HtmlEncode(_typConsignment.Consignment_Reference))
                        stbBuilder.Replace("%SenderName%", HttpUtility.HtmlEncode(""))
                    End With
                Else
                    stbBuilder.Replace("%ConDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_DDMMYY")))
                    stbBuilder.Replace("%ConNumber%", HttpUtility.HtmlEncode(.TextField1))
                    stbBuilder.Replace("%CustReference%", HttpUtility.HtmlEncode(.TextField5))
                    stbBuilder.Replace("%ConsignNumber%", HttpUtility.HtmlEncode(.TextField8))
                    stbBuilder.Replace("%ConsignCustRef%", HttpUtility.HtmlEncode(.TextField9))
                    stbBuilder.Replace("%SenderName%", HttpUtility.HtmlEncode(sSender & vbCrLf & sReceiver))
                    stbBuilder.Replace("%ConRefNumber%", HttpUtility.HtmlEncode(sConRef))
                End If
            End With

            sConsignmentHeader = stbBuilder.ToString
            ' In detail mode the filled text is discarded and an empty string is returned.
            ' GetLines still charges the header height for a new line.
            If bIsDetailInvoice Then
                sConsignmentHeader = ""
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sConsignmentHeader
    End Function

    ''' <summary>
    ''' Renders the ConsignmentFooter for the current line. The template height is set through the
    ''' ByRef argument before the fit check, so the caller learns the height even when an empty
    ''' string comes back with _bMoreToCome set.
    ''' </summary>
    Private Function GetConsignmentFooter(ByVal iAvailable As Integer, ByVal iPageHeight As Integer, ByRef iSectionHeight As Integer, ByVal iBottomPosition As Integer) As String
        Dim sPageFooter As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            stbBuilder.Append(GetReportXML("ConsignmentFooter", iSectionHeight))
            If iAvailable < iSectionHeight Then
                _bMoreToCome = True
                Return sPageFooter
            End If
            stbBuilder.Replace("%LineY1%", iPageHeight - 1)
            ' The lower rule is placed from the absolute bottom passed in. For example, bottom 140
            ' plus footer height 10 gives %LineY2% = 150.
            Dim iNextLine As Integer = iBottomPosition + iSectionHeight
            stbBuilder.Replace("%LineY2%", iNextLine)
            stbBuilder.Replace("%LineY3%", iPageHeight)
            stbBuilder.Replace("%LineY4%", iPageHeight + 4)
            With _typInvoice.InvoiceLines(_iLineCounter)
                stbBuilder.Replace("%ChargeAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                stbBuilder.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, "Currency")))
                stbBuilder.Replace("%ConNumber%", HttpUtility.HtmlEncode(.TextField1))
                ' The line's NumField3 and Amount are added to the running GST and current totals
                ' only after the fit check passes.
                _decGSTTotal += .NumField3
                _decCurTotal += .Amount
            End With

            sPageFooter = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sPageFooter
    End Function

    ''' <summary>
    ''' Renders the sublines of the current invoice line and tracks two vertical positions. cur_Y1
    ''' moves for extra-charge rows and the first subline, and sets the section height. cur_H3 moves
    ''' for later item rows on a separate column. At the end, the section height is raised to cover
    ''' cur_H3 if that column went deeper.
    ''' </summary>
    Private Function GetConsignmentLines(ByVal iAvailable As Integer, ByVal iPageHeight As Integer, ByRef iSectionHeight As Integer, ByVal bIsDetailInvoice As Boolean, ByRef iPriceCalculation_Y As Integer) As String
        Dim sLine As String = ""
        Dim iSybLineLength As Decimal
        Dim iExtraChargeLineDetailLength As Decimal
        Dim iExtraConsLineLength As Decimal
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim sLineSection As String = ""
            Dim sExtraChargeLineSection As String = ""
            Dim sExtraConsLine As String = ""
            Dim bIsHeader As Boolean
            Dim bIsHeader2 As Boolean
            Dim iDecCubic As Decimal
            Dim iDecWeight As Decimal
            Dim cur_Y1 As Decimal
            Dim cur_H3 As Decimal
            Dim iConsAvailable As Integer
            Dim iDecEquivalent As Decimal
            Dim lLineChargeZoneID As Long
            Dim lToCustID As Long
            Dim dteConsignment As Date
            Dim sFuelLevye As String = ""
            ' Reset on every call, so after all lines are rendered they hold only the sums from
            ' the last call.
            _decVolTotal = 0
            _decWgtTotal = 0

            Dim lChargeZoneID As Long = 0
            ' The line's NumField1 is passed on both as the charge-zone lookup key and as the
            ' consignment ID for the fuel levy rate.
            lChargeZoneID = _typInvoice.InvoiceLines(_iLineCounter).NumField1
            lToCustID = _typInvoice.CustID
            dteConsignment = _typInvoice.InvoiceLines(_iLineCounter).DateField1

            ' The LineDetail template is fetched only for its height, which sizes the first
            ' subline. The markup appended for item rows is ExtraConsLine.
            sLineSection = GetReportXML("LineDetail", iSybLineLength)
            sExtraChargeLineSection = GetReportXML("ExtraChargeLineDetail", iExtraChargeLineDetailLength)
            sExtraConsLine = GetReportXML("ExtraConsLine", iExtraConsLineLength)

            cur_Y1 = iPageHeight
            cur_H3 = cur_Y1
            iConsAvailable = iAvailable
            ' The field is the loop variable, so an Exit For keeps the position of the subline
            ' that did not fit for the next page.
            For _iSubLineCounter = _iSubLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
                With _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iSubLineCounter)
                    iDecEquivalent = 0
                    bIsHeader2 = False
                    bIsHeader = False
                    ' A subline with zero quantity and a blank item description is treated as an
                    ' extra-charge row.
                    If .NumField3 = 0 And .TextField2.Trim = "" Then
                        'If current length is less than last page height then all lines have been printed 
                        If iAvailable < iExtraChargeLineDetailLength Then
                            _bMoreToCome = True
                            Exit For
                        End If
                        ' Only an exact "Fuel Levy" charge text adds to the fuel levy total and
                        ' gets the rate appended as " (<rate>%)".
                        If .TextField1 = "Fuel Levy" Then
                            _decTotalFuelLevy += .NumField1
                            sFuelLevye = " (" & GetFuelLevyPercent(_typInvoice.CustID, dteConsignment, lChargeZoneID) & "%)"
                        Else
                            sFuelLevye = ""
                        End If
                        stbBuilder.Append(sExtraChargeLineSection)
                        bIsHeader = True
                    Else
                        If _iSubLineCounter = 0 Then
                            'If current length is less than last page height then all lines have been printed 
                            If iAvailable < iSybLineLength Then
                                _bMoreToCome = True
                                Exit For
                            End If
                            ' The first item row moves the second column down one ExtraConsLine
                            ' height and takes a fixed 3 from that column's separate budget.
                            cur_H3 += iExtraConsLineLength
                            iConsAvailable -= 3

                            lLineChargeZoneID = clsConsignment.GetChargeZoneID(CLng(_typInvoice.InvoiceLines(_iLineCounter).NumField1), _typConnection)
                            ' The cubic-equivalent figure is worked out only for the first
                            ' subline. All other rows show 0 in %ItemEqu%.
                            iDecEquivalent = clsPricing.Consignment(_typConnection).GetCubicConversion(lToCustID, dteConsignment, .NumField4, lLineChargeZoneID, False)
                            stbBuilder.Append(sExtraConsLine)
                        Else
                            'If current length is less than last page height then all lines have been printed 
                            If iConsAvailable < iExtraConsLineLength Then
                                _bMoreToCome = True
                                Exit For
                            End If
                            stbBuilder.Append(sExtraConsLine)
                            bIsHeader2 = True
                        End If
                    End If

                    ' Consignment identity values appear only on the first subline; every other
                    ' row gets blanks. Earlier rows already have their values, so replacing across
                    ' the whole builder affects only the new row.
                    If _iSubLineCounter = 0 Then
                        stbBuilder.Replace("%ConDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typConsignment.DateEntered, "DATE_DDMMYY")))
                        stbBuilder.Replace("%ConNumber%", HttpUtility.HtmlEncode(_typConsignment.Consignment_Number))
                        stbBuilder.Replace("%CustReference%", HttpUtility.HtmlEncode(_typConsignment.CustomerReference))
                        stbBuilder.Replace("%ConReference%", HttpUtility.HtmlEncode(_typConsignment.Consignment_Reference))
                        stbBuilder.Replace("%SenderName%", HttpUtility.HtmlEncode(""))
                    Else
                        stbBuilder.Replace("%ConDate%", HttpUtility.HtmlEncode(""))
                        stbBuilder.Replace("%ConNumber%", HttpUtility.HtmlEncode(""))
                        stbBuilder.Replace("%CustReference%", HttpUtility.HtmlEncode(""))
                        stbBuilder.Replace("%ConReference%", HttpUtility.HtmlEncode(""))
                        stbBuilder.Replace("%SenderName%", HttpUtility.HtmlEncode(""))
                    End If

                    ' Second-column rows are placed from cur_H3; all other rows use offsets from
                    ' cur_Y1.
                    If bIsHeader2 Then
                        stbBuilder.Replace("%LineY1%", cur_H3)
                        stbBuilder.Replace("%LineY2%", cur_H3 + iExtraConsLineLength)
                        stbBuilder.Replace("%LineY3%", cur_H3)
                    Else
                        stbBuilder.Replace("%LineY1%", cur_Y1 - 1)

                        If bIsHeader Then
                            stbBuilder.Replace("%LineY2%", cur_Y1 + 4)
                            stbBuilder.Replace("%LineY3%", cur_Y1)
                        Else
                            stbBuilder.Replace("%LineY2%", cur_Y1 + 13)
                            stbBuilder.Replace("%LineY3%", cur_Y1)
                            stbBuilder.Replace("%LineY4%", cur_Y1 + 4)
                            stbBuilder.Replace("%LineY5%", cur_Y1 + 8)
                        End If
                    End If

                    ' Assigned before the positions move, so after the loop it holds the top of
                    ' the last row handled. The price calculation block then starts 10 below it.
                    iPriceCalculation_Y = cur_H3
                    If bIsDetailInvoice Then
                        stbBuilder.Replace("%ItemDesc%", HttpUtility.HtmlEncode(.TextField2))
                        ' The subline index only guards the lookup into the consignment lines
                        ' array. The values themselves are found by matching the subline's LineID
                        ' against each consignment line's LineNumber.
                        If _typConsignment.ConsignmentLines.Length > 0 AndAlso _iSubLineCounter < _typConsignment.ConsignmentLines.Length Then
                            If _typConsignment.ConsignmentLines(_iSubLineCounter).Items = 0 Then
                                stbBuilder.Replace("%ItemQty%", HttpUtility.HtmlEncode(0))
                                stbBuilder.Replace("%ItemPrice%", HttpUtility.HtmlEncode(""))
                                stbBuilder.Replace("%ItemWeight%", HttpUtility.HtmlEncode(""))
                                stbBuilder.Replace("%ItemLength%", HttpUtility.HtmlEncode(""))
                                stbBuilder.Replace("%ItemWidth%", HttpUtility.HtmlEncode(""))
                                stbBuilder.Replace("%ItemHeight%", HttpUtility.HtmlEncode(""))
                                stbBuilder.Replace("%ItemCubic%", HttpUtility.HtmlEncode(""))
                                stbBuilder.Replace("%ItemAmount%", HttpUtility.HtmlEncode(""))
                            Else
                                stbBuilder.Replace("%ItemQty%", HttpUtility.HtmlEncode(.NumField3))
                                stbBuilder.Replace("%ItemPrice%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("LineUnitPrice", CInt(.LineID))))
                                stbBuilder.Replace("%ItemWeight%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("Weight", CInt(.LineID))))
                                stbBuilder.Replace("%ItemLength%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("Length", CInt(.LineID))))
                                stbBuilder.Replace("%ItemWidth%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("Width", CInt(.LineID))))
                                stbBuilder.Replace("%ItemHeight%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("Height", CInt(.LineID))))
                                stbBuilder.Replace("%ItemCubic%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("Cubic", CInt(.LineID))))
                                stbBuilder.Replace("%ItemAmount%", HttpUtility.HtmlEncode(GetConsignmentLineDetail("TotalAmount", CInt(.LineID))))
                                ' The totals add formatted strings through implicit conversion. A
                                ' value that cannot be converted, such as the empty result of an
                                ' unmatched line, throws; the exception is ignored and that line
                                ' is left out of the totals.
                                Try
                                    _decVolTotal += GetConsignmentLineDetail("Cubic", CInt(.LineID))
                                    _decWgtTotal += GetConsignmentLineDetail("Weight", CInt(.LineID))
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Else
                        ' A non-zero quantity is put in front of the description. For example, 3
                        ' and "Pallet" give "3 Pallet".
                        If .NumField3 = 0 Then
                            stbBuilder.Replace("%ItemDesc%", HttpUtility.HtmlEncode(.TextField2))
                        Else
                            stbBuilder.Replace("%ItemDesc%", HttpUtility.HtmlEncode(.NumField3 & " " & .TextField2))
                        End If

                    End If

                    ' In detail mode these placeholders may already be filled above. These
                    ' replacements only affect rows where %ItemWeight% and %ItemCubic% still
                    ' remain.
                    stbBuilder.Replace("%ItemWeight%", HttpUtility.HtmlEncode(.NumField5))
                    stbBuilder.Replace("%ItemCubic%", HttpUtility.HtmlEncode(.NumField4))
                    stbBuilder.Replace("%ItemEqu%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(iDecEquivalent), "Decimal")))

                    stbBuilder.Replace("%ChargeQuantity%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField6, "Decimal")))
                    stbBuilder.Replace("%ChargeRate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField7, "DecimalTwo")))
                    stbBuilder.Replace("%ChargeDetails%", HttpUtility.HtmlEncode(.TextField1 & sFuelLevye))
                    stbBuilder.Replace("%ChargeAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency")))

                    ' Extra-charge and first-subline rows move the main position and the section
                    ' height. Second-column rows move only cur_H3 and its budget.
                    If bIsHeader Then
                        cur_Y1 += iExtraChargeLineDetailLength
                        iSectionHeight += iExtraChargeLineDetailLength
                        iAvailable -= iExtraChargeLineDetailLength
                    ElseIf bIsHeader2 Then
                        cur_H3 += iExtraConsLineLength
                        iConsAvailable -= iExtraConsLineLength
                    Else
                        cur_Y1 += iSybLineLength
                        iSectionHeight += iSybLineLength
                        iAvailable -= iSybLineLength
                    End If

                End With
            Next _iSubLineCounter

            'Need extra incase Extra Charge For multiple lines
            If iPageHeight + iSectionHeight < cur_H3 Then
                iSectionHeight = cur_H3 - iPageHeight
            End If

            sLine = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sLine
    End Function

    ''' <summary>
    ''' Searches the shared consignment's lines for the one whose LineNumber matches and returns the
    ''' requested field as text. It returns an empty string when no line matches or the field name
    ''' is not one of the listed cases.
    ''' </summary>
    Private Function GetConsignmentLineDetail(ByVal sFields As String, ByVal iLineNo As Integer) As String
        Dim sValue As String = ""
        Try
            Dim iCounter As Integer
            Dim iDecVal As Double
            Dim iDecCubic As Decimal = 0
            Dim iEQU As Decimal = 0

            With _typConsignment
                For iCounter = 0 To .ConsignmentLines.Count - 1
                    With .ConsignmentLines(iCounter)
                        If .LineNumber = iLineNo Then
                            Select Case sFields
                                Case "Reference"
                                    sValue = .Reference
                                Case "Items"
                                    iDecVal = CDbl(.Items)
                                    sValue = iDecVal.ToString
                                Case "Weight"
                                    ' For example, 12.34 gives "12.3" with this pattern, and 0.04
                                    ' gives "0".
                                    sValue = Format(.Weight, "#0.#")
                                Case "Length"
                                    sValue = Format(.Length, "#0.##")
                                Case "Width"
                                    sValue = Format(.Width, "#0.##")
                                Case "Height"
                                    sValue = Format(.Height, "#0.##")
                                Case "Cubic"
                                    iDecCubic = Math.Round(.Cubic, 6)
                                    sValue = _typConnection.mlpProcessor.FormatNumber(CDbl(iDecCubic), "Decimal")
                                Case "TotalAmount"
                                    iDecCubic = .LineTotal
                                    sValue = _typConnection.mlpProcessor.FormatNumber(CDbl(iDecCubic), "Currency")
                                Case "LineUnitPrice"
                                    ' Unit price is the line total divided by items plus pallets.
                                    ' For example, 100 / (3 + 1) = 25.00. When both are 0, the
                                    ' whole line total is shown.
                                    iEQU = .Items + .Pallets
                                    iDecCubic = .LineTotal
                                    If iEQU <> 0 Then
                                        iDecCubic = iDecCubic / iEQU
                                    End If
                                    iDecCubic = Math.Round(iDecCubic, 2)

                                    sValue = _typConnection.mlpProcessor.FormatNumber(CDbl(iDecCubic), "Currency")
                            End Select

                            Exit For
                        End If
                    End With
                Next iCounter
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Renders the summary block once per document: open and overdue debtor balances, terms, bank
    ''' details, CRM notes, up to four extra charges and the subtotal split. If it does not fit, it
    ''' returns an empty string with height 0 and sets _bMoreToCome.
    ''' </summary>
    Private Function GetSummaryDetails(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sDetail As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim cur_Y1 As Integer
            Dim dteFrom As Date
            Dim dteTo As Date
            Dim dteDueDate As Date
            Dim iDecGST As Decimal = 0
            Dim iDecAmount As Decimal = 0
            Dim iWeek As Integer
            Dim bankAcct As cls_FMS_BankAccount
            Dim iExtraChargeCount As Integer = 0
            Dim sExtraChargeName As String = ""
            Dim iMaxExtraCharges As Integer

            ' The bank account is fetched before the already-printed check, so the lookup runs on
            ' every call.
            bankAcct = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

            If _bHasPrintedSummary Then Return sDetail 'We've printed this section already so exit the function

            If _bIsCreditNote Then
                stbBuilder.Append(GetReportXML("CreditSummaryDetails", iSectionHeight))
            Else
                stbBuilder.Append(GetReportXML("SummaryDetails", iSectionHeight))
            End If

            'If current length is less than last page height then all lines have been printed 
            If iAvailable < iSectionHeight Then
                iSectionHeight = 0
                _bMoreToCome = True
                Return sDetail
            End If

            cur_Y1 = _iCurrPageHeight
            ' Old week is saturday to friday but DATERANGE was Monday to sunday Need to -13 
            dteFrom = _dteWeekEnd.AddDays(-13)
            dteFrom = New Date(dteFrom.Year, dteFrom.Month, dteFrom.Day, 0, 0, 0)
            ' The window ends late on the week-end day, so transactions dated that day are
            ' included.
            dteTo = New Date(_dteWeekEnd.Year, _dteWeekEnd.Month, _dteWeekEnd.Day, 23, 23, 59)

            ' Open transactions of the debtor inside the window, leaving out this invoice's own
            ' transaction.
            _decExistDue = GetDebtorTransactionAmount(dteFrom, dteTo, _typInvoice.ID)

            dteTo = dteFrom.AddDays(-1)
            dteTo = New Date(dteTo.Year, dteTo.Month, dteTo.Day, 23, 23, 59)
            ' Passing Nothing gives a date whose year is 1, so the query has no lower bound.
            ' Overdue is then everything open up to the day before the window starts.
            _decOverDue = GetDebtorTransactionAmount(Nothing, dteTo)
            dteDueDate = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection, 1, 0)
            ' Plain integer division here, for example day 15 gives week 2.
            iWeek = _typInvoice.DateField1.DayOfYear \ 7

            stbBuilder.Replace("%LineY1%", cur_Y1)
            stbBuilder.Replace("%LineY2%", cur_Y1 + 1)
            stbBuilder.Replace("%LineY3%", cur_Y1 + 2)
            stbBuilder.Replace("%LineY31%", cur_Y1 + 3)
            stbBuilder.Replace("%LineY32%", cur_Y1 + 7)
            stbBuilder.Replace("%LineY4%", cur_Y1 + 9)
            stbBuilder.Replace("%LineY5%", cur_Y1 + 10)
            stbBuilder.Replace("%LineY51%", cur_Y1 + 11)
            stbBuilder.Replace("%LineY6%", cur_Y1 + 13)
            stbBuilder.Replace("%LineY7%", cur_Y1 + 14)
            stbBuilder.Replace("%LineY8%", cur_Y1 + 17)
            stbBuilder.Replace("%LineY9%", cur_Y1 + 18)
            stbBuilder.Replace("%LineY10%", cur_Y1 + 21)

            stbBuilder.Replace("%Terms%", HttpUtility.HtmlEncode(_typTerms.Code))
            stbBuilder.Replace("%TermsDesc%", HttpUtility.HtmlEncode(_typTerms.Description))
            stbBuilder.Replace("%DueDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))
            stbBuilder.Replace("%NowDue%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decExistDue), "Currency"))
            stbBuilder.Replace("%PeriodEnd%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))

            stbBuilder.Replace("%Week%", HttpUtility.HtmlEncode(iWeek & "/" & _typInvoice.DateField1.Year))
            stbBuilder.Replace("%AccountNo%", HttpUtility.HtmlEncode(_typInvoice.CustCode))
            stbBuilder.Replace("%OverdueAmount%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decOverDue), "Currency"))
            stbBuilder.Replace("%WeekTrading%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_decCurTotal), "Currency")))

            stbBuilder.Replace("%CompBankName%", HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", ManageParameters.SearchParam_Types.ID, CStr(bankAcct.BankID), ManageParameters.SearchParam_SortByTypes.Description)))
            stbBuilder.Replace("%AccountName%", HttpUtility.HtmlEncode(bankAcct.AccountName))
            stbBuilder.Replace("%CompBSB%", HttpUtility.HtmlEncode(bankAcct.BSBNo))
            stbBuilder.Replace("%CompBankAccount%", HttpUtility.HtmlEncode(bankAcct.AccountNo))

            ' Fills _sCRMNotes with at most three note lines for the consignment.
            GetCRMNotes(_typConsignment.ID, 3)
            stbBuilder.Replace("%CRMNotes%", HttpUtility.HtmlEncode(_sCRMNotes))

            _decExtraChargesTotal = 0
            ' Four fixed slots. With two extra charges, slots 1 and 2 are filled and summed, and
            ' the placeholders for slots 3 and 4 are cleared.
            iMaxExtraCharges = 4
            ' If the consignment has no extra-charge list, the exception is ignored and the slot
            ' placeholders stay in the text.
            Try
                With _typConsignment.ExtraChargeLines
                    For iChargeIndex As Integer = 0 To iMaxExtraCharges - 1
                        iExtraChargeCount = iChargeIndex + 1
                        If iChargeIndex > .Count - 1 Then
                            stbBuilder.Replace("%ExtraCharges.Description" & iExtraChargeCount & "%", "")
                            stbBuilder.Replace("%ExtraCharges.Total" & iExtraChargeCount & "%", "")
                        Else
                            sExtraChargeName = _typConsignment.ExtraChargeLines(iChargeIndex).Description
                            iDecAmount = _typConsignment.ExtraChargeLines(iChargeIndex).Total
                            _decExtraChargesTotal += iDecAmount
                            stbBuilder.Replace("%ExtraCharges.Description" & iExtraChargeCount & "%", HttpUtility.HtmlEncode(sExtraChargeName))
                            stbBuilder.Replace("%ExtraCharges.Total" & iExtraChargeCount & "%", _typConnection.mlpProcessor.FormatNumber(CDbl(iDecAmount), "Currency"))
                        End If
                    Next
                End With
            Catch ex As Exception

            End Try

            stbBuilder.Replace("%LinesTotal.TotalWeight%", HttpUtility.HtmlEncode(_decWgtTotal))
            stbBuilder.Replace("%LinesTotal.TotalCubic%", _typConnection.mlpProcessor.FormatNumber(Val(_decVolTotal), "Decimal"))
            ' Subtotal is the accumulated line totals minus GST minus extras. For example, 330 -
            ' 30 - 50 = 250.
            iDecAmount = _decCurTotal - _decGSTTotal - _decExtraChargesTotal

            stbBuilder.Replace("%SubTotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(iDecAmount), "Currency")))
            stbBuilder.Replace("%TotalExtraCharges%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_decExtraChargesTotal), "Currency")))
            stbBuilder.Replace("%TotalFuelLevy%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_decTotalFuelLevy), "Currency")))
            ' For example, 50 of extras with 20 of fuel levy gives 30 excluding fuel levy.
            iDecAmount = _decExtraChargesTotal - _decTotalFuelLevy
            stbBuilder.Replace("%ExtraChargesExclFuelLevy%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(iDecAmount), "Currency")))

            stbBuilder.Replace("%TotalGST%", _typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalTax), "Currency"))
            stbBuilder.Replace("%TotalAmount%", _typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalAmount), "Currency"))
            stbBuilder.Replace("%TotalAmountBeforeGST%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_typInvoice.TotalAmount - _typInvoice.TotalTax), "Currency")))

            sDetail = stbBuilder.ToString
            ' Set only after the whole block was built, so a failed attempt can be tried again on
            ' a later page.
            _bHasPrintedSummary = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sDetail
    End Function

    ''' <summary>
    ''' Reads the consignment's CRM notes and keeps up to iMaxLines non-blank lines that are not
    ''' system notes, joining them with line feeds into _sCRMNotes.
    ''' </summary>
    Public Sub GetCRMNotes(lConsignmentID As Long, iMaxLines As Integer)
        Dim sSQL As String = ""
        Dim dstNotes As DataSet
        Dim sNote As String = ""
        Dim iLineCount As Integer = 0

        _sCRMNotes = ""

        ' The ID is a Long, so only digits go into the SQL text.
        sSQL = "SELECT Detail from CRM_Notes where DocReferenceID = " & lConsignmentID
        dstNotes = _typConnection.dbcConnector.GetDataSet(sSQL)

        If _typConnection.dbcConnector.DatasetIsEmpty(dstNotes) = DBConnector.TrueFalseErrorType.False Then
            For iLineCount = 0 To dstNotes.Tables(0).Rows.Count - 1
                If Not IsDBNull(dstNotes.Tables(0).Rows(iLineCount).Item(0)) Then
                    ' Each non-null note is joined with a carriage return, so the split below can
                    ' break notes and their internal lines apart.
                    _sCRMNotes &= dstNotes.Tables(0).Rows(iLineCount).Item(0) & vbCr
                End If
            Next iLineCount
        End If

        'Get only the non 'system' notes i.e. no notes starting and ending with ****.....
        If _sCRMNotes > " " Then
            Dim arrNotes() As String = _sCRMNotes.Split(vbCr)
            _sCRMNotes = ""
            iLineCount = 0

            For Each sNote In arrNotes
                sNote.Replace(vbCr, "")
                sNote.Replace(vbLf, "")
                ' Trim removes any carriage returns and line feeds left at either end of the
                ' piece.
                sNote = sNote.Trim

                ' A note is left out only when it both starts and ends with "****". A note with
                ' the marker at one end only is kept.
                If sNote.StartsWith("****") = False Or sNote.EndsWith("****") = False Then
                    If sNote > " " Then
                        iLineCount += 1
                        _sCRMNotes &= sNote & vbLf
                        ' For example, with a limit of 3, the fourth qualifying note and
                        ' everything after it are dropped.
                        If iLineCount >= iMaxLines Then Exit For
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Renders the remittance block at the bottom of the body area, above the footer, whatever
    ''' height is currently used. It fills balances that GetSummaryDetails and the line footers have
    ''' already computed.
    ''' </summary>
    Public Function GetRemittanceDetails(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sRem As String = ""
        Try
            Dim stbBuilder As New System.Text.StringBuilder
            Dim iHeight As Integer
            Dim iWeek As Integer
            stbBuilder.Append(GetReportXML("RemittanceDetails", iSectionHeight))
            ' For example, 297 - 20 footer - 40 block = 237 for the block's top.
            iHeight = _dPageHeight - _iFooterHeight - iSectionHeight
            'If current length is less than last page height then all lines have been printed 
            If iAvailable < iSectionHeight Then
                iSectionHeight = 0
                _bMoreToCome = True
                Return sRem
            End If
            stbBuilder.Replace("%LineY11%", iHeight)
            stbBuilder.Replace("%LineY12%", iHeight + 2)
            stbBuilder.Replace("%LineY13%", iHeight + 8)
            stbBuilder.Replace("%LineY14%", iHeight + 13)
            stbBuilder.Replace("%LineY15%", iHeight + 18)
            stbBuilder.Replace("%LineY16%", iHeight + 14)

            ' Rounds up, as GetHeader does. For example, day 15 gives week 3.
            iWeek = _typInvoice.DateField1.DayOfYear \ 7
            If _typInvoice.DateField1.DayOfYear Mod 7 > 0 Then iWeek += 1

            stbBuilder.Replace("%PeriodEnd%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))
            stbBuilder.Replace("%NowDue%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decExistDue), "Currency"))
            stbBuilder.Replace("%Week%", HttpUtility.HtmlEncode(iWeek & "/" & _typInvoice.DateField1.Year))
            stbBuilder.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
            stbBuilder.Replace("%AccountNo%", HttpUtility.HtmlEncode(_typInvoice.CustCode))
            stbBuilder.Replace("%OverdueAmount%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decOverDue), "Currency"))
            stbBuilder.Replace("%WeekTrading%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(_decCurTotal), "Currency")))
            ' GST here is the sum accumulated from the printed lines, while the summary shows the
            ' invoice's own total tax.
            stbBuilder.Replace("%TotalGST%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decGSTTotal), "Currency"))
            ' For example, current 100 + existing 50 + overdue 25 = 175 due.
            stbBuilder.Replace("%TotalDue%", _typConnection.mlpProcessor.FormatNumber(CDbl(_decCurTotal + _decExistDue + _decOverDue), "Currency"))
            iHeight += iSectionHeight

            sRem = stbBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sRem
    End Function

    ''' <summary>
    ''' Looks up a template by section name in the shared cache and returns its markup, putting its
    ''' height in the ByRef argument. If the name is missing, the result is an empty string and the
    ''' caller's height is left as it was. Callers pass Integer variables, so a fractional height
    ''' comes back converted to a whole number.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Decimal) As String
        Dim sXML As String = ""
        Try
            Dim typFormat As ManageParameters.cls_Param

            typFormat = CType(_hstFormats(sReportName), ManageParameters.cls_Param)
            If typFormat IsNot Nothing Then
                sXML = typFormat.TextField4
                iSectionHeight = typFormat.NumField1
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sXML
    End Function

    ''' <summary>
    ''' Sums TransactionAmount over the debtor's open transactions (allocation period below 1) dated
    ''' up to dteTo, and from dteFrom when one is given. A positive lExistID leaves out that
    ''' invoice's own transactions. A NULL sum or an error gives 0.
    ''' </summary>
    Private Function GetDebtorTransactionAmount(ByVal dteFrom As Date, ByVal dteTo As Date, Optional ByVal lExistID As Long = 0) As Decimal
        Dim dAmt As Double
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT SUM(TransactionAmount) AS TotalAmount FROM [FMS_DebtorTransaction] "
            sSQL &= " WHERE [GLPeriodID_FullyPaid_Allocated] < 1 "
            sSQL &= " AND [TransactionDate] <= " & _typConnection.dbcConnector.Date2SQL(dteTo)
            sSQL &= " AND [DebtorID] = " & _typInvoice.CustID
            ' A date left as Nothing has year 1, which is how callers ask for no lower bound.
            If dteFrom.Year > 1 Then
                sSQL &= " AND [TransactionDate] >= " & _typConnection.dbcConnector.Date2SQL(dteFrom)
            End If
            Dim lTypeID As Long
            If lExistID > 0 Then
                ' The document-type ID for invoices is looked up so only this invoice's own
                ' transactions are excluded.
                lTypeID = _typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, ManageParameters.DocumentType.Invoice, ManageParameters.SearchParam_SortByTypes.ID)
                sSQL &= " AND ID NOT IN( SELECT ID FROM [FMS_DebtorTransaction] WHERE "
                sSQL &= " [DocumentReferenceID] = " & lExistID
                sSQL &= " AND [DocumentTypeID] = " & lTypeID
                sSQL &= " ) "
            End If

            Dim dstAmount As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstAmount)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    If Not IsDBNull(dstAmount.Tables(0).Rows(0).Item("TotalAmount")) Then
                        dAmt = CDbl(dstAmount.Tables(0).Rows(0).Item("TotalAmount"))
                    End If
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' The Double sum is returned as Decimal; it stays 0 when no row or a NULL came back.
        Return CDec(dAmt)
    End Function

    ''' <summary>
    ''' Returns the formatted rate of the first matching fuel levy charge (codes FL or
    ''' NEW_FUEL_LEVY) on the consignment, or an empty string when there is none.
    ''' </summary>
    Private Function GetFuelLevyPercent(ByVal DebtorID As Long, ByVal ChargeDate As Date, ByVal lConsignmentID As Long) As String
        Dim sReturn As String = ""

        Try
            Dim dstFLPercent As DataSet
            Dim sSQL As String = ""

            ' The ID is a Long, so only digits are concatenated into the query.
            sSQL = "SELECT RATE AS FuelLevyPercent FROM TMS_CONSIGNMENTEXTRACHARGES" & vbCrLf
            sSQL &= " INNER JOIN EXTRACHARGE ON EXTRACHARGE.ID = TMS_CONSIGNMENTEXTRACHARGES.CHARGEID " & vbCrLf
            sSQL &= " WHERE CONSIGNMENTID = " & lConsignmentID & " AND EXTRACHARGE.CODE IN ('FL','NEW_FUEL_LEVY')"

            With _typConnection.dbcConnector
                dstFLPercent = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dstFLPercent)
                    Case DBConnector.TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        ' When several charges match, only the first row's rate is used.
                        sReturn = CType(_typConnection.mlpProcessor.FormatNumber(CDbl(dstFLPercent.Tables(0).Rows(0).Item("FuelLevyPercent")), "Decimal"), String).ToString
                End Select
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sReturn
    End Function

End Class
