' Builds a pro forma invoice, or a quote, for one sales order from XML section templates stored as
' parameters, splits the order lines across pages by height, and sends the pages to a preview, a
' printer or a PDF file. The shared entry points load the order and construct an instance. The
' constructor gathers order lines, company details, terms, invoice number and payments received,
' and refreshes a shared cache of section templates when needed. PrintDocument then repeats
' header, GetLines and footer until no lines remain. Layout progress is kept in fields that
' GetLines resumes from on the next page: _iLineCounter, _bMoreToCome, _bLineContinued and
' _sRemainingNotes.
Imports ICS_Security
Imports DBConnector
Imports CommonLibrary
Imports ManageParameters
Imports System.Xml
Imports Print_Preview
Imports System.Web
Imports DevExpress.XtraPrinting

''' <summary>
''' Layout progress lives in instance fields and PrintDocument does not reset the page or line
''' counters, so the shared entry points build a new instance for each print.
''' </summary>
Public Class clsSalesOrderProFormaInvoice
    ''' <summary>
    ''' Markup of the page being laid out; PrintDocument copies it into _sPages and starts a new
    ''' builder when it closes a page.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    ''' <summary>
    ''' Finished pages in order; each close grows the array by one element with ReDim Preserve.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Pages started so far; 0 marks the first pass of the layout loop, when there is no earlier
    ''' page to flush.
    ''' </summary>
    Private _iPageNumber As Integer

    Private _lCurrentID As Long
    ''' <summary>
    ''' Index of the order line to lay out next. GetLines uses it as its For loop variable, so a
    ''' page that stops early leaves it on the row the next page resumes from, and
    ''' GetLineCustProdDetail reads the current row through it.
    ''' </summary>
    Private _iLineCounter As Integer
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Set when a line's notes did not fit on the page; the resumed line then shows the "(Cont.)"
    ''' text in place of its ordered quantity.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set whenever the current page ran out of room. It keeps PrintDocument's page loop going,
    ''' picks the page footer over the document footer in GetFooter, and stops the text-wrapping
    ''' loops.
    ''' </summary>
    Private _bMoreToCome As Boolean
    Private Shared _bReprinted As Boolean
    ''' <summary>
    ''' Height used on the current page so far; GetLines starts its line positions from this value.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Shared page height. GetHeader replaces it with the DocumentHeader format's NumField2 when
    ''' that is positive, and the new value stays for later instances.
    ''' </summary>
    Private Shared _decPageHeight As Double = 210.0
    Private _typSalesOrder As cls_SalesOrder
    Private _decCurTotal As Decimal
    Private _decGSTTotal As Decimal
    Private _lLastLineID As Long
    ''' <summary>
    ''' Images found in the page markup by clsPrinting.GetPrintingImages, passed to the preview,
    ''' printer and PDF output.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Order lines in ID order, loaded once in the constructor.
    ''' </summary>
    Private _dtsOrderLines As DataSet
    Private _sContinued As String
    ''' <summary>
    ''' Notes text still to print when a line's notes were cut at a page end; GetLines prints it
    ''' first on the next page.
    ''' </summary>
    Private _sRemainingNotes As String
    Private _sDestCode As String = ""
    Private _sInvoiceNo As String = ""
    ''' <summary>
    ''' Sum of matching cash receipts; stays 0 when there are none or the lookup fails.
    ''' </summary>
    Private _decTotalPaymentsReceived As Decimal
    Private _typWarehouse As New cls_WMS_Warehouse
    Private _typSalesOrderDefaults As clsDefaultValueVar

    ''' <summary>
    ''' Shared invoice message parameters; the first row's TextField4 becomes %InvMessage% in the
    ''' footers.
    ''' </summary>
    Private Shared _dtsMessages As DataSet

    ''' <summary>
    ''' Shared translated labels, loaded by the constructor only when the template cache is loaded
    ''' for a new language.
    ''' </summary>
    Private Shared _sReprint As String
    Private Shared _sTaxInvoice As String
    Private Shared _lCreditNoteTypeID As Long
    Private Shared _sInvoiceNoLabel As String
    Private Shared _sIntOrderNo As String
    Private Shared _sInvoiceRef As String
    Private _sTerms As String
    Private _sTermsDesc As String

    ''' <summary>
    ''' Shared template cache keyed by the format row's Code (section names such as DocumentHeader
    ''' or LineDetail); Nothing until first loaded.
    ''' </summary>
    Private Shared _hstCustOrderFormats As Hashtable
    ''' <summary>
    ''' Language the cache was loaded for; a different current language forces a reload.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Newest LastUpdated among the cached format rows, compared later to detect edited templates.
    ''' </summary>
    Private Shared _dteLastUpdated As DateTime
    ''' <summary>
    ''' Selects the quote line tables and skips the pro forma numbering and payments lookup.
    ''' </summary>
    Private _bIsQuote As Boolean = False

    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' With printer settings the pages go straight to that printer; without them a preview opens.
    ''' For a quote the order is always reloaded from the quote store, any order passed in is
    ''' ignored, and a missing quote ends the call with no message.
    ''' </summary>
    Public Shared Sub PrintProFormaInvoice(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bReprint As Boolean = False, Optional ByVal typSalesOrder As cls_SalesOrder = Nothing, Optional ByVal bIsQuote As Boolean = False, Optional pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        Try
            ' This flag is Shared, so it also applies to later instances; the PDF export sets its
            ' own value.
            _bReprinted = bReprint

            If bIsQuote Then
                typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection)
                If typSalesOrder Is Nothing Then Exit Sub
            End If

            ' A non-quote order is loaded only when the caller did not supply one.
            If typSalesOrder Is Nothing Then
                typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection)

            End If

            Dim clsSalesOrderProFormaInvoice As New clsSalesOrderProFormaInvoice(typSalesOrder, typConnection, bIsQuote)
            clsSalesOrderProFormaInvoice.PrintDocument(True, typConnection, pstPrinterSettings)
        Catch e As Exception
            ' Any failure is reported through the connection's handler and not rethrown to the
            ' caller.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when at least one page was produced. Because PrintDocument empties its
    ''' result on failure, False means nothing was written. The folder and file name are joined
    ''' without a separator, so the folder must already end with one.
    ''' </summary>
    Public Shared Function PrintProFormaInvoiceToPDF(ByVal lSalesOrderID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars, Optional ByVal bIsQuote As Boolean = False, Optional ByVal typSalesOrder As cls_SalesOrder = Nothing) As Boolean

        Try
            ' A PDF never carries the reprint marker; this also resets the shared flag for later
            ' prints.
            _bReprinted = False
            If bIsQuote Then
                typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection)
                If typSalesOrder Is Nothing Then Return False
            End If
            If typSalesOrder Is Nothing Then
                typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection)

            End If

            Dim clsSalesOrderProFormaInvoice As New clsSalesOrderProFormaInvoice(typSalesOrder, typConnection, bIsQuote)

            ' An empty page array falls through to the end of the function, which returns the
            ' default False.
            If clsSalesOrderProFormaInvoice.PrintDocument(True, typConnection, , sPdfOutputFolder & sFilename).Length > 0 Then
                Return True
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the shared template cache from the SALES_ORD_PRO_FORMA_PRINT_FORMAT rows and notes
    ''' the language and newest update time. A result of -1 from DatasetIsEmpty is reported; any
    ''' result other than 0 leaves the existing cache and timestamps unchanged.
    ''' </summary>
    Private Sub LoadPrintFormat(ByVal typConnection As clsConnectionVars)
        Try
            Dim dtsDatabase As DataSet = typConnection.prmParameters.GetParamDataset("SALES_ORD_PRO_FORMA_PRINT_FORMAT", True)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDatabase)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Case 0
                    Dim i As Integer

                    Dim typFormat As cls_Param

                    ' A fresh table replaces the old one; when two rows share a Code, the later
                    ' row overwrites the earlier one.
                    _hstCustOrderFormats = New Hashtable
                    For i = 0 To dtsDatabase.Tables(0).Rows.Count - 1
                        typFormat = typConnection.prmParameters.PopulateParam(dtsDatabase, i)

                        _hstCustOrderFormats.Item(dtsDatabase.Tables(0).Rows(i).Item("Code")) = typFormat
                    Next
                    _lLastLanguageID = sysInfo.CurrentLanguageID

                    'Find the latest update time
                    Dim dtvSortedView As New DataView(dtsDatabase.Tables(0))
                    ' Sorting newest first makes row 0 the latest edit, which IsUpdatedSince
                    ' compares against on later constructions.
                    dtvSortedView.Sort = "LastUpdated DESC"

                    _dteLastUpdated = dtvSortedView.Item(0).Item("LastUpdated")
            End Select
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Gathers everything the layout needs. The SQL is built first, then lookups and lines are
    ''' loaded, then the shared cache is checked and payments are read. On any error the handler
    ''' reports it and construction stops, leaving later fields at their defaults.
    ''' </summary>
    Public Sub New(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars, ByVal bIsQuote As Boolean)
        Dim sSQL As String = ""
        Dim clsWarehouse As clsWarehouse

        Try
            _bIsQuote = bIsQuote
            _typSalesOrder = typSalesOrder
            ' Quotes read their own line table; both queries order by line ID so lines print in
            ' entry order.
            If _bIsQuote Then
                sSQL = clsSalesOrderLine_Quote.GetSQL_SalesOrderLine(typConnection, _
                       " WHERE SalesOrderID = " & _typSalesOrder.ID & " ORDER BY SalesOrderLine_Quote.[ID]")
            Else
                sSQL = clsSalesOrderLine.GetSQL_SalesOrderLine(typConnection, _
                       " WHERE SalesOrderID = " & _typSalesOrder.ID & " ORDER BY SalesOrderLine.[ID]")
            End If


            ' With no destination, _sDestCode stays empty and %DestCode% prints blank.
            If _typSalesOrder.DestinationID > 0 Then
                Dim clsSenderReceiver As New clsSenderReceiver
                clsSenderReceiver.GetDetails(_typSalesOrder.DestinationID, _sDestCode, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            End If

            clsWarehouse = New clsWarehouse
            ' Only the warehouse description is used later, for %Warehouse% in the header.
            clsWarehouse.GetDetails(_typSalesOrder.WarehouseID, _typWarehouse.Code, _typWarehouse.Description, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)


            _typSalesOrderDefaults = New clsDefaultValueVar(typConnection, "SALES_ORDER")

            'Get lines for this order
            _dtsOrderLines = typConnection.dbcConnector.GetDataSet(sSQL)

            'Get the company address telephone number etc
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            'Get the trading terms text
            _sTerms = typConnection.prmParameters.GetParamID("TRADING_TERMS", ManageParameters.SearchParam_Types.ID, _typSalesOrder.Customer.TermsID, ManageParameters.SearchParam_SortByTypes.Code)
            _sTermsDesc = typConnection.prmParameters.GetParamID("TRADING_TERMS", ManageParameters.SearchParam_Types.ID, _typSalesOrder.Customer.TermsID, ManageParameters.SearchParam_SortByTypes.Description)

            'load the order print format and order general messages.
            If _hstCustOrderFormats Is Nothing Or Not _lLastLanguageID = sysInfo.CurrentLanguageID Then
                LoadPrintFormat(typConnection)

                _dtsMessages = typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)

                If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = -1 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                _sReprint = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Reprint", ManageParameters.SearchParam_SortByTypes.Description)
                _sTaxInvoice = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "TAX INVOICE", ManageParameters.SearchParam_SortByTypes.Description)
                _sInvoiceNoLabel = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Invoice No", ManageParameters.SearchParam_SortByTypes.Description)
                _sIntOrderNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Int. Order No", ManageParameters.SearchParam_SortByTypes.Description)
                _sInvoiceRef = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Invoice Ref", ManageParameters.SearchParam_SortByTypes.Description)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_ORD_PRO_FORMA_PRINT_FORMAT", typConnection) Then
                LoadPrintFormat(typConnection)
            End If

            ' Fetched on every construction, since both page footers and continued lines use it.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "(Cont.)", ManageParameters.SearchParam_SortByTypes.Description)


            ' Pre-pay pro formas apply only to orders, not quotes, and only when the SALES_ORDER
            ' default PRE_PAY_PRO_FORMA is Yes.
            If _bIsQuote = False AndAlso _typSalesOrderDefaults.GetValue_DefaultValue("PRE_PAY_PRO_FORMA") = clsYesNoVar.Yes(typConnection) Then
                ' An order with neither a pro forma nor a final invoice gets a pro forma number
                ' reserved; otherwise the payments already received are totalled.
                If typSalesOrder.ProFormaInvoiceID = 0 And typSalesOrder.InvoiceID = 0 Then

                    ' After a successful reservation, the number is read through
                    ' typSalesOrder.ProFormaInvoiceID.
                    If clsPreInvoice_SalesOrder.ReserveProFormaInvoiceNumber(typSalesOrder, typConnection) Then
                        Dim clsInvoiceHeader As New clsInvoiceHeader
                        clsInvoiceHeader.GetDetails(typSalesOrder.ProFormaInvoiceID, _sInvoiceNo, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

                    End If
                Else
                    Dim clsInvoiceHeader As clsInvoiceHeader
                    clsInvoiceHeader = New clsInvoiceHeader

                    Dim dtsDataset As DataSet
                    ' SUM returns one row even with no matches, holding NULL, which the DBNull
                    ' check below handles.
                    sSQL = "SELECT SUM(TotalAmount) AS TotalReceived FROM FMS_CashReceiptsHeader "

                    ' When a final invoice exists, its ID is matched against the receipts'
                    ' ProFormaInvoiceID column in place of the pro forma ID.
                    If typSalesOrder.InvoiceID > 0 Then
                        sSQL &= "WHERE ProFormaInvoiceID = " & typSalesOrder.InvoiceID
                    Else
                        sSQL &= "WHERE ProFormaInvoiceID = " & typSalesOrder.ProFormaInvoiceID
                    End If

                    ' Only receipts whose StatusID equals NumField1 of the CASH_RECEIPT_STATUS
                    ' parameter with ID 0 are counted.
                    sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ManageParameters.ReturnTypes.NumField1)

                    dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                        Case -1
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Case Else
                            If Not IsDBNull(dtsDataset.Tables(0).Rows(0).Item("TotalReceived")) Then
                                _decTotalPaymentsReceived = dtsDataset.Tables(0).Rows(0).Item("TotalReceived")
                            End If
                    End Select

                    ' The final invoice number is shown when there is one, otherwise the pro forma
                    ' number.
                    If typSalesOrder.InvoiceID > 0 Then
                        clsInvoiceHeader.GetDetails(typSalesOrder.InvoiceID, _sInvoiceNo, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                    Else
                        clsInvoiceHeader.GetDetails(typSalesOrder.ProFormaInvoiceID, _sInvoiceNo, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                    End If

                End If
            End If

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Lays out every page, fills in page numbers and images, then sends the pages to one output.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing, Optional ByVal sPDFPath As String = "") As String()
        Dim sPageHeader As String = ""
        Dim sPageFooter As String = ""
        Dim iHeight As Integer
        Dim iFooterHeight As Integer
        Dim iHeaderHeight As Integer
        Dim iLineHeight As Integer

        Try
            ReDim _sPages(-1)

            ' Built once and reused on every page. It must run before the loop because it may
            ' change _decPageHeight, which sets the space each page offers.
            sPageHeader = GetHeader(iHeaderHeight, typConnection)

            ' This runs before any line is laid out, while _bMoreToCome is still False. Every
            ' page therefore reserves the DocumentFooter height, and only that height is used from
            ' this result.
            sPageFooter = GetFooter(iFooterHeight, typConnection)

            ' Primes the loop; each pass clears the flag, and GetLines sets it again if it stops
            ' early.
            _bMoreToCome = True

            Do While _bMoreToCome
                _bMoreToCome = False

                ' On later passes the previous page is closed and the height count restarts.
                If _iPageNumber > 0 Then

                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                _stbCurrentPage.Append(sPageHeader)
                _iCurrPageHeight += iHeaderHeight

                iLineHeight = 0
                ' Space for lines is the page height minus header and reserved footer. For
                ' example, a 210 page with a 60 header and a 40 footer gives GetLines 110.
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLineHeight, typConnection))
                _iCurrPageHeight += iLineHeight

                iLineHeight = 0
                ' This call comes after GetLines because the footer choice depends on
                ' _bMoreToCome. Its height goes to iLineHeight, so iFooterHeight keeps the
                ' DocumentFooter height reserved on every page.
                _stbCurrentPage.Append(GetFooter(iLineHeight, typConnection))
            Loop
            ' The last page, still open when the loop ends, is added here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Totals are known only after layout, so page numbers are filled in a second pass.
            ' With three pages, page two gets %PageNo% 2 and %NumPages% 3. iHeight serves here as
            ' the page index.
            For iHeight = 0 To _sPages.Length - 1
                'populate the page number
                _stbCurrentPage = New Text.StringBuilder(_sPages(iHeight))
                _stbCurrentPage.Replace("%PageNo%", iHeight + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iHeight) = _stbCurrentPage.ToString
                clsPrinting.GetPrintingImages(_sPages(iHeight), _hstImages, typConnection)
            Next

            Dim clsPrintPreview As New PrintPreview(False)
            ' Sets a shared flag on PrintPreview, so the setting also holds for later prints in
            ' the process.
            If typConnection.chlHandler.SuppressMessages = True Then
                PrintPreview.SuppressErrors = True
            End If

            ' A PDF path takes priority. Next comes the preview when no printer settings were
            ' given, then the printer. With bPreview False and no settings, nothing is output.
            If sPDFPath <> "" Then
                clsPrintPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            ElseIf bPreview And pstPrinterSettings Is Nothing Then
                ' Superusers can edit the layout in the preview.
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    clsPrintPreview.EditingMode = True
                End If
                Dim typPrintSettings As PrintingOptions
                typPrintSettings = clsPrintingOption.GetProFormaInvoicePrintingOption(_typSalesOrder.ID, _bIsQuote, typConnection)
                clsPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, typPrintSettings)

            ElseIf pstPrinterSettings IsNot Nothing Then

                clsPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)

            End If

            ' PrintPreview reports failures through a shared property; it is cleared after
            ' reporting so the next print starts clean, and the empty result tells callers the
            ' output failed.
            If Not PrintPreview.ErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
                ReDim _sPages(-1)
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            ReDim _sPages(-1)
        End Try
        ' Returns the pages built, or an empty array when the work failed.
        Return _sPages
    End Function

    ''' <summary>
    ''' Fills the DocumentHeader template's placeholders for the order, with every value
    ''' HTML-encoded so it stays valid inside the markup. The section height comes back through
    ''' iSectionHeight. On an error the handler reports it and an empty header is returned.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sHeader As String = ""
        Dim stbHeader As Text.StringBuilder
        Dim sCustAddress As String = ""
        Dim sDelAddress As String = ""
        Dim sCarrierAddress As String = ""
        Dim sInvAddress As String = ""
        Dim clsBinLocation As clsBinLocation
        Dim clsDeliveryRun As clsDeliveryRun
        Dim sDispBin As String = ""
        Dim clsPickupDeliveryArea As clsPickupDeliveryArea
        Dim sPickupDeliveryAreaDescription As String = ""
        Dim sCarrierDesc As String = ""
        Dim sCarrierName As String = ""
        Dim clsUser As ICS_Security.clsUser
        Dim sEnteredByName As String = ""
        Dim iReportHeight As Integer = 0

        Dim typEmail As cls_Email

        Try
            stbHeader = New Text.StringBuilder
            typEmail = New cls_Email

            ' iReportHeight is the format's NumField2; only a positive value replaces the shared
            ' page height.
            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection, iReportHeight))
            If iReportHeight > 0 Then
                _decPageHeight = iReportHeight
            End If

            stbHeader.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Pro Forma Invoice", ManageParameters.SearchParam_SortByTypes.Description))
            If _bReprinted Then
                stbHeader.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Reprint", ManageParameters.SearchParam_SortByTypes.Description))

            Else
                stbHeader.Replace("%Reprint%", "")
            End If

            With _typCompanyInfo.PostalAddress
                ' Addresses are laid out as the street line, a new line, then suburb, state code
                ' and postcode separated by spaces.
                sInvAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With
            With _typSalesOrder.DestinationAddress
                sDelAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With
            clsPickupDeliveryArea = New clsPickupDeliveryArea
            clsPickupDeliveryArea.GetDetails(_typSalesOrder.DestinationAreaID, "", sPickupDeliveryAreaDescription, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            clsDeliveryRun = New clsDeliveryRun
            clsDeliveryRun.GetDetails(_typSalesOrder.DeliveryRunID, sCarrierDesc, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            stbHeader.Replace("%InvoiceLabel%", HttpUtility.HtmlEncode(_sInvoiceNoLabel))
            stbHeader.Replace("%OrderLabel%", HttpUtility.HtmlEncode(_sIntOrderNo))
            ' With no invoice number, the order number stands in for it.
            If _sInvoiceNo <> "" Then
                stbHeader.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_sInvoiceNo))
            Else
                stbHeader.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_typSalesOrder.OrderNo))
            End If

            stbHeader.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbHeader.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sInvAddress))
            stbHeader.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbHeader.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbHeader.Replace("%CompanyEmail%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            stbHeader.Replace("%CompanyWeb%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            ' Prospect details are used only when the order has no customer but has a prospect;
            ' every other case reads the customer.
            If _typSalesOrder.CustomerID = 0 And _typSalesOrder.ProspectID > 0 Then
                Dim typProspect As cls_Prospect = _typSalesOrder.Prospect
                stbHeader.Replace("%CustNo%", HttpUtility.HtmlEncode(typProspect.ProspectNo))
                stbHeader.Replace("%CustName%", HttpUtility.HtmlEncode(typProspect.ProspectName))
                With typProspect.PostalAddress
                    sCustAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                stbHeader.Replace("%Contact%", HttpUtility.HtmlEncode(typProspect.PostalContactPerson))
            Else
                Dim typCustomer As cls_Debtor
                typCustomer = _typSalesOrder.Customer
                stbHeader.Replace("%CustNo%", HttpUtility.HtmlEncode(typCustomer.DebtorNo))
                stbHeader.Replace("%CustName%", HttpUtility.HtmlEncode(typCustomer.DebtorName))
                With typCustomer.PostalAddress
                    sCustAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                stbHeader.Replace("%Contact%", HttpUtility.HtmlEncode(typCustomer.PostalContactPerson))
            End If
            stbHeader.Replace("%CustDetails%", HttpUtility.HtmlEncode(sCustAddress))
            stbHeader.Replace("%DestCode%", HttpUtility.HtmlEncode(_sDestCode))
            stbHeader.Replace("%DelName%", HttpUtility.HtmlEncode(_typSalesOrder.DestinationName))
            stbHeader.Replace("%DelDetails%", HttpUtility.HtmlEncode(sDelAddress))
            ' Joins order and back order numbers, so order 1234 with back order 2 prints as
            ' 1234-2.
            stbHeader.Replace("%OrderNo%", HttpUtility.HtmlEncode(_typSalesOrder.OrderNo & "-" & _typSalesOrder.BackOrderNo))
            stbHeader.Replace("%PrintDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Today(), "DATE_Short")))
            stbHeader.Replace("%OrderDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.OrderDate, "DATE_Short")))
            stbHeader.Replace("%Instructions%", HttpUtility.HtmlEncode(_typSalesOrder.Instructions))
            stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(_typSalesOrder.Reference))
            stbHeader.Replace("%CustRef%", HttpUtility.HtmlEncode(_typSalesOrder.CustomerReference))
            stbHeader.Replace("%DelArea%", HttpUtility.HtmlEncode(sPickupDeliveryAreaDescription))
            stbHeader.Replace("%DelRun%", HttpUtility.HtmlEncode(sCarrierDesc))
            stbHeader.Replace("%DelDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typSalesOrder.DeliveryDate, "DATE_Short")))
            clsBinLocation = New clsBinLocation
            clsBinLocation.GetDetails(_typSalesOrder.DispatchBinID, sDispBin, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            stbHeader.Replace("%PickTo%", HttpUtility.HtmlEncode(sDispBin))
            ' The carrier's code goes to %Carrier% and its description to %CarrierName%.
            sCarrierAddress = typConnection.prmParameters.GetParamID("CARRIER", ManageParameters.SearchParam_Types.ID, _typSalesOrder.CarrierID, ManageParameters.SearchParam_SortByTypes.Code)
            stbHeader.Replace("%Carrier%", HttpUtility.HtmlEncode(sCarrierAddress))
            sCarrierName = typConnection.prmParameters.GetParamID("CARRIER", ManageParameters.SearchParam_Types.ID, _typSalesOrder.CarrierID, ManageParameters.SearchParam_SortByTypes.Description)
            stbHeader.Replace("%CarrierName%", HttpUtility.HtmlEncode(sCarrierName))
            stbHeader.Replace("%ConsignRef%", HttpUtility.HtmlEncode(_typSalesOrder.ConsignmentReference))
            clsUser = New ICS_Security.clsUser
            clsUser.GetDetails(_typSalesOrder.EnteredByID, "", sEnteredByName, , , , typConnection.chlHandler)
            stbHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(sEnteredByName))
            stbHeader.Replace("%Warehouse%", HttpUtility.HtmlEncode(_typWarehouse.Description))
            ' The default email is looked up by CustomerID for the debtor, including for prospect
            ' orders, where that ID is 0.
            typEmail = clsEmail.GetDefaultEmail(ReferenceType.DEBTOR, _typSalesOrder.CustomerID, typConnection)
            stbHeader.Replace("%CustomerEmail%", HttpUtility.HtmlEncode(typEmail.EmailAddress))

            sHeader = stbHeader.ToString

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sHeader
    End Function

    ''' <summary>
    ''' Chooses the footer section by _bMoreToCome: pages with more to follow use DD_PageFooter, or
    ''' PageFooter when no DD_PageFooter template exists, and the last page uses DocumentFooter. Its
    ''' height comes back through iSectionHeight, and GetReportXML leaves that value unchanged when
    ''' a section is missing.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sFooter As String = ""
        Dim stbFooter As Text.StringBuilder
        Dim sFooterName As String = ""

        Try
            stbFooter = New Text.StringBuilder

            If _bMoreToCome Then
                sFooterName = GetReportXML("DD_PageFooter", iSectionHeight, typConnection)

                If sFooterName = "" Then
                    sFooterName = GetReportXML("PageFooter", iSectionHeight, typConnection)
                End If
            Else
                sFooterName = GetReportXML("DocumentFooter", iSectionHeight, typConnection)
            End If

            stbFooter.Append(sFooterName)

            stbFooter.Replace("%Continued%", HttpUtility.HtmlEncode(_sContinued))
            ' The invoice message prints only when the message parameters have at least one row.
            If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = 0 Then
                stbFooter.Replace("%InvMessage%", HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooter.Replace("%InvMessage%", "")
            End If

            stbFooter.Replace("%Terms%", HttpUtility.HtmlEncode(_sTerms))
            stbFooter.Replace("%TermsDesc%", HttpUtility.HtmlEncode(_sTermsDesc))

            'Format the amounts with the currency format

            stbFooter.Replace("%SubTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.SubTotal, "Currency")))
            stbFooter.Replace("%TotalExtras%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalExtraCharges, "Currency")))
            stbFooter.Replace("%TotalTax%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.Tax, "Currency")))
            stbFooter.Replace("%TotalAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount, "Currency")))

            stbFooter.Replace("%DepositReceived%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_decTotalPaymentsReceived, "Currency")))
            ' Balance is the order total less receipts; a total of 1100.00 with 500.00 received
            ' shows 600.00.
            stbFooter.Replace("%BalanceOutstanding%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typSalesOrder.TotalAmount - _decTotalPaymentsReceived, "Currency")))

            'replace sales order header fields
            stbFooter.Replace("%Reference%", HttpUtility.HtmlEncode(_typSalesOrder.Reference))

            _decCurTotal += _typSalesOrder.TotalAmount


            'Return our buffer back to a string
            sFooter = stbFooter.ToString
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sFooter
    End Function

    ''' <summary>
    ''' Lays out order lines from _iLineCounter until the space in iAvailable runs out, adding the
    ''' height used to iSectionHeight. Each line is its LineDetail row, then an optional customer
    ''' product row, then optional notes. When space runs short it sets _bMoreToCome so
    ''' PrintDocument starts another page.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sLine As String = ""
        Dim stbLine As Text.StringBuilder
        Dim iLHeight As Integer
        Dim iLNotesHeight As Integer
        Dim sLineNotes As String = ""
        Dim dProdQty As Decimal
        Dim dShpQty As Decimal
        Dim dBOQty As Decimal
        Dim dPackSize As Decimal
        Dim iHeight As Integer
        Dim iLineHeight As Double
        Dim dTempHeight As Double
        Dim sDescription As String = ""
        Dim iIndex As Integer
        Dim iTempHeight As Integer
        Dim szfDescSize As SizeF
        Dim szfNotesSize As SizeF

        Dim fntDescFont As Font
        Dim fntNotesFont As Font
        Dim dWidth As Double
        Dim dWidthNotes As Double
        Dim sPackedQty As String = ""
        Dim pstPrintingSystem As DevExpress.XtraPrinting.PrintingSystem = Nothing

        Try

            ' The printing system is used only to measure wrapped text, in millimetres.
            pstPrintingSystem = New DevExpress.XtraPrinting.PrintingSystem()
            Dim prbPrintBrickGraphics As DevExpress.XtraPrinting.BrickGraphics = pstPrintingSystem.Graph
            prbPrintBrickGraphics.PageUnit = GraphicsUnit.Millimeter
            fntDescFont = New Font("Arial", 10, FontStyle.Regular)
            fntNotesFont = New Font("Arial", 10, FontStyle.Regular)
            ' Default description and notes widths; the templates may override these and the
            ' fonts.
            dWidth = 72
            dWidthNotes = 180

            stbLine = New Text.StringBuilder
            iHeight = _iCurrPageHeight

            'get the record template for the lines
            sLine = GetReportXML("LineDetail", iLHeight, typConnection)
            sLineNotes = GetReportXML("LineNotes", iLNotesHeight, typConnection)

            'Get the Attributes of lines
            PopulateSalesLineAttributes(sLine, fntDescFont, dWidth, "%Description%")
            PopulateSalesLineAttributes(sLineNotes, fntNotesFont, dWidthNotes, "%LineNotes%")

            'Do until no more available room on page or
            'all the lines are printed
            For _iLineCounter = _iLineCounter To _dtsOrderLines.Tables(0).Rows.Count - 1

                ' A page stops once less than one base line height remains.
                If iAvailable < iLHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _dtsOrderLines.Tables(0).Rows(_iLineCounter)
                    ' Val turns empty or non-numeric values into 0.
                    dProdQty = Val(.Item("QtyOrdered").ToString)
                    dShpQty = Val(.Item("QtyShipped").ToString)
                    dBOQty = Val(.Item("BackOrderQty").ToString)

                    dPackSize = Val(.Item("PackSize").ToString)

                    ' Packed quantity is shown only for a non-zero pack size: 24 ordered with pack
                    ' size 6 and UOM EA gives 24/6 = 4 before rounding, then "x 6 EA".
                    If dPackSize <> 0 Then
                        sPackedQty = gcmlFunction.RoundNumber((dProdQty / dPackSize), -1) & " x "
                        sPackedQty &= dPackSize & " " & .Item("ProductUOMCode").ToString

                    End If

                    'Get the description and length
                    iLineHeight = 0
                    iIndex = 0

                    sDescription = .Item("ProductDesc").ToString

                    Do While iIndex < sDescription.Length And _bMoreToCome = False
                        If iLineHeight = 0 Then
                            iLineHeight += iLHeight
                        Else
                            iLineHeight += 3.0
                        End If

                        dTempHeight = iLineHeight
                        PrintPreview_CommonFunction.GetWrapText(szfDescSize, sDescription, dWidth, dTempHeight, prbPrintBrickGraphics,
                                                                fntDescFont, iIndex)

                        ' If text remains and another row would not fit, the page ends before this
                        ' line is appended, and the whole line restarts on the next page.
                        If iIndex < sDescription.Length Then
                            If iAvailable - iLineHeight < iLHeight Then
                                _bMoreToCome = True
                                Exit For
                            End If
                        End If

                    Loop

                    ' Placeholders are replaced across the whole builder. Earlier lines have none
                    ' left, so only the new line's placeholders change, and each must be replaced
                    ' before the next template is appended.
                    stbLine.Append(sLine)

                    ' The line's top is its running offset from the page top, which starts after
                    ' the header.
                    stbLine.Replace("%LineY1%", iHeight)
                    stbLine.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbLine.Replace("%Product%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLine.Replace("%Description%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbLine.Replace("%ProductShortDes%", HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))

                    ' Quantities use the number format that clsFormat.FormatNumericValue resolves
                    ' for SALES_INV_QTY, with "Currency" also passed to it.
                    stbLine.Replace("%QtyShipped%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dShpQty), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                    stbLine.Replace("%QtyBackOrdered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dBOQty), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                    stbLine.Replace("%QtyTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dProdQty), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))

                    stbLine.Replace("%UOM%", HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))

                    stbLine.Replace("%UnitPrice%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("UnitPrice").ToString), "Currency")))
                    stbLine.Replace("%PricePreDiscount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("SystemPrice").ToString), "Currency")))
                    stbLine.Replace("%UnitPriceDiscount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("UnitPriceDiscPerc").ToString), "Currency")))
                    stbLine.Replace("%Discount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("DiscountAmount").ToString), "Currency")))
                    stbLine.Replace("%Tax%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("Tax").ToString), "Currency")))


                    stbLine.Replace("%Extension%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("LineTotal").ToString), "Currency")))
                    stbLine.Replace("%LineTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("LineTotal").ToString), "Currency")))
                    stbLine.Replace("%LineExtension%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("LineExtension").ToString), "Currency")))

                    ' Bottom position is top plus height less 2; a line at 70 with height 11 gets
                    ' 79.
                    stbLine.Replace("%LineY2%", iHeight + iLineHeight - 2.0)
                    stbLine.Replace("%LineHeight%", iLineHeight)

                    ' A continued line repeats its detail row on the new page, with the continued
                    ' text in place of the ordered quantities.
                    If _bLineContinued Then
                        stbLine.Replace("%QtyOrdered%", HttpUtility.HtmlEncode(_sContinued))
                        stbLine.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_sContinued))
                    Else
                        stbLine.Replace("%QtyOrdered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(dProdQty), clsFormat.FormatNumericValue("SALES_INV_QTY", typConnection, "Currency"))))
                        stbLine.Replace("%QtyOrd%", HttpUtility.HtmlEncode(sPackedQty))
                    End If

                End With

                ' Height, position and remaining space all advance together so the following rows
                ' stack below this one.
                iSectionHeight += iLineHeight
                iHeight += iLineHeight
                iAvailable -= iLineHeight

                'Print the Customers Product Code the line
                iTempHeight = 0

                ' The customer product row sits directly below the line and may itself set
                ' _bMoreToCome when it does not fit.
                stbLine.Append(GetLineCustProdDetail(iAvailable, iHeight, iTempHeight, typConnection))

                iSectionHeight += iTempHeight
                iHeight += iTempHeight
                iAvailable -= iTempHeight

                ' Notes come from the text left over from the previous page when continuing;
                ' otherwise from the row's Comment.
                If _bLineContinued And _sRemainingNotes <> "" Then
                    sDescription = _sRemainingNotes

                ElseIf Not _bLineContinued Then
                    sDescription = _dtsOrderLines.Tables(0).Rows(_iLineCounter).Item("Comment").ToString()

                End If
                ' Notes are skipped when the page has already run out of room.
                If sDescription <> "" And Not _bMoreToCome Then
                    'Get the note and length

                    If iAvailable < iLNotesHeight Then
                        _sRemainingNotes = sDescription
                        _bMoreToCome = True
                        _bLineContinued = True

                        Exit For
                    End If

                    iLineHeight = 0
                    iIndex = 0

                    Do While iIndex < sDescription.Length And _bMoreToCome = False
                        If iLineHeight = 0 Then
                            iLineHeight += iLNotesHeight
                        Else
                            iLineHeight += 3.0
                        End If

                        dTempHeight = iLineHeight

                        PrintPreview_CommonFunction.GetWrapText(szfNotesSize, sDescription, dWidthNotes, dTempHeight, prbPrintBrickGraphics,
                                                                fntNotesFont, iIndex)

                        If iIndex < sDescription.Length Then

                            ' When more notes remain and the space left after this row is below
                            ' one base line height, the part that fits is printed and the rest is
                            ' kept. If 120 of 300 characters fit, characters 0 to 119 print and
                            ' _sRemainingNotes starts at index 120.
                            If iAvailable - iLineHeight < iLHeight Then
                                _sRemainingNotes = sDescription.Substring(iIndex)
                                _bLineContinued = True
                                _bMoreToCome = True
                                stbLine.Append(sLineNotes)
                                stbLine.Replace("%LineY1%", iHeight)
                                stbLine.Replace("%LineHeight%", iLineHeight)
                                stbLine.Replace("%LineNotes%", HttpUtility.HtmlEncode(sDescription.Substring(0, iIndex)))
                                iSectionHeight += iLineHeight
                                Exit For
                            End If
                        End If
                    Loop


                    ' All notes fit on this page.
                    stbLine.Append(sLineNotes)

                    stbLine.Replace("%LineY1%", iHeight)
                    stbLine.Replace("%LineHeight%", iLineHeight)
                    stbLine.Replace("%LineNotes%", HttpUtility.HtmlEncode(sDescription))

                    iSectionHeight += iLineHeight
                    iHeight += iLineHeight
                    iAvailable -= iLineHeight

                End If

                ' The line finished here, so the next line is not a continuation.
                _bLineContinued = False
                If _bMoreToCome Then
                    Exit For
                End If
            Next
            sLine = stbLine.ToString

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            ' On an error the handler reports it, no lines are returned, and the layout flags stay
            ' as they were.
            Return ""
        Finally
            ' The measuring system and fonts are released on every path, including errors.
            If pstPrintingSystem IsNot Nothing Then pstPrintingSystem.Dispose()
            If fntDescFont IsNot Nothing Then fntDescFont.Dispose()
            If fntNotesFont IsNot Nothing Then fntNotesFont.Dispose()
        End Try

        Return sLine
    End Function

    ''' <summary>
    ''' Wraps the template fragment in a root element and uppercases it, so names and placeholder
    ''' text compare without case. It checks only the root's direct children, reading FONT-SIZE and
    ''' WIDTH from the element whose text equals the placeholder. Any parse error is ignored and the
    ''' defaults stay.
    ''' </summary>
    Private Sub PopulateSalesLineAttributes(ByVal sSalesOrderLine As String, ByRef fntFont As Font, ByRef dWidth As Double, ByVal sValueText As String)

        Try
            Dim iFontSize As Integer
            Dim xdDoc As New XmlDocument
            xdDoc.LoadXml("<LINES>" & sSalesOrderLine.ToUpper & "</LINES>")
            For Each clsNode As XmlNode In xdDoc.ChildNodes(0).ChildNodes
                If clsNode.InnerText = sValueText.ToUpper Then
                    If clsNode.Attributes.Item("FONT-SIZE") IsNot Nothing Then
                        iFontSize = CInt(Val(clsNode.Attributes.Item("FONT-SIZE").Value))
                        fntFont = New Font("Arial", iFontSize, FontStyle.Regular)
                    End If

                    If clsNode.Attributes.Item("WIDTH") IsNot Nothing Then
                        dWidth = Val(clsNode.Attributes.Item("WIDTH").Value)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the "(code - description)" row for the customer's product: code AB1 with description
    ''' Widget gives (AB1 - Widget), and a lone code gives (AB1). With neither, it returns "" and
    ''' adds no height. When the row does not fit, it flags a page break and returns "".
    ''' </summary>
    Private Function GetLineCustProdDetail(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sCustProdDetail As String = ""
        Dim stbCustProdDetail As Text.StringBuilder
        Dim iLCustProdHeight As Integer
        Dim sCPDescription As String = ""
        Dim sCPCode As String = ""

        Try
            stbCustProdDetail = New Text.StringBuilder
            sCustProdDetail = GetReportXML("LineCustProdDetail", iLCustProdHeight, typConnection)

            With _dtsOrderLines.Tables(0).Rows(_iLineCounter)
                sCPCode = .Item("CustProdCode").ToString
                sCPDescription = .Item("CustProdDesc").ToString
                Dim sDetail As String = sCPCode

                ' The separator is added only when both parts are non-blank.
                If sDetail.Trim <> "" And sCPDescription.Trim <> "" Then
                    sDetail &= " - "
                End If
                sDetail &= sCPDescription
                If sDetail.Trim = "" Then
                    Return ""
                End If
                sDetail = "(" & sDetail & ")"
                If iAvailable < iLCustProdHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Return ""
                End If

                stbCustProdDetail.Append(sCustProdDetail)
                stbCustProdDetail.Replace("%LineY1%", iHeight)
                stbCustProdDetail.Replace("%CustProdDesc%", HttpUtility.HtmlEncode(sDetail))

                ' Height is added only when the row is actually printed.
                iSectionHeight += iLCustProdHeight
            End With

            'Return our buffer back to a string
            sCustProdDetail = stbCustProdDetail.ToString

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return sCustProdDetail
    End Function

    ''' <summary>
    ''' Estimates the height of text wrapped at width 170 in 9-point Arial, counting 4 per wrapped
    ''' row, so three rows give 12. Empty text, or a call while _bMoreToCome is set, gives 0.
    ''' </summary>
    Private Function GetTextHeight(ByVal sText As String, ByVal iWidth As Integer, ByVal typConnection As clsConnectionVars) As Integer
        Dim dHeight As Double
        Dim fntFont As Font
        Dim dTempHeight As Double
        Dim dWidth As Double
        Dim iIndex As Integer
        Dim szfSize As SizeF

        Try
            Dim pstPrintingSystem As New DevExpress.XtraPrinting.PrintingSystem()
            Dim prbPrintBrickGraphics As DevExpress.XtraPrinting.BrickGraphics = pstPrintingSystem.Graph
            prbPrintBrickGraphics.PageUnit = GraphicsUnit.Millimeter
            fntFont = New Font("Arial", 9, FontStyle.Regular)
            dWidth = 170

            Do While iIndex < sText.Length And _bMoreToCome = False
                dHeight += 4.0
                dTempHeight = dHeight

                PrintPreview_CommonFunction.GetWrapText(szfSize, sText, dWidth, dTempHeight, prbPrintBrickGraphics, fntFont, iIndex)

                If iIndex >= sText.Length Then
                    Exit Do  'All written
                End If
            Loop

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return CInt(dHeight)
    End Function

    ''' <summary>
    ''' Looks up a cached section by name and returns its template (TextField4), with its section
    ''' height (NumField1) and page height (NumField2) through the ByRef arguments. A name missing
    ''' from the cache returns "" and leaves both heights unchanged; an unloaded cache raises an
    ''' error that is reported here.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sXML As String = ""
        Dim typFormat As cls_Param

        Try
            typFormat = _hstCustOrderFormats.Item(sReportName)
            If typFormat IsNot Nothing Then
                sXML = typFormat.TextField4
                iSectionHeight = CInt(typFormat.NumField1)
                iPageHeight = CInt(typFormat.NumField2)
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sXML
    End Function

End Class
