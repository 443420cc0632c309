' Renders one purchase order as a set of page strings. Each page is built from format rows stored
' as parameters, whose %Name% placeholders are replaced with order values. The constructor loads
' the order's lines, batches, lab tests and extra charges, and picks a format set that is cached
' in shared dictionaries by format name. PrintDocument then builds pages in a loop: the header, as
' many lines as fit, then notes and extra charges once the lines are done, and finally the footer.
' Counter fields carry progress from one page to the next. The shared entry points create one
' instance per order, and the batch variant gathers pages from many orders into print jobs.
Imports Print_Preview
Imports Print_Preview.PrintPreview_CommonFunction
Imports ManageParameters
Imports CentralHandlerLibrary.ApplicationErrorHandler
Imports ICS_Enums.ICS_Enums.Enums
Imports System.Data.SqlClient
Imports System.Text
Imports System.Management
Imports System.Drawing
Imports System.Web
Imports System.Windows.Forms

''' <summary>
''' An instance serves one order and one PrintDocument call, because the page number, line counters
''' and current page builder are never set back to their starting values.
''' </summary>
Public Class clsPrintPurchaseOrder
    Implements IDisposable

    ''' <summary>
    ''' Usable page height for layout; PrintDocument subtracts the header, footer and section
    ''' heights from it. GetHeader replaces it with the DOCUMENT_HEADER row's NumField2 when that
    ''' value is positive.
    ''' </summary>
    Private _decPageHeight As Double = 210
    ''' <summary>
    ''' Markup of the page being composed. PrintDocument moves it into _sPages at each page break
    ''' and starts a new builder, and later reuses it to patch page numbers.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished page markup, one element per page, returned by PrintDocument.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Resume positions kept between pages. The loops in GetLines, GetBatchLines, GetLabTestLines
    ''' and GetExtraChargeLines start from these counters, so a section cut off by a page break
    ''' continues on the next page. The batch and lab test counters go back to 0 only after a
    ''' product line finishes completely.
    ''' </summary>
    Private _iPageNumber, _iLineCounter, _iExtraChargeLineCounter, _iBatchLineCounter, _iLabTestLineCounter As Integer
    ''' <summary>
    ''' _bMoreToCome is set by any section that runs out of room, which makes PrintDocument build
    ''' another page; GetFooter reads it to leave out totals. _bLineContinued marks that an item was
    ''' split, so the next page prints the continued caption or the continued notes title.
    ''' </summary>
    Private _bLineContinued, _bMoreToCome As Boolean
    ''' <summary>
    ''' Y position already used on the current page; each section starts placing rows from this
    ''' value.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typPurchaseOrder As cls_PurchaseOrder
    ''' <summary>
    ''' Images referenced by the page markup, keyed by name. GetLines adds one barcode per line, and
    ''' GetPrintingImages fills in the rest from the first page.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Caches shared by all instances: the format rows of each format name, keyed by row code, and
    ''' the newest LastUpdated stamp seen for that format, which is used to detect later database
    ''' changes.
    ''' </summary>
    Private Shared _dicFormats As New Dictionary(Of String, Dictionary(Of String, cls_Param))
    Private Shared _dicFormatLastUpdated As New Dictionary(Of String, Date)
    Private _dtvLines, _dtvBatches, _dtvLabTests As DataView
    Private _dtsExtraCharges As DataSet
    ''' <summary>
    ''' Supplier product data for the most recent line's product, kept between lines so that
    ''' consecutive lines with the same ProductID reuse it without another lookup.
    ''' </summary>
    Private _typSupplierProduct As New cls_WMS_SupplierProduct
    Private _sCurrencyCode As String                    'Code to print on the purchase order for the currency used
    Private _lDefaultCurrencyID As Long                 'The ID of the default currency
    ''' <summary>
    ''' 1-based position in OrderNotes where the next notes row starts; GetNotes advances it so that
    ''' notes can continue across pages.
    ''' </summary>
    Private _iNoteCharStart As Integer
    ''' <summary>
    ''' True when the supplier or receiver country differs from the company's operation country;
    ''' addresses then print their country line.
    ''' </summary>
    Private _bIncludeCountry As Boolean
    Private _bRequiresAuthorisation As Boolean          'Whether the Purchase Orders require authorisation
    Private _sOrigWatermark As String = ""              'The original watermark in case we change it
    Private Shared _lEXDBulk As Long                    'The ID for the "Bulk" product type for EXD
    Private Shared _lEXDIBC As Long                     'The ID for the "IBC" product type for EXD
    Private Shared _lEXDPKG As Long                     'The ID for the "PKG" product type for EXD
    ''' <summary>
    ''' Format rows used by the instance being rendered; each constructor points this shared field
    ''' at the cached dictionary for its own format before any rendering.
    ''' </summary>
    Private Shared _dicPrintFormats As Dictionary(Of String, cls_Param)
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language the cached formats and translations were loaded for; when it differs from the
    ''' current language, the constructor reloads them.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Translated captions; they are refreshed only when a format is loaded for the first time or
    ''' the language changes.
    ''' </summary>
    Private Shared _sTelephoneNo, _sFaxNumber, _sRePrinted, _sContinued, _sHeadOffice, _sBranch As String
    ''' <summary>
    ''' Purchase order defaults, created on first use and then shared by every instance and by the
    ''' batch printer.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar
    Private _sRepairOrderWatermark As String = ""       'The repair order watermark if we are using that
    Private _sSpecialOrderWatermark As String = ""       'The special order watermark if we are using that
    Private _sBackOrderWatermark As String = ""         'The backorder watermark if we are using that
    Private _bIsSundryOrder As Boolean = False
    Private _bIsWorksOrder As Boolean = False
    Private _bIsRepairOrder As Boolean = False
    Private _bIsSpecialOrder As Boolean = False
    Private _sEnteredByDesc As String = ""
    Private _sEnteredByEmail As String = ""
    Private _sAuthorisedByDesc As String = ""


    ''' <summary>
    ''' Exposes the image table so that PrintBatchPurchaseOrder can pass each order's images to the
    ''' printer along with its pages.
    ''' </summary>
    Public Property Images() As Hashtable
        Get
            Images = _hstImages
        End Get
        Set(value As Hashtable)
            _hstImages = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the order when none is supplied, then composes it and opens the preview. A fresh
    ''' instance is used because all page state lives in instance fields.
    ''' </summary>
    Public Shared Sub PrintPurchaseOrder(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typPurchaseOrder As cls_PurchaseOrder = Nothing)
        Try
            If typPurchaseOrder Is Nothing Then
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(lPurchaseOrderID, typConnection, False)
            End If
            With New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
                .PrintDocument(True, typConnection, "")
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints all Purchase Orders as requested
    ''' </summary>
    ''' <param name="dicOrderIDs">The IDs of the orders to print</param>
    ''' <param name="prgProgress">A progress bar to display progress</param>
    ''' <param name="lblProgress">A label used for numerical progress</param>
    ''' <param name="typConnection">The connection to use to access information</param>
    Public Shared Sub PrintBatchPurchaseOrder(ByVal dicOrderIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars)
        Try
            ' Flow: read watermark settings, ask for printer settings, then compose each order and
            ' add its pages to a buffer. The buffer is printed whenever it reaches the page limit
            ' or an order needs its own watermark. hstImages is replaced by the most recently
            ' composed order's table before each job is sent.
            Dim hstImages As New Hashtable
            Dim prtSettings As New Printing.PrinterSettings
            Dim prtPreview As New PrintPreview(False)
            Dim sPages(), sNewPages() As String
            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim typSettings As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "PRINTING")
            Dim iPageCount, iMaxPage As Integer
            Dim iCurrentLength As Integer
            Dim sOrigWatermark As String = ""
            Dim sRepairOrderWatermark As String = ""
            Dim sBackorderWatermark As String = ""
            Dim bIsRepairOrder, bHasBackorder As Boolean
            Dim sCurrentWatermark As String = ""

            'See if we are using the repair order watermark
            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            ' Each watermark text is looked up only when its default is Yes. An empty text means
            ' that case never triggers a separate job.
            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_REPAIR") = clsYesNoVar.Yes(typConnection) Then sRepairOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "RepairOrder", SearchParam_SortByTypes.Description)
            If _typDefaultValueVar.GetValue_DefaultValue("BACKORDER_WATERMARK") = clsYesNoVar.Yes(typConnection) Then sBackorderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Backorder", SearchParam_SortByTypes.Description)

            'Ask the user for their print settings
            If prtPreview.ShowPrintDialog(prtSettings) <> DialogResult.OK Then Exit Sub

            ' Cancelling the print dialog ends the batch before any order is loaded. The page
            ' limit read through Val falls back to 10 when it is 0 or not numeric. Jobs can exceed
            ' the limit because the check runs only after a whole order is added: with a limit of
            ' 10 and four-page orders, the third order brings the buffer to 12 pages, and all 12
            ' are sent together.
            iMaxPage = Val(typSettings.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If iMaxPage = 0 Then iMaxPage = 10
            ReDim sPages(-1)
            iPageCount = 0

            'Reset the progress bar values
            prgProgress.Value = 0
            prgProgress.Maximum = dicOrderIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicOrderIDs.Count

            Dim iLineCount As Integer = 0

            ' Base watermark of the preview component, restored after each order that is printed
            ' with its own watermark.
            sOrigWatermark = prtPreview.WatermarkText

            For Each lOrderID As Long In dicOrderIDs.Keys
                iPageCount += 1
                ' Each order is loaded with its details; the progress label counts processed
                ' orders, not pages.
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lOrderID, typConnection, False)

                'Find out if this is a repair order
                Dim lRepairOrderType As Long = typPurchaseOrder.OrderTypeID
                Dim lRepairOrderTypeID As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 4, ReturnTypes.NumField1, False)
                bIsRepairOrder = False
                ' An order whose type matches the PURCHASE_ORDER_TYPE entry with NumField1 5
                ' counts as a repair order, the same value the constructor uses for its repair
                ' flag.
                If typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 5, ReturnTypes.NumField1, False) Then
                    bIsRepairOrder = True
                End If

                'Find out if this is a backorder
                bHasBackorder = False
                ' Val makes an empty or non-numeric backorder number count as 0, so only real
                ' backorders are affected, and only when the backorder watermark is enabled.
                If Val(typPurchaseOrder.BackOrderNo) > 0 And sBackorderWatermark <> "" Then
                    bHasBackorder = True
                    sCurrentWatermark = sOrigWatermark
                    If sCurrentWatermark <> "" Then sCurrentWatermark &= vbNewLine
                    sCurrentWatermark &= sBackorderWatermark
                End If

                ' A repair order reuses bHasBackorder to request its own job. Its text replaces
                ' any backorder text built just above, so an order that is both prints with the
                ' repair watermark only.
                If bIsRepairOrder And sRepairOrderWatermark <> "" Then
                    bHasBackorder = True
                    sCurrentWatermark = sOrigWatermark
                    If sCurrentWatermark <> "" Then sCurrentWatermark &= vbNewLine
                    sCurrentWatermark &= sRepairOrderWatermark
                End If

                'If it is then print everything accumulated so far with the original watermark
                If sPages.Length > 0 And bHasBackorder Then
                    ' Pages gathered from earlier orders are flushed first with the plain
                    ' watermark, so the special watermark covers only this order's pages.
                    prtPreview.WatermarkText = sOrigWatermark
                    prtPreview.PrintToPrinter(sPages, Nothing, prtSettings, hstImages)
                    ReDim sPages(-1)
                End If

                ' PrintDocument is called without preview and without a PDF path, so it only
                ' composes and returns the pages, and this code appends them to the buffer.
                With New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
                    'Store any existing list of pages
                    sNewPages = .PrintDocument(False, typConnection, "")
                    hstImages = .Images
                    iCurrentLength = sPages.Length
                    ' Grows the buffer by the new page count. For example, 3 existing pages plus 2
                    ' new ones give indexes 0 to 4, and the copy fills indexes 3 and 4.
                    ReDim Preserve sPages(sPages.Length + sNewPages.Length - 1)
                    For iCount As Integer = 0 To sNewPages.Length - 1
                        sPages(iCurrentLength + iCount) = sNewPages(iCount)
                    Next
                End With

                'If we have a backorder then print it out with the backorder watermark
                If bHasBackorder Then
                    ' The watermarked order goes out as a job of its own, and the buffer is then
                    ' emptied before the base watermark is restored.
                    prtPreview.WatermarkText = sCurrentWatermark
                    prtPreview.PrintToPrinter(sPages, Nothing, prtSettings, hstImages)
                    ReDim sPages(-1)
                    prtPreview.WatermarkText = sOrigWatermark
                End If

                'If we have got up to the maximum number of pages then print them and reset the count
                If sPages.Length >= iMaxPage Then
                    ' Ordinary buffered pages are sent once the limit is reached or passed.
                    prtPreview.PrintToPrinter(sPages, Nothing, prtSettings, hstImages)
                    ReDim sPages(-1)
                End If

                prgProgress.Increment(1)
                iLineCount += 1
                lblProgress.Text = iLineCount & " / " & dicOrderIDs.Count
                ' Lets the form repaint the progress controls between orders.
                Application.DoEvents()
            Next

            'Finally turn the progress bar off
            prgProgress.Value = prgProgress.Maximum

            'And print any leftover pages.
            If sPages.Length > 0 Then
                ' Only this final job passes the application object to PrintToPrinter; the earlier
                ' jobs pass Nothing.
                prtPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, prtSettings, hstImages)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Load up the print formats from the database. These are named with the prefix PURCHASE_ORDER_PRINTING and any subcodes match a print code.
    ''' Get the most recently updated value and use that to verify that we still have the most recent values.
    ''' </summary>
    ''' <param name="sFormatName">The name of the format to load up (only additional printing lines)</param>
    ''' <param name="typConnection">The connection to use to access the database</param>
    Private Sub LoadFormats(ByVal sFormatName As String, ByVal typConnection As clsConnectionVars)
        Try
            ' The dataset holds one row per format section. Each row's Code becomes the key that
            ' GetReportXML looks up.
            Dim dtsParams As DataSet = typConnection.prmParameters.GetParamDataset(sFormatName, True, False)
            Dim iCount As Integer
            Dim typParam As cls_Param

            'Check if there is an error getting the parameters
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsParams)
                ' An empty result leaves the existing cache untouched; an error result is reported
                ' through the handler.
                Case DBConnector.TrueFalseErrorType.False
                    'Store that we have loaded up this language
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    _dicPrintFormats = New Dictionary(Of String, cls_Param)

                    ' Assigning through Item overwrites instead of adding, so when codes repeat
                    ' the last row wins and no error is raised.
                    For iCount = 0 To dtsParams.Tables(0).Rows.Count - 1
                        'Find the relevant Param
                        typParam = typConnection.prmParameters.PopulateParam(dtsParams, iCount)

                        'Use the param to store the values
                        _dicPrintFormats.Item(dtsParams.Tables(0).Rows(iCount).Item("Code")) = typParam
                    Next

                    _dicFormats.Item(sFormatName) = _dicPrintFormats

                    'Find out when this was last updated
                    _dteLastUpdated = CDate(New DataView(dtsParams.Tables(0)) With {.Sort = "LastUpdated DESC"}(0)("LastUpdated"))

                    ' A view sorted by LastUpdated in descending order gives the newest change
                    ' time of the whole format in row 0. This value is stored for the
                    ' IsUpdatedSince check in the constructor.
                    _dicFormatLastUpdated.Item(sFormatName) = _dteLastUpdated

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch excErr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excErr, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads everything PrintDocument needs: the format set, the order-type flags, watermark texts,
    ''' the currency code, the authorisation setting and the row data. Any failure is passed to the
    ''' error handler, and the instance is left partly filled.
    ''' </summary>
    Public Sub New(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim sFormatName As String = ""

            _bIsWorksOrder = False
            _typPurchaseOrder = typPurchaseOrder

            ' Fills the automatic print instructions on the order object. GetHeader and GetFooter
            ' fall back to them when the order's own instructions are blank.
            clsPurchaseOrder.GetPurchaseOrder_AutoPrintInstructions(_typPurchaseOrder, typConnection)

            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            'If we are using different document printing determined by the purchase order type then find that. Otherwise use the default
            'Firstly check if we are a lab test or a works order. Have to do it this way here or else the change event in the drop down 
            'list messes things up
            Dim typPurchaseOrderType = clsParamVar.GetClass(typConnection, "PURCHASE_ORDER_TYPE", ReturnTypes.ID, _typPurchaseOrder.OrderTypeID, False)
            ' The order type's TextField3 names the format set. When it is blank, the type with
            ' NumField1 3 uses the lab test format and every other type uses the standard one.
            sFormatName = typPurchaseOrderType.TextField3
            If sFormatName = "" Then
                If _typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 3, ReturnTypes.NumField1, False) Then
                    sFormatName = "PURCH_ORD_LAB_TEST_PRINT_FORMAT"
                Else
                    sFormatName = "PURCHASE_ORDER_PRINT_FORMAT"
                End If
            End If

            'NumField 1 is the excel export format number. We want to find out whether we are a sundry purchase or something else.
            Select Case typPurchaseOrderType.NumField1
                ' The flags drive the order number prefix in GetHeader, the watermarks in
                ' PrintDocument and the placement of job numbers in GetLines. Values 6 and 8 both
                ' mean a special order, and any other value leaves every flag False.
                Case 2
                    _bIsSundryOrder = True
                Case 4
                    _bIsWorksOrder = True
                Case 5
                    _bIsRepairOrder = True
                Case 6
                    _bIsSpecialOrder = True
                Case 8
                    _bIsSpecialOrder = True
            End Select

            ' Because of Or, the country is hidden only when both the supplier and the receiver
            ' share the company's operation country.
            If _typCompanyInfo.OperationAddress.CountryID <> _typPurchaseOrder.SupplierAddress.CountryID Or _typCompanyInfo.OperationAddress.CountryID <> _typPurchaseOrder.ReceiverAddress.CountryID Then
                _bIncludeCountry = True
            Else
                _bIncludeCountry = False
            End If

            'See if we are using the repair order watermark
            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            ' Each watermark text stays empty unless its setting is Yes; PrintDocument relies on
            ' that when it appends the texts.
            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_REPAIR") = clsYesNoVar.Yes(typConnection) Then _sRepairOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "RepairOrder", SearchParam_SortByTypes.Description)
            If _typDefaultValueVar.GetValue_DefaultValue("PURCH_WATERMARK_SPECIAL") = clsYesNoVar.Yes(typConnection) Then _sSpecialOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "SpecialOrder", SearchParam_SortByTypes.Description)
            If _typDefaultValueVar.GetValue_DefaultValue("BACKORDER_WATERMARK") = clsYesNoVar.Yes(typConnection) Then _sBackOrderWatermark = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Backorder", SearchParam_SortByTypes.Description)

            'Find out if we use currency codes on the Purchase Orders
            _lDefaultCurrencyID = Val(_typDefaultValueVar.GetValue("PURCH_DEFAULT_CURRENCY", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            ' Val turns a missing default currency into 0. The code is left empty only when the
            ' order uses the default currency and the divisions module is not installed. In every
            ' other case the description of the order's currency parameter is printed in brackets.
            If _lDefaultCurrencyID = _typPurchaseOrder.CurrencyID And Not clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.modDivisions_Activated, typConnection, False) Then    'For the moment only put the code on the Purchase Order if we have multiple divisions and the currency ID is not the default currency
                _sCurrencyCode = ""
            Else
                _sCurrencyCode = "(" & typConnection.prmParameters.GetParamID("CURRENCY_TYPE", SearchParam_Types.ID, _typPurchaseOrder.CurrencyID, SearchParam_SortByTypes.Description) & ")"
            End If

            'See if we require authorisation
            If CLng(Val(_typDefaultValueVar.GetValue("PURCH_REQUIRE_AUTH", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID) Then
                _bRequiresAuthorisation = True
            End If

            'Check if we have already loaded up this format
            If Not _dicFormats.ContainsKey(sFormatName) Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(sFormatName, typConnection)
                'Get the translations
                _sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Telephone", SearchParam_SortByTypes.Description)
                _sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Fax", SearchParam_SortByTypes.Description)
                _sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint", SearchParam_SortByTypes.Description)
                _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)", SearchParam_SortByTypes.Description)
                _sHeadOffice = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Head Office", SearchParam_SortByTypes.Description)
                _sBranch = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Branch", SearchParam_SortByTypes.Description)

                'Get the excise types which will be used in look up
                _lEXDBulk = Val(clsParamVar.GetValue(typConnection, "PRODUCT_TYPE", ReturnTypes.Code, "Bulk", ReturnTypes.ID, False, False))
                ' Product type IDs used by GetExtraChargeLines to group excise quantities; Val
                ' gives 0 when a code is not found.
                _lEXDIBC = Val(clsParamVar.GetValue(typConnection, "PRODUCT_TYPE", ReturnTypes.Code, "IBC", ReturnTypes.ID, False, False))
                _lEXDPKG = Val(clsParamVar.GetValue(typConnection, "PRODUCT_TYPE", ReturnTypes.Code, "PKG", ReturnTypes.ID, False, False))

            ElseIf clsCommonFunctions.IsUpdatedSince(_dicFormatLastUpdated.Item(sFormatName), sFormatName, typConnection) Then
                ' For a cached format in the same language, the rows are reloaded only when the
                ' database reports changes after the stored LastUpdated time.
                LoadFormats(sFormatName, typConnection)

            End If

            'Use the stored document formats
            _dicPrintFormats = _dicFormats.Item(sFormatName)

            ' After the shared format dictionary is pointed at this format, the lines, batches and
            ' lab tests are loaded as DataViews. GetBatchLines and GetLabTestLines narrow the
            ' batch and lab test views to one line at a time with a RowFilter.
            _dtvLines = clsPurchaseOrderLine.GetPurchaseOrderLines(typPurchaseOrder.ID, _bIsSundryOrder, typConnection, "grdPurchaseOrderProduct")
            _dtvBatches = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection, "grdPurchaseOrderBatches")

            'Load up the list of extra charges
            _dtsExtraCharges = clsPurchaseOrderExtraCharges.GetPurchaseOrderExtraCharges(typPurchaseOrder.ID, typConnection)
            _dtvLabTests = clsPurchaseOrderLabTest.GetPurchaseOrderLabTestLines(typPurchaseOrder.ID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Composes all pages, then shows the preview, writes a PDF when a path is given, or just
    ''' returns the pages when neither applies. The printed-flag update runs in every mode that gets
    ''' through without an exception.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal sPDFPath As String = "") As String()
        Dim iEndHeight, iHeaderHeight, iSectionHeight As Integer
        Try
            Dim sHeader As String = ""

            ' Notes start again from their first character for this document.
            _iNoteCharStart = 1

            ReDim _sPages(-1)

            'Generate the report in string format
            sHeader = GetHeader(iHeaderHeight, typConnection)
            ' The header and footer heights are the same on every page, so they are read once
            ' here. This first GetFooter call is only for its height, and its text is discarded.
            GetFooter(iEndHeight, typConnection)

            ' Forces at least one pass. Each pass builds one page, and a section sets the flag
            ' again when it runs out of room.
            _bMoreToCome = True

            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the finished page is moved into _sPages and a new page
                ' starts at height 0.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight

                iSectionHeight = 0
                ' Lines get the space between the header and the footer. For example, a page
                ' height of 210 with 40 used and a 30-high footer leaves 140.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iEndHeight, iSectionHeight, typConnection))
                _iCurrPageHeight += iSectionHeight

                iSectionHeight = 0
                ' Notes are placed only after every line is done, and extra charges only after the
                ' notes are done. An overflow in one section therefore moves the later sections to
                ' the next page.
                If Not _bMoreToCome Then
                    _stbCurrentPage.Append(GetNotes(_decPageHeight - _iCurrPageHeight - iEndHeight, iSectionHeight, typConnection))
                    _iCurrPageHeight += iSectionHeight

                    iSectionHeight = 0
                End If

                If Not _bMoreToCome Then
                    _stbCurrentPage.Append(GetExtraChargeLines(_decPageHeight - _iCurrPageHeight - iEndHeight, iSectionHeight, typConnection))
                    _iCurrPageHeight += iSectionHeight

                    iSectionHeight = 0
                End If

                ' The footer is added last so that it knows whether more pages follow, and shows
                ' either the totals or the continued caption.
                _stbCurrentPage.Append(GetFooter(iEndHeight, typConnection))
            End While
            ' The last page is still in the builder when the loop ends, so it is appended here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'Now go through the pages and add the page numbers
            Dim iCount As Integer
            ' Page numbers are filled in only now because the total is unknown while pages are
            ' being built. For example, the second page of a three-page order gets 2 and 3.
            For iCount = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iCount))
                _stbCurrentPage.Replace("%PageNo%", iCount + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCount) = _stbCurrentPage.ToString
            Next

            'Populate the Images collection
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)

            'Now I have the page, call the print preview object
            Dim prtPreview As New PrintPreview(False)

            'If the user is a superuser then allow editing in preview
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                ' Superusers may edit the rendered pages inside the preview.
                prtPreview.EditingMode = True
            End If

            ' The component's default watermark is saved so it can be restored after the
            ' order-specific texts are appended.
            _sOrigWatermark = prtPreview.WatermarkText

            ' Watermarks are composed only for preview or PDF output. When pages are only
            ' returned, the caller sets watermarks itself, as PrintBatchPurchaseOrder does.
            If bPreview Or sPDFPath <> "" Then

                ' A backorder watermark takes priority: when it applies, the repair and special
                ' texts are skipped. Otherwise repair and special texts may be stacked on separate
                ' lines under the base watermark.
                prtPreview.WatermarkText = _sOrigWatermark
                'Add the repair order or special order watermark information if appropriate
                If Val(_typPurchaseOrder.BackOrderNo) > 0 And _sBackOrderWatermark <> "" Then
                    If prtPreview.WatermarkText <> "" Then
                        prtPreview.WatermarkText &= vbNewLine
                    End If
                    prtPreview.WatermarkText &= _sBackOrderWatermark
                Else
                    If _bIsRepairOrder Then
                        If prtPreview.WatermarkText <> "" Then
                            prtPreview.WatermarkText &= vbNewLine
                        End If
                        prtPreview.WatermarkText &= _sRepairOrderWatermark
                    End If
                    If _bIsSpecialOrder Then
                        If prtPreview.WatermarkText <> "" Then
                            prtPreview.WatermarkText &= vbNewLine
                        End If
                        prtPreview.WatermarkText &= _sSpecialOrderWatermark
                    End If
                End If

            End If


            If bPreview Then
                ' The order's printing options are passed to the preview along with the pages and
                ' images.
                Dim typPrintingOption = clsPrintingOption.GetPurchaseOrderPrintingOption(_typPurchaseOrder.ID, typConnection, _typPurchaseOrder)
                prtPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOption)

                prtPreview.WatermarkText = _sOrigWatermark
            ElseIf sPDFPath <> "" Then
                ' With messages suppressed, the component keeps PDF errors in ErrorException
                ' instead of showing them. The error is reported through the handler and then
                ' cleared, so a later export starts without it.
                If typConnection.chlHandler.SuppressMessages Then PrintPreview.SuppressErrors = True
                prtPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                If Not PrintPreview.ErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, vbCritical)
                    PrintPreview.ErrorException = Nothing
                End If
                prtPreview.WatermarkText = _sOrigWatermark
            End If

            ' Runs for every output mode, including pages composed only for batch printing. The
            ' header shows the reprint caption when the order's PrintedFlag is nonzero.
            clsPurchaseOrder.UpdatePrintedFlag(_typPurchaseOrder.ID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

        ' Returns whatever pages exist even after an error, so a caller gets an empty array only
        ' when composition failed before the first page was stored.
        Return _sPages

    End Function

    ''' <summary>
    ''' Builds the header markup once per document. Every page reuses this string, so pages differ
    ''' only in the sections below it and the page-number placeholders.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbHeader As New StringBuilder
            Dim sLocation As String = ""
            Dim sSupplier As String = ""
            Dim sReceiver As String = ""
            Dim sSupplierTempCode As String = ""
            Dim SupplierTerms As String = ""
            Dim typUser As New ICS_Security.clsUser
            Dim decTotalOrderValue As Decimal = 0.00
            Dim typUserInfo As ICS_Security.cls_User
            Dim typSupplier As cls_Creditor
            Dim typEmail As New cls_Email
            Dim sFullPurchOrderCode As String


            'Get the printed location of the company
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.modDivisions_Activated, typConnection, False) Then
                With _typCompanyInfo.PostalAddress
                    sLocation = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode & vbNewLine
                    If _bIncludeCountry Then sLocation &= ._CountryDescription
                End With

                'Get the printed supplier name
                sSupplier = _typPurchaseOrder.SupplierName & vbNewLine
                With _typPurchaseOrder.SupplierAddress
                    sSupplier &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                    If _bIncludeCountry Then sSupplier &= vbNewLine & ._CountryDescription
                End With

                'Get the printed receiver name
                sReceiver = _typPurchaseOrder.ReceiverName & vbNewLine
                With _typPurchaseOrder.ReceiverAddress
                    sReceiver &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                    If _bIncludeCountry Then sReceiver &= vbNewLine & ._CountryDescription
                End With
            Else
                'Get the printed location of the company
                With _typCompanyInfo.PostalAddress
                    sLocation = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode & vbNewLine
                    If _bIncludeCountry Then sLocation &= ._CountryDescription
                End With

                'Get the printed supplier name
                sSupplier = _typPurchaseOrder.SupplierName & vbNewLine
                With _typPurchaseOrder.SupplierAddress
                    sSupplier &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                    If _bIncludeCountry Then sSupplier &= vbNewLine & ._CountryDescription
                End With

                'Get the printed receiver name
                sReceiver = _typPurchaseOrder.ReceiverName & vbNewLine
                With _typPurchaseOrder.ReceiverAddress
                    sReceiver &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                    If _bIncludeCountry Then sReceiver &= vbNewLine & ._CountryDescription
                End With
            End If

            ' The DOCUMENT_HEADER row's page height comes back through the ByRef argument into
            ' decTotalOrderValue, which here only carries that height.
            stbHeader.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, iPageHeight:=decTotalOrderValue))

            ' A positive height from the header format replaces the default page height for the
            ' whole document.
            If decTotalOrderValue > 0 Then _decPageHeight = decTotalOrderValue

            'Set the reprint field
            If _typPurchaseOrder.PrintedFlag <> 0 Then
                ' A nonzero printed flag means the order was printed before, so the translated
                ' reprint caption is shown; otherwise the placeholder is blanked.
                stbHeader.Replace("%RePrint%", HttpUtility.HtmlEncode(_sRePrinted))
            Else
                stbHeader.Replace("%RePrint%", "")
            End If
            With _typCompanyInfo
                stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(.Name))
                stbHeader.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(sLocation))
                stbHeader.Replace("%TelephoneNo%", HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%FaxNumber%", HttpUtility.HtmlEncode(.FaxNo))
                stbHeader.Replace("%ABNNumber%", HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%WEBAddress%", HttpUtility.HtmlEncode(.WebAddress))
                stbHeader.Replace("%OurEmail%", HttpUtility.HtmlEncode(.EmailAddress))
                stbHeader.Replace("%OurContact%", HttpUtility.HtmlEncode(.OperationContact))
                ' Branch fields are filled only when divisions are installed. A company branch
                ' equal to the HO_BRANCH preference's TextField1 prints the head office caption,
                ' and any other branch prints the branch caption.
                If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.modDivisions_Activated, typConnection, False) Then
                    Dim typParam = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "HO_BRANCH")
                    If .CompBranch = typParam.TextField1 Then
                        'Translate we are the head office
                        stbHeader.Replace("%BranchDesc%", HttpUtility.HtmlEncode(_sHeadOffice))
                    Else
                        stbHeader.Replace("%BranchDesc%", HttpUtility.HtmlEncode(_sBranch))
                    End If
                    stbHeader.Replace("%CompBranch%", HttpUtility.HtmlEncode(.CompBranch))
                End If
            End With

            'Get the name of the user who entered this order
            With _typPurchaseOrder
                ' Gets the entering user's description and then their email. A blank email is
                ' replaced by the company address before the placeholder is filled.
                typUser.GetDetails(.EnteredByID, "", _sEnteredByDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                typUserInfo = New ICS_Security.cls_User
                typUserInfo = ICS_Security.clsUser.GetUser(.EnteredByID)
                _sEnteredByEmail = typUserInfo.Email

                ' The supplier record provides its code, the description of its trading terms and
                ' its default email. GetDefaultEmail returns an empty email object when none is
                ' stored.
                typSupplier = clsCreditor.GetCreditor(_typPurchaseOrder.SupplierID, typConnection, True)
                sSupplierTempCode = typSupplier.Code
                SupplierTerms = clsParamVar.GetClass(typConnection, "TRADING_TERMS", ReturnTypes.ID, typSupplier.TermsID, False).Description

                typEmail = GetDefaultEmail(ReferenceType.CREDITOR, typSupplier.ID, typConnection)

                'Get the full purchase order code
                sFullPurchOrderCode = ""
                ' The prefix follows the order-type flags in the order works, repair, special. For
                ' example, repair order 1234 with backorder number 2 prints as R1234-2, and a
                ' standard order gets no prefix.
                If _bIsWorksOrder Then
                    sFullPurchOrderCode = "W"
                ElseIf _bIsRepairOrder Then
                    sFullPurchOrderCode = "R"
                ElseIf _bIsSpecialOrder Then
                    sFullPurchOrderCode = "S"
                End If
                sFullPurchOrderCode &= .OrderNo & "-" & .BackOrderNo

                stbHeader.Replace("%OrderNo%", sFullPurchOrderCode)
                stbHeader.Replace("%OrderDate%", typConnection.mlpProcessor.FormatDate(.OrderDate, "DATE_Short"))
                stbHeader.Replace("%CustDetails%", HttpUtility.HtmlEncode(sSupplier))
                stbHeader.Replace("%ABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
                stbHeader.Replace("%Attention%", HttpUtility.HtmlEncode(.SupplierContact))
                'Also replace the supplier email address
                stbHeader.Replace("%SupplierEmail%", HttpUtility.HtmlEncode(typEmail.EmailAddress))
                stbHeader.Replace("%SupplierNo%", HttpUtility.HtmlEncode(sSupplierTempCode))
                stbHeader.Replace("%SupplierTelephone%", HttpUtility.HtmlEncode(.SupplierTelephone))
                stbHeader.Replace("%SupplierFax%", HttpUtility.HtmlEncode(.SupplierFax))
                stbHeader.Replace("%Terms%", HttpUtility.HtmlEncode(SupplierTerms))

                stbHeader.Replace("%DestinationDetails%", HttpUtility.HtmlEncode(sReceiver))
                stbHeader.Replace("%ReceiverContact%", HttpUtility.HtmlEncode(.ReceiverContact))
                stbHeader.Replace("%OrderWantedBy%", typConnection.mlpProcessor.FormatDate(.DateWanted, "DATE_Short"))
                stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(.Reference))
                stbHeader.Replace("%DeliveryDocketNo%", HttpUtility.HtmlEncode(.DeliveryDocketNo))
                stbHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(_sEnteredByDesc))
                If _sEnteredByEmail = "" Then _sEnteredByEmail = _typCompanyInfo.EmailAddress
                stbHeader.Replace("%UserEmail%", HttpUtility.HtmlEncode(_sEnteredByEmail))
                ' Reset first, so that when authorisation is not required the later replace blanks
                ' the placeholder instead of showing a name left from an earlier call.
                _sAuthorisedByDesc = ""
                If _bRequiresAuthorisation Then
                    typUser.GetDetails(.AuthorisedByID, "", _sAuthorisedByDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                    stbHeader.Replace("%AuthorisedByName%", HttpUtility.HtmlEncode(_sAuthorisedByDesc))
                End If

                'Clear the authorised by details if we are not using authorisation
                stbHeader.Replace("%AuthorisedByName%", HttpUtility.HtmlEncode(_sAuthorisedByDesc))

                ' The order's own instructions take precedence; blank or whitespace-only
                ' instructions fall back to the first automatic instruction.
                If _typPurchaseOrder.Instructions.Trim <> "" Then
                    stbHeader.Replace("%Instructions%", HttpUtility.HtmlEncode(_typPurchaseOrder.Instructions))
                Else
                    stbHeader.Replace("%Instructions%", HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction1))
                End If
                stbHeader.Replace("%Instructions2%", HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction2))

                stbHeader.Replace("%Currency%", HttpUtility.HtmlEncode(_sCurrencyCode))

            End With


            sReturn = stbHeader.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the first default email row for the reference, or a new empty cls_Email when there
    ''' is none or the query fails.
    ''' </summary>
    Private Function GetDefaultEmail(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars) As cls_Email
        Dim lstEmailIDs As New List(Of cls_Email)
        Dim typNewEmail As New cls_Email
        Try
            Dim dtsEmail As System.Data.DataSet = clsEmail.GetEmail_Default_Dataset(eReferenceType, lReferenceID, typConnection)
            With typConnection.chlHandler.DatabaseObject
                Select Case .DatasetIsEmpty(dtsEmail)
                    Case DBConnector.TrueFalseErrorType.False
                        For iCount As Integer = 0 To dtsEmail.Tables(0).Rows.Count - 1
                            lstEmailIDs.Add(clsEmail.Populate_Email(typConnection, dtsEmail, iCount))
                        Next
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, vbCritical)
                End Select
            End With


            If lstEmailIDs.Count > 0 Then
                typNewEmail = lstEmailIDs(0)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return typNewEmail
    End Function

    ''' <summary>
    ''' Footer markup is built fresh for each page because the totals depend on whether more pages
    ''' follow. The ByRef height is the DOCUMENT_FOOTER row's section height.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbFooter As New StringBuilder
            Dim sDestination As String = ""
            stbFooter.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection))

            sDestination = _typPurchaseOrder.ReceiverName & vbNewLine

            'Get the printed receiver name
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.modDivisions_Activated, typConnection, False) Then
                With _typPurchaseOrder.ReceiverAddress
                    sDestination &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                    If _bIncludeCountry Then sDestination &= vbNewLine & ._CountryDescription
                End With
            Else
                'Get the printed receiver name
                With _typPurchaseOrder.ReceiverAddress
                    sDestination &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                    If _bIncludeCountry Then sDestination &= vbNewLine & ._CountryDescription
                End With
            End If

            stbFooter.Replace("%DestinationDetails%", HttpUtility.HtmlEncode(sDestination))

            'Get the instructions
            If _typPurchaseOrder.Instructions.Trim <> "" Then
                stbFooter.Replace("%Instructions%", HttpUtility.HtmlEncode(_typPurchaseOrder.Instructions))
            Else
                stbFooter.Replace("%Instructions%", HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction1))
            End If
            stbFooter.Replace("%Instructions2%", HttpUtility.HtmlEncode(_typPurchaseOrder._AutoPrintInstruction2))

            'If there is more to come don't put the totals on the page until we reach the end
            If _bMoreToCome Then
                ' Intermediate pages leave the amounts blank and show the continued caption in the
                ' total field; only the last page shows amounts.
                stbFooter.Replace("%GoodsTotal%", "")
                stbFooter.Replace("%FreightAmount%", "")
                stbFooter.Replace("%SubTotalExtras%", "")
                stbFooter.Replace("%TaxAmount%", "")
                stbFooter.Replace("%GSTAmount%", "")
                stbFooter.Replace("%TotalOrder%", HttpUtility.HtmlEncode(_sContinued))
            Else
                With _typPurchaseOrder
                    stbFooter.Replace("%GoodsTotal%", typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"))
                    stbFooter.Replace("%FreightAmount%", typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"))
                    ' Goods plus extra charges: for example, 100.00 goods and 20.00 freight give
                    ' 120.00. The same tax figure fills both tax placeholders.
                    Dim decTotalExtras As Decimal = .SubTotal + .TotalExtraCharges
                    stbFooter.Replace("%SubTotalExtras%", typConnection.mlpProcessor.FormatNumber(decTotalExtras, "Currency"))
                    stbFooter.Replace("%TaxAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
                    stbFooter.Replace("%GSTAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
                    stbFooter.Replace("%TotalOrder%", typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"))
                End With
            End If

            stbFooter.Replace("%Currency%", HttpUtility.HtmlEncode(_sCurrencyCode))

            stbFooter.Replace("%EnteredByName%", HttpUtility.HtmlEncode(_sEnteredByDesc))
            stbFooter.Replace("%AuthorisedByName%", HttpUtility.HtmlEncode(_sAuthorisedByDesc))

            'Finally add the purchase message for stock orders or works orders
            Dim dtsMessage1 As DataSet = typConnection.prmParameters.GetParamDataset("PURCHASE_MESSAGE_1", True, False)
            ' Each message contributes the text of its first row flagged Yes. Unlike the other
            ' values, this text is inserted without HTML encoding.
            Dim dtsMessage2 As DataSet = typConnection.prmParameters.GetParamDataset("PURCHASE_MESSAGE_2", True, False)
            stbFooter.Replace("%PurchaseMSG1%", GetMessageFromParam(dtsMessage1, typConnection))
            stbFooter.Replace("%PurchaseMSG2%", GetMessageFromParam(dtsMessage2, typConnection))

            sReturn = stbFooter.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Appends as many product lines as fit into iAvailable, returns their markup and adds the
    ''' height used to iSectionHeight. For each line it writes the main row, then the short
    ''' description, supplier row, job number, batches, lab tests, notes and a separator. It stops
    ''' with _bMoreToCome set when something does not fit.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbLines As New StringBuilder
            Dim sSingleLine As String = ""
            Dim iSingleLineHeight As Integer
            Dim iHeight As Integer
            Dim sSupplierProduct As String = ""
            Dim iSupplierProductHeight As Integer
            Dim sShortDescLine As String = ""
            Dim iShortDescLineHeight As Integer
            Dim sProductShortDesc As String = ""
            Dim sNotesLine As String = ""
            Dim iNotesLineHeight As Integer
            Dim iTempNoteCharStart, iNoteLineLength As Integer
            Dim sTempNoteString As String = ""
            Dim sTempNoteCopy As String = ""
            Dim decNoteLines As Decimal
            Dim iMFGLineHeight As Integer
            Dim sProductCode As String = ""
            Dim dblLineWidth As Double
            Dim iWidthAvail As Integer
            Dim lTaxID As Long
            Dim iLineSeparatorHeight As Integer
            Dim sLineSeparator As String = ""
            Dim decTaxNumber, decTax, decCostIncTax As Decimal
            Dim iSubSectionHeight As Integer
            Dim sTemp As String
            ' Height added for each wrapped description line after the first.
            Const decLineHeight As Decimal = 3

            Dim decNoteHeight As Decimal
            Dim iNoteLenCount As Integer
            Dim sizeCheck As SizeF = New SizeF()
            ' A DevExpress printing graphics object set to millimetres and a 10 pt Arial font are
            ' used only to measure how the description wraps.
            Dim brick As DevExpress.XtraPrinting.BrickGraphics = CType(New DevExpress.XtraPrinting.PrintingSystem(), DevExpress.XtraPrinting.PrintingSystemBase).Graph
            brick.PageUnit = System.Drawing.GraphicsUnit.Millimeter
            Dim fntIn As New Font("Arial", 10, FontStyle.Regular)

            iHeight = _iCurrPageHeight

            ' Row templates and heights come from the format; the LINE_DETAILS row also supplies
            ' the wrap width in NumField3.
            sSingleLine = GetReportXML("LINE_DETAILS", iSingleLineHeight, typConnection, iWordWrapWidth:=dblLineWidth)
            sSupplierProduct = GetReportXML("SUPPLIER_LINE_DETAILS", iSupplierProductHeight, typConnection)
            sShortDescLine = GetReportXML("SHORT_DESC_LINE", iShortDescLineHeight, typConnection)
            sNotesLine = GetReportXML("LINE_NOTES", iNotesLineHeight, typConnection)
            sLineSeparator = GetReportXML("LINE_SEPARATOR", iLineSeparatorHeight, typConnection)

            ' A format without a wrap width falls back to 100.
            If dblLineWidth = 0 Then dblLineWidth = 100

            'Determine the amount of characters to be returned
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
                ' The loop starts from the stored counter, so a new page continues with the line
                ' that did not fit on the previous one. A main row that cannot fit ends the page
                ' at once.
                If iAvailable < iSingleLineHeight Then
                    _bMoreToCome = True

                    Exit For
                End If

                With _dtvLines(_iLineCounter)
                    ' Supplier product data is looked up only when the product changes. ProductID
                    ' is set afterwards so that the comparison works for the next line.
                    If _typSupplierProduct.ProductID <> .Item("ProductID") Then
                        'Get the purchase unit of measure for this product
                        _typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(_typPurchaseOrder.SupplierID, .Item("ProductID"), Val(.Item("ProductUOMID").ToString), typConnection, False, False, 0)
                        _typSupplierProduct.ProductID = .Item("ProductID")
                    End If
                    ' The supplier row shows the supplier's code and description only where they
                    ' differ from ours. For example, our code ABC with supplier code X-1 and the
                    ' same description gives X-1; if the description also differs, the row shows
                    ' X-1, a dash, then the description.
                    If _typSupplierProduct.ProductCode.Trim <> "" AndAlso _typSupplierProduct.ProductCode.Trim <> .Item("ProductCode").ToString.Trim Then sProductCode = _typSupplierProduct.ProductCode Else sProductCode = ""
                    If _typSupplierProduct.ProductDescription.Trim <> "" AndAlso _typSupplierProduct.ProductDescription.Trim <> .Item("ProductDesc").ToString.Trim Then
                        If sProductCode.Trim <> "" Then
                            sProductCode &= " - "
                            sProductCode &= _typSupplierProduct.ProductDescription
                        Else
                            sProductCode = _typSupplierProduct.ProductDescription
                        End If
                    End If
                End With

                sProductShortDesc = _dtvLines(_iLineCounter).Item("ProductShortDesc").trim

                ' Despite its name, this is the vertical room left after the main row plus any
                ' short description and supplier rows. When nothing remains, the whole line moves
                ' to the next page.
                iWidthAvail = iAvailable
                iWidthAvail -= iSingleLineHeight

                If sProductShortDesc <> "" And iShortDescLineHeight > 0 Then
                    iWidthAvail -= iShortDescLineHeight
                End If
                If sProductCode <> "" Then
                    iWidthAvail -= iSupplierProductHeight
                End If

                If iWidthAvail <= 0 Then
                    _bMoreToCome = True
                    Exit For
                End If

                sTemp = _dtvLines(_iLineCounter).Item("ProductDesc").ToString

                ' The description height starts at one row and grows by 3 for each extra line
                ' until GetWrapText reports that every character fits. For example, with a row
                ' height of 5 and a description needing three lines, the heights tried are 5, 8
                ' and 11, and 11 is used.
                decNoteHeight = 0
                iNoteLenCount = 0

                'First get the string reduced to allow for the minimum length, then reduce the largest remaining string down until it fits
                Do While iNoteLenCount < sTemp.Length And _bMoreToCome = False
                    If decNoteHeight = 0 Then
                        decNoteHeight += (iSingleLineHeight)
                    Else
                        decNoteHeight += decLineHeight
                    End If

                    'Get the text that will fit into the available number of lines. dblLineWidth contains the available MM length.
                    Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizeCheck, sTemp, dblLineWidth, decNoteHeight, brick, fntIn, iNoteLenCount)

                    If iNoteLenCount = 0 Then Exit Do

                    ' If the text still does not fit and the larger height leaves less than one
                    ' row of space, the line moves to the next page before any of it is written.
                    If iNoteLenCount < sTemp.Length Then
                        If iAvailable - decNoteHeight < iSingleLineHeight Then
                            _bMoreToCome = True
                            Exit For
                        End If
                    End If
                Loop

                stbLines.Append(sSingleLine)

                With _dtvLines(_iLineCounter)
                    ' A line already started on the previous page prints the continued caption
                    ' instead of the quantity. The flag is then cleared so that later lines show
                    ' their quantities.
                    If _bLineContinued = True Then
                        stbLines.Replace("%Quantity%", HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(.Item("QtyOrdered"), clsFormat.FormatNumericValue("PURORD_QUANTITY", typConnection, "Currency")))
                    End If
                    stbLines.Replace("%LineY1%", iHeight)
                    stbLines.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbLines.Replace("%ProductCode%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    ' One barcode image per line is stored under a key built from the line number
                    ' and product code, for the template to refer to.
                    _hstImages.Item("BARCODE_" & .Item("LineNumber").ToString & "_" & .Item("ProductCode").ToString) = clsBarCodeInfo.GetBarCodeImage("PRODUCT_LINE", .Item("ProductCode").ToString, typConnection, False)
                    stbLines.Replace("%ProductDescription%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    sProductShortDesc = .Item("ProductShortDesc").trim
                    stbLines.Replace("%ProductShortDescription%", HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbLines.Replace("%UnitOfMeasure%", HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    stbLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(.Item("Notes").ToString))
                    stbLines.Replace("%JobNumber%", HttpUtility.HtmlEncode(.Item("ManufactJobCode").ToString))
                    lTaxID = .Item("TaxID")
                    ' The tax parameter's NumField1 is a percentage. For example, 10 gives 0.1, so
                    ' a unit cost of 50 gives tax of 5 and 55 including tax, and the percent
                    ' placeholder shows 10.
                    decTaxNumber = CDec(Val(clsParamVar.GetValue(typConnection, "TAX", ReturnTypes.ID, lTaxID, ReturnTypes.NumField1, False, False).ToString) / 100)
                    Dim decUnitCost As Decimal = .Item("UnitCost")
                    decTax = decUnitCost * decTaxNumber
                    decCostIncTax = decUnitCost + decTax
                    Dim sSizeper As String = Format(decTaxNumber * 100, "#.##").ToString
                    stbLines.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitCost, clsFormat.FormatNumericValue("PURORD_UNITCOST", typConnection, "Decimal")))
                    stbLines.Replace("%UnitTax%", typConnection.mlpProcessor.FormatNumber(decTax, clsFormat.FormatNumericValue("PURORD_UNITTAX", typConnection, "Currency")))
                    stbLines.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decCostIncTax, clsFormat.FormatNumericValue("PURORD_UNITCOSTINCLTAX", typConnection, "Currency")))
                    stbLines.Replace("%GST%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), clsFormat.FormatNumericValue("PURORD_TAX", typConnection, "Currency")))
                    stbLines.Replace("%GSTPct%", sSizeper)
                    stbLines.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("LineExtendedCost"), clsFormat.FormatNumericValue("PURORD_EXTCOST", typConnection, "Currency")))
                    stbLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURORD_LINETOTAL", typConnection, "Currency")))
                    ' Lines without an original date leave the wanted-by field blank.
                    If IsDBNull(.Item("OriginalDate")) Then
                        stbLines.Replace("%WantedBy%", "")
                    Else
                        stbLines.Replace("%WantedBy%", typConnection.mlpProcessor.FormatDate(.Item("OriginalDate"), clsFormat.FormatDateValue("PURORD_WANTEDBY", typConnection, "DATE_Short")))
                    End If
                End With

                ' The wrap loop does not run for an empty description, so one row height is used
                ' instead.
                If decNoteHeight = 0 Then decNoteHeight = iSingleLineHeight
                stbLines.Replace("%LineHeight%", decNoteHeight)

                iHeight += decNoteHeight
                iAvailable -= decNoteHeight
                iSectionHeight += decNoteHeight

                ' Once the main row is written, running out of room for the rows after it sets
                ' _bLineContinued. The next page then repeats this line with the continued
                ' caption.
                If sProductShortDesc <> "" And iShortDescLineHeight > 0 Then
                    If iAvailable < iShortDescLineHeight Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If
                    'Do we have any short description
                    stbLines.Append(sShortDescLine)
                    stbLines.Replace("%LineY1%", iHeight)
                    stbLines.Replace("%ShortDescription%", HttpUtility.HtmlEncode(sProductShortDesc))

                    iHeight += iShortDescLineHeight
                    iAvailable -= iShortDescLineHeight
                    iSectionHeight += iShortDescLineHeight
                End If

                If sProductCode <> "" Then
                    If iAvailable < iSupplierProductHeight Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If
                    'Do we have any supplier code information to put out
                    stbLines.Append(sSupplierProduct)
                    stbLines.Replace("%LineY1%", iHeight)
                    stbLines.Replace("%ProductDescription%", HttpUtility.HtmlEncode(sProductCode))

                    iHeight += iSupplierProductHeight
                    iAvailable -= iSupplierProductHeight
                    iSectionHeight += iSupplierProductHeight

                    'Put the job number alongside the supplier code information
                    If Val(_dtvLines(_iLineCounter).Item("ManufactJobID").ToString) > 0 Then
                        ' When a supplier row was printed, the job number sits on that row at its
                        ' Y position and takes no extra height.
                        stbLines.Append(GetReportXML("MFGJOB_LINE_DETAILS", iMFGLineHeight, typConnection))
                        stbLines.Replace("%JobNumber%", HttpUtility.HtmlEncode(_dtvLines(_iLineCounter).Item("ManufactJobCode").ToString))
                        stbLines.Replace("%LineY1%", iHeight - iSupplierProductHeight)
                    End If
                End If

                'Only put out the job number if we are a sundry order and we did not print out anything for the stock code to fit it in. It will always
                'fit in because it is only done once and there are usually 2 lines spare. This stops it from being duplicated if we run off a page
                If _bIsSundryOrder Or sProductCode = "" Then
                    ' A separate job number row with its own height is added when the order is
                    ' sundry or no supplier row was printed. It is not checked against the
                    ' available space.
                    With _dtvLines(_iLineCounter)
                        If Val(.Item("ManufactJobID").ToString) > 0 Then
                            stbLines.Append(GetReportXML("MFGJOB_LINE_DETAILS", iMFGLineHeight, typConnection))
                            stbLines.Replace("%JobNumber%", HttpUtility.HtmlEncode(.Item("ManufactJobCode").ToString))
                            stbLines.Replace("%LineY1%", iHeight)
                            iHeight += iMFGLineHeight
                            iAvailable -= iMFGLineHeight
                            iSectionHeight += iMFGLineHeight
                        End If
                    End With
                End If

                iSubSectionHeight = 0
                ' Batch rows for this line come next. iAvailable is passed by value, so the height
                ' they used comes back in iSubSectionHeight and is subtracted here.
                stbLines.Append(GetBatchLines(iAvailable, iHeight, _dtvLines(_iLineCounter).Item("ID"), iSubSectionHeight, typConnection))
                iHeight += iSubSectionHeight
                iAvailable -= iSubSectionHeight
                iSectionHeight += iSubSectionHeight

                ' A batch or lab test overflow leaves the line counter on this line and keeps the
                ' sub counters. The next page therefore repeats the line row and carries on with
                ' the remaining batches or tests.
                If _bMoreToCome Then
                    'If we have reached the max number of lines then exit the routine
                    Exit For
                End If

                'After the line do we have any lab test information to print
                iSubSectionHeight = 0
                stbLines.Append(GetLabTestLines(iAvailable, iHeight, _dtvLines(_iLineCounter).Item("ID"), iSubSectionHeight, typConnection))
                iHeight += iSubSectionHeight
                iAvailable -= iSubSectionHeight
                iSectionHeight += iSubSectionHeight

                If _bMoreToCome Then
                    'If we have reached the max number of lines then exit the routine
                    Exit For
                End If

                ' Line notes are printed in fixed chunks of 85 characters instead of measured
                ' text.
                If sNotesLine <> "" Then
                    sTempNoteCopy = Trim(_dtvLines(_iLineCounter).Item("Notes").ToString)

                    'Stores where to start printing notes from
                    iTempNoteCharStart = 1

                    'How many characters/words per note line
                    iNoteLineLength = 85

                    'While there is still more to print
                    If Len(sTempNoteCopy) > 0 Then
                        ' The number of chunks is rounded up: 170 characters give 2 and 171 give
                        ' 3. The whole notes block must fit, otherwise the line continues on the
                        ' next page.
                        decNoteLines = Len(sTempNoteCopy) / iNoteLineLength
                        If Fix(decNoteLines) < decNoteLines Then
                            decNoteLines = Fix(decNoteLines) + 1
                        Else
                            decNoteLines = Fix(decNoteLines)
                        End If

                        If iAvailable < iNotesLineHeight * decNoteLines Then
                            _bMoreToCome = True
                            _bLineContinued = True
                            Exit For
                        End If

                        ' Each pass takes the first 85 characters and removes them from the copy,
                        ' so iTempNoteCharStart stays at 1 throughout.
                        Do While Len(sTempNoteCopy) > 0
                            'Get up to {iNoteLineLength} number of characters from position iTempNoteCharStart
                            sTempNoteString = Mid(sTempNoteCopy, iTempNoteCharStart, iNoteLineLength)

                            'Remove the inputting line from the notes and trim the rest.
                            sTempNoteCopy = Mid(sTempNoteCopy, iNoteLineLength + 1)

                            'If there is anything to print then print it
                            If sTempNoteString <> "" Then
                                'Put the line of the invoice out
                                stbLines.Append(sNotesLine)
                                stbLines.Replace("%LineY1%", iHeight)
                                stbLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(sTempNoteString))
                                iSectionHeight += iNotesLineHeight

                                'Increment the y number
                                iHeight += iNotesLineHeight
                                iAvailable -= iNotesLineHeight
                            End If
                        Loop
                    End If
                End If

                If _bMoreToCome Then
                    Exit For
                End If

                'Add the line separator
                stbLines.Append(sLineSeparator)
                ' The separator closes a fully printed line. After it, the batch and lab test
                ' counters restart for the next line.
                stbLines.Replace("%LineY1%", iHeight)

                iHeight += iLineSeparatorHeight
                iAvailable -= iLineSeparatorHeight
                iSectionHeight += iLineSeparatorHeight

                _iBatchLineCounter = 0
                _iLabTestLineCounter = 0
            Next

            sReturn = stbLines.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Appends the batch rows of one purchase order line, starting at iHeight and resuming at
    ''' _iBatchLineCounter. It returns their markup and adds their height to iSectionHeight.
    ''' </summary>
    Private Function GetBatchLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByVal lPurchaseOrderLineID As Long, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbBatchLines As New StringBuilder
            Dim sBatchLine As String = ""
            Dim iBatchLineHeight As Integer

            sBatchLine = GetReportXML("BATCH_LINE_DETAILS", iBatchLineHeight, typConnection)

            Dim dteUseByDate, dteMfgDate As Date
            ' The shared batch view is filtered to this line, so the counter indexes rows within
            ' that filtered view.
            _dtvBatches.RowFilter = "PurchaseOrderLineID = " & lPurchaseOrderLineID
            If _dtvBatches.Count > 0 Then
                For _iBatchLineCounter = _iBatchLineCounter To _dtvBatches.Count - 1
                    ' A batch row that does not fit stops the loop with the counter still on it
                    ' and marks the line as continued.
                    If iAvailable < iBatchLineHeight Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If
                    stbBatchLines.Append(sBatchLine)
                    With _dtvBatches(_iBatchLineCounter)
                        ' Null dates become Nothing before they are formatted.
                        If Not IsDBNull(.Item("UseByDate")) Then dteUseByDate = CDate(.Item("UseByDate")) Else dteUseByDate = Nothing
                        If Not IsDBNull(.Item("MfgDate")) Then dteMfgDate = CDate(.Item("MfgDate")) Else dteMfgDate = Nothing
                        stbBatchLines.Replace("%LineY1%", iHeight)
                        stbBatchLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Decimal"))
                        stbBatchLines.Replace("%BatchNo%", HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                        stbBatchLines.Replace("%UseByDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(dteUseByDate, "DATE_Short")))
                        stbBatchLines.Replace("%MfgDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(dteMfgDate, "DATE_Short")))
                        stbBatchLines.Replace("%GradeCode%", HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                        stbBatchLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(.Item("Notes").ToString))

                        iHeight += iBatchLineHeight
                        iAvailable -= iBatchLineHeight
                        iSectionHeight += iBatchLineHeight
                    End With
                Next
            End If

            sReturn = stbBatchLines.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetBatchLines for lab tests, plus an optional wrapped note under
    ''' each test. It resumes at _iLabTestLineCounter and reports the height used through
    ''' iSectionHeight.
    ''' </summary>
    Private Function GetLabTestLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByVal lPurchaseOrderLineID As Long, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbLabTestLines As New StringBuilder
            Dim sLabTestLine As String = ""
            Dim iLabTestLineHeight As Integer
            Dim decUnitCost, decTaxNumber, decTax, decCostIncTax As Decimal
            Dim lTaxID As Long
            Dim decNoteHeight As Decimal
            Dim iNoteLenCount As Integer
            Dim dblNoteLen As Double
            Dim sizeCheck As SizeF = New SizeF()
            Dim brick As DevExpress.XtraPrinting.BrickGraphics = CType(New DevExpress.XtraPrinting.PrintingSystem(), DevExpress.XtraPrinting.PrintingSystemBase).Graph
            brick.PageUnit = System.Drawing.GraphicsUnit.Millimeter
            Dim fntIn As New Font("Arial", 9, FontStyle.Regular)
            Dim sLabTestNote As String = ""

            sLabTestLine = GetReportXML("LAB_TEST_LINE_DETAILS", iLabTestLineHeight, typConnection)
            Dim iLabTestNoteHeight As Integer
            ' The note row's wrap width comes from NumField3 of LAB_TEST_LINE_NOTES, and 200 is
            ' used when the format has none.
            Dim sLabTestNoteLine As String = GetReportXML("LAB_TEST_LINE_NOTES", iLabTestNoteHeight, typConnection, iWordWrapWidth:=dblNoteLen)
            Const decLineHeight As Decimal = 3

            If dblNoteLen = 0 Then dblNoteLen = 200

            'Loop through all the lines
            _dtvLabTests.RowFilter = "PurchaseOrderLineID = " & lPurchaseOrderLineID
            If _dtvLabTests.Count > 0 Then
                For _iLabTestLineCounter = _iLabTestLineCounter To _dtvLabTests.Count - 1
                    'If we can't fit the last line in then exit the loop
                    If iAvailable < iLabTestLineHeight + IIf(_dtvLabTests(_iLabTestLineCounter).Item("Notes").ToString <> "", iLabTestNoteHeight, 0) Then
                        ' A test row is started only when it and one note row both fit; the note
                        ' row is counted only when the test has notes.
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If
                    stbLabTestLines.Append(sLabTestLine)
                    With _dtvLabTests(_iLabTestLineCounter)
                        decUnitCost = CDec(.Item("UnitCost"))
                        ' SetXMLPosition is applied with the LineYPlus name and the current height
                        ' before the %LineY1% placeholder and the value placeholders are filled.
                        clsCommonFunctions.SetXMLPosition(stbLabTestLines, "LineYPlus", iHeight, typConnection)
                        stbLabTestLines.Replace("%LineY1%", iHeight)
                        stbLabTestLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Decimal"))
                        stbLabTestLines.Replace("%TestCode%", HttpUtility.HtmlEncode(.Item("TestCode").ToString))
                        stbLabTestLines.Replace("%TestDesc%", HttpUtility.HtmlEncode(.Item("TestDesc").ToString))

                        'Calculate the tax and cost
                        lTaxID = .Item("TaxID")
                        ' Uses the same tax calculation as GetLines: the rate's NumField1 divided
                        ' by 100, multiplied by the unit cost.
                        decTaxNumber = CDec(Val(clsParamVar.GetValue(typConnection, "TAX", ReturnTypes.ID, lTaxID, ReturnTypes.NumField1, False, False).ToString) / 100)
                        decUnitCost = CDec(.Item("UnitCost"))
                        decTax = decUnitCost * decTaxNumber
                        decCostIncTax = decUnitCost + decTax
                        stbLabTestLines.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitCost, clsFormat.FormatNumericValue("PURORD_UNITCOST", typConnection, "Decimal")))
                        stbLabTestLines.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decCostIncTax, clsFormat.FormatNumericValue("PURORD_UNITCOSTINCLTAX", typConnection, "Currency")))
                        stbLabTestLines.Replace("%GST%", typConnection.mlpProcessor.FormatNumber(.Item("TaxAmount"), clsFormat.FormatNumericValue("PURORD_TAX", typConnection, "Currency")))
                        stbLabTestLines.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("ExtCost"), clsFormat.FormatNumericValue("PURORD_EXTCOST", typConnection, "Currency")))
                        stbLabTestLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURORD_LINETOTAL", typConnection, "Currency")))

                        iHeight += iLabTestLineHeight
                        iAvailable -= iLabTestLineHeight
                        iSectionHeight += iLabTestLineHeight

                        If .Item("Notes").ToString.Trim <> "" Then
                            sLabTestNote = .Item("Notes").ToString

                            iNoteLenCount = 0
                            decNoteHeight = 0

                            'First get the string reduced to allow for the minimum length, then reduce the largest remaining string down until it fits
                            Do While iNoteLenCount < sLabTestNote.Length And _bMoreToCome = False
                                ' Wraps the note the same way GetLines wraps descriptions: it
                                ' starts at one note row and adds 3 for each extra line.
                                If decNoteHeight = 0 Then
                                    decNoteHeight += (iLabTestNoteHeight)
                                Else
                                    decNoteHeight += decLineHeight
                                End If

                                'Get the text that will fit into the available number of lines. dblNoteLen contains the available MM length.
                                Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizeCheck, sLabTestNote, dblNoteLen, decNoteHeight, brick, fntIn, iNoteLenCount)

                                If iNoteLenCount = 0 Then Exit Do

                                If iNoteLenCount < sLabTestNote.Length Then
                                    ' If the note cannot fit, the loop ends with this test's row
                                    ' already appended to the page and the counter still on this
                                    ' test, so the next page starts again from it.
                                    If iAvailable - decNoteHeight < iLabTestNoteHeight Then
                                        _bMoreToCome = True
                                        Exit For
                                    End If
                                End If
                            Loop


                            'Make sure the amount is not 0
                            If decNoteHeight = 0 Then decNoteHeight = iLabTestNoteHeight

                            If _bMoreToCome = False Then
                                'Finally if we can still fit stuff in print it.
                                stbLabTestLines.Append(sLabTestNoteLine)
                                stbLabTestLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(.Item("Notes").ToString))
                                stbLabTestLines.Replace("%LineHeight%", decNoteHeight)
                                clsCommonFunctions.SetXMLPosition(stbLabTestLines, "LineYPlus", iHeight, typConnection)

                                iHeight += decNoteHeight
                                iAvailable -= decNoteHeight
                                iSectionHeight += decNoteHeight
                            End If
                        End If
                    End With
                Next
            End If
            sReturn = stbLabTestLines.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Appends extra charge rows in whatever room is left after lines and notes, resuming at
    ''' _iExtraChargeLineCounter. When excise is enabled, it fills excise quantities into charge
    ''' descriptions.
    ''' </summary>
    Private Function GetExtraChargeLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim stbExtraLines As New StringBuilder
            Dim sExtraLine As String = ""
            Dim iExtraLineHeight, iLineHeight As Integer
            Dim decTotalEXDBulk, decTotalEXDIBC, decTotalEXDPKG As Decimal
            Dim lEXDBulk, lEXDIBC, lEXDPKG As Long

            decTotalEXDBulk = 0
            decTotalEXDIBC = 0
            decTotalEXDPKG = 0

            ' Excise handling is on only when the default's ID equals the ID of the Yes parameter.
            Dim bUseExcise As Boolean = CLng(Val(_typDefaultValueVar.GetValue("USE_EXCISE_FOR_PURCHASE_ORDER", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID)

            iLineHeight = _iCurrPageHeight

            sExtraLine = GetReportXML("EXTRA_CHG_DETAILS", iExtraLineHeight, typConnection)

            ' When the charges start fresh and more than two rows fit, one row of height is left
            ' empty above them. For example, 20 available with rows 6 high gives about 3.3 rows,
            ' so the gap is kept.
            If Not _bLineContinued AndAlso _dtsExtraCharges.Tables(0).Rows.Count > 0 AndAlso iAvailable / iExtraLineHeight > 2 Then
                iLineHeight += iExtraLineHeight
                iAvailable -= iExtraLineHeight
                iSectionHeight += iExtraLineHeight
            End If

            'If we have bulk, IBC or Package working out the total quantities
            If bUseExcise Then
                ' Quantities are summed over every line by product type, using the product type
                ' IDs loaded in the constructor. The charge IDs that receive these totals come
                ' from the EXD defaults instead.
                lEXDBulk = Val(_typDefaultValueVar.GetValue("EXD-BULK", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                lEXDIBC = Val(_typDefaultValueVar.GetValue("EXD-IBC", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                lEXDPKG = Val(_typDefaultValueVar.GetValue("EXD-PKG", clsDefaultValueVar.EnumReturnValue.DefaultValue))


                For iCount As Integer = 0 To _dtvLines.Count - 1
                    With _dtvLines(iCount)
                        Select Case Val(.Item("ProdTypeID").ToString)
                            Case _lEXDBulk
                                decTotalEXDBulk += Mod_GlobalVariables.gcmlFunction.GetValue(.Item("ExciseUnit").ToString, 6)
                            Case _lEXDIBC
                                decTotalEXDIBC += Mod_GlobalVariables.gcmlFunction.GetValue(.Item("ExciseUnit").ToString, 6)
                            Case _lEXDPKG
                                decTotalEXDPKG += Mod_GlobalVariables.gcmlFunction.GetValue(.Item("ExciseUnit").ToString, 6)
                        End Select
                    End With
                Next
            End If

            For _iExtraChargeLineCounter = _iExtraChargeLineCounter To _dtsExtraCharges.Tables(0).Rows.Count - 1
                If iAvailable < iExtraLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                stbExtraLines.Append(sExtraLine)
                With _dtsExtraCharges.Tables(0).Rows(_iExtraChargeLineCounter)
                    stbExtraLines.Replace("%LineY1%", iLineHeight)
                    stbExtraLines.Replace("%ChargeCode%", HttpUtility.HtmlEncode(.Item("ChargeCode").ToString))
                    stbExtraLines.Replace("%ChargeDescription%", HttpUtility.HtmlEncode(.Item("ChargeDesc").ToString))
                    ' For an excise charge whose description contains %V1%, that marker is
                    ' replaced by the total for its product type passed through RoundNumber. Other
                    ' charges keep their description unchanged.
                    If bUseExcise Then
                        Select Case Val(.Item("ChargeID").ToString)
                            Case lEXDBulk
                                'Put in the value if necessary
                                If .Item("ChargeDesc").ToString.Contains("%V1%") Then
                                    stbExtraLines.Replace("%V1%", Mod_GlobalVariables.gcmlFunction.RoundNumber(decTotalEXDBulk, 1))
                                End If
                            Case lEXDIBC
                                'Put in the value if necessary
                                If .Item("ChargeDesc").ToString.Contains("%V1%") Then
                                    stbExtraLines.Replace("%V1%", Mod_GlobalVariables.gcmlFunction.RoundNumber(decTotalEXDIBC, 1))
                                End If
                            Case lEXDPKG
                                'Put in the value if necessary
                                If .Item("ChargeDesc").ToString.Contains("%V1%") Then
                                    stbExtraLines.Replace("%V1%", Mod_GlobalVariables.gcmlFunction.RoundNumber(decTotalEXDPKG, 1))
                                End If
                        End Select


                    End If
                    stbExtraLines.Replace("%GST%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), "Currency"))
                    stbExtraLines.Replace("%ChargeTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal"), "Currency"))
                    ' The line total is the charge plus its tax; for example, 50.00 and 5.00 print
                    ' 55.00.
                    stbExtraLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal") + .Item("Tax"), "Currency"))

                    iLineHeight += iExtraLineHeight
                    iAvailable -= iExtraLineHeight
                    iSectionHeight += iExtraLineHeight

                    If _bMoreToCome Then
                        Exit For
                    End If
                End With
            Next

            sReturn = stbExtraLines.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Prints the order notes from _iNoteCharStart onward, breaking at line breaks or at 85
    ''' characters on a space. It returns an empty string when nothing is left to print.
    ''' </summary>
    Private Function GetNotes(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        Try
            Dim stbNotes As New StringBuilder
            Dim sNotesSection As String = ""
            Dim sNotesHeader As String = ""
            Dim iNotesHeaderHeight As Integer
            Dim decNumLines As Decimal
            Dim iEndCharPos, iEndCharInc As Integer
            Dim iNoteLength As Integer
            Dim sNoteString As String = ""
            Dim sNoteLine As String = ""
            Dim iHeight As Integer
            iNoteLength = 85
            iHeight = _iCurrPageHeight

            sNoteString = Trim(Mid(_typPurchaseOrder.OrderNotes, _iNoteCharStart))

            If Len(sNoteString) = 0 Then Return ""

            sNotesHeader = GetReportXML("NOTES_HEADER", iNotesHeaderHeight, typConnection)

            decNumLines = GetNumberLines(sNoteString, vbCrLf, iNoteLength, typConnection)

            ' A notes block that starts fresh gets the "Notes:" header only when more than three
            ' header heights fit. A continued block always gets "Notes (cont...):".
            If _bLineContinued = False Then
                If Len(sNoteString) > 0 Then
                    If iAvailable / iNotesHeaderHeight > 3 Then
                        stbNotes.Append(sNotesHeader)
                        stbNotes.Replace("%LineY1%", iHeight)
                        stbNotes.Replace("%NotesTitle%", HttpUtility.HtmlEncode("Notes:"))

                        iHeight += iNotesHeaderHeight
                        iSectionHeight += iNotesHeaderHeight
                        iAvailable -= iNotesHeaderHeight
                    End If
                End If
            Else
                stbNotes.Append(sNotesHeader)
                stbNotes.Replace("%LineY1%", iHeight)
                stbNotes.Replace("%NotesTitle%", HttpUtility.HtmlEncode("Notes (cont...):"))

                iHeight += iNotesHeaderHeight
                iSectionHeight += iNotesHeaderHeight
                iAvailable -= iNotesHeaderHeight
            End If
            'Reset the line continued flag
            _bLineContinued = False

            ' From here on, iNotesHeaderHeight holds the height of one NOTES row, which the loop
            ' uses both for the fit check and for advancing the position.
            sNotesSection = GetReportXML("NOTES", iNotesHeaderHeight, typConnection)

            Do While Len(sNoteString) > 0
                If iAvailable < iNotesHeaderHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit Do
                End If

                'Get the end position of this section
                iEndCharPos = GetEndLine(sNoteString, vbCrLf, iNoteLength, iEndCharInc, typConnection)

                ' For example, a 100-character note with no line break and a space at position 80
                ' yields 80 and no extra skip. A line break at position 6 yields 6 plus a skip of
                ' 1, which moves past both break characters.
                sNoteLine = Left(sNoteString, iEndCharPos)

                ' The position is advanced within OrderNotes itself and the rest is read again
                ' from there, so after a page break printing resumes at the same place.
                _iNoteCharStart += (iEndCharPos + iEndCharInc)
                sNoteString = Trim(Mid(_typPurchaseOrder.OrderNotes, _iNoteCharStart))

                'Don't print empty notes
                If sNoteLine <> "" Then
                    ' Empty chunks, such as the gap between two consecutive line breaks, advance
                    ' the position without printing a row.
                    stbNotes.Append(sNotesSection)
                    stbNotes.Replace("%LineY1%", iHeight)
                    stbNotes.Replace("%Notes%", HttpUtility.HtmlEncode(sNoteLine))

                    iHeight += iNotesHeaderHeight
                    iSectionHeight += iNotesHeaderHeight
                    iAvailable -= iNotesHeaderHeight
                End If

            Loop

            Return stbNotes.ToString

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Returns the template text (TextField4) of a named format row and passes back its section
    ''' height (NumField1), page height (NumField2) and wrap width (NumField3). An unknown name
    ''' returns an empty string and leaves the ByRef values as the caller set them.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0, Optional ByRef iWordWrapWidth As Integer = 0) As String
        Dim sReturn As String = ""
        Try
            Dim typParam As cls_Param


            If _dicPrintFormats.ContainsKey(sReportName) Then

                typParam = _dicPrintFormats.Item(sReportName)

                sReturn = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
                iWordWrapWidth = typParam.NumField3

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns TextField4 of the first row whose FlagField1 equals Yes, or an empty string when no
    ''' row is flagged; Exit Try skips the remaining rows.
    ''' </summary>
    Private Function GetMessageFromParam(ByVal dtsDataSet As DataSet, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim iRowCount As Integer

            With dtsDataSet.Tables(0)
                For iRowCount = 0 To .Rows.Count - 1
                    If .Rows(iRowCount).Item("FlagField1") = DBConnector.YesNoType.Yes Then
                        sReturn = .Rows(iRowCount).Item("TextField4")
                        Exit Try
                    End If
                Next
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Counts how many printed lines a string needs when each line ends at the next separator or
    ''' after iMaxLength characters. For example, with a limit of 85, a 200-character string without
    ''' separators is cut at 85 and again at 85, leaving 30, which gives 3 lines.
    ''' </summary>
    Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByVal typConnection As clsConnectionVars) As Integer
        Dim iLines As Integer = 0
        Try
            Dim iEndLine As Integer = 0


            Do While Len(sStr) > 0
                'Find the next occurence of sStrChar
                iEndLine = InStr(sStr, sStrChar, CompareMethod.Binary)

                If iEndLine = 0 Then
                    'if not found set to max
                    iEndLine = iMaxLength
                End If

                If iEndLine > iMaxLength Then
                    iEndLine = iMaxLength

                End If

                ' A cut beyond the end of the text is clamped to just past its end.
                If iEndLine > Len(sStr) Then
                    iEndLine = Len(sStr) + 1

                End If

                'Otherwise add one to the number of lines count
                iLines += 1

                ' A remainder shorter than the limit is counted as the last line, with no further
                ' scanning.
                If Len(sStr) < iMaxLength Then
                    Exit Do
                End If

                sStr = Mid(sStr, iEndLine + 1)
            Loop


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            Return iLines
        End Try
        Return iLines

    End Function

    ''' <summary>
    ''' Returns how many characters of sStr form the next notes row. Through iIncPos it also returns
    ''' how many separator characters to skip: 1 when the cut falls at a separator or the end of the
    ''' text, 0 when a long row is broken at a space.
    ''' </summary>
    Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByRef iIncPos As Integer, ByVal typConnection As clsConnectionVars) As Integer
        Dim iLines As Integer
        Try

            'Find the next occurence of sStrChar
            iLines = InStr(sStr, sStrChar, CompareMethod.Binary)

            ' With no separator, the whole remaining text is the candidate row.
            If iLines > Len(sStr) Or iLines = 0 Then
                iLines = Len(sStr)
            End If

            ' A candidate longer than the limit is cut at the last space within the limit, or cut
            ' exactly at the limit when that stretch has no space.
            If iLines > iMaxLength Then
                iLines = iMaxLength
                iIncPos = 0

                'Find the previous occurence of a space
                iLines = InStrRev(Left(sStr, iMaxLength), " ", , CompareMethod.Binary)

                If iLines <= 0 Then
                    iLines = iMaxLength
                End If

            Else
                iIncPos = 1
            End If

            If iLines < 0 Then iLines = 0


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            Return iLines
        End Try
        Return iLines
    End Function

    ''' <summary>
    ''' Composes the order and writes the PDF to the folder and file name, which are simply
    ''' concatenated. It returns True whenever at least one page was produced, whether or not the
    ''' PDF step reported an error.
    ''' </summary>
    Public Function PrintPurchaseOrderToPDF(ByVal lPurchaseOrderID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars, Optional ByVal typPurchaseOrder As cls_PurchaseOrder = Nothing) As Boolean
        Dim bReturn As Boolean = False
        Try
            If typPurchaseOrder Is Nothing Then
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(lPurchaseOrderID, typConnection, False)
            End If
            With New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
                If .PrintDocument(False, typConnection, sPdfOutputFolder & sFilename).Length > 0 Then
                    bReturn = True
                End If
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)

        End Try
        Return bReturn
    End Function
#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only drops references, including the shared _dicPrintFormats, which the next constructor
        ' sets again from _dicFormats.
        If Not Me.disposedValue Then
            If disposing Then
                _stbCurrentPage = Nothing
                _sPages = Nothing
                _hstImages = Nothing
                _dicPrintFormats = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
