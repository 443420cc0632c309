' Builds a sales quote as a list of page strings from template sections stored in parameters, then
' previews it, prints it, saves it as a PDF, or, for batches, passes the combined pages to a
' single print job. The shared entry points create one instance per quote. The constructor loads
' the quote with its lines, extra charges, addresses, debtor and employee, and refreshes
' class-wide caches of templates, messages and translations. PrintDocument fills each page with
' the header, then as many line rows, customer product descriptions, notes and batch rows as fit,
' then extra charges and a footer, carrying its progress from page to page in instance counters
' and flags. Each section is a template whose %Name% placeholders are replaced with HTML-encoded
' values, and page numbers are filled in only after the page count is known.
Imports CommonLibrary
Imports CommonLibrary.clsCommonUtilities
Imports System.Drawing.Printing
Imports System.Web
Imports CommonLibrary.clsPrintingOption
Imports CommonLibrary.clsEmployee
Imports CommonLibrary.clsWarehouse
Imports CommonLibrary.clsCompanyInfo
Imports CommonLibrary.clsSalesOrder_Quote
Imports CommonLibrary.clsSalesOrderLine_Quote
Imports CommonLibrary.clsSalesOrderExtraCharge_Quote

''' <summary>
''' The pagination counters and flags start at zero only when an instance is constructed, and
''' PrintDocument never resets them. Each document therefore needs a fresh instance, which is what
''' every shared entry point here does.
''' </summary>
Public Class clsSalesQuotePrint
    Implements IDisposable

    '=======================================================================================================

    Private Shared _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Maps a ProductID to its customer product code and description for the quote being printed.
    ''' LoadCustomerProductDescription rebuilds it, and because it is shared it keeps the latest
    ''' quote's rows between instances.
    ''' </summary>
    Private Shared _hstCustProdDesc As New Hashtable
    ''' <summary>
    ''' Holds the newest LastUpdated value among the loaded format rows. The constructor passes it
    ''' to IsUpdatedSince to decide whether the cached templates are stale and must be reloaded.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' The first row's TextField4 fills %InvMessage% in the footer. When the dataset is empty or
    ''' failed to load, that placeholder is blanked.
    ''' </summary>
    Private Shared _dtsMessages As DataSet
    ''' <summary>
    ''' The first row's TextField4 fills %GenericLineMessage% in the footer, the same way the
    ''' invoice message fills %InvMessage%.
    ''' </summary>
    Private Shared _dtsGenericMessages As DataSet
    Private Shared _lCurrentLanguageID As Object
    Private Shared _sReprint As String
    Private Shared _sDocumentTitle As String
    Private Shared _lCreditNoteTypeID As Long
    Private Shared _sCreditNo As String
    Private Shared _sSalesQuote As String
    Private Shared _sIntOrderNo As String
    Private Shared _sInvoiceRef As String
    ''' <summary>
    ''' The height budget for every page, shared by all instances. A header template with a positive
    ''' NumField2 overwrites it. Nothing here sets it back, so the overwritten value also applies to
    ''' later documents.
    ''' </summary>
    Private Shared _dPageHeight As Double = 297
    ''' <summary>
    ''' Caches tax parameters by TaxID, so GetLines fetches each tax code only once. The constructor
    ''' replaces it with an empty table whenever it reloads the shared caches.
    ''' </summary>
    Private Shared _hstTax As Hashtable

    ''' <summary>
    ''' Collects the text of the page being built. PrintDocument moves it into _sPages when the next
    ''' page starts, and again after its loop ends.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    Private _sPages() As String
    ''' <summary>
    ''' Counts the pages started so far. Zero means no page has been begun yet, so on its first pass
    ''' PrintDocument has no finished page to store.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index of the quote line being printed. GetLines uses this field as its For loop variable, so
    ''' a line cut by a page break resumes on the next page. After all lines are done the field sits
    ''' one past the last index, and later pages then skip the line loop entirely.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Position within the current line's batch details, kept across pages and set back to zero
    ''' once that line's batches are finished.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Position in the extra charges list, kept across pages and set back to zero once every charge
    ''' has been placed.
    ''' </summary>
    Private _iExtraChargesLineCounter As Integer
    ''' <summary>
    ''' A section builder sets this when something did not fit on the page. It keeps the
    ''' PrintDocument loop going for another page, and it makes the footer print the continuation
    ''' text instead of totals.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' True while the current line's detail row is already on an earlier page and only its customer
    ''' product description, notes or batch rows remain to be printed.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set when the continued line's customer product description itself did not fit. GetLines then
    ''' prints that description first on the next page, even though the detail row is skipped there.
    ''' </summary>
    Private _bCustProdDescDue As Boolean
    ''' <summary>
    ''' Running height of the current page. It is the header height plus the heights of the line and
    ''' extra charge sections added so far, and it is the starting Y position for rows placed below
    ''' them.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typCustAddress As New cls_Address
    Private _typDestAddress As New cls_Address
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _sTerms As String
    Private _typDebtor As New cls_Debtor
    ''' <summary>
    ''' Note text of the current line that still has to be printed on a later page. It is cleared as
    ''' soon as a note block starts laying out.
    ''' </summary>
    Private _sRemainingNotes As String
    ''' <summary>
    ''' The date used for %DateWanted%: the delivery date, or the despatch date when no delivery
    ''' date is set.
    ''' </summary>
    Private _dteDateWanted As Date
    Private _typSalesOrder As cls_SalesOrder
    Private _typEmployee As cls_Employee
    ''' <summary>
    ''' Translated continuation text that replaces every total placeholder in the footer of each
    ''' page except the last.
    ''' </summary>
    Private _sContinue As String = ""

    '=======================================================================================================

    Public ReadOnly Property Images As Hashtable
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        Get
            ' Holds images gathered from the page text by PrintDocument. PrintBatchQuote merges
            ' these from every quote so that a single print job can draw all of them.
            Return _hstImages
        End Get
    End Property

    '=======================================================================================================

    Public Shared Sub PrintQuote(lQuoteID As Long, typConnection As clsConnectionVars, Optional typSalesOrderQuote As cls_SalesOrder = Nothing, Optional pstPrinterSettings As PrinterSettings = Nothing, _
                                 Optional sPdfOutputFolder As String = "", Optional sFilename As String = "")
        '=================================================================================================

        ' Purpose	: Prints or previews the quote, or saves it as a PDF.

        ' Params	: lQuoteID
        '         : typConnection
        ' Returns	: Nothing

        ' Date		: 07/08/08

        '=================================================================================================
        Dim prtQuote As clsSalesQuotePrint

        Try

            ' A quote object supplied by the caller is used instead of loading the quote from the
            ' database. The constructor works on a clone of it.
            prtQuote = New clsSalesQuotePrint(lQuoteID, typConnection, typSalesOrderQuote)
            ' Any non-empty folder switches the output to PDF. The folder and file name are joined
            ' exactly as given, with no separator added between them.
            If sPdfOutputFolder = "" Then
                ' With printer settings, PrintDocument prints straight to that printer. Without
                ' them it opens the preview, because bPreview is True.
                prtQuote.PrintDocument(True, typConnection, pstPrinterSettings)
            Else
                ' A PDF path takes precedence over bPreview inside PrintDocument, so this call
                ' only writes the file.
                prtQuote.PrintDocument(True, typConnection,, sPdfOutputFolder & sFilename)
            End If
            prtQuote.Dispose()
            prtQuote = Nothing

        Catch excError As Exception

            ' Failures are reported through the connection's handler and not rethrown, so callers
            ' carry on after an error.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------

    Public Shared Sub PrintBatchQuote(lQuoteIDs() As Long, prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars)
        '=================================================================================================

        ' Purpose	: Prints a batch of quotes.

        ' Params	: lQuoteIDs
        '         : prgProgress
        '         : lblProgress
        '         : typConnection
        ' Returns	: Nothing

        ' Date		: 09/09/08

        '=================================================================================================
        Dim prtQuote As clsSalesQuotePrint = Nothing
        Dim iQuoteCtr As Integer
        Dim iLastPage As Integer
        Dim sCurrDocument() As String
        Dim iLoop As Integer
        Dim hstImages As New Hashtable
        ' Starts as an empty array, so the first resize below gives it exactly the first quote's
        ' page count.
        Dim sPages() As String = New String() {}

        Try
            ' Each quote advances the bar by one, so its maximum is the number of quote IDs.
            prgProgress.Value = 0
            prgProgress.Maximum = lQuoteIDs.Length
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & lQuoteIDs.Length

            For iQuoteCtr = 0 To lQuoteIDs.Length - 1
                ' A new instance is needed for each quote because the line, batch and charge
                ' counters live on the instance.
                prtQuote = New clsSalesQuotePrint(lQuoteIDs(iQuoteCtr), typConnection)
                ' With bPreview False and neither printer settings nor a PDF path, PrintDocument
                ' only builds and returns the pages, though it still marks each quote as printed.
                sCurrDocument = prtQuote.PrintDocument(False, typConnection)
                For Each entImage As DictionaryEntry In prtQuote.Images
                    ' Images from every quote are gathered into one table. When two quotes share a
                    ' key, the later quote's value replaces the earlier one.
                    hstImages(entImage.Key) = entImage.Value
                Next entImage

                ' Reallocate memory to the page array to handle concaternation of
                ' next batch of pages.
                iLastPage = sPages.Length
                ' The new upper bound is the old length plus the new page count minus one. For
                ' example, 3 existing pages plus a 2-page quote gives an upper bound of 4, which
                ' is 5 slots, and the copy below fills indexes 3 and 4.
                ReDim Preserve sPages(sPages.Length + (sCurrDocument.Length - 1))

                ' Append the current pages to the end of the existing pages array.
                For iLoop = 0 To sCurrDocument.Length - 1
                    sPages(iLastPage + iLoop) = sCurrDocument(iLoop)
                Next iLoop

                prgProgress.Increment(1)
                lblProgress.Text = iQuoteCtr + 1 & " / " & lQuoteIDs.Length
                ' Lets the form repaint the progress bar and label between quotes while this loop
                ' holds the UI thread.
                Application.DoEvents()
            Next iQuoteCtr
            ' Forces the bar to full once the loop completes.
            prgProgress.Value = prgProgress.Maximum

            ' When no quote produced any pages, no print job is started.
            If sPages.Length > 0 Then
                Dim prvPreview As New Print_Preview.PrintPreview(False)
                ' All quotes go to the printer as one job using the merged image table. Each
                ' quote's own page numbering is kept, because PrintDocument already replaced those
                ' placeholders.
                prvPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If

            ' Only the instance still held after the loop, the last quote's, is disposed here.
            If prtQuote IsNot Nothing Then
                prtQuote.Dispose()
            End If
            prtQuote = Nothing

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------

    Public Shared Function PrintQuoteToPDF(lQuoteID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As clsConnectionVars, _
                                        Optional typSalesOrderQuote As cls_SalesOrder = Nothing) As Boolean
        '=================================================================================================

        ' Purpose	: Saves the quote as a PDF.

        ' Params	: lQuoteID
        '         : sPdfOutputFolder
        '         : sFilename
        '         : typConnection
        ' Returns	: True if pages were produced.

        ' Date		: 07/08/08

        '=================================================================================================
        Dim prtQuote As clsSalesQuotePrint

        Try
            prtQuote = New clsSalesQuotePrint(lQuoteID, typConnection, typSalesOrderQuote)
            ' Returns True only when at least one page was built. If an exception is handled, the
            ' function keeps its default value of False.
            If prtQuote.PrintDocument(True, typConnection, Nothing, sPdfOutputFolder & sFilename).Length > 0 Then
                PrintQuoteToPDF = True
            End If
            ' Disposing also clears the shared format table, so the next quote reloads its
            ' templates.
            prtQuote.Dispose()

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

    '-------------------------------------------------------------------------------------------------

    Private Sub LoadFormats(typConnection As clsConnectionVars)
        '=================================================================================================

        ' Purpose	: To load the quote print formats.

        ' Params	: typConnection
        ' Returns	: Nothing

        ' Date		: 27/08/10

        '=================================================================================================

        Dim iCount As Integer
        Dim dtsFormats As DataSet
        Dim prmFormat As ManageParameters.cls_Param

        Try

            ' Reads every SALES_QUOTE_PRINT_FORMAT row. Each row is one named section template,
            ' with its text in TextField4, its height in NumField1 and, for the header, a page
            ' height in NumField2.
            dtsFormats = typConnection.prmParameters.GetParamDataset("SALES_QUOTE_PRINT_FORMAT", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
                ' An empty result leaves the existing table in place, or leaves it as Nothing, so
                ' GetReportXML then finds no sections.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' A new table replaces the old one, so sections removed from the parameters no
                    ' longer appear in the print.
                    _hstPrintFormats = New Hashtable
                    For iCount = 0 To dtsFormats.Tables(0).Rows.Count - 1
                        prmFormat = typConnection.prmParameters.PopulateParam(dtsFormats, iCount)
                        ' Keyed by the row's Code column, which is what GetReportXML looks up with
                        ' names such as DocumentHeader or LineDetail. A duplicate code keeps the
                        ' last row read.
                        _hstPrintFormats.Item(dtsFormats.Tables(0).Rows(iCount)("Code")) = prmFormat
                    Next iCount
                    ' Sorts a view by LastUpdated descending and takes its first row, which is the
                    ' newest change among all sections. IsUpdatedSince compares against this value
                    ' on later constructions.
                    _dteLastUpdated = New DataView(dtsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}.Item(0)("LastUpdated")
                Case DBConnector.TrueFalseErrorType.Error
                    ' A dataset error is reported, and the previous shared table is kept.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Sub

    '=======================================================================================================

    Public Sub New(lQuoteID As Long, typConnection As clsConnectionVars, Optional typSalesOrderQuote As cls_SalesOrder = Nothing)
        '=================================================================================================

        ' Purpose	: On load. Loads customer and address objects.

        ' Params	: lQuoteID
        '         : typConnection
        '         : typSalesOrderQuote
        ' Returns	: Nothing

        ' Date		: 27/08/10

        '=================================================================================================

        Try

            If typSalesOrderQuote Is Nothing Then
                ' Loads the quote header from the database, then attaches its lines and its extra
                ' charges, which the pagination methods read from this same object.
                _typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lQuoteID, typConnection, False)
                _typSalesOrder.SalesOrderLines = clsSalesOrderLine_Quote.GetSalesOrderLines(lQuoteID, typConnection)
                clsSalesOrderExtraCharge_Quote.GetSalesOrderExtraCharges(_typSalesOrder, typConnection)
            Else
                ' A quote supplied by the caller already carries its lines and charges, so no
                ' further loading is done.
                _typSalesOrder = typSalesOrderQuote.Clone(typConnection)
            End If

            ' The employee name later fills %CounterStaff% in the footer.
            _typEmployee = clsEmployee.GetEmployee(_typSalesOrder.EmployeeID, typConnection)
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            ' Fills the instance's customer address from the customer's postal address. GetHeader
            ' replaces it with the prospect's address when the quote belongs to a prospect.
            clsAddress.GetAddress(typConnection, _typSalesOrder.Customer.PostalAddressID, _typCustAddress)
            clsAddress.GetAddress(typConnection, _typSalesOrder.DestinationAddressID, _typDestAddress)

            _typDebtor = clsDebtor.GetDebtor(_typSalesOrder.CustomerID, typConnection, True, False)
            ' Looks up the description of the debtor's trading terms by ID, for %Terms% in the
            ' footer.
            _sTerms = typConnection.prmParameters.GetParamID("TRADING_TERMS", ManageParameters.SearchParam_Types.ID, _typDebtor.TermsID, ManageParameters.SearchParam_SortByTypes.Description)

            _dteDateWanted = _typSalesOrder.DeliveryDate
            ' A Date that was never set has year 1, so a quote without a delivery date shows its
            ' despatch date as the date wanted.
            If _dteDateWanted.Year = 1 Then
                _dteDateWanted = _typSalesOrder.DespatchDate
            End If

            ' The shared caches are filled on first use, or when the language check fails.
            ' Otherwise only the templates are refreshed, and only if their parameters changed.
            If _hstPrintFormats Is Nothing _
            Or (_lCurrentLanguageID <> Mod_GlobalVariables.sysInfo.CurrentLanguageID) Then

                LoadFormats(typConnection)

                'Get the special invoice message, if any.
                _dtsMessages = typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                ' Only an error is acted on. An empty message dataset simply makes GetFooter blank
                ' %InvMessage%.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.False
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

                'Get the generic line message, if there is one.
                _dtsGenericMessages = typConnection.prmParameters.GetParamDataset("GENERIC_LINE_MESSAGE", True, True)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.False
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

                ' Load Translations
                _sReprint = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Reprint", ManageParameters.SearchParam_SortByTypes.Description)
                _sDocumentTitle = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Quotation", ManageParameters.SearchParam_SortByTypes.Description)
                _sCreditNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Credit No", ManageParameters.SearchParam_SortByTypes.Description)
                _sSalesQuote = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "SALES_QUOTE", ManageParameters.SearchParam_SortByTypes.Description)
                _sIntOrderNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Int. Order No", ManageParameters.SearchParam_SortByTypes.Description)
                _sInvoiceRef = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Invoice Ref", ManageParameters.SearchParam_SortByTypes.Description)
                _sContinue = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "(Cont.)", ManageParameters.SearchParam_SortByTypes.Description)
                ' Tax parameters are cached again from an empty table whenever the shared caches
                ' are rebuilt.
                _hstTax = New Hashtable
            Else
                ' Reloads only the templates when any format row changed after the newest
                ' LastUpdated seen. Messages and translations keep their cached values.
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_QUOTE_PRINT_FORMAT", typConnection) Then
                    LoadFormats(typConnection)
                End If
            End If

            ' Zero means the value is not loaded yet. Because the field is shared, the lookup runs
            ' once per process unless it returns zero.
            If _lCreditNoteTypeID = 0 Then
                _lCreditNoteTypeID = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 2, ManageParameters.SearchParam_SortByTypes.ID))
            End If

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Sub

    '=======================================================================================================

    Private Function PrintDocument(bPreview As Boolean, typConnection As clsConnectionVars, _
                                   Optional pstPrinterSettings As PrinterSettings = Nothing, _
                                   Optional sPDFPath As String = "") As String()
        '=================================================================================================

        ' Purpose	: Builds the pages and prints, previews or saves them.

        ' Params	: bPreview
        ' Returns	: The pages of the document.

        ' Date		: 07/08/08

        '=================================================================================================
        Dim sPage As String = ""
        Dim iFooterHeight As Integer
        Dim iHeaderHeight As Integer
        Dim iLinesHeight As Integer
        Dim iPage As Integer

        Try

            ' Starts with an empty page array. Each finished page is appended by growing the array
            ' by one slot.
            _sPages = New String() {}
            ' The header is built once and copied onto every page, so its placeholders must not
            ' depend on the page being built.
            sPage = GetHeader(iHeaderHeight, typConnection)
            ' Called before the loop only to learn the footer height, which is then reserved on
            ' every page. The text it returns is discarded.
            GetFooter(iFooterHeight, typConnection)
            _bMoreToCome = True

            ' go through the collection and write
            While _bMoreToCome
                ' Cleared at the start of each pass. It is True again at the bottom of the loop
                ' only if GetLines or GetExtraCharges ran out of room on this page.
                _bMoreToCome = False

                ' Stores the previous pass's page before starting a new one. The first pass skips
                ' this because no page exists yet.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                ' Increment the page number and create a new stringbuilder object
                ' to hold the new page contents.
                _iPageNumber += 1
                _stbCurrentPage.Append(sPage)
                ' Content below the header starts at the header's height, and GetLines and
                ' GetExtraCharges use that height as the Y position of their first row.
                _iCurrPageHeight += iHeaderHeight

                ' Get the page lines.
                iLinesHeight = 0
                ' The space left for lines is the page height minus what is used minus the footer.
                ' For example, 297 - 60 - 40 gives 197, and GetLines returns in iLinesHeight how
                ' much of that it used.
                _stbCurrentPage.Append(GetLines(_dPageHeight - _iCurrPageHeight - iFooterHeight, iLinesHeight, typConnection))
                _iCurrPageHeight += iLinesHeight

                ' Get the page extra charges.
                iLinesHeight = 0
                ' Extra charges get whatever space the lines left. GetExtraCharges adds nothing
                ' while lines are still pending, so charges start only after the last line is
                ' placed.
                _stbCurrentPage.Append(GetExtraCharges(_dPageHeight - _iCurrPageHeight - iFooterHeight, iLinesHeight, typConnection))
                _iCurrPageHeight += iLinesHeight

                ' Append the page footer.
                iLinesHeight = 0
                ' The footer is built again for each page because its total placeholders depend on
                ' whether more pages follow.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While

            ' The loop leaves the last page in the builder, so it is appended here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Update the page numbers.
            For iPage = 0 To _sPages.Length - 1
                ' Page numbers are filled only now because the total is unknown until every page
                ' exists. For a three-page quote, the pages read 1, 2 and 3, each with %NumPages%
                ' set to 3.
                _stbCurrentPage = New Text.StringBuilder(_sPages(iPage))
                _stbCurrentPage.Replace("%PageNo%", iPage + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iPage) = _stbCurrentPage.ToString
            Next iPage

            ' Get printing images
            For Each sPageText As String In _sPages
                ' Images referenced in each page's text are collected into _hstImages for
                ' whichever output method runs below.
                clsPrinting.GetPrintingImages(sPageText, _hstImages, typConnection)
            Next
            ' Marks the quote as printed, so a later print of it shows the reprint caption. The
            ' current header was already built from the flag's earlier value.
            clsSalesOrder_Quote.UpdateOrderPrintedFlag(_typSalesOrder.ID, DBConnector.YesNoType.Yes, typConnection)

            Dim prvPreview As New Print_Preview.PrintPreview(False)
            ' Error suppression is a shared setting of the preview class, and this method never
            ' sets it back to False.
            If typConnection.chlHandler.SuppressMessages Then
                ' Dont display error messages.
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            ' Either print or preview the order.
            If sPDFPath <> "" Then
                ' A PDF path takes precedence over both preview and printing.
                prvPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf bPreview And pstPrinterSettings Is Nothing Then
                ' Super users get the preview in editing mode.
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    prvPreview.EditingMode = True
                End If

                ' Loads this quote's printing options and passes them to the preview.
                Dim typPrintingOption As Print_Preview.PrintingOptions = clsPrintingOption.GetSalesOrderQuotePrintingOption(_typSalesOrder.ID, typConnection, Nothing)

                prvPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOption)
            ElseIf pstPrinterSettings IsNot Nothing Then
                ' When bPreview is False and there are neither printer settings nor a PDF path, no
                ' output branch runs and the pages are only returned to the caller.
                prvPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
            End If

            ' The preview class reports failures through a shared exception, which is passed to
            ' the handler and then cleared so that a later document does not report it again.
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        ' Returns whatever pages were built, even when an exception cut the process short. Those
        ' pages can be fewer or partly filled.
        Return _sPages

    End Function

    '-------------------------------------------------------------------------------------------------

    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        '=================================================================================================

        ' Purpose	: Builds the document header.

        ' Params	: iSectionHeight 
        ' Returns	: The header content.

        ' Date		: 27/08/10

        '=================================================================================================

        Dim sReturn As String = ""
        Dim sPage As New Text.StringBuilder
        Dim sCustDetails As String = ""
        Dim sDelDetails As String = ""
        Dim sOperAddress As String = ""
        Dim sCompanyDetails As String = ""
        Dim typWarehouse As New cls_WMS_Warehouse
        Dim typEmail As New cls_Email
        Dim dteDateTime As Date
        Dim iPageHeight As Integer = 0

        Try

            ' The header template also supplies the page height through its NumField2, passed back
            ' in iPageHeight. Zero means the template does not set one.
            sPage.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection, iPageHeight))
            If iPageHeight > 0 Then
                _dPageHeight = iPageHeight
            End If

            sPage.Replace("%DocumentTitle%", HttpUtility.HtmlEncode(_sDocumentTitle))
            ' The reprint caption shows only when the quote was already marked as printed before
            ' this print.
            If _typSalesOrder.OrderPrinted = DBConnector.YesNoType.Yes Then
                sPage.Replace("%Reprint%", _sReprint)
            Else
                sPage.Replace("%Reprint%", "")
            End If

            ' Format the Company Address.
            With _typCompanyInfo

                ' Format the Company Details address.
                With .PostalAddress
                    ' Addresses are formatted as the street line, a newline, then suburb, state
                    ' code and postcode separated by spaces, for example "Main St", newline, "Town
                    ' ST 1234".
                    sCompanyDetails = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With

                ' Format the Hdr address.
                With .OperationAddress
                    sOperAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End With

            ' Format the Cust address.
            With _typCustAddress
                sCustDetails = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            ' Format the Del address.
            With _typDestAddress
                sDelDetails = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            sPage.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            sPage.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            sPage.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompanyDetails))
            sPage.Replace("%OperationalAddress%", HttpUtility.HtmlEncode(sOperAddress))
            ' %PostalAddress% is filled from the same company postal address string as
            ' %CompanyDetails%.
            sPage.Replace("%PostalAddress%", HttpUtility.HtmlEncode(sCompanyDetails))
            sPage.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            sPage.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            sPage.Replace("%WebAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            sPage.Replace("%EmailAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))

            ' A quote for a prospect reloads _typCustAddress with the prospect's postal address
            ' and takes the number, name and contact from the prospect. Otherwise the customer and
            ' debtor values are used.
            If _typSalesOrder.ProspectID > 0 Then
                ' We have a prospect, amend the Customer No, Name and address fields.
                clsAddress.GetAddress(typConnection, _typSalesOrder.Prospect.PostalAddressID, _typCustAddress)
                With _typCustAddress
                    sCustDetails = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                sPage.Replace("%CustNo%", HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectNo))
                sPage.Replace("%CustName%", HttpUtility.HtmlEncode(_typSalesOrder.Prospect.ProspectName))
                sPage.Replace("%CustDetails%", HttpUtility.HtmlEncode(sCustDetails))
                sPage.Replace("%Contact%", HttpUtility.HtmlEncode(_typSalesOrder.Prospect.PostalContactPerson))
            Else
                sPage.Replace("%CustNo%", HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))
                sPage.Replace("%CustName%", HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorName))
                sPage.Replace("%CustDetails%", HttpUtility.HtmlEncode(sCustDetails))
                sPage.Replace("%Contact%", HttpUtility.HtmlEncode(_typDebtor.PostalContactPerson))
            End If

            sPage.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sSalesQuote))
            sPage.Replace("%OrderLabel%", HttpUtility.HtmlEncode(_sIntOrderNo))
            sPage.Replace("%QuoteNo%", HttpUtility.HtmlEncode(_typSalesOrder.OrderNo))

            sPage.Replace("%DelName%", HttpUtility.HtmlEncode(_typSalesOrder.DestinationName))
            sPage.Replace("%DelDetails%", HttpUtility.HtmlEncode(sDelDetails))

            ' %PrintDate% shows the order date, in the same short format as %OrderDate%.
            sPage.Replace("%PrintDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))

            ' Populate the referenece details.
            sPage.Replace("%Reference%", HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))

            ' Populate the origin details.
            sPage.Replace("%CustRef%", HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))
            sPage.Replace("%ConsignRef%", HttpUtility.HtmlEncode(_typSalesOrder.ConsignmentReference))
            sPage.Replace("%OrderDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))
            sPage.Replace("%DelDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.DeliveryDate, "DATE_Short")))
            sPage.Replace("%DateWanted%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_dteDateWanted, "DATE_Short")))
            sPage.Replace("%DeliveryContact%", HttpUtility.HtmlEncode(_typSalesOrder.DestinationContactName))
            sPage.Replace("%DeliveryPhone%", HttpUtility.HtmlEncode(_typSalesOrder.DestinationTelephoneNo))
            ' The delivery email is the debtor's default email address, not an address taken from
            ' the quote's destination.
            typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, _typDebtor.ID, typConnection)
            sPage.Replace("%DeliveryEmail%", HttpUtility.HtmlEncode(typEmail.EmailAddress))

            ' Fetches the quote's warehouse for its code and description.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, _typSalesOrder.WarehouseID, False, False)
            sPage.Replace("%WarehouseCode%", HttpUtility.HtmlEncode(typWarehouse.Code))
            sPage.Replace("%WarehouseDesc%", HttpUtility.HtmlEncode(typWarehouse.Description))

            sPage.Replace("%Instructions%", HttpUtility.HtmlEncode(_typSalesOrder.Instructions))

            sPage.Replace("%AccountCode%", HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))
            dteDateTime = _typSalesOrder.LastUpdated
            ' %PrintTime% shows the quote's LastUpdated time in 12-hour format, for example 02:30
            ' PM.
            sPage.Replace("%PrintTime%", HttpUtility.HtmlEncode(Format(dteDateTime, "hh:mm tt")))

            sReturn = sPage.ToString

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        ' If an exception occurs, the header is returned as an empty string, and PrintDocument
        ' still uses it as the top of every page.
        Return sReturn

    End Function

    '-------------------------------------------------------------------------------------------------

    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        '=================================================================================================

        ' Purpose	: Builds the document footer.

        ' Params	: iSectionHeight
        ' Returns	: The footer content.

        ' Date		: 07/08/08

        '=================================================================================================

        Dim sReturn As String = ""
        Dim sPage As New Text.StringBuilder
        Dim sSalesman As String = ""
        Dim oUser As ICS_Security.cls_User

        Try

            If _bMoreToCome Then
                sPage.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection, 0))
            Else
                sPage.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection, 0))
            End If

            ' Retrieve the special invoice message, if any.
            If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.False Then
                sPage.Replace("%InvMessage%", HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                sPage.Replace("%InvMessage%", "")
            End If

            sPage.Replace("%Terms%", HttpUtility.HtmlEncode(_sTerms))

            ' Do totals.
            If _bMoreToCome Then
                ' Every page except the last shows the continuation text in all total fields,
                ' because _bMoreToCome is still True when that page's footer is built.
                sPage.Replace("%SubTotal%", HttpUtility.HtmlEncode(_sContinue))
                sPage.Replace("%SubTotalIncExtras%", HttpUtility.HtmlEncode(_sContinue))
                sPage.Replace("%TotalExtras%", HttpUtility.HtmlEncode(_sContinue))
                sPage.Replace("%TotalTax%", HttpUtility.HtmlEncode(_sContinue))
                sPage.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_sContinue))
            Else
                sPage.Replace("%SubTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal, "Currency")))
                ' Subtotal including extras adds the extra charges to the subtotal. For example,
                ' 100.00 plus 15.00 gives 115.00.
                sPage.Replace("%SubTotalIncExtras%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal + _typSalesOrder.TotalExtraCharges, "Currency")))
                sPage.Replace("%TotalExtras%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalExtraCharges, "Currency")))
                sPage.Replace("%TotalTax%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.Tax, "Currency")))
                sPage.Replace("%TotalAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount, "Currency")))
            End If

            sPage.Replace("%Instructions%", HttpUtility.HtmlEncode(_typSalesOrder.Instructions))

            sPage.Replace("%QuoteNo%", HttpUtility.HtmlEncode(_typSalesOrder.OrderNo))

            sPage.Replace("%AccountCode%", HttpUtility.HtmlEncode(_typSalesOrder.Customer.DebtorNo))

            ' Get the salesman for the customer
            sSalesman = typConnection.prmParameters.GetParamID("SALESMAN",
                                                               ManageParameters.SearchParam_Types.ID,
                                                               _typSalesOrder.SalesmanID,
                                                               ManageParameters.SearchParam_SortByTypes.Description)
            sPage.Replace("%SalesmanName%", HttpUtility.HtmlEncode(sSalesman))
            sPage.Replace("%CounterStaff%", HttpUtility.HtmlEncode(_typEmployee.Name))

            ' Looks up the user who entered the quote by EnteredByID, for %EnteredBy%.
            oUser = ICS_Security.clsUser.GetUser(_typSalesOrder.EnteredByID)
            sPage.Replace("%EnteredBy%", HttpUtility.HtmlEncode(oUser.Name))

            ' Retrieve the generic line message, if any.
            If typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = DBConnector.TrueFalseErrorType.False Then
                sPage.Replace("%GenericLineMessage%", HttpUtility.HtmlEncode(_dtsGenericMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                sPage.Replace("%GenericLineMessage%", "")
            End If

            sReturn = sPage.ToString

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    '-------------------------------------------------------------------------------------------------

    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        '=================================================================================================

        ' Purpose	: Getting the lines for the quote.

        ' Params	: iAvailable, iSectionHeight
        Dim sReturn As String = ""
        Dim sPage As New Text.StringBuilder
        Dim iLineHeight As Integer
        Dim sNotes As String = ""
        Dim sIPage As String = ""
        Dim sIPageNotes As String = ""
        Dim iCustProdHeight As Integer
        Dim iBatchHeight As Integer
        Dim iHeight As Integer
        Dim sExciseCode As String = ""
        Dim prmTax As ManageParameters.cls_Param
        Dim dWidth As Double
        Dim dNoteHeight As Double
        Dim dYCoord As Double
        Dim iCharsCtr As Integer
        Dim sngSize As New SizeF
        Dim iNoteHeight As Integer
        Dim fFont As Font = Nothing
        Dim prsSystem As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Dim optUnitPrice As Decimal
        Dim optPricePreDiscount As Decimal
        Dim optUnitTax As Decimal
        Dim lineProduct As New cls_Product
        Dim prtGraph As DevExpress.XtraPrinting.BrickGraphics

        Try
            ' iHeight tracks the absolute Y position on the page for each row's %LineY1%. It
            ' starts below whatever is already placed.
            iHeight = _iCurrPageHeight
            ' Reads the detail row and notes row templates with their heights. The notes height is
            ' the height of the first note row.
            sIPage = GetReportXML("LineDetail", iLineHeight, typConnection)
            sIPageNotes = GetReportXML("LineNotes", iNoteHeight, typConnection)

            ' A printing system is created only to measure wrapped note text in millimetres. It
            ' and the font are disposed in the Finally block.
            prsSystem = New DevExpress.XtraPrinting.PrintingSystem()
            prtGraph = prsSystem.Graph
            prtGraph.PageUnit = GraphicsUnit.Millimeter

            fFont = New Font("Arial", 10, FontStyle.Regular)

            ' The loop variable is the _iLineCounter field, so a page break leaves it on the
            ' unfinished line and the next call starts from there.
            For _iLineCounter = _iLineCounter To _typSalesOrder.SalesOrderLines.Length - 1
                ' Checked on every pass, including continued lines, so at least one detail-row
                ' height must be free before any part of a line is placed.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' dont update if the last line was continued
                If _bLineContinued = False Then

                    sPage.Append(sIPage)
                    With _typSalesOrder.SalesOrderLines(_iLineCounter)

                        ' Fetches each tax parameter once and reuses it from the shared cache for
                        ' later lines and later quotes.
                        If _hstTax(.TaxID) Is Nothing Then
                            prmTax = typConnection.prmParameters.GetParamClass("TAX", .TaxID)
                            _hstTax(.TaxID) = prmTax
                        Else
                            prmTax = _hstTax(.TaxID)
                        End If

                        lineProduct = clsProduct.GetProduct(typConnection, .ProductID, False, True)
                        ' Each placeholder is replaced in the whole builder. Earlier rows no
                        ' longer contain these placeholders, so only the row just appended
                        ' changes.
                        sPage.Replace("%LineY1%", iHeight)
                        sPage.Replace("%LineNo%", HttpUtility.HtmlEncode(.LineNumber))
                        sPage.Replace("%Product%", HttpUtility.HtmlEncode(._ProductCode))
                        sPage.Replace("%Description%", HttpUtility.HtmlEncode(._ProductDesc))
                        sPage.Replace("%ProductShortDesc%", HttpUtility.HtmlEncode(lineProduct.ShortDescription))

                        sPage.Replace("%UOM%", HttpUtility.HtmlEncode(._ProductUOMCode))
                        ' Quantities use the number format named by SALES_INV_QTY, falling back to
                        ' Currency.
                        sPage.Replace("%QtyOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyOrdered, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        sPage.Replace("%PackQty%", HttpUtility.HtmlEncode(._PackSize))
                        sPage.Replace("%QtySupplied%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyShipped, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        sPage.Replace("%QtyBackOrd%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.BackOrderQty, clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        sPage.Replace("%UnitPrice%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.UnitPrice, "Currency")))
                        If .QtyOrdered <> 0 Then
                            ' The discounted unit price is the line extension divided by the
                            ' quantity ordered. For example, 90.00 over 3 units gives 30.00. With
                            ' a zero quantity the field is blanked to avoid dividing by zero.
                            sPage.Replace("%UnitDiscPrice%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineExtension / .QtyOrdered, "Currency")))
                        Else
                            sPage.Replace("%UnitDiscPrice%", "")
                        End If
                        If .DiscountAmount = 0 Then
                            sPage.Replace("%Discount%", "")
                        Else
                            sPage.Replace("%Discount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.DiscountAmount, "Currency")))
                        End If
                        sPage.Replace("%SystemPrice%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.SystemPrice, "Currency")))

                        ' Rounded to two places before the zero test, so a percentage that rounds
                        ' to 0.00 prints as blank.
                        optUnitPrice = Mod_GlobalVariables.gcmlFunction.RoundNumber(.UnitPriceDiscPerc, 2)
                        If optUnitPrice = 0 Then
                            sPage.Replace("%DiscountPct%", "")
                        Else
                            sPage.Replace("%DiscountPct%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(optUnitPrice, "Decimal")))
                        End If

                        ' The system price, rounded to two places, is shown as the price before
                        ' discount. Zero prints as blank.
                        optPricePreDiscount = Mod_GlobalVariables.gcmlFunction.RoundNumber(.SystemPrice, 2)
                        If optPricePreDiscount = 0 Then
                            sPage.Replace("%PricePreDiscount%", "")
                        Else
                            sPage.Replace("%PricePreDiscount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(optPricePreDiscount, _
                                                clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", typConnection, "Currency"))))
                        End If

                        ' Added support for ex VAT pricing.
                        sPage.Replace("%Tax%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Tax, "Currency")))

                        If .QtyOrdered <> 0 Then
                            ' Unit tax is the line tax divided by the quantity, rounded to three
                            ' places and then formatted with DecimalTwo. For example, 10.00 tax on
                            ' 3 units gives 3.333.
                            optUnitTax = Mod_GlobalVariables.gcmlFunction.RoundNumber(.Tax / .QtyOrdered, 3)
                        Else
                            optUnitTax = 0
                        End If
                        sPage.Replace("%UnitTax%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(optUnitTax, "DecimalTwo")))

                        ' Tax Code/Excise Code
                        sExciseCode = ""
                        ' The tax code column shows the excise code and a space before the tax
                        ' code when an excise code exists. For example, excise "X" with tax "T"
                        ' gives "X T", and no excise gives just "T".
                        If ._ExciseCode <> "" Then
                            sExciseCode = ._ExciseCode & " "
                        End If
                        sExciseCode &= prmTax.Code
                        sPage.Replace("%TaxCode%", HttpUtility.HtmlEncode(sExciseCode))

                        sPage.Replace("%Extension%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineExtension, "Currency")))

                        sPage.Replace("%LineTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.LineTotal, "Currency")))
                    End With
                    ' The detail row's height is added to the section total and the Y position,
                    ' and taken from the space still free.
                    iSectionHeight += iLineHeight
                    iHeight += iLineHeight
                    iAvailable -= iLineHeight
                End If

                iCustProdHeight = 0
                ' The description comes right after the detail row, or first on a new page when
                ' the continued line's description did not fit earlier.
                If _bLineContinued = False Or _bCustProdDescDue Then
                    _bCustProdDescDue = False
                    sPage.Append(GetCustProdDescLines(iAvailable, iHeight, iCustProdHeight, typConnection))
                End If
                iSectionHeight += iCustProdHeight
                iHeight += iCustProdHeight
                iAvailable -= iCustProdHeight
                ' A customer product description with no room goes to the next page, and the
                ' line's notes follow it there.
                If _bMoreToCome Then
                    ' The whole comment is deferred with the description, even if part of it could
                    ' have fitted.
                    _bCustProdDescDue = True
                    _sRemainingNotes = _typSalesOrder.SalesOrderLines(_iLineCounter).Comment
                    Exit For
                End If

                ' If there are notes to include on this line, then
                ' Add notes to the report.
                If _bLineContinued And _sRemainingNotes <> "" Then
                    sNotes = _sRemainingNotes
                ElseIf _bLineContinued = False Then
                    sNotes = _typSalesOrder.SalesOrderLines(_iLineCounter).Comment
                End If

                If sNotes <> "" Then
                    ' When not even the first note row fits, the whole note moves to the next
                    ' page.
                    If iAvailable < iNoteHeight Then
                        _sRemainingNotes = sNotes
                        _bLineContinued = True
                        _bMoreToCome = True
                        Exit For
                    End If

                    ' The fixed 180 width and 3-per-row height are the measuring values used for
                    ' wrapping. The first row counts as the template's full notes height.
                    dWidth = 180
                    dNoteHeight = 0
                    iCharsCtr = 0
                    _sRemainingNotes = ""
                    ' Each pass adds one wrapped row. GetWrapText is called with the text measured
                    ' so far, and iCharsCtr is read afterwards as the position reached in sNotes.
                    ' Zero stops the loop.
                    While iCharsCtr < sNotes.Length And _bMoreToCome = False
                        If dNoteHeight = 0 Then
                            dNoteHeight += iNoteHeight
                        Else
                            dNoteHeight += 3
                        End If
                        dYCoord = dNoteHeight
                        Print_Preview.PrintPreview_CommonFunction.GetWrapText(sngSize, sNotes, dWidth, dYCoord, prtGraph, fFont, iCharsCtr)

                        If iCharsCtr <> 0 Then
                            If iCharsCtr < sNotes.Length Then
                                ' The notes are split once the space left after this block would
                                ' be smaller than a detail row. For example, with 20 free, a notes
                                ' height of 5 and three rows (5+3+3 = 11), 20 - 11 = 9 is below a
                                ' line height of 10, so the rest moves to the next page.
                                If iAvailable - dNoteHeight < iLineHeight Then
                                    _sRemainingNotes = sNotes.Substring(iCharsCtr)
                                    sNotes = sNotes.Substring(0, iCharsCtr)
                                    _bLineContinued = True
                                    _bMoreToCome = True
                                    Exit While
                                End If
                            End If
                        Else
                            Exit While
                        End If
                    End While
                    ' One notes row holds the whole block printed on this page, and its height is
                    ' the sum of the wrapped rows.
                    sPage.Append(sIPageNotes)

                    sPage.Replace("%LineY1%", iHeight)
                    sPage.Replace("%LineHeight%", dNoteHeight)
                    sPage.Replace("%LineNotes%", HttpUtility.HtmlEncode(sNotes))
                    iSectionHeight += dNoteHeight
                    iHeight += dNoteHeight
                    iAvailable -= dNoteHeight
                    ' Batch rows wait for the next page when the notes were split.
                    If _bMoreToCome Then
                        Exit For
                    End If
                End If

                iBatchHeight = 0
                ' Batch rows follow the notes. GetBatchLines resumes at _iBatchLineCounter and
                ' sets _bMoreToCome if they run out of room.
                sPage.Append(GetBatchLines(iAvailable, iHeight, iBatchHeight, typConnection))
                iSectionHeight += iBatchHeight
                iHeight += iBatchHeight
                iAvailable -= iBatchHeight
                ' Once the current line is complete, the next pass starts a new line with its detail
                ' row.
                If _bMoreToCome = False Then
                    _bLineContinued = False
                End If

                If _bMoreToCome Then
                    Exit For
                End If
            Next

            ' Only the rows placed on this page are returned. The caller's iSectionHeight already
            ' includes their heights.
            sReturn = sPage.ToString

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        Finally
            ' Runs even after an error, so the measuring font and printing system are always
            ' released.
            If fFont IsNot Nothing Then
                fFont.Dispose()
            End If
            If prsSystem IsNot Nothing Then
                prsSystem.Dispose()
            End If
        End Try

        Return sReturn

    End Function

    '-------------------------------------------------------------------------------------------------

    Private Function GetCustProdDescLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        '=================================================================================================

        ' Purpose	: Getting the customer product description for the current line.

        ' Params	: iAvailable, iHeight, iSectionHeight, typConnection
        ' Returns	: The customer product description content.

        ' Date		: 09/11/2010

        '=================================================================================================

        Dim sReturn As String = ""
        Dim sPage As New Text.StringBuilder
        Dim sCustProdDescDetail As String = ""
        Dim sCustProdDesc As String = ""
        Dim iRecHeight As Integer

        Try

            ' Reads the description row template and its height. An empty template means the
            ' quote's format has no description row, and the lookup is skipped.
            sCustProdDescDetail = GetReportXML("LineDetail_CustProdDesc", iRecHeight, typConnection)

            If sCustProdDescDetail.Trim <> "" Then
                ' Rebuilds the shared lookup from the database on every call, which means once for
                ' each line placed.
                LoadCustomerProductDescription(_typSalesOrder.ID, _typSalesOrder.CustomerID, typConnection)
            End If

            ' Lines whose product has no customer product entry print nothing here and use no
            ' height.
            If Not IsNothing(_hstCustProdDesc(_typSalesOrder.SalesOrderLines(_iLineCounter).ProductID)) Then
                With CType(_hstCustProdDesc(_typSalesOrder.SalesOrderLines(_iLineCounter).ProductID), cls_WMS_CustomerProduct)
                    ' Get the customer product details.
                    sCustProdDesc = .ProductCode
                    ' The code and description are joined with " - " only when a code exists.
                    If sCustProdDesc <> "" Then sCustProdDesc &= " - "
                    sCustProdDesc &= .ProductDescription

                    If sCustProdDesc <> "" Then
                        ' When the row does not fit, it is left for the next page. Exit Try skips
                        ' setting the return value, so an empty string is returned with no height.
                        If iAvailable < iRecHeight Then
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit Try
                        End If

                        ' The text is wrapped in parentheses. For example, code C1 and description
                        ' Blue gives "(C1 - Blue)".
                        sCustProdDesc = "(" & sCustProdDesc & ")"

                        sPage.Append(sCustProdDescDetail)

                        sPage.Replace("%LineY1%", iHeight)
                        sPage.Replace("%CustProdDesc%", HttpUtility.HtmlEncode(sCustProdDesc))
                        ' Only iSectionHeight is passed back. iHeight and iAvailable are local
                        ' copies that the caller updates itself.
                        iSectionHeight += iRecHeight
                        iHeight += iRecHeight
                        iAvailable -= iRecHeight
                    End If
                End With
            Else
                ' No customer product line found, do nothing.
            End If

            sReturn = sPage.ToString

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    '-------------------------------------------------------------------------------------------------

    Private Function GetExtraCharges(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        '=================================================================================================

        ' Purpose	: Getting the extra charges for the quote/sales order.

        ' Params	: iAvailable, iSectionHeight, typConnection
        ' Returns	: The extra charges content.

        ' Date		: 17/01/2011

        '=================================================================================================

        Dim sReturn As String = ""
        Dim sPage As New Text.StringBuilder
        Dim sIPage As String = ""
        Dim iLineHeight As Integer
        Dim iHeight As Integer

        Try

            ' Charges start below the lines already placed, because PrintDocument added their
            ' height to _iCurrPageHeight before this call.
            iHeight = _iCurrPageHeight
            sIPage = GetReportXML("ExtraChargesDetail", iLineHeight, typConnection)

            ' The loop variable is the _iExtraChargesLineCounter field, so charges resume on the
            ' next page where they stopped.
            For _iExtraChargesLineCounter = _iExtraChargesLineCounter To _typSalesOrder.SalesOrderExtraCharges.Count - 1
                ' Charges follow the last quote line, so none are placed while lines remain.
                If _bMoreToCome Then
                    Exit For
                End If
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If

                With _typSalesOrder.SalesOrderExtraCharges(_iExtraChargesLineCounter)

                    ' Charges with neither a code nor a description are skipped and use no space.
                    If ._ChargeCode <> "" Or ._ChargeDesc <> "" Then
                        sPage.Append(sIPage)

                        sPage.Replace("%LineY1%", iHeight)
                        sPage.Replace("%ChargeCode%", HttpUtility.HtmlEncode(._ChargeCode))
                        sPage.Replace("%ChargeDesc%", HttpUtility.HtmlEncode(._ChargeDesc))

                        sPage.Replace("%ChargeTax%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Tax, "Currency")))
                        sPage.Replace("%ChargeTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.ChargeTotal, "Currency")))
                        sPage.Replace("%ChargeDiscount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.DiscAmount, "Currency")))
                        ' The charge extension is the total minus the discount plus tax. For
                        ' example, 50.00 - 5.00 + 4.50 gives 49.50.
                        sPage.Replace("%ChargeExtension%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.ChargeTotal - .DiscAmount + .Tax, "Currency")))

                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable -= iLineHeight
                    End If
                End With

                If _bMoreToCome Then
                    Exit For
                End If
            Next _iExtraChargesLineCounter
            ' Resets after the last charge so that the counter only carries progress across pages.
            If _bMoreToCome = False Then
                _iExtraChargesLineCounter = 0
            End If

            sReturn = sPage.ToString

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    '=================================================================================================

    Private Function GetBatchLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String

        ' Purpose	: Getting the batch lines for the current quote line.

        ' Params	: iAvailable, iHeight, iSectionHeight, typConnection
        ' Returns	: The batch lines content.

        ' Date		: 17/01/2011

        '================================================================================================

        Dim sReturn As String = ""
        Dim sPage As New Text.StringBuilder
        Dim sIPage As String = ""
        Dim iLineHeight As Integer

        Try

            ' The batch row template name contains spaces, and it must match the Code of its
            ' format row exactly.
            sIPage = GetReportXML("Line Batch Detail", iLineHeight, typConnection)

            ' The loop variable is the _iBatchLineCounter field, so the current line's batches
            ' resume on the next page at the one that did not fit.
            For _iBatchLineCounter = _iBatchLineCounter To _typSalesOrder.SalesOrderLines(_iLineCounter).BatchDetailLines.Count - 1
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If

                With _typSalesOrder.SalesOrderLines(_iLineCounter).BatchDetailLines(_iBatchLineCounter)
                    ' Only batches with a serial or batch number, a grade, or a real manufacture
                    ' or use-by date are printed. A date of year 1 counts as unset.
                    If .SerialBatch <> "" Or ._GradeCode <> "" Or .MfgDate.Year > 1 Or .UseByDate.Year > 1 Then
                        sPage.Append(sIPage)
                        sPage.Replace("%LineY1%", iHeight)
                        sPage.Replace("%Batch%", HttpUtility.HtmlEncode(.SerialBatch))
                        sPage.Replace("%UseBy%", typConnection.mlpProcessor.FormatDate(.UseByDate, "DATE_Short"))
                        sPage.Replace("%MfgDate%", typConnection.mlpProcessor.FormatDate(.MfgDate, "DATE_Short"))
                        sPage.Replace("%Grade%", HttpUtility.HtmlEncode(._GradeCode))
                        sPage.Replace("%BatchQty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.QtyShipped, "Currency")))

                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable -= iLineHeight
                    End If

                End With

                If _bMoreToCome Then
                    Exit For
                End If
            Next _iBatchLineCounter
            ' Resets when the line's batches are finished, so the next line starts from its first
            ' batch.
            If _bMoreToCome = False Then
                _iBatchLineCounter = 0
            End If

            sReturn = sPage.ToString

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    '=================================================================================================

    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
        '=================================================================================================

        ' Purpose	: Returns the content/height of a section that was read eariler from settings

        ' Params	: sReportName
        ' 	      : iSectionHeight
        '         : typConnection
        '         : iPageHeight
        ' Returns	: The section content.

        ' Date		: 17/01/2011

        '=================================================================================================

        Dim sReturn As String = ""
        ' Starts as a new parameter object. If the table is loaded, the lookup below replaces it
        ' with the stored entry, or with Nothing when the name is missing.
        Dim prmFormat As New ManageParameters.cls_Param

        Try

            ' When no formats are loaded, the fresh object from above is read instead, so the
            ' outputs take its default field values.
            If (Not _hstPrintFormats Is Nothing) Then
                prmFormat = _hstPrintFormats.Item(sReportName)
            End If

            ' A missing section returns an empty string and leaves the caller's height values
            ' unchanged.
            If prmFormat IsNot Nothing Then
                With prmFormat
                    sReturn = .TextField4
                    iSectionHeight = .NumField1
                    ' Every section passes back its NumField2 as well. Only GetHeader uses it, to
                    ' set the page height.
                    iPageHeight = .NumField2
                End With
            End If

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    '=================================================================================================

    Private Function LoadCustomerProductDescription(lQuoteID As Long, lCustomerID As Long, typConnection As clsConnectionVars)
        '=================================================================================================

        ' Purpose	: Retrieves the customer product codes for the given quote

        ' Params	: lQuoteID
        '         : lCustomerID
        '         : typConnection
        ' Returns	: Nothing

        ' Date		: 11/10/2010

        '=================================================================================================

        Dim sSQL As String = ""
        Dim dtsCustomerProducts As DataSet
        Dim iLoop As Integer
        Dim typCustomerProduct As cls_WMS_CustomerProduct

        Try

            ' The shared lookup is replaced before the query runs, so a failed or empty query
            ' leaves it empty.
            _hstCustProdDesc = New Hashtable

            ' Joins the quote's lines to this customer's product entries by ProductID. Grouping
            ' returns one row for each product, even when the product appears on several lines.
            sSQL = " SELECT "
            sSQL = sSQL & "  CP.ProductID "
            sSQL = sSQL & " ,CP.ProductCode "
            sSQL = sSQL & " ,CP.ProductDescription "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "  [SalesOrderLine_Quote] AS [Q] "
            sSQL = sSQL & "  INNER JOIN "
            sSQL = sSQL & "  [WMS_CustomerProduct] [CP] ON (Q.ProductID = CP.ProductID AND CP.CustomerID = " & lCustomerID & ") "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & "  Q.SalesOrderID = " & lQuoteID
            sSQL = sSQL & " GROUP BY "
            sSQL = sSQL & "  CP.ProductID "
            sSQL = sSQL & " ,CP.ProductCode "
            sSQL = sSQL & " ,CP.ProductDescription "

            dtsCustomerProducts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerProducts)
                Case DBConnector.TrueFalseErrorType.True
                    ' No customer products for this quote.
                Case DBConnector.TrueFalseErrorType.False
                    ' For each customer product
                    With dtsCustomerProducts.Tables(0)
                        For iLoop = 0 To .Rows.Count - 1
                            typCustomerProduct = New cls_WMS_CustomerProduct
                            ' Keys the entries by the ProductID read back from the row.
                            ' GetCustProdDescLines looks them up with each line's ProductID.
                            typCustomerProduct.ProductID = Val(.Rows(iLoop)("ProductID").ToString)
                            typCustomerProduct.ProductCode = .Rows(iLoop)("ProductCode").ToString
                            typCustomerProduct.ProductDescription = .Rows(iLoop)("ProductDescription").ToString
                            _hstCustProdDesc(typCustomerProduct.ProductID) = typCustomerProduct
                        Next iLoop
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            ' Clearing the shared format table makes the next instance's constructor reload the
            ' formats, messages, translations and tax cache.
            _hstPrintFormats = Nothing
            _typSalesOrder = Nothing
            _typDebtor = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _hstImages = Nothing
        End If

        ' Set after the first call, so repeated Dispose calls do nothing.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose has already done the cleanup, so the runtime is told not to finalize this
        ' object.
        GC.SuppressFinalize(Me)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls
#End Region

End Class
