' Renders a purchase request into page markup by filling placeholders in template fragments stored
' as format parameters, then previews the pages, writes them to a PDF, or hands them back for
' batch printing. The constructor loads company details and the request's lines, and refreshes
' shared template and translation caches. PrintDocument builds pages in a loop: the header, as
' many lines as fit, the request notes once every line has been placed, and the footer. GetLines
' and GetNotes share position fields (_iLineCounter, _iNoteCharStart, _bMoreToCome,
' _bLineContinued, _iCurrPageHeight) so that each new page resumes where the previous one stopped.
' GetHeader must run before any space is measured, because it can replace the page height.
Imports System.Data.SqlClient
Imports ICS_Security
Imports CentralHandlerLibrary
Imports System.Text
Imports ManageParameters
Imports System.Windows.Forms
Imports System.Web
Imports System.Drawing

Public Class clsPrintPurchaseRequest
    Implements IDisposable
    ''' <summary>
    ''' Usable page height. GetHeader replaces it with the DOCUMENT_HEADER template's NumField2 when
    ''' that is above zero. The space left for lines and notes on each page is this value minus the
    ''' header and footer heights.
    ''' </summary>
    Dim _decPageHeight As Double = 210
    ''' <summary>
    ''' Markup of the page being assembled. PrintDocument moves it into _sPages when the next page
    ''' starts.
    ''' </summary>
    Dim _stbCurrentPage As New StringBuilder
    Dim _sPages As String()
    ''' <summary>
    ''' Number of pages started so far. While it is zero, the first pass of the page loop has no
    ''' earlier page to flush.
    ''' </summary>
    Dim _iPageNumber As Integer
    ''' <summary>
    ''' Index into _dtvLines of the next line to render. It keeps its value between GetLines calls,
    ''' so a line that did not fit is rendered first on the next page.
    ''' </summary>
    Dim _iLineCounter As Integer
    ''' <summary>
    ''' Set when a line's notes or the request notes overflow a page. The next page then shows the
    ''' continued text in place of the quantity, or uses the continued notes title.
    ''' </summary>
    Dim _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines or GetNotes when content is left over. It keeps PrintDocument's page loop
    ''' running.
    ''' </summary>
    Dim _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page. GetLines and GetNotes start their vertical
    ''' positions (%LineY1%) from it.
    ''' </summary>
    Dim _iCurrPageHeight As Integer
    ''' <summary>
    ''' Images gathered from the first page's markup. They are passed to the preview, printer or PDF
    ''' writer with the pages.
    ''' </summary>
    Dim _hstImages As New Hashtable
    Dim _typPurchaseRequest As cls_PurchaseRequest
    Dim _typCompanyInfo As cls_CompanyInfo
    Dim _dtvLines As DataView
    ''' <summary>
    ''' 1-based position in RequestNotes where the next notes row begins. PrintDocument resets it to
    ''' 1, and GetNotes advances it.
    ''' </summary>
    Dim _iNoteCharStart As Integer
    ''' <summary>
    ''' True when the company's operation address and the receiver's address are in different
    ''' countries. In that case country descriptions are appended to the printed addresses.
    ''' </summary>
    Dim _bIncludeCountry As Boolean
    Dim _bRequiresApproval As Boolean

    ''' <summary>
    ''' Templates cached per format name, keyed by parameter Code and shared by all instances.
    ''' _dicFormatLastUpdated holds the newest LastUpdated of each cached format, which is used to
    ''' detect edits.
    ''' </summary>
    Private Shared _dicFormats As New Dictionary(Of String, Dictionary(Of String, cls_Param))
    Private Shared _dicFormatLastUpdated As New Dictionary(Of String, Date)
    ' Commonly used translations/parameters - code descriptions
    Private Shared _dicPrintFormats As Dictionary(Of String, cls_Param)
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language the caches were loaded for. A different current language forces a reload of the
    ''' templates and translations.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Translated captions. They are refreshed only when the templates are reloaded because of a
    ''' missing format or a language change.
    ''' </summary>
    Private Shared _sTelephoneNo As String
    Private Shared _sFaxNumber As String
    Private Shared _sRePrinted As String
    Private Shared _sContinued As String
    ''' <summary>
    ''' Parameter ID of the sundry request type. It is looked up once and reused while it is
    ''' non-zero.
    ''' </summary>
    Private Shared _lSundryTypeID As Long
    Private Shared _sHeadOffice As String
    Private Shared _sBranch As String
    Private Shared _typDefaultValueVar As clsDefaultValueVar

    ''' <summary>
    ''' Lets PrintBatchPurchaseRequest take the images collected by PrintDocument.
    ''' </summary>
    Public Property Images As Hashtable
        Get
            Return _hstImages
        End Get
        Set(value As Hashtable)
            _hstImages = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the request when it is not supplied, renders it and shows the preview. Failures go to
    ''' the error handler rather than to the caller.
    ''' </summary>
    Public Shared Sub PrintPurchaseRequest(lPurchaseRequestID As Long, typConnection As clsConnectionVars, Optional typPurchaseRequest As cls_PurchaseRequest = Nothing)
        Try
            If typPurchaseRequest Is Nothing Then
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequest(lPurchaseRequestID, typConnection)
            End If
            Dim clsPOPrint As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
            clsPOPrint.PrintDocument(True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a printer once, renders each request without a preview, and appends its pages to a
    ''' running list. The list is sent as one job whenever it reaches MaxPagePerPrintJob, so a job
    ''' can exceed the limit by part of one request: with a limit of 10 and requests of 4, 4 and 3
    ''' pages, the first job holds 11 pages. Pages still waiting after the loop are printed at the
    ''' end.
    ''' </summary>
    Public Shared Sub PrintBatchPurchaseRequest(dicRequestIDs As Dictionary(Of Long, String), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars)
        Try
            Dim sPages() As String
            Dim iBatch As Integer
            Dim typPurchaseRequest As cls_PurchaseRequest
            Dim sPagesTemp() As String
            Dim iLoopStart As Integer
            Dim iLoop As Integer
            Dim hstImages As Hashtable
            Dim psSettings As System.Drawing.Printing.PrinterSettings
            Dim prvPrintPreview As Print_Preview.PrintPreview
            Dim sMaxPagesString As clsDefaultValueVar
            Dim iMaxPages As Integer
            Dim iProgress As Integer

            hstImages = New Hashtable
            psSettings = New System.Drawing.Printing.PrinterSettings
            prvPrintPreview = New Print_Preview.PrintPreview(False)
            sMaxPagesString = New clsDefaultValueVar(typConnection, "PRINTING")
            ' Cancelling the dialog ends the batch before any request is loaded.
            If prvPrintPreview.ShowPrintDialog(psSettings) <> DialogResult.OK Then
                Exit Sub
            End If
            ' Val returns 0 for a missing or non-numeric setting, which the next line turns into
            ' 10.
            iMaxPages = Val(sMaxPagesString.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If iMaxPages = 0 Then iMaxPages = 10

            ' An empty array, so that Length is 0 and later appends start at index 0.
            ReDim sPages(-1)
            iBatch = 0
            prgProgress.Value = 0
            prgProgress.Maximum = dicRequestIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0" & " / " & CStr(dicRequestIDs.Count)
            iProgress = 0
            For Each lRequestID As Long In dicRequestIDs.Keys
                iBatch += 1
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequestDetails(lRequestID, typConnection)
                Dim clsPRPrint As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
                sPagesTemp = clsPRPrint.PrintDocument(False, typConnection)
                ' Each request's image table replaces the one before, so every print job receives
                ' the images of the most recently rendered request.
                hstImages = clsPRPrint.Images
                iLoopStart = sPages.Length
                ' Grows the array by the new request's page count, then copies those pages after
                ' the existing ones.
                ReDim Preserve sPages(sPages.Length + sPagesTemp.Length - 1)
                For iLoop = 0 To sPagesTemp.Length - 1
                    sPages(iLoopStart + iLoop) = sPagesTemp(iLoop)
                Next
                If sPages.Length >= iMaxPages Then            ' IF we have enough for a section then print this section 
                    prvPrintPreview.PrintToPrinter(sPages, Nothing,
                                           psSettings, hstImages)
                    ReDim sPages(-1)
                End If
                prgProgress.Increment(1)
                iProgress += 1
                lblProgress.Text = iProgress & " / " & CStr(dicRequestIDs.Count)
                ' Lets the progress bar and label repaint while the loop runs on the UI thread.
                Application.DoEvents()
            Next
            prgProgress.Value = prgProgress.Maximum
            If sPages.Length > 0 Then
                prvPrintPreview.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject,
                                               psSettings, hstImages)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the parameter rows of sFormatName and builds a Code-to-parameter dictionary. The
    ''' dictionary is stored as the current and the cached format, together with the newest
    ''' LastUpdated, and the current language is recorded. An empty dataset changes nothing, and an
    ''' error is reported with the caches left as they were.
    ''' </summary>
    Private Sub LoadFormats(sFormatName As String, typConnection As clsConnectionVars)
        Try
            Dim dsParameters As DataSet

            ' Commonly used translations/parameters - code descriptions
            dsParameters = typConnection.prmParameters.GetParamDataset(sFormatName, True, False)
            ' The tri-state result has a True (empty) case, which is not handled, so nothing is
            ' loaded for it.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsParameters)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    _dicPrintFormats = New Dictionary(Of String, cls_Param)
                    For iLoop As Integer = 0 To dsParameters.Tables(0).Rows.Count - 1
                        Dim typParam As cls_Param = typConnection.prmParameters.PopulateParam(dsParameters, iLoop)
                        ' When two rows share a Code, the later row wins.
                        _dicPrintFormats(dsParameters.Tables(0).Rows(iLoop).Item("Code")) = typParam
                    Next
                    _dicFormats(sFormatName) = _dicPrintFormats
                    Dim dtvFormats As DataView
                    dtvFormats = New DataView(dsParameters.Tables(0))
                    ' Sorting newest first makes row 0 the latest edit, which IsUpdatedSince later
                    ' compares against.
                    dtvFormats.Sort = "LastUpdated DESC"
                    _dteLastUpdated = dtvFormats.Item(0).Item("LastUpdated")
                    _dicFormatLastUpdated(sFormatName) = _dteLastUpdated
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the request, loads company details, decides whether countries are printed, ensures
    ''' the shared templates and translations are current, and loads the request's lines. Lines are
    ''' loaded in the sundry layout when the request type matches the sundry type.
    ''' </summary>
    Public Sub New(typPurchaseRequest As cls_PurchaseRequest, typConnection As clsConnectionVars)
        Try
            Dim sFormatName As String = ""

            _typPurchaseRequest = typPurchaseRequest
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            sFormatName = "PURCHASE_REQUEST_PRINT_FORMAT"
            If _typCompanyInfo.OperationAddress.CountryID <> _typPurchaseRequest.ReceiverAddress.CountryID Then
                _bIncludeCountry = True
            Else
                _bIncludeCountry = False
            End If

            If _typDefaultValueVar Is Nothing Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_REQUEST")

            ' A missing format or a language change reloads the templates and translations.
            ' Otherwise the templates alone are reloaded, and only when they were edited after the
            ' cached timestamp.
            If _dicFormats.ContainsKey(sFormatName) = False Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(sFormatName, typConnection)

                ' Commonly used translations/parameters - code descriptions
                _sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", 2, "Telephone", 2)
                _sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", 2, "Fax", 2)
                _sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", 2, "Reprint", 2)
                _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", 2, "(Cont.)", 2)
                _sHeadOffice = typConnection.prmParameters.GetParamID("TRANSLATIONS", 2, "Head Office", 2)
                _sBranch = typConnection.prmParameters.GetParamID("TRANSLATIONS", 2, "Branch", 2)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dicFormatLastUpdated(sFormatName), sFormatName, typConnection) = True Then
                    LoadFormats(sFormatName, typConnection)
                End If
            End If
            ' If no load ever succeeded, the key is absent and this lookup throws. The exception
            ' goes to the error handler, and _dtvLines is not loaded.
            _dicPrintFormats = _dicFormats(sFormatName)
            If _lSundryTypeID = 0 Then _lSundryTypeID = typConnection.prmParameters.GetParamID("PURCHASE_REQUEST_TYPE", SearchParam_Types.NumField1, ePurchaseRequestType.SundryRequest, 6)
            Dim bSundryFormat As Boolean = (typPurchaseRequest.RequestTypeID = _lSundryTypeID)
            _dtvLines = clsPurchaseRequestLine.GetPurchaseRequestLines(typPurchaseRequest.ID, bSundryFormat, typConnection, "grdPurchaseRequestProduct")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds every page and replaces the page-number tokens. bPreview shows the pages; otherwise a
    ''' non-empty sPDFPath writes a PDF, and with neither the pages are only returned to the caller,
    ''' as in batch printing. The printed flag is updated in all three cases. _sPages is returned
    ''' even after an error, so it may be partial or empty.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean, typConnection As clsConnectionVars, Optional sPDFPath As String = "") As String()
        Dim i As Integer
        Dim sHeader As String
        Dim iHeaderHeight As Integer
        Dim iFooterHeight As Integer
        Dim prvPrintPreview As Print_Preview.PrintPreview
        Dim epeErrorException As Exception

        Try
            sHeader = ""
            ' Notes always restart from their first character for a new render.
            _iNoteCharStart = 1
            ReDim _sPages(-1)
            ' The header markup and height are computed once and repeated on every page. The
            ' GetFooter call below is made only for the footer height, and its text is discarded.
            sHeader = GetHeader(iHeaderHeight, typConnection)
            GetFooter(iFooterHeight, typConnection)

            ' Each pass builds one page. The flag is cleared first, so another pass happens only
            ' if GetLines or GetNotes run out of space.
            _bMoreToCome = True
            While _bMoreToCome = True
                _bMoreToCome = False
                ' From the second pass on, the finished page is stored and the height counter is
                ' restarted.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                i = 0
                ' Space for lines is the page height minus the header and footer. With 210, a
                ' header of 60 and a footer of 20, lines get 130.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, i, typConnection))
                _iCurrPageHeight += i
                i = 0
                ' Request notes start only after every line is placed. If lines overflow, the
                ' notes wait for a later page.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetNotes(_decPageHeight - _iCurrPageHeight - iFooterHeight, i, typConnection))
                    _iCurrPageHeight += i
                    i = 0
                End If
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While
            ' The last page is still in the builder when the loop ends, so it is stored here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            ' Page tokens can be filled only once the total is known. On a three-page document,
            ' page two gets "2" and "3".
            For i = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", i + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(i) = _stbCurrentPage.ToString
            Next i
            ' Images are collected from the first page's markup only.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)

            prvPrintPreview = New Print_Preview.PrintPreview(False)
            ' Super users get the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                prvPrintPreview.EditingMode = True
            End If
            If bPreview = True Then
                prvPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            Else
                If sPDFPath <> "" Then
                    If typConnection.chlHandler.SuppressMessages = True Then
                        Print_Preview.PrintPreview.SuppressErrors = True
                    End If
                    prvPrintPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
                    ' PrintToPDF reports failures through a shared ErrorException. It is passed to
                    ' the handler and then set back to Nothing, so the next PDF call starts clear.
                    If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                        epeErrorException = Print_Preview.PrintPreview.ErrorException
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, epeErrorException, MsgBoxStyle.Critical)
                        Print_Preview.PrintPreview.ErrorException = epeErrorException
                        Print_Preview.PrintPreview.ErrorException = Nothing
                    End If
                End If
            End If
            ' Marks the request as printed after output, so the next render shows the reprint
            ' caption.
            clsPurchaseRequest.UpdatePrintedFlag(_typPurchaseRequest.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _sPages
    End Function
    ''' <summary>
    ''' Returns the header markup with company, address, request and user placeholders filled and
    ''' HTML-encoded. The section height comes back in iSectionHeight from the template's NumField1.
    ''' On an error the result is empty.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Dim stbHeader As New StringBuilder
        Dim sTxt As String = ""
        Dim sDeliveryToAddress As String = ""
        Dim typUser As New ICS_Security.clsUser
        Dim sUserName As String = ""
        Dim decSectionHeight As New Decimal
        Dim typAddress As cls_Address

        Try
            ' With the Logistics module installed, addresses show the state description; otherwise
            ' they show the state code.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Logistics, typConnection, False) = True Then
                typAddress = _typCompanyInfo.PostalAddress
                sTxt = typAddress.Address & vbNewLine & typAddress.Suburb & " " & typAddress._StateDescription & " " & typAddress.Postcode & vbNewLine
                If _bIncludeCountry = True Then sTxt &= typAddress._CountryDescription
                typAddress = Nothing

                sDeliveryToAddress = _typPurchaseRequest.ReceiverName & vbNewLine
                typAddress = _typPurchaseRequest.ReceiverAddress
                sDeliveryToAddress &= typAddress.Address & vbNewLine & typAddress.Suburb & " " & typAddress._StateDescription & " " & typAddress.Postcode
                If _bIncludeCountry = True Then sDeliveryToAddress &= vbNewLine & typAddress._CountryDescription
                typAddress = Nothing
            Else
                typAddress = _typCompanyInfo.PostalAddress
                sTxt = typAddress.Address & vbNewLine & typAddress.Suburb & " " & typAddress._StateCode & " " & typAddress.Postcode & vbNewLine
                If _bIncludeCountry = True Then sTxt &= typAddress._CountryDescription
                typAddress = Nothing

                sDeliveryToAddress = _typPurchaseRequest.ReceiverName & vbNewLine
                typAddress = _typPurchaseRequest.ReceiverAddress
                sDeliveryToAddress &= typAddress.Address & vbNewLine & typAddress.Suburb & " " & typAddress._StateCode & " " & typAddress.Postcode
                If _bIncludeCountry = True Then sDeliveryToAddress &= vbNewLine & typAddress._CountryDescription
                typAddress = Nothing
            End If

            stbHeader.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, decSectionHeight))
            ' A page height set on the header template overrides the default for the whole
            ' document.
            If decSectionHeight > 0 Then _decPageHeight = decSectionHeight
            ' Any non-zero PrintedFlag shows the reprint caption; a zero flag removes the token.
            If _typPurchaseRequest.PrintedFlag <> 0 Then
                stbHeader.Replace("%RePrint%", HttpUtility.HtmlEncode(_sRePrinted))
            Else
                stbHeader.Replace("%RePrint%", "")
            End If

            With _typCompanyInfo
                stbHeader.Replace("%CompanyName%", HttpUtility.HtmlEncode(.Name))
                stbHeader.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(sTxt))
                stbHeader.Replace("%TelephoneNo%", HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%FaxNumber%", HttpUtility.HtmlEncode(.FaxNo))
                stbHeader.Replace("%ABNNumber%", HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%WEBAddress%", HttpUtility.HtmlEncode(.WebAddress))

                If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Logistics, typConnection, False) = True Then
                    Dim typHOBranch As cls_Param = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "HO_BRANCH")
                    ' The head-office caption is used when the company branch equals HO_BRANCH's
                    ' TextField1; otherwise the branch caption is used.
                    If .CompBranch = typHOBranch.TextField1 Then
                        stbHeader.Replace("%BranchDesc%", HttpUtility.HtmlEncode(_sHeadOffice))
                    Else
                        stbHeader.Replace("%BranchDesc%", HttpUtility.HtmlEncode(_sBranch))
                    End If
                    stbHeader.Replace("%CompBranch%", HttpUtility.HtmlEncode(.CompBranch))
                End If
            End With

            With _typPurchaseRequest
                stbHeader.Replace("%RequestNo%", .RequestNo)
                stbHeader.Replace("%RequestDate%", typConnection.mlpProcessor.FormatDate(.RequestDate, "DATE_Short"))
                stbHeader.Replace("%ABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))

                stbHeader.Replace("%ShipToDetails%", HttpUtility.HtmlEncode(sDeliveryToAddress))

                stbHeader.Replace("%ReceiverContact%", HttpUtility.HtmlEncode(.ReceiverContact))
                stbHeader.Replace("%RequiredDate%", typConnection.mlpProcessor.FormatDate(.RequiredDate, "DATE_Short"))
                stbHeader.Replace("%Reference%", HttpUtility.HtmlEncode(.Reference))
                stbHeader.Replace("%Notes%", HttpUtility.HtmlEncode(.RequestNotes))
                ' GetDetails fills sUserName by reference. The same variable is reused for the
                ' entering, updating and approving users.
                typUser.GetDetails(.EnteredByID, "", sUserName, , , , typConnection.chlHandler)
                stbHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(sUserName))
                typUser.GetDetails(.LastUpdatedByID, "", sUserName, , , , typConnection.chlHandler)
                stbHeader.Replace("%LastUpdatedName%", HttpUtility.HtmlEncode(sUserName))
                typUser.GetDetails(.ApprovedByID, "", sUserName, , , , typConnection.chlHandler)
                stbHeader.Replace("%ApprovedByName%", HttpUtility.HtmlEncode(sUserName))
                sReturn = stbHeader.ToString
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Returns the footer markup with the delivery address, notes and user names filled in, and its
    ''' height in iSectionHeight. On an error the result is empty.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim stbHeader As New StringBuilder
        Dim sTxt As String = ""
        Dim sDeliveryToAddress As String = ""
        Dim typUser As New ICS_Security.clsUser
        Dim sUserName As String = ""

        Try
            stbHeader.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection))

            sDeliveryToAddress = _typPurchaseRequest.ReceiverName & vbNewLine
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Logistics, typConnection, False) = True Then
                Dim typAddress As cls_Address = _typPurchaseRequest.ReceiverAddress
                sDeliveryToAddress &= typAddress.Address & vbNewLine & typAddress.Suburb & " " & typAddress._StateDescription & " " & typAddress.Postcode
                If _bIncludeCountry = True Then sDeliveryToAddress &= vbNewLine & typAddress._CountryDescription
                typAddress = Nothing
            Else
                Dim typAddress As cls_Address = _typPurchaseRequest.ReceiverAddress
                sDeliveryToAddress &= typAddress.Address & vbNewLine & typAddress.Suburb & " " & typAddress._StateCode & " " & typAddress.Postcode
                If _bIncludeCountry = True Then sDeliveryToAddress &= vbNewLine & typAddress._CountryDescription
                typAddress = Nothing
            End If

            With _typPurchaseRequest
                stbHeader.Replace("%ShipToDetails%", HttpUtility.HtmlEncode(sDeliveryToAddress))
                stbHeader.Replace("%Notes%", HttpUtility.HtmlEncode(_typPurchaseRequest.RequestNotes))
                typUser.GetDetails(.EnteredByID, "", sUserName, , , , typConnection.chlHandler)
                stbHeader.Replace("%EnteredByName%", HttpUtility.HtmlEncode(sUserName))
                typUser.GetDetails(.LastUpdatedByID, "", sUserName, , , , typConnection.chlHandler)
                stbHeader.Replace("%LastUpdatedName%", HttpUtility.HtmlEncode(sUserName))
                typUser.GetDetails(.ApprovedByID, "", sUserName, , , , typConnection.chlHandler)
                stbHeader.Replace("%ApprovedByName%", HttpUtility.HtmlEncode(sUserName))
            End With
            sTxt = stbHeader.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sTxt
    End Function
    ''' <summary>
    ''' Renders request lines from _iLineCounter for as long as they fit in iAvailable, adding the
    ''' height used to iSectionHeight. Each line is the details template with its wrapped
    ''' description height measured, then optional 85-character note rows, then a separator. When a
    ''' line cannot fit, _bMoreToCome is set and _iLineCounter stays on that line.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim stbDocLines As New StringBuilder
        Dim sTxt As String = ""
        Dim sLineDetails As String = ""
        Dim iLineTotalHeight As Integer
        Dim iCurrVertPos As Integer
        Dim iNoteLineHeight As Integer
        Dim iSeperatorHeight As Integer
        Dim dblWrapWidth As Double
        Dim iMaxCharPerLine As Integer
        Dim iCharStart As Integer
        Dim sNote As String = ""
        Dim sNoteLine As String = ""
        Dim sNotes As String = ""
        Dim sDescription As String = ""
        Dim sSeparatorLine As String = ""
        Dim decNumLines As Decimal
        Dim lTaxID As Long
        Dim decTaxPercent As Decimal
        Dim decUnitCost As Decimal
        Dim decUnitTax As Decimal
        Dim decUnitCostTotal As Decimal
        Dim typSizeFLine As New SizeF
        Dim decHeight As Decimal
        Dim iNoteLength As Integer
        Dim fntFont As Font = Nothing
        Dim bgrBrick As DevExpress.XtraPrinting.BrickGraphics
        Dim psPrinting As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Dim iLineStart As Integer

        Try
            ' The printing system and font exist only to measure wrapped text in millimetres at
            ' Arial 10. Finally disposes both.
            psPrinting = New DevExpress.XtraPrinting.PrintingSystem()
            bgrBrick = psPrinting.Graph
            bgrBrick.PageUnit = GraphicsUnit.Millimeter
            fntFont = New Font("Arial", 10, FontStyle.Regular)

            iCurrVertPos = _iCurrPageHeight

            ' LINE_DETAILS supplies the base line height and, through NumField3, the wrap width. A
            ' missing width becomes 100 a few lines below.
            sLineDetails = GetReportXML("LINE_DETAILS", iLineTotalHeight, typConnection, , dblWrapWidth)

            sNotes = GetReportXML("LINE_NOTES", iNoteLineHeight, typConnection)
            sSeparatorLine = GetReportXML("LINE_SEPARATOR", iSeperatorHeight, typConnection)
            If dblWrapWidth = 0 Then dblWrapWidth = 100

            ' The shared field is the loop variable, so Exit For leaves it on the unfinished line.
            ' A completed loop leaves it equal to Count, so later calls render nothing.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
                If iAvailable < iLineTotalHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' Marks where this line starts, so a line that turns out not to fit can be cut off
                ' again.
                iLineStart = stbDocLines.Length
                stbDocLines.Append(sLineDetails)
                With _dtvLines.Item(_iLineCounter)
                    ' A line carried over from the previous page shows the continued caption
                    ' instead of repeating its quantity, and the flag is cleared.
                    If _bLineContinued = True Then
                        stbDocLines.Replace("%Quantity%", HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbDocLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(.Item("QtyRequested"), "Decimal"))
                    End If
                    ' Replace runs over the whole builder. Tokens in earlier fragments are already
                    ' filled, so only the fragment just appended is affected.
                    stbDocLines.Replace("%LineY1%", iCurrVertPos)
                    stbDocLines.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))

                    stbDocLines.Replace("%ProductCode%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbDocLines.Replace("%ProductDescription%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbDocLines.Replace("%ProductShortDescription%", HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    stbDocLines.Replace("%UnitOfMeasure%", HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    stbDocLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(.Item("Notes").ToString))
                    lTaxID = .Item("TaxID")

                    ' Tax rate is the TAX parameter's TextField1 divided by 100. "10" gives 0.1,
                    ' so a unit cost of 25 gives a tax of 2.5 and 27.5 including tax. Text that is
                    ' not numeric gives 0.
                    decTaxPercent = Val(clsParamVar.GetValue(typConnection, "TAX", ReturnTypes.TextField1, lTaxID, 4, False, False).ToString) / 100
                    decUnitCost = .Item("UnitCost")
                    decUnitTax = decUnitCost * decTaxPercent
                    decUnitCostTotal = decUnitCost + decUnitTax
                    stbDocLines.Replace("%UnitCost%", typConnection.mlpProcessor.FormatNumber(decUnitCost, clsFormat.FormatNumericValue("PURREQ_UNITCOST", typConnection, "Decimal")))
                    stbDocLines.Replace("%UnitTax%", typConnection.mlpProcessor.FormatNumber(decUnitTax, clsFormat.FormatNumericValue("PURREQ_UNITTAX", typConnection, "Currency")))
                    stbDocLines.Replace("%UnitCostInclTax%", typConnection.mlpProcessor.FormatNumber(decUnitCostTotal, clsFormat.FormatNumericValue("PURREQ_UNITCOSTINCLTAX", typConnection, "Currency")))
                    stbDocLines.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), clsFormat.FormatNumericValue("PURREQ_TAX", typConnection, "Currency")))

                    stbDocLines.Replace("%LineExtCost%", typConnection.mlpProcessor.FormatNumber(.Item("LineExtendedCost"), clsFormat.FormatNumericValue("PURREQ_EXTCOST", typConnection, "Currency")))
                    stbDocLines.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("LineTotal"), clsFormat.FormatNumericValue("PURREQ_LINETOTAL", typConnection, "Currency")))
                    If IsDBNull(.Item("RequiredDate")) Then
                        stbDocLines.Replace("%RequiredDate%", "")
                    Else
                        stbDocLines.Replace("%RequiredDate%", typConnection.mlpProcessor.FormatDate(.Item("RequiredDate"), clsFormat.FormatDateValue("PURREQ_REQUIRED", typConnection, "DATE_Short")))
                    End If
                    sDescription = .Item("ProductDesc").ToString
                    decHeight = 0
                    iNoteLength = 0
                    ' The first row counts the full line height and each extra row adds 3. A
                    ' description measured in three passes with a line height of 6 ends at 6 + 3 +
                    ' 3 = 12.
                    While iNoteLength < sDescription.Length And _bMoreToCome = False
                        If decHeight = 0 Then
                            decHeight += iLineTotalHeight
                        Else
                            decHeight += 3
                        End If
                        Print_Preview.PrintPreview_CommonFunction.GetWrapText(typSizeFLine,
                                    sDescription, dblWrapWidth, decHeight, bgrBrick, fntFont, iNoteLength)

                        ' A zero length from GetWrapText ends measuring rather than looping
                        ' forever.
                        If iNoteLength = 0 Then Exit While
                        If iNoteLength < sDescription.Length Then
                            ' If the rest of the description cannot fit, the partly built line is
                            ' removed and the loop ends on this line, so it is redone on the next
                            ' page.
                            If iAvailable - decHeight < iLineTotalHeight Then
                                _bMoreToCome = True
                                stbDocLines.Length = iLineStart
                                Exit For
                            End If
                        End If
                    End While
                    ' An empty description keeps the template's base height.
                    If decHeight = 0 Then decHeight = iLineTotalHeight
                    stbDocLines.Replace("%LineHeight%", decHeight)
                    iCurrVertPos += decHeight
                    iAvailable -= decHeight
                    iSectionHeight += decHeight

                    If _bMoreToCome = True Then Exit For

                    'Loop Notes in the next few lines
                    If sNotes <> "" Then
                        sNoteLine = Trim(.Item("Notes").ToString)
                        iCharStart = 1
                        iMaxCharPerLine = 85
                        If Len(sNoteLine) > 0 Then
                            ' Rows round up: 170 characters give 2 rows, and 171 give 3.
                            decNumLines = Len(sNoteLine) / iMaxCharPerLine
                            If Fix(decNumLines) < decNumLines Then
                                decNumLines = Fix(decNumLines) + 1
                            Else
                                decNumLines = Fix(decNumLines)
                            End If
                            ' When the note rows do not all fit, the line details stay on this
                            ' page. The loop ends on the same line with _bLineContinued set, so
                            ' the next page repeats it with the continued caption and its notes.
                            If iAvailable < iNoteLineHeight * decNumLines Then
                                _bMoreToCome = True
                                _bLineContinued = True
                                Exit For
                            End If
                            While Len(sNoteLine) > 0
                                ' iCharStart stays 1 while sNoteLine loses its first 85 characters
                                ' on each pass, so each Mid takes the next 85-character chunk.
                                sNote = Mid(sNoteLine, iCharStart, iMaxCharPerLine)
                                sNoteLine = Mid(sNoteLine, iMaxCharPerLine + 1)
                                If sNote <> "" Then
                                    stbDocLines.Append(sNotes)
                                    stbDocLines.Replace("%LineY1%", iCurrVertPos)
                                    stbDocLines.Replace("%LineNotes%", HttpUtility.HtmlEncode(sNote))
                                    iSectionHeight += iNoteLineHeight
                                    iCurrVertPos += iNoteLineHeight
                                    iAvailable -= iNoteLineHeight
                                End If
                            End While
                        End If
                    End If

                    If _bMoreToCome = True Then Exit For
                    ' Only lines placed completely, notes included, get a separator.
                    stbDocLines.Append(sSeparatorLine)
                    stbDocLines.Replace("%LineY1%", iCurrVertPos)
                    iCurrVertPos += iSeperatorHeight
                    iAvailable -= iSeperatorHeight
                    iSectionHeight += iSeperatorHeight
                End With
            Next
            sTxt = stbDocLines.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If fntFont IsNot Nothing Then fntFont.Dispose()
            If psPrinting IsNot Nothing Then psPrinting.Dispose()
        End Try
        Return sTxt
    End Function
    ''' <summary>
    ''' Renders RequestNotes from _iNoteCharStart within iAvailable and adds the height used to
    ''' iSectionHeight. Rows end at a newline, at the last space within 85 characters, or at 85.
    ''' When space runs out, _bMoreToCome and _bLineContinued are set so the next page carries on
    ''' with the continued title.
    ''' </summary>
    Private Function GetNotes(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim stbNotes As New StringBuilder
        Dim sTxt As String = ""
        Dim sCurrNote As String = ""
        Dim decNumLines As Decimal
        Dim sNotes As String = ""
        Dim sNoteLine As String = ""
        Dim iMaxCharPerLine As Integer
        Dim iNoteLength As Integer
        Dim iCurrVertPos As Integer
        Dim iNoteLineHeight As Integer
        Dim iCharPos As Integer

        Try
            iMaxCharPerLine = 85
            iCurrVertPos = _iCurrPageHeight

            sNotes = Trim(Mid(_typPurchaseRequest.RequestNotes, _iNoteCharStart))
            ' Empty remaining notes return nothing and leave the flags untouched.
            If Len(sNotes) = 0 Then Return ""

            sCurrNote = GetReportXML("NOTES_HEADER", iNoteLineHeight, typConnection)
            decNumLines = GetNumberLines(sNotes, vbNewLine, iMaxCharPerLine, typConnection)
            If _bLineContinued = False Then
                If Len(sNotes) > 0 Then
                    ' On the first pass the title needs room for more than three title rows. With
                    ' 30 available and a height of 5 the title is drawn; with exactly 15, nothing
                    ' is added.
                    If iAvailable / iNoteLineHeight > 3 Then
                        stbNotes.Append(sCurrNote)
                        stbNotes.Replace("%LineY1%", iCurrVertPos)
                        stbNotes.Replace("%NotesTitle%", HttpUtility.HtmlEncode("Notes:"))
                        iCurrVertPos += iNoteLineHeight
                        iSectionHeight += iNoteLineHeight
                        iAvailable -= iNoteLineHeight
                    End If
                End If
            Else
                stbNotes.Append(sCurrNote)
                stbNotes.Replace("%LineY1%", iCurrVertPos)
                stbNotes.Replace("%NotesTitle%", HttpUtility.HtmlEncode("Notes (cont...):"))
                iCurrVertPos += iNoteLineHeight
                iSectionHeight += iNoteLineHeight
                iAvailable -= iNoteLineHeight
            End If
            ' Cleared so the continued title appears only at the top of the page that resumes.
            _bLineContinued = False

            ' From here on the NOTES template's height sizes each row.
            sCurrNote = GetReportXML("NOTES", iNoteLineHeight, typConnection)
            While Len(sNotes) > 0
                If iAvailable < iNoteLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit While
                End If
                iNoteLength = GetEndLine(sNotes, vbNewLine, iMaxCharPerLine, iCharPos, typConnection)
                sNoteLine = Left(sNotes, iNoteLength)
                ' Moves past the row plus the newline's first character when a newline ended it. A
                ' row ended at a space or at the limit advances by its length only.
                _iNoteCharStart += (iNoteLength + iCharPos)

                ' The rest is taken again from the full notes and trimmed, so the spaces left
                ' after a row break are dropped.
                sNotes = Trim(Mid(_typPurchaseRequest.RequestNotes, _iNoteCharStart))

                ' An empty row, such as a blank line, uses no height.
                If sNoteLine <> "" Then
                    stbNotes.Append(sCurrNote)
                    stbNotes.Replace("%LineY1%", iCurrVertPos)
                    stbNotes.Replace("%Notes%", HttpUtility.HtmlEncode(sNoteLine))
                    iCurrVertPos += iNoteLineHeight
                    iSectionHeight += iNoteLineHeight
                    iAvailable -= iNoteLineHeight
                End If
            End While
            sTxt = stbNotes.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sTxt
    End Function
    ''' <summary>
    ''' Returns the template's TextField4 markup, with NumField1 as the section height, NumField2 as
    ''' the page height and NumField3 as the wrap width. A missing code returns "" and leaves all
    ''' the ByRef values as the caller set them.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer,
                                  typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0, Optional ByRef iWordWrapWidth As Integer = 0) As String
        Dim sXML As String = ""
        Dim typParam As cls_Param

        Try
            If _dicPrintFormats.ContainsKey(sReportName) Then
                typParam = _dicPrintFormats(sReportName)
                sXML = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
                iWordWrapWidth = typParam.NumField3
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sXML
    End Function
    ''' <summary>
    ''' Counts the rows sStr splits into, breaking at sStrChar or at iMaxLength characters. A
    ''' 200-character string with no separator and a limit of 85 drops 85 characters twice and stops
    ''' on the 30 that remain, giving 3. On an error the count reached so far is returned.
    ''' </summary>
    Private Function GetNumberLines(sStr As String, sStrChar As String, iMaxLength As Integer, typConnection As clsConnectionVars) As Integer
        Dim iLoop As Integer
        Dim iStrPosTemp As Integer

        Try
            iLoop = 0
            iStrPosTemp = 0
            While Len(sStr) > 0
                iStrPosTemp = InStr(sStr, sStrChar)
                If iStrPosTemp = 0 Then iStrPosTemp = iMaxLength
                If iStrPosTemp > iMaxLength Then iStrPosTemp = iMaxLength
                If iStrPosTemp > Len(sStr) Then iStrPosTemp = Len(sStr) + 1
                iLoop += 1
                If Len(sStr) < iMaxLength Then Exit While
                sStr = Mid(sStr, iStrPosTemp + 1)
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return iLoop
        End Try
        Return iLoop
    End Function
    ''' <summary>
    ''' Returns where the next row ends: at the first sStrChar when it lies within iMaxLength
    ''' (iIncPos 1), otherwise at the last space in the first iMaxLength characters, or at
    ''' iMaxLength when there is none (iIncPos 0).
    ''' E.g. "Deliver to dock" followed by a newline returns 16 and the caller advances 17.
    ''' </summary>
    Private Function GetEndLine(sStr As String, sStrChar As String, iMaxLength As Integer, ByRef iIncPos As Integer, typConnection As clsConnectionVars) As Integer
        Dim iStrPos As Integer

        Try
            iStrPos = InStr(sStr, sStrChar)
            ' Without a separator, the whole remaining text is the candidate row.
            If iStrPos > Len(sStr) Or iStrPos = 0 Then iStrPos = Len(sStr)
            If iStrPos > iMaxLength Then
                iStrPos = iMaxLength
                iIncPos = 0
                ' Breaking at the last space keeps words whole. The space stays at the end of the
                ' row, and the caller's Trim removes it from the rest.
                iStrPos = InStrRev(Left(sStr, iMaxLength), " ")
                If iStrPos = 0 Then iStrPos = iMaxLength
            Else
                iIncPos = 1
            End If
            If iStrPos < 0 Then iStrPos = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return iStrPos
        End Try
        Return iStrPos
    End Function
    ''' <summary>
    ''' Renders the request straight to sPdfOutputFolder &amp; sFilename, joined with no separator
    ''' between them. The result is True whenever any page was returned, even when PDF writing
    ''' reported an error to the handler.
    ''' </summary>
    Public Function PrintPurchaseRequestToPDF(lPurchaseRequestID As Long, sPdfOutputFolder As String,
                                              sFilename As String, typConnection As clsConnectionVars,
                                              Optional typPurchaseRequest As cls_PurchaseRequest = Nothing) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If typPurchaseRequest Is Nothing Then
                typPurchaseRequest = clsPurchaseRequest.GetPurchaseRequest(lPurchaseRequestID, typConnection)
            End If
            Dim typPOPrint As New clsPrintPurchaseRequest(typPurchaseRequest, typConnection)
            Dim sDocuments() As String
            sDocuments = typPOPrint.PrintDocument(False, typConnection, sPdfOutputFolder & sFilename)
            If sDocuments.Length > 0 Then bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Guards against running the cleanup twice.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _stbCurrentPage = Nothing
                _sPages = Nothing
                _hstImages = Nothing
                ' _dicPrintFormats is shared, so disposing one instance clears it for every
                ' instance. The next constructor points it at the cached entry in _dicFormats
                ' again.
                _dicPrintFormats = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
