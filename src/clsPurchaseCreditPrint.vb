Imports System.Text
Imports System.Web
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters.cls_Param
Imports Print_Preview.PrintPreview_CommonFunction

''' <summary>
''' Lays out one purchase credit note as page text from template sections, adds copies, then
''' previews, prints or saves it. Each instance is built for one invoice, and its line counters make
''' it lay out once.
''' </summary>
Class clsPurchaseCreditPrint
    Implements IDisposable

#Region "Class Level Variables"

    'decPageHeight
    Private _decPageHeight As Decimal = 210

    'hstPrintFormats
    Private _hstPrintFormats As Hashtable

    'dteLastUpdated
    Private _dteLastUpdated As Date

    'dtsMessages
    Private _dtsMessages As DataSet

    'dtsGenericMessages
    Private _dtsGenericMessages As DataSet

    'lCurrentLanguageID
    Private _lCurrentLanguageID As Object

    'sReprint
    Private _sReprint As String

    'hstTax
    Private _hstTax As Hashtable

    'hstCustProdDesc
    Private _hstCustProdDesc As New Hashtable

    'typDefaultValueVar_PC
    Private _typDefaultValueVar_PC As clsDefaultValueVar

    'Alternative print formats
    'hstStandardFormats
    Private _hstStandardFormats As Hashtable

    'hstAlternativeFormats
    Private _hstAlternativeFormats As Hashtable

    'dteAltLastUpdated
    Private _dteAltLastUpdated As Date

    'lAltCurrentLanguageID
    Private _lAltCurrentLanguageID As Long

    'typPrintField
    Private _typPrintField As ManageParameters.cls_Param

    'typAltFormatLink
    Private _typAltFormatLink As ManageParameters.cls_Param

    'typAltFormat
    Private _typAltFormat As ManageParameters.cls_Param

    'lAltFieldID
    Private _lAltFieldID As Long

    'lAltFormatID
    Private _lAltFormatID As Long

    'sFormatName
    Private _sFormatName As String

    'typConnection
    Private _typConnection As clsConnectionVars

    'stbCurrentPage
    Private _stbCurrentPage As New StringBuilder

    'sPages
    Private _sPages() As String

    'iPageNumber
    Private _iPageNumber As Integer

    'iLineCounter
    Private _iLineCounter As Integer

    'iBatchLineCounter
    Private _iBatchLineCounter As Integer

    'bMoreToCome
    Private _bMoreToCome As Boolean

    'bLineContinued
    Private _bLineContinued As Boolean

    'iCurrPageHeight
    Private _iCurrPageHeight As Integer

    'typInvoice
    Private _typInvoice As cls_FMS_InvoiceHeader

    'typCustAddress
    Private _typCustAddress As New cls_Address

    'typDestAddress
    Private _typDestAddress As New cls_Address

    'hstImages
    Private _hstImages As New Hashtable

    'typCompanyInfo
    Private _typCompanyInfo As cls_CompanyInfo

    'typPurchaseCredit
    Private _typPurchaseCredit As cls_PurchaseCredit

    'typDebtor
    Private _typDebtor As New cls_Debtor

    'sTerms
    Private _sTerms As String

    'sRemainingNotes
    Private _sRemainingNotes As String

    'dteDeliverByDate
    Private _dteDeliverByDate As Date
#End Region

#Region "Properties"

    'Images 
    ReadOnly Property Images As Hashtable
        Get
            ' Images referenced by the pages plus any signatures. PrintDocument fills it, so read
            ' it after printing.
            Return _hstImages
        End Get
    End Property
#End Region

#Region "Public functions and subs"

    ''' <summary>
    ''' PrintInvoicePDF
    ''' </summary>
    ''' <param name="lInvoiceID">System.Int64</param>
    ''' <param name="sPdfOutputFolder">System.String</param>
    ''' <returns>System.Boolean</returns>
    ''' <remarks></remarks>
    Public Function PrintInvoicePDF(ByVal lInvoiceID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String,
                                    ByVal typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing) As Boolean

        ' Returns True when any pages were produced. The folder and file name are joined as given,
        ' so the folder must end with a separator.
        PrintInvoicePDF = False
        Try
            'Get the invoice object
            If typInvoice Is Nothing Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If

            'Create new purchase credit print object
            With New clsPurchaseCreditPrint(typInvoice, typConnection)

                'Print 
                If .PrintDocument(False, Nothing, sPdfOutputFolder & sFilename).Length > 0 Then
                    PrintInvoicePDF = True
                End If

                .Dispose()
            End With

        Catch excError As Exception
            'Error handling 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' PrintInvoice
    ''' </summary>
    ''' <param name="lInvoiceID">System.Int64</param>
    ''' <remarks></remarks>
    Public Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing,
                             Optional pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        ' With printer settings the document prints straight away; without them, the preview
        ' opens.
        Try
            'Get the invoice object
            If typInvoice Is Nothing Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If

            'Create new purchase credit print object
            With New clsPurchaseCreditPrint(typInvoice, typConnection)

                'Print 
                If pstPrinterSettings IsNot Nothing Then
                    .PrintDocument(False, pstPrinterSettings)
                Else
                    .PrintDocument(True)
                End If

            End With

        Catch excError As Exception
            'Error handling 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' PrintBatchInvoices
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label,
                                  ByVal typConnection As clsConnectionVars)
        Try
            Dim hstImage As New Hashtable

            'Create Print Dialog
            Dim pstSettings As New System.Drawing.Printing.PrinterSettings
            Dim prtPreview As New Print_Preview.PrintPreview(False)

            'Create DefaultValues for the printing settings
            Dim typDefaults As New clsDefaultValueVar(typConnection, "PRINTING")
            ' The printer is chosen once for the whole batch, and cancelling prints nothing.
            If prtPreview.ShowPrintDialog(pstSettings) <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            Dim sMaxPagesPerJob As String = typDefaults.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)
            ' Val gives 0 for an empty or non-numeric setting, so 10 pages per job is used.
            Dim iMaxPagesPerJob As Integer = Val(sMaxPagesPerJob)
            If iMaxPagesPerJob = 0 Then
                iMaxPagesPerJob = 10
            End If

            Dim sPages() As String = {}
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicInvoiceIDs.Count

            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim iPreviousLength As Integer
            Dim iLoop As Integer
            Dim lKey As Long
            Dim sCurrentPage() As String
            Dim iCount2 As Integer
            For Each lKey In dicInvoiceIDs.Keys

                'Get entry at lKey
                typInvoice = clsInvoice.GetInvoiceDetail(lKey, typConnection)

                'Create purchase credit object
                With New clsPurchaseCreditPrint(typInvoice, typConnection)
                    'Print
                    sCurrentPage = .PrintDocument(False)
                    ' Read after PrintDocument, which fills Images. PrintDocument(False) with no
                    ' settings or path only returned the pages.
                    hstImage = .Images
                End With

                'Increment page array
                iPreviousLength = sPages.Length
                ' Grows the array to hold this invoice's pages after those already collected. An
                ' invoice that failed adds none.
                ReDim Preserve sPages(sPages.Length + sCurrentPage.Length - 1)

                'Add to page array
                For iLoop = 0 To sCurrentPage.Length - 1
                    sPages(iPreviousLength + iLoop) = sCurrentPage(iLoop)
                Next

                'Check if the max pages per job is reached and if so push to printer and reset sPages
                If sPages.Length >= iMaxPagesPerJob Then
                    ' Pages are sent once the total reaches the limit, so a job can pass it by one
                    ' invoice. For example, a limit of 10 with 8 pages collected and a 5-page
                    ' invoice sends 13.
                    prtPreview.PrintToPrinter(sPages, Nothing, pstSettings, hstImage)
                    ' A bound of -1 gives an empty array, so counting starts again.
                    ReDim sPages(-1)
                End If

                prgProgress.Increment(1)
                iCount2 += 1
                lblProgress.Text = iCount2 & " / " & dicInvoiceIDs.Count
                ' DoEvents lets the progress bar and label repaint during the loop.
                Application.DoEvents()
            Next
            prgProgress.Value = prgProgress.Maximum

            'Send remaining pages to the printer
            If sPages.Length > 0 Then
                ' Pages left below the limit after the last invoice go in one final job.
                prtPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, pstSettings, hstImage)
            End If


        Catch excError As Exception
            'Error handling 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private functions and subs"

    ''' <summary>
    ''' LoadFormats
    ''' </summary>
    ''' <param name="sParamName">System.String</param>
    ''' <param name="dteLastUpdated">System.Date ByRef</param>
    ''' <param name="lCurrentLanguageID">System.Int64 ByRef</param>
    ''' <returns>System.Collections.Hashtable</returns>
    ''' <remarks></remarks>
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long) _
                        As Hashtable
        ' Returns format sections keyed by their Code, and a later row with the same Code replaces
        ' an earlier one. On an empty set or an error the table is empty and dteLastUpdated keeps
        ' its old value.
        LoadFormats = New Hashtable
        Dim iCount As Integer
        Try
            With _typConnection
                Dim dtsFormat As DataSet = .prmParameters.GetParamDataset(sParamName, True, False)
                Select Case .dbcConnector.DatasetIsEmpty(dtsFormat)
                    Case DBConnector.TrueFalseErrorType.[Error]
                        .chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.False
                        'populate hstPrintFormats
                        LoadFormats = New Hashtable
                        Dim typParam As ManageParameters.cls_Param
                        For iCount = 0 To dtsFormat.Tables(0).Rows.Count - 1
                            typParam = .prmParameters.PopulateParam(dtsFormat, iCount)
                            LoadFormats.Item(dtsFormat.Tables(0).Rows(iCount).Item("Code")) = typParam
                        Next

                        'set the last updated for the parameters
                        Dim dvwFormat As DataView = New DataView(dtsFormat.Tables(0))
                        dvwFormat.Sort = "LastUpdated DESC"
                        ' Sorting newest first makes row 0 the latest change. The NoError branch
                        ' means at least one row exists.
                        dteLastUpdated = dvwFormat.Item(0).Item("LastUpdated")
                End Select

                ' The language is recorded even when loading failed, and callers compare against
                ' it to decide on a reload.
                lCurrentLanguageID = .chlHandler.Language.CurrentLanguageID

            End With

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' GetAlternatePrintFormat
    ''' </summary>
    ''' <param name="lAltPrintFieldID">System.String</param>
    ''' <returns>System.Collections.Hashtable</returns>
    ''' <remarks></remarks>
    Private Function GetAlternatePrintFormat(lAltPrintFieldID As Long) As Hashtable
        ' Picks the format set by a field of the debtor, and only the CUSTGROUP field is
        ' supported. Any missing step falls back to the standard formats: a field value of 0, no
        ' link, no format or name, or an empty loaded set.
        Try
            'Check if the alt print field is 0 i.e. no alt print format
            If lAltPrintFieldID = 0 Then
                'Return standard format
                Return _hstStandardFormats
            End If

            ' bFound ends True if any one of the field ID, format ID or format name matched its
            ' cached value. The full reload then runs only when none matched, the set is not
            ' loaded yet or the language changed. Otherwise the set reloads only if it changed
            ' since _dteAltLastUpdated.
            Dim bFound As Boolean = False
            Dim lAltFieldID As Long

            'Get the parameter class for the alt print field if not already retrieved
            If _typPrintField Is Nothing Then
                ' The field parameter is read once per instance, and later calls keep it even when
                ' given another ID.
                _typPrintField = _typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)
            End If

            'Find the field ID being used 
            Select Case _typPrintField.Code
                Case "CUSTGROUP"
                    lAltFieldID = _typDebtor.CustomGroupID
                Case Else
                    'No field id found so return standard format
                    Return _hstStandardFormats
            End Select

            'If alt field is 0 then return standard format
            If lAltFieldID = 0 Then
                'Return the standard formats as alt id is 0
                Return _hstStandardFormats
            End If

            'Check it's not still the same as the last point in the process in which case don't need to update
            If lAltFieldID = _lAltFieldID Then
                bFound = True
            Else
                ' The link is found by TextField1 matching the field value, and its NumField2
                ' holds the format ID.
                _lAltFieldID = lAltFieldID
                'Look up the field/format link
                _typAltFormatLink = _typConnection.prmParameters.GetParamClass("ALT_PC_INVOICE_FORMAT_LINK", ManageParameters.SearchParam_SortByTypes.TextField1, lAltFieldID)
            End If

            If _typAltFormatLink.ID = 0 Then
                'Return standard format
                Return _hstStandardFormats
            End If

            'Get the alt format if necessary
            If _typAltFormatLink.NumField2 = _lAltFormatID Then
                bFound = True
            Else
                _lAltFormatID = _typAltFormatLink.NumField2
                _typAltFormat = _typConnection.prmParameters.GetParamClass("ALT_PC_INVOICE_FORMATS", _lAltFormatID)
            End If

            If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then
                'return standard formats
                Return _hstStandardFormats
            End If

            'store the name first
            If _sFormatName = _typAltFormat.TextField1 Then
                bFound = True
            Else
                _sFormatName = _typAltFormat.TextField1
            End If

            'Compare the hashtable with the collection
            If Not bFound Or _hstAlternativeFormats Is Nothing Or _lAltCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                'only if something has changed do we add load the new formats
                _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
            Else
                'check if anything has changed 
                If clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, _typConnection) Then
                    _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltCurrentLanguageID)
                End If
            End If

            'If nothing is found in the hstFormats, use the standard format.
            If _hstAlternativeFormats.Count = 0 Then
                'Return standard formats
                Return _hstStandardFormats
            End If

            'Return new invoice format using invoice type
            Return _hstAlternativeFormats

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Constructors"

    'New
    Public Sub New()

    End Sub

    ''' <summary>
    ''' New
    ''' </summary>
    ''' <param name="typInvoice">cls_FMS_InvoiceHeader</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars)

        Try
            ' The purchase credit is loaded first. A Nothing invoice or a failed load throws here
            ' and the rest of the object stays unloaded.
            _typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(typInvoice.NumField1, typConnection)

            _typConnection = typConnection
            _typInvoice = typInvoice
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            clsAddress.GetAddress(typConnection, typInvoice.CustAddrID, _typCustAddress)

            clsAddress.GetAddress(typConnection, typInvoice.ReceiverAddrID, _typDestAddress)

            _typDebtor = clsDebtor.GetDebtor(_typInvoice.CustID, typConnection, True, False)

            _sTerms = typConnection.prmParameters.GetParamID("TRADING_TERMS", ManageParameters.SearchParam_Types.TextField1, _typDebtor.TermsID,
                                                             ManageParameters.SearchParam_SortByTypes.Code)
            _dteDeliverByDate = _typPurchaseCredit.DeliverByDate
            ' A Date with year 1 is the unset default, so the despatch date is used instead.
            If _dteDeliverByDate.Year = 1 Then _dteDeliverByDate = _typInvoice.DateField2

            'load the page formats if necessary
            If _hstStandardFormats Is Nothing Or _lCurrentLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Each new instance starts with no formats, so objects built here always take this
                ' branch and load formats, messages and the reprint text.
                _hstStandardFormats = LoadFormats("PURCHASE_CREDIT_INVOICE_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                _dtsMessages = typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = TrueFalseErrorType.[Error] Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
                _dtsGenericMessages = typConnection.prmParameters.GetParamDataset("GENERIC_LINE_MESSAGE", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = TrueFalseErrorType.[Error] Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                'update the translation
                _sReprint = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField2, "Reprint",
                                                                ManageParameters.SearchParam_SortByTypes.TextField2)

                'set up hashtables for lookups
                _hstTax = New Hashtable

            Else
                'check if the parameters have changed
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_ORD_PRINT_FORMAT", _typConnection) Then
                    'If so then load them if necessary
                    _hstStandardFormats = LoadFormats("PURCHASE_CREDIT_INVOICE_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                End If
            End If

            'Check default value variable for print field
            'Initialise the clsDefaultValueVar if not been used already
            If _typDefaultValueVar_PC Is Nothing Then
                _typDefaultValueVar_PC = New clsDefaultValueVar(typConnection, "PURCHASE_CREDIT")
            End If

            'Check for alt print field
            Dim lAltPrintFieldID As Long = Val(_typDefaultValueVar_PC.GetValue("PC_ALT_PRINT_FIELD", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            ' Val gives 0 for an empty or non-numeric value, which selects the standard formats.
            If lAltPrintFieldID > 0 Then
                'Return the alt print format field
                _hstPrintFormats = GetAlternatePrintFormat(lAltPrintFieldID)
            Else
                _hstPrintFormats = _hstStandardFormats
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "NEW PRINT FUNCTIONS"

    ''' <summary>
    ''' PrintDocument
    ''' </summary>
    ''' <param name="bPreview">System.Boolean</param>
    ''' <param name="pstPrinterSettings">System.Drawing.Printing.PrinterSettings</param>
    ''' <param name="sPDFPath">System.String</param>
    ''' <returns>System.String()</returns>
    ''' <remarks></remarks>
    Public Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing, _
                                  Optional sPDFPath As String = "") As String()
        Dim iCurrSectionHeight As Integer
        Dim iTotalHeight As Integer
        Dim iPageHeight As Integer
        Try

            Dim iCount As Integer
            Dim sPageHeader As String = ""

            ' Only the page list is cleared. _iPageNumber, _iLineCounter and _iBatchLineCounter
            ' keep their values, so an instance lays out its lines once and a second call finds no
            ' lines left. GetHeader must run before the loop because it may replace
            ' _decPageHeight. GetFooter runs before the loop only to get a footer height for the
            ' first page, and since _bMoreToCome is still False that height comes from the
            ' DocumentFooter section.
            ReDim _sPages(-1)

            'get the header 

            sPageHeader = GetHeader(iPageHeight)

            'get the footer
            GetFooter(iTotalHeight)

            'we are going to loop through, creating a page and then continuing
            'to create the page until there is no more to come
            _bMoreToCome = True
            ' Each pass builds one page. _bMoreToCome is cleared first and set again by GetLines
            ' or GetBatchBinLines when a line, note or batch row did not fit, so the loop ends on
            ' the first page that takes all remaining content.
            Do While _bMoreToCome
                _bMoreToCome = False
                'check if there is already a page, and if so add it
                If _iPageNumber > 0 Then
                    ' The page from the previous pass is stored only from the second pass on, when
                    ' a new page is about to start. The last page is never stored inside the loop
                    ' and is added after it.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                'start the new page
                _iPageNumber += 1
                _stbCurrentPage.Append(sPageHeader)
                _iCurrPageHeight += iPageHeight

                'get the lines until the page is full
                iCurrSectionHeight = 0
                ' Space for lines is the page height less what is already on the page and less the
                ' footer height. For example, page 210, header 60 and footer 40 leave 110 for
                ' lines.
                _stbCurrentPage.Append(GetLines((_decPageHeight - _iCurrPageHeight - iTotalHeight), iCurrSectionHeight))
                _iCurrPageHeight += iCurrSectionHeight
                ' The footer appended below is chosen by _bMoreToCome as GetLines left it: a
                ' PageFooter when another page follows, the DocumentFooter on the last page.
                ' iTotalHeight is overwritten with that footer's height and reserved on the next
                ' page.
                iCurrSectionHeight = 0


                'get the footer

                _stbCurrentPage.Append(GetFooter(iTotalHeight))

            Loop

            'store the last page
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'now replace the page numbers
            For iCount = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iCount))
                ' Page numbers are filled only after all pages exist, since %NumPages% needs the
                ' final count. Numbering runs before MakeMultipleCopies, so every copy repeats 1
                ' to N of the single document.
                _stbCurrentPage.Replace("%PageNo%", iCount + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCount) = _stbCurrentPage.ToString
            Next

            'Get the images to print
            clsPrinting.GetPrintingImages(_stbCurrentPage.ToString, _hstImages, _typConnection)

            'Check if the signature module is installed
            If clsSignatureModule.SignatureModuleInstalled(_typConnection) Then
                'Get all signatures for the invoice and add the images to the hashtable for printing
                clsInvoice.SetInvoiceSignature(_typInvoice.ID, _hstImages, "INVOICE_SIGNATURE", _typConnection)
            End If


            'Make multiple copies
            MakeMultipleCopies()

            'Update the print flag
            clsInvoice.UpdatePrintedFlag(_typInvoice.ID, YesNoType.Yes, _typConnection)

            'Print the document
            With New Print_Preview.PrintPreview(False)

                'Check if we want to suppress error messages
                If _typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True

                Dim typPrintOptions As Print_Preview.PrintingOptions
                'Print the preview
                If bPreview Then
                    'Check if user is super and display edit buttons
                    If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then .EditingMode = True

                    'Get the print options
                    If bPreview And pstPrinterSettings Is Nothing Then
                        ' A preview is shown only when no printer settings are passed. With
                        ' settings and bPreview True, nothing is output.
                        typPrintOptions = New Print_Preview.PrintingOptions

                        Select Case clsInvoice.GetInvoiceRecordType_ByTypeID(_typInvoice.Type_InvCred, _typConnection)
                            Case eInvoiceRecordType.Invoice
                                typPrintOptions = clsPrintingOption.GetDebtorInvoicePrintingOption(_typInvoice.ID, _typConnection)
                            Case eInvoiceRecordType.CreditNotes
                                typPrintOptions = clsPrintingOption.GetDebtorCreditNotesPrintingOption(_typInvoice.ID, _typConnection)
                        End Select

                        .PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintOptions)
                    End If

                Else
                    'Print to pdf or printer
                    If sPDFPath <> "" Then
                        'Print to PDF
                        .PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                    Else
                        'Print to printer
                        If pstPrinterSettings IsNot Nothing Then
                            .PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)

                        End If
                    End If
                End If

                'Check if errors need to be reported
                If _typConnection.chlHandler.SuppressMessages And Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                    ' SuppressErrors is Shared, so once set above it stays set for every later
                    ' PrintPreview in the process. PrintPreview then keeps errors in
                    ' ErrorException, and they are reported here instead.
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                End If

            End With

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' On failure an empty array is returned, which callers treat as nothing printed.
            ReDim _sPages(-1)
        End Try
        ' Pages are returned whatever was output. With bPreview False, no PDF path and no printer
        ' settings, nothing is sent anywhere, and PrintBatchInvoices relies on this to collect
        ' pages.
        Return _sPages
    End Function

    ''' <summary>
    ''' MakeMultipleCopies
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MakeMultipleCopies()

        'Get copies
        Dim iCount2 As Integer
        ' Repeats the finished pages once per row of PURCHASE_CREDIT_INVOICE_COPIES and fills
        ' %CopyType% in each copy with that row's Description. It runs only when
        ' MULTIPLE_PC_INVOICE equals the Yes value; otherwise the pages are left as they are.
        Dim iCount As Integer
        Try
            Dim iCount1 As Integer
            Dim sStoredPages(-1)() As String
            Dim sCopyType As String = ""

            'Get default value for copying
            If Val(_typDefaultValueVar_PC.GetValue("MULTIPLE_PC_INVOICE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes) Then
                'Get the number of copies to print
                Dim dtsCopies As DataSet = _typConnection.prmParameters.GetParamDataset("PURCHASE_CREDIT_INVOICE_COPIES", True, True)
                If (_typConnection.dbcConnector.DatasetIsEmpty(dtsCopies) = DBConnector.TrueFalseErrorType.[Error]) Then
                    'display error message
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' On a read error the pages stay as a single copy with %CopyType% unreplaced.
                    Exit Sub
                End If
                ' With no rows one copy is kept, and because the label loop below has no rows to
                ' use, %CopyType% is left in the pages.
                Dim iNumCopies As Integer = dtsCopies.Tables(0).Rows.Count
                'If there are zero rows then add one so that the document is printed once
                If iNumCopies = 0 Then iNumCopies = 1

                'store a copy of the pages for each extra copy
                If iNumCopies > 1 Then
                    'Save the array of pages to an array of array of lines
                    ReDim sStoredPages(iNumCopies - 2)

                    'Copy all the pages for each extra copy
                    For iCount2 = 0 To iNumCopies - 2
                        ' Each extra copy gets its own array, so labelling one copy does not
                        ' change another.
                        ReDim sStoredPages(iCount2)(_sPages.Length - 1)
                        System.Array.Copy(_sPages, 0, sStoredPages(iCount2), 0, _sPages.Length)

                    Next
                End If

                'load copy type text
                For iCount1 = 0 To dtsCopies.Tables(0).Rows.Count - 1
                    iCount += 1
                    sCopyType = dtsCopies.Tables(0).Rows(iCount1).Item("Description").ToString
                    'replace the replacement string with the correct description
                    For iCount2 = 0 To _sPages.Length - 1
                        ' Rows label the stored copies in order, except the last row, which labels
                        ' the original pages. With rows A, B and C, the original gets C and the
                        ' stored copies get A and B.
                        If iCount = iNumCopies Then
                            _stbCurrentPage = New StringBuilder(_sPages(iCount2))
                            _stbCurrentPage.Replace("%CopyType%", sCopyType)
                            _sPages(iCount2) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New StringBuilder(sStoredPages(iCount - 1)(iCount2))
                            _stbCurrentPage.Replace("%CopyType%", sCopyType)
                            sStoredPages(iCount - 1)(iCount2) = _stbCurrentPage.ToString
                        End If
                    Next
                Next

                'Put back all the array of arrays to a string array with the correct number of pages
                If iNumCopies > 1 Then
                    ' Number of pages in one copy.
                    Dim iRowsPerPage As Integer = _sPages.Length
                    ' iCount now equals the number of rows, so the total is pages per copy times
                    ' copies. For example, 2 pages and 3 copies give 6.
                    Dim iNewPageTotal As Integer = iRowsPerPage * iCount
                    ReDim Preserve _sPages(iNewPageTotal - 1)

                    For iCount = 0 To sStoredPages.Length - 1
                        For iCount2 = 0 To iRowsPerPage - 1
                            ' The original stays at the front, and each stored copy fills the
                            ' block after it. With 2 pages, copy 0 goes to 2 and 3 and copy 1 to 4
                            ' and 5, so rows A, B and C print in the order C, A, B.
                            _sPages(((iCount + 1) * iRowsPerPage) + iCount2) = sStoredPages(iCount)(iCount2)
                        Next
                    Next
                End If
            End If 'Multiple copies default value = 1

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try
    End Sub


    ''' <summary>
    ''' GetHeader()
    ''' </summary>
    ''' <param name="iSectionHeight">System.Int32</param>
    ''' <returns>System.String</returns>
    ''' <remarks></remarks>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        ' Builds the header from the DocumentHeader section once per document, and PrintDocument
        ' reuses it on every page. A positive page height in that section replaces _decPageHeight
        ' for the whole document.
        GetHeader = ""
        Try
            Dim stbHeader As New StringBuilder
            Dim iPageHeight As Integer = 0
            Dim sCustDetails As String = ""
            Dim sDestDetails As String = ""
            Dim clsOrder As New clsPurchaseOrder(False, _typConnection, False)
            Dim clsDespatchArea As New clsPickupDeliveryArea
            Dim sCustReference As String = ""
            Dim sDelArea As String = ""
            Dim sCarrier As String = ""
            Dim sCompOperAddress As String = ""
            Dim sCompPostAddress As String = ""

            'get the xml template
            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
            If iPageHeight > 0 Then
                _decPageHeight = iPageHeight
            End If

            'Determine if invoice is being reprinted
            If _typInvoice.InvoicePrintedFlag = DBConnector.YesNoType.Yes Then
                ' The flag comes from the invoice as loaded. PrintDocument sets it in the database
                ' only after the header is built, and also on preview, so the current print shows
                ' the reprint text only if the credit note was printed before.
                stbHeader.Replace("%Reprint%", _sReprint)
            Else
                'replace the reprint string with blank
                stbHeader.Replace("%Reprint%", "")
            End If

            'Get the company lines
            'set up the customer information
            With _typCompanyInfo
                ' With the Credit module installed, addresses show the state description;
                ' otherwise they show the state code.
                If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Credit, _typConnection, False) Then

                    With .PostalAddress
                        sCompPostAddress = .Address & ControlChars.NewLine & _
                            .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With

                    With .OperationAddress
                        sCompOperAddress = .Address & ControlChars.NewLine & _
                            .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With

                    'set up the customer details
                    With _typCustAddress
                        sCustDetails = .Address & ControlChars.NewLine & _
                            .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With

                    'set up the Destination information
                    With _typDestAddress
                        sDestDetails = .Address & ControlChars.NewLine & _
                            .Suburb & " " & ._StateDescription & " " & .Postcode
                    End With

                Else

                    With .PostalAddress
                        sCompPostAddress = .Address & ControlChars.NewLine & _
                            .Suburb & " " & ._StateCode & " " & .Postcode
                    End With

                    With .OperationAddress
                        sCompOperAddress = .Address & ControlChars.NewLine & _
                            .Suburb & " " & ._StateCode & " " & .Postcode
                    End With

                    'set up the customer details
                    With _typCustAddress
                        sCustDetails = .Address & ControlChars.NewLine & _
                        .Suburb & " " & ._StateCode & " " & .Postcode
                    End With

                    'set up the Destination information
                    With _typDestAddress
                        sDestDetails = .Address & ControlChars.NewLine & _
                        .Suburb & " " & ._StateCode & " " & .Postcode
                    End With

                End If
            End With

            'get the PO Details
            clsOrder.GetDetails(_typPurchaseCredit.PurchaseOrderID, sCustReference, "", "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)

            'get the Delivery Area Details
            clsDespatchArea.GetDetails(_typInvoice.NumField6, "", sDelArea, "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)

            'add customer information
            stbHeader.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            ' Values are HTML-encoded because the templates are markup, and a raw "&" or "<" in a
            ' name would break them.
            stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            ' %CompanyDetails% and %PostalAddress% both get the postal address.
            stbHeader.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompPostAddress))
            stbHeader.Replace("%OperationalAddress%", HttpUtility.HtmlEncode(sCompOperAddress))
            stbHeader.Replace("%PostalAddress%", HttpUtility.HtmlEncode(sCompPostAddress))
            stbHeader.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbHeader.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbHeader.Replace("%WebAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            stbHeader.Replace("%EmailAddress%", HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            stbHeader.Replace("%CustNo%", HttpUtility.HtmlEncode(_typInvoice.CustCode))
            stbHeader.Replace("%CustName%", HttpUtility.HtmlEncode(_typInvoice.CustName))
            stbHeader.Replace("%CustDetails%", HttpUtility.HtmlEncode(sCustDetails))
            stbHeader.Replace("%Contact%", HttpUtility.HtmlEncode((_typDebtor.PostalContactPerson)))
            stbHeader.Replace("%PurchaseCreditNo%", HttpUtility.HtmlEncode(_typInvoice.TextField1))
            stbHeader.Replace("%PurchaseOrderNo%", HttpUtility.HtmlEncode(sCustReference))
            stbHeader.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
            stbHeader.Replace("%DelName%", HttpUtility.HtmlEncode(_typInvoice.ReceiverCode))
            stbHeader.Replace("%DelDetails%", HttpUtility.HtmlEncode(sDestDetails))
            stbHeader.Replace("%DeliveryContact%", HttpUtility.HtmlEncode(_typPurchaseCredit.ReceiverContactName))
            stbHeader.Replace("%DeliveryPhone%", HttpUtility.HtmlEncode(_typPurchaseCredit.ReceiverTelephoneNo))
            ' %PrintDate% gets DateField1 unformatted, unlike the other dates, which use
            ' DATE_Short.
            stbHeader.Replace("%PrintDate%", HttpUtility.HtmlEncode(_typInvoice.DateField1))
            stbHeader.Replace("%Instructions%", HttpUtility.HtmlEncode(_typInvoice.TextField11))
            stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(_typInvoice.TextField5))
            stbHeader.Replace("%ConsignRef%", HttpUtility.HtmlEncode(_typInvoice.TextField7))
            stbHeader.Replace("%DelArea%", HttpUtility.HtmlEncode(sDelArea))
            stbHeader.Replace("%CreditDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField3, "DATE_Short")))
            stbHeader.Replace("%DespatchDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typInvoice.DateField2, "DATE_Short")))
            stbHeader.Replace("%DeliverByDate%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteDeliverByDate, "DATE_Short")))
            'get the carrier
            sCarrier = _typConnection.prmParameters.GetParamID("CARRIER", ManageParameters.SearchParam_Types.TextField1, _typInvoice.NumField8, ManageParameters.SearchParam_SortByTypes.Code)
            stbHeader.Replace("%Carrier%", HttpUtility.HtmlEncode(sCarrier))
            stbHeader.Replace("%AccountCode%", HttpUtility.HtmlEncode(_typInvoice.CustCode))
            ' "hh:mm tt" gives a 12-hour time with AM or PM, taken from the purchase credit's
            ' LastUpdated.
            stbHeader.Replace("%PrintTime%", HttpUtility.HtmlEncode(Format(_typPurchaseCredit.LastUpdated, "hh:mm tt")))

            GetHeader = stbHeader.ToString

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' GetFooter
    ''' </summary>
    ''' <param name="iSectionHeight">System.Int32</param>
    ''' <returns>System.String</returns>
    ''' <remarks></remarks>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        ' Called once per page, and the template is fetched each time because inner pages and the
        ' last page use different sections.
        GetFooter = ""
        Try
            Dim stbFooter As New StringBuilder
            Dim dteDueDate As Date
            Dim decSubTotalExtras As Decimal

            'get the section 
            If _bMoreToCome Then
                'get the Page Footer
                stbFooter.Append(GetReportXML("PageFooter", iSectionHeight, 0))
            Else
                'Get the Document footer
                stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, 0))
            End If

            'Get the Invoice Message text

            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsMessages) = DBConnector.TrueFalseErrorType.False Then
                ' Only the first message row is used.
                stbFooter.Replace("%InvMessage%", HttpUtility.HtmlEncode(_dtsMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooter.Replace("%InvMessage%", "")
            End If

            'Get the generic line message text
            If _typConnection.dbcConnector.DatasetIsEmpty(_dtsGenericMessages) = DBConnector.TrueFalseErrorType.False Then
                stbFooter.Replace("%GenericLineMessage%", HttpUtility.HtmlEncode(_dtsGenericMessages.Tables(0).Rows(0).Item("TextField4").ToString))
            Else
                stbFooter.Replace("%GenericLineMessage%", "")
            End If

            'put the terms in
            stbFooter.Replace("%Terms%", HttpUtility.HtmlEncode(_sTerms))
            'put the header details in
            stbFooter.Replace("%SubTotal%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.SubTotal, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbFooter.Replace("%TotalExtras%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalExtras, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            decSubTotalExtras = _typInvoice.SubTotal + _typInvoice.TotalExtras
            stbFooter.Replace("%SubTotalExtras%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decSubTotalExtras, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbFooter.Replace("%TotalTax%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalTax, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbFooter.Replace("%TotalAmount%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typInvoice.TotalAmount, clsFormat.FormatNumericValue("SALES_INV_TOTAL_AMT", _typConnection, "Currency"))))
            stbFooter.Replace("%AccountCode%", HttpUtility.HtmlEncode(_typInvoice.CustCode))

            'calculate the due date and put it in the document.
            dteDueDate = clsDocumentAgeing.GetDueDate(_typInvoice.CustID, _typInvoice.DateField1, _typConnection, 1, 0)
            ' The due date is worked out from DateField1 for this customer.
            stbFooter.Replace("%PaymentDue%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))

            'replace the invoice no once again in the footer (in case an override was not applied in the header)  
            stbFooter.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(_typInvoice.InvoiceNo))
            stbFooter.Replace("%Instructions%", HttpUtility.HtmlEncode(_typInvoice.TextField11))

            'pass the string back as the output parameter
            GetFooter = stbFooter.ToString

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' GetLines
    ''' </summary>
    ''' <param name="iAvailable">System.Int32</param>
    ''' <param name="iSectionHeight">System.Int32</param>
    ''' <returns>System.String</returns>
    ''' <remarks></remarks>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim iBatchLineHeight As Integer
        Dim iLineHeight As Integer
        GetLines = ""
        Try
            Dim stbLines As New Text.StringBuilder
            Dim sLineBatchTemplate As String = ""
            Dim sLineTemplate As String = ""
            Dim iCurrSectionHeight As Integer
            Dim iStartY As Integer
            Dim typTaxCode As ManageParameters.cls_Param
            Dim sTaxCode As String = ""
            Dim dblMaxWidth As Double
            Dim sNotes As String = ""

            'Calculations
            Dim dblTotalNoteHeight As Double
            Dim dblNoteHeight As Double
            Dim iNoteCount As Integer

            Dim iCurrPosition As Integer = 0

            'get the start y for the lines
            iStartY = _iCurrPageHeight
            'get the line notes template
            sLineTemplate = GetReportXML("LineNotes", iLineHeight)

            'graphics used to measure the wrapped notes
            Dim brickGraphics1 As DevExpress.XtraPrinting.BrickGraphics = New DevExpress.XtraPrinting.PrintingSystem().Graph
            ' This graphics object is used only to measure note text, in millimetres.
            brickGraphics1.PageUnit = System.Drawing.GraphicsUnit.Millimeter

            Dim typLineFQ As Font = New Font("Arial", 10, FontStyle.Regular)


            'process all the lines
            For _iLineCounter = _iLineCounter To _typInvoice.InvoiceLines.Length - 1
                ' _iLineCounter is a class field used as the loop variable, so each page resumes
                ' at the line where the last page stopped. Exit For leaves it on that line, and a
                ' full run leaves it at InvoiceLines.Length.
                sLineBatchTemplate = GetReportXML("LineDetail", iBatchLineHeight, 0)

                iCurrPosition = 0

                'check if there is enough available, allowing for the subline if it exists
                If iAvailable < iBatchLineHeight Then
                    ' A whole LineDetail height must be free even when only notes or batch rows of
                    ' a continued line remain.
                    _bMoreToCome = True
                    Exit For

                End If

                'process the lines
                If Not _bLineContinued Then
                    ' A continued line already printed its detail row on an earlier page, so only
                    ' its notes and batch rows are added for it now.
                    Dim typLine As cls_FMS_InvoiceLines = _typInvoice.InvoiceLines(_iLineCounter)

                    'add the line
                    stbLines.Append(sLineBatchTemplate)

                    'get the tax rate
                    If _hstTax.Item(typLine.NumField8) Is Nothing Then
                        ' Tax parameters are cached per tax ID in _hstTax for the life of the
                        ' instance, so each ID is read once.
                        typTaxCode = _typConnection.prmParameters.GetParamClass("TAX", typLine.NumField8)
                        _hstTax.Item(typLine.NumField8) = typTaxCode
                    Else
                        typTaxCode = _hstTax.Item(typLine.NumField8)
                    End If

                    'replace the details
                    stbLines.Replace("%LineY1%", iStartY)
                    ' Replace runs over everything built so far. This works because earlier rows
                    ' have no placeholders left, and a placeholder left in one row would take the
                    ' next row's value. iCurrPosition is 0 here, so %LineY2% equals %LineY1%.
                    stbLines.Replace("%LineY2%", iStartY + iCurrPosition)
                    stbLines.Replace("%LineNo%", HttpUtility.HtmlEncode(typLine.TextField4))
                    stbLines.Replace("%Product%", HttpUtility.HtmlEncode(typLine.TextField1))
                    stbLines.Replace("%Description%", HttpUtility.HtmlEncode(typLine.TextField2))
                    stbLines.Replace("%UOM%", HttpUtility.HtmlEncode(typLine.TextField3))
                    'Quantities Credited and Despatched
                    stbLines.Replace("%QtyCredited%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField7, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                    stbLines.Replace("%QtyDespatched%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField4, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))
                    stbLines.Replace("%Quantity%", HttpUtility.HtmlEncode(typLine.NumField4))
                    'Unit Cost
                    stbLines.Replace("%UnitCost%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField5, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))

                    'Line Total Tax
                    stbLines.Replace("%Tax%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField2, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                    'Unit Tax
                    Dim decUnitTax As Decimal
                    ' Unit tax is line tax over despatched quantity, rounded to 3 places. For
                    ' example, 1.50 over 4 gives 0.375. A zero quantity gives 0 instead of
                    ' dividing by zero.
                    If typLine.NumField4 <> 0 Then
                        decUnitTax = Mod_GlobalVariables.gcmlFunction.RoundNumber((typLine.NumField2 / typLine.NumField4), 3)
                    Else
                        decUnitTax = 0
                    End If
                    stbLines.Replace("%UnitTax%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decUnitTax, clsFormat.FormatNumericValue("SALES_INV_UNIT_TAX_AMT", _typConnection, "DecimalTwo"))))
                    'Unit price including tax
                    Dim decUnitCostInclTax As Decimal = CDec(typLine.NumField5 + decUnitTax)
                    ' For example, unit cost 2.00 plus unit tax 0.375 gives 2.375 before
                    ' formatting.
                    stbLines.Replace("%UnitPriceInclTax%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(decUnitCostInclTax, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "DecimalTwo"))))
                    'tax code/rate
                    sTaxCode = ""
                    ' The tax code is prefixed with TextField5 and a space when that is set, so
                    ' "A" with code "B" prints "A B".
                    If typLine.TextField5 <> "" Then
                        sTaxCode = typLine.TextField5 & " "
                    End If
                    sTaxCode &= typTaxCode.Code
                    stbLines.Replace("%TaxCode%", HttpUtility.HtmlEncode(sTaxCode))

                    stbLines.Replace("%Extension%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField3, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                    stbLines.Replace("%LineTotal%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField1, clsFormat.FormatNumericValue("SALES_INV_LINE_AMT", _typConnection, "Currency"))))
                    typLine = Nothing

                    'reduce the available space
                    iSectionHeight += iBatchLineHeight
                    iStartY += iBatchLineHeight
                    iAvailable -= iBatchLineHeight
                End If
                'process the notes, subtracting required space
                If _bLineContinued And _sRemainingNotes <> "" Then
                    ' A continued line takes the rest of its notes, and a new line takes its own
                    ' notes. A continued line with no remaining notes keeps sNotes empty, as set
                    ' at the start of this call, and goes straight to its batch rows.
                    sNotes = _sRemainingNotes
                ElseIf Not _bLineContinued Then
                    sNotes = _typInvoice.InvoiceLines(_iLineCounter).Notes
                End If

                If sNotes <> "" Then
                    'Check if there is space for the note
                    If iAvailable < iLineHeight Then
                        ' The first note row must fit. Otherwise the whole note moves to the next
                        ' page with the line marked continued.
                        _sRemainingNotes = sNotes
                        _bLineContinued = True
                        _bMoreToCome = True
                        Exit For
                    End If
                    'Set the width available for the note
                    dblMaxWidth = 180 'Horizontal width for the notes
                    ' Wrapping is measured with this fixed width and the Arial 10 font set above,
                    ' in millimetres, not with values from the template.
                    dblTotalNoteHeight = 0 'Gradually add the note height of each line 
                    iNoteCount = 0 'count of the note being processed

                    ' Each pass adds one wrapped row: the first adds the LineNotes height, each
                    ' later one adds 3. For example, LineNotes height 5 and three rows give 5 + 3
                    ' + 3 = 11.
                    Do While iNoteCount < sNotes.Length And Not _bMoreToCome
                        'Update the y for the note
                        If dblTotalNoteHeight = 0 Then
                            dblTotalNoteHeight += iLineHeight
                        Else
                            dblTotalNoteHeight += 3 'added manually a 3mm spacing as the default of css format is not working properly
                        End If
                        dblNoteHeight = dblTotalNoteHeight

                        'Get the wrapped string which contains the note value as long as it fits in one line
                        GetWrapText(Nothing, sNotes, dblMaxWidth, dblNoteHeight, brickGraphics1, typLineFQ, iNoteCount)

                        ' Once text remains and the space left after the note would not hold a
                        ' LineDetail row, the part measured so far is printed. The rest is kept in
                        ' _sRemainingNotes for the next page.
                        If iNoteCount < sNotes.Length AndAlso iAvailable - dblTotalNoteHeight < iBatchLineHeight Then
                            'Print the part of the note that fits on this page
                            stbLines.Append(sLineTemplate)
                            stbLines.Replace("%LineY1%", iStartY)
                            stbLines.Replace("%LineHeight%", dblTotalNoteHeight)
                            stbLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(sNotes.Substring(0, iNoteCount)))
                            'If there is not enough space for the next line then the remaining line notes will be sent to the next page
                            _sRemainingNotes = sNotes.Substring(iNoteCount)
                            _bLineContinued = True
                            _bMoreToCome = True
                            Exit For
                        End If
                    Loop

                    'Set all the format and change the note value
                    stbLines.Append(sLineTemplate)
                    stbLines.Replace("%LineY1%", iStartY)
                    stbLines.Replace("%LineHeight%", dblTotalNoteHeight)
                    stbLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(sNotes))
                    iSectionHeight += dblTotalNoteHeight
                    iStartY += dblTotalNoteHeight
                    iAvailable -= dblTotalNoteHeight
                End If


                'add the batch lines, there is no check for space as this is carried out  
                'when the lines are checked

                'add the batch lines recursively
                iCurrSectionHeight = 0
                ' Batch rows check their own space row by row and set _bMoreToCome when they run
                ' out, which ends this loop below.
                stbLines.Append(GetBatchBinLines(iAvailable, iStartY, iCurrSectionHeight))
                'add to the total section heading 
                iSectionHeight += iCurrSectionHeight
                iStartY += iCurrSectionHeight
                iAvailable -= iCurrSectionHeight
                _bLineContinued = False

                'If more to come do not proceed to the next line detail
                If _bMoreToCome Then Exit For

            Next

            GetLines = stbLines.ToString
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' GetBatchBinLines
    ''' </summary>
    ''' <param name="iAvailable">System.Int32</param>
    ''' <param name="iHeight">System.Int32</param>
    ''' <param name="iSectionHeight">System.Int32</param>
    ''' <returns>System.String</returns>
    ''' <remarks></remarks>
    Private Function GetBatchBinLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        ' _iBatchLineCounter is a class field, so the batch rows of a line split over pages resume
        ' at the first row not yet printed.
        GetBatchBinLines = ""
        Dim stbLines As Text.StringBuilder
        Dim sLineTemplate As String
        Dim iLineHeight As Integer
        Try
            stbLines = New Text.StringBuilder
            sLineTemplate = ""
            Dim typLine As cls_FMS_InvoiceSublines

            'get the BatchSublines template
            sLineTemplate = GetReportXML("BatchLineDetail", iLineHeight, 0)

            'look for the sublines for this line
            For _iBatchLineCounter = _iBatchLineCounter To _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines.Length - 1
                'check if there is enough space to add this line
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                typLine = _typInvoice.InvoiceLines(_iLineCounter).InvoiceSublines(_iBatchLineCounter)

                'add the line
                stbLines.Append(sLineTemplate)

                'put the fields replaced
                stbLines.Replace("%LineY1%", iHeight)
                ' A row's Y2 is one less than the next row's Y1. For example, Y1 100 and height 5
                ' give 104.
                stbLines.Replace("%LineY2%", iHeight + iLineHeight - 1)
                stbLines.Replace("%Batch%", HttpUtility.HtmlEncode(typLine.TextField1))
                stbLines.Replace("%UseBy%", typLine.TextField3)
                stbLines.Replace("%Grade%", HttpUtility.HtmlEncode(typLine.TextField2))
                stbLines.Replace("%BatchQty%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(typLine.NumField2, clsFormat.FormatNumericValue("SALES_INV_QTY", _typConnection, "Currency"))))

                'reduce the available space
                iSectionHeight += iLineHeight
                ' iHeight is passed by value, so the caller advances its own Y from
                ' iSectionHeight.
                iHeight += iLineHeight
                iAvailable -= iLineHeight

                'dispose
                typLine = Nothing

                'If more is to come then exit the for loop
                If _bMoreToCome Then Exit For

            Next
            'Reset the batch line counter once all batch lines of the line are done
            If Not _bMoreToCome Then
                ' The counter is reset only when every batch row of this line fit. Otherwise it
                ' must keep its place for the next page.
                _iBatchLineCounter = 0
            End If

            GetBatchBinLines = stbLines.ToString

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' GetReportXML
    ''' </summary>
    ''' <param name="sReportName">System.String</param>
    ''' <param name="iSectionHeight">System.Int32</param>
    ''' <param name="iPageHeight">System.Int32 ByRef - OPTIONAL</param>
    ''' <returns>System.String</returns>
    ''' <remarks></remarks>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String
        ' Returns the section template from TextField4, its height from NumField1 and the page
        ' height from NumField2. A section missing from the format set returns "" and leaves both
        ' heights as the caller had them, so that section takes no space.
        GetReportXML = ""
        Try
            'get the section reference from the format list
            Dim typParam As ManageParameters.cls_Param = _hstPrintFormats.Item(sReportName)
            ' _hstPrintFormats is set in the constructor to either the standard or the alternative
            ' set.
            If typParam IsNot Nothing Then
                GetReportXML = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
            End If

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads customer-specific codes and descriptions for the products on an invoice into
    ''' _hstCustProdDesc, keyed by ProductID. GROUP BY gives one row per product, and products with
    ''' no customer record are left out.
    ''' </summary>
    Private Function LoadCustomerProductDescription(ByVal lCustomerID As Long, ByVal lInvoiceID As Long)
        Try
            ' The table is replaced on each call, so earlier entries are dropped.
            _hstCustProdDesc = New Hashtable
            Dim typProduct As cls_WMS_CustomerProduct
            Dim sSQL As String = ""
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

            'Change to no transaction connection as this is not affected by the orders (processed first) just for GUI display purposes.
            Dim dtsTransactions As DataSet
            With _typConnection.dbcConnector
                dtsTransactions = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsTransactions)
                    Case DBConnector.TrueFalseErrorType.[Error]
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                              .GetErrorException, MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.False
                        With dtsTransactions.Tables(0)
                            For i As Integer = 0 To .Rows.Count - 1
                                typProduct = New cls_WMS_CustomerProduct
                                typProduct.ProductID = Val(.Rows(i).Item("ProductID").ToString)
                                typProduct.ProductCode = .Rows(i).Item("ProductCode").ToString
                                typProduct.ProductDescription = .Rows(i).Item("ProductDescription").ToString
                                Me._hstCustProdDesc(typProduct.ProductID) = typProduct

                            Next
                        End With
                End Select
            End With
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "IDisposable Support"

    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Class clean up
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only drops references, and a second call does nothing.
        If Not Me.disposedValue Then

            'Report and printing  
            _hstPrintFormats = Nothing
            _dtsMessages = Nothing
            _dtsGenericMessages = Nothing
            _hstTax = Nothing
            _hstCustProdDesc = Nothing

            'Defaults
            _typDefaultValueVar_PC = Nothing

            'Alt printing variables
            _hstStandardFormats = Nothing
            _hstAlternativeFormats = Nothing
            _typPrintField = Nothing
            _typAltFormatLink = Nothing
            _typAltFormat = Nothing
            'Print preview
            _stbCurrentPage = Nothing
            _sPages = Nothing
            'Invoice and purchase credit
            _typInvoice = Nothing
            _typCustAddress = Nothing
            _typDestAddress = Nothing
            _hstImages = Nothing


            _typCompanyInfo = Nothing

            _typDebtor = Nothing
            _typPurchaseCredit = Nothing

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
