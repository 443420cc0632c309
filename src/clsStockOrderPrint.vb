' Builds the printable pages of one stock order from markup templates kept as
' STOCK_ORDER_PRINT_FORMAT parameters, then previews them, saves them as PDF, or returns them for
' a batch print job. The constructor caches the templates by code and loads the order's product
' lines, batch rows and pre-planned bin rows into DataViews. PrintDocument then builds each page
' as header, as many lines as fit, and footer. GetLines and GetPrePlanLines resume from counters
' kept in fields, so each page carries on where the last one stopped. Placeholders such as
' %OrderNo% are filled by string replacement, and page numbers are filled only once the page count
' is known. The shared entry points set the Shared connection and defaults before building an
' instance, and each constructor overwrites them again.
Imports System.Text
Imports System.Web
Imports ManageParameters
Public Class clsStockOrderPrint
    ''' <summary>
    ''' Usable page height, in the same units as each template's NumField1 section height; header
    ''' and footer heights are subtracted from it to get the space left for lines.
    ''' </summary>
    Private Const dPageHeight As Double = 297
    ''' <summary>
    ''' Markup of the page being built; PrintDocument stores it in _sPages and starts a new builder
    ''' when the next page begins.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    Private _sPages() As String
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Row index into _dtvLines where the next page resumes. It is the For loop variable in
    ''' GetLines, so an early Exit For leaves it on the row that did not fit.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Row index into the filtered _dtvBatches for the current product line. It is reset to 0 only
    ''' after a line is fully printed, so a line split across pages resumes at its first unprinted
    ''' batch row.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Resume index for pre-planned rows; GetPrePlanLines resets it to 0 only when all rows of the
    ''' line fit on the page.
    ''' </summary>
    Private _iPlanLineCounter As Integer
    ''' <summary>
    ''' Set when a product line's rows spill onto the next page. That page reprints the line with
    ''' the translated continuation text in the quantity columns, then clears the flag.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines or GetPrePlanLines when space runs out; PrintDocument keeps adding pages
    ''' while it is True.
    ''' </summary>
    Private _bMoreToCome As Boolean
    Private _bReprinted As Boolean
    Private _bStockReturnMode As Boolean
    ''' <summary>
    ''' Height used so far on the current page; GetLines uses it as the starting Y position of the
    ''' first line under the header.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typStockorder As cls_StockOrder
    Private _hstImages As New Hashtable     'used to communicate the name and path combinations to be used

    ''' <summary>
    ''' Setting this lets several instances share one image table; PrintDocument writes the barcode
    ''' entries into whichever table is set.
    ''' </summary>
    Public Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
        Set(ByVal value As Hashtable)
            _hstImages = value
        End Set
    End Property

    Private _typCompanyInfo As cls_CompanyInfo

    Private _dtvLines As DataView
    Private _dtvBatches As DataView
    Private _dtvPrePlanLines As DataView
    ''' <summary>
    ''' Newest LastUpdated among the loaded format parameters; IsUpdatedSince compares against it to
    ''' decide whether the cache is stale.
    ''' </summary>
    Private _dteLastUpdated As Date


    ''' <summary>
    ''' Shared by all instances, and every constructor and shared entry point overwrites it, so the
    ''' last connection set is the one all instances use for lookups and error handling.
    ''' </summary>
    Private Shared _typConnection As clsConnectionVars

    Private _mlpProcessor As Multilingual.Processor
    Private _dbcConnector As DBConnector.SQLServer
    ''' <summary>
    ''' Also shared, and recreated by each constructor for the STOCK_DIRECT_RECEIPT defaults group.
    ''' </summary>
    Private Shared _typStockDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Template parameters keyed by their Code, such as DocumentHeader, LineDetail and BatchDetail;
    ''' LoadFormats fills it and GetReportXML reads it.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Language the templates were loaded in; a different current language forces the constructor
    ''' to reload them.
    ''' </summary>
    Private _lLastLanguageID As Long

    ''' <summary>
    ''' Previews one stock order. The order's printed flag becomes the reprint flag, so a second
    ''' print shows the reprint text, and return mode comes from the order's IsStockReturn flag.
    ''' </summary>
    Public Shared Sub PrintStockReceipt(ByVal typConnection As clsConnectionVars, ByVal lStockOrderID As Long)
        Try
            _typConnection = typConnection


            If _typStockDefaults Is Nothing Then _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")

            Dim typStockorder = clsStockOrder.GetStockOrder(lStockOrderID, _typConnection, False)
            Dim bStockReturnMode As Boolean = (typStockorder.IsStockReturn = DBConnector.YesNoType.Yes)
            Dim bPrinted As Boolean = (typStockorder.PrintedFlag = DBConnector.YesNoType.Yes) 'JIRA 2640/2867 Blank Page issue when reprint is done on a deleted stock plan 
            Dim typPrintJourn As New clsStockOrderPrint(typStockorder, bPrinted, _typConnection, bStockReturnMode)
            ' Preview mode shows the pages on screen; with no PDF path nothing is saved.
            typPrintJourn.PrintDocument(True, Nothing, "")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Gathers the pages of several stock orders and sends them to the printer as one job. Each
    ''' order gets its own instance with no reprint text and no return mode. It relies on the Shared
    ''' connection already being set, so it is called on an instance built with a connection.
    ''' </summary>
    Public Sub PrintBatchStockOrder(ByVal lStockOrderID() As Long) 'Service ticket 963



        Try

            Dim hstImages As Hashtable = Nothing
            If _typStockDefaults Is Nothing Then _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")
            Dim sPages() As String = New String() {}
            For iSOIndex As Integer = 0 To lStockOrderID.Length - 1
                Dim typStockOrder As cls_StockOrder = clsStockOrder.GetStockOrder(lStockOrderID(iSOIndex), _typConnection, False)
                Dim oPrintStockOrder As New clsStockOrderPrint(typStockOrder, False, _typConnection, False)

                ' The image table from the previous order is handed to the next instance and taken
                ' back after that instance builds its pages, so one table reaches the printer with
                ' all the pages.
                If Not hstImages Is Nothing Then
                    oPrintStockOrder.Images = hstImages
                End If

                ' With preview False and no PDF path, PrintDocument only builds and returns the
                ' pages.
                Dim sCurrPages() As String = oPrintStockOrder.PrintDocument(False, Nothing, "")


                hstImages = oPrintStockOrder.Images

                'Next copy the data from the temporary array into the print array
                Dim lSize As Integer = sPages.Length
                ' Grows the array by the new page count. With 3 pages held and 2 new ones, the
                ' upper bound becomes 4 (length 5) and the new pages go to indexes 3 and 4; an
                ' order with no pages leaves the size unchanged.
                ReDim Preserve sPages(sPages.Length + (sCurrPages.Length - 1))
                For iIndex As Integer = 0 To sCurrPages.Length - 1
                    sPages(lSize + iIndex) = sCurrPages(iIndex)
                Next

            Next

            ' Nothing is sent to the printer when no order produced a page.
            If sPages.Length > 0 Then
                Dim oPreview As New Print_Preview.PrintPreview(False)
                oPreview.PrintToPrinter(sPages, _typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)

        End Try
    End Sub


    ''' <summary>
    ''' Writes one stock order to a PDF whose path is the folder and file name joined as given, so
    ''' the folder needs its trailing separator. Returns True when PrintDocument hands back at least
    ''' one page. PrintDocument empties its pages on a handled error when a PDF path is set, so such
    ''' an error gives False.
    ''' </summary>
    Public Shared Function PrintStockOrderToPDF(ByVal typConnection As clsConnectionVars, ByVal lStockOrderID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String) As Boolean
        Dim _bRetVal As Boolean = False

        Try
            _typConnection = typConnection

            If _typStockDefaults Is Nothing Then _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")

            Dim typStockorder = clsStockOrder.GetStockOrder(lStockOrderID, _typConnection, False)
            Dim bStockReturnMode As Boolean = (typStockorder.IsStockReturn = DBConnector.YesNoType.Yes)
            Dim typPrintJourn As New clsStockOrderPrint(typStockorder, False, _typConnection, bStockReturnMode)
            If typPrintJourn.PrintDocument(False, Nothing, sPdfOutputFolder & sFilename).Length > 0 Then _bRetVal = True


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)

        End Try
        Return _bRetVal
    End Function


    ''' <summary>
    ''' Rebuilds the template cache from the STOCK_ORDER_PRINT_FORMAT parameters.
    ''' </summary>
    Private Sub LoadFormats()
        Try
            Dim dsTmp As DataSet = _prmParam.GetParamDataset("STOCK_ORDER_PRINT_FORMAT", True, False)
            ' Only a non-empty result (False) rebuilds the cache. An error is reported as
            ' critical, and an empty result leaves the previous cache, language and timestamp as
            ' they were.
            Select Case _dbcConnector.DatasetIsEmpty(dsTmp)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.[False]
                    ' Recorded before the cache is built, so the constructor can later tell
                    ' whether the user's language has changed.
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

                    _hstPrintFormats = New Hashtable

                    For lTableIndex As Integer = 0 To dsTmp.Tables(0).Rows.Count - 1
                        Dim _typParam As ManageParameters.cls_Param = _prmParam.PopulateParam(dsTmp, lTableIndex)
                        ' A later row with the same Code overwrites an earlier one.
                        _hstPrintFormats(dsTmp.Tables(0).Rows(lTableIndex).Item("Code")) = _typParam
                    Next

                    ' Sorting by LastUpdated descending puts the newest change in row 0;
                    ' IsUpdatedSince is later checked against that timestamp.
                    Dim dvTemp As New DataView(dsTmp.Tables(0))
                    dvTemp.Sort = "LastUpdated DESC"

                    _dteLastUpdated = dvTemp(0).Item("LastUpdated")

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets up only the connection, helpers and defaults, with no stock order. This suits
    ''' PrintBatchStockOrder, which needs the connection but builds its own instance for each order.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try

            _typConnection = typConnection
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)


            _mlpProcessor = _typConnection.chlHandler.MultiLingualObject
            _dbcConnector = _typConnection.chlHandler.DatabaseObject
            _prmParam.CentralHandler = _typConnection.chlHandler


            _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads everything needed to print one stock order: company info, templates, translated texts,
    ''' and the order's line, batch and pre-planned views. bRePrint adds the reprint text to the
    ''' header, and bStockReturnMode switches to the return-authority header and pickup layout.
    ''' </summary>
    Public Sub New(ByVal typStockOrder As cls_StockOrder, ByVal bRePrint As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bStockReturnMode As Boolean = False)

        Try


            _typConnection = typConnection
            _typStockorder = typStockOrder

            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)

            _bReprinted = bRePrint
            _bStockReturnMode = bStockReturnMode


            _mlpProcessor = _typConnection.chlHandler.MultiLingualObject
            _dbcConnector = _typConnection.chlHandler.DatabaseObject
            ' The parameter helper gets the central handler before any lookup, so this must come
            ' before LoadFormats and the GetParamID calls below.
            _prmParam.CentralHandler = _typConnection.chlHandler


            _typStockDefaults = New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")
            ' The SO_USE_ALTBATCH default is compared with the Yes value from clsYesNoVar. When
            ' they match, the batch rows are fetched with the grdStockOrderBatches_Print name
            ' instead of grdStockOrderBatches.
            Dim bUseAlternatebatch As Boolean = Val(_typStockDefaults.GetValue("SO_USE_ALTBATCH", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes)

            ' Reloads the templates and translated texts when there is no cache yet or the current
            ' language differs from the one loaded. Otherwise it reloads only the templates, and
            ' only when the format parameters changed after the newest LastUpdated seen; the
            ' translations are kept.
            If _hstPrintFormats Is Nothing Or _typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats()
                _sTelephoneNo = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Telephone")
                _sFaxNumber = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Fax")
                _sRePrinted = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint")
                ' _sContinued replaces the quantity columns of a product line that is repeated at
                ' the top of a new page.
                _sContinued = _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)")

            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "STOCK_ORDER_PRINT_FORMAT", _typConnection) = True Then
                LoadFormats()
            End If

            _dtvLines = clsStockOrderLine.GetStockOrderLines(typStockOrder.ID, _typConnection, "grdStockOrderProduct")


            If bUseAlternatebatch = True Then
                _dtvBatches = clsStockOrderBatchDetail.GetStockorderBatchDetails(typStockOrder.ID, _typConnection, "grdStockOrderBatches_Print")
            Else
                _dtvBatches = clsStockOrderBatchDetail.GetStockorderBatchDetails(typStockOrder.ID, _typConnection, "grdStockOrderBatches")
            End If

            ' Pre-planned rows are fetched for every order but printed only when the status is
            ' enum 1; their count also picks the title in GetHeader.
            _dtvPrePlanLines = clsStockOrderPrePlanning.GetStockOrderPrePlanningLines(typStockOrder.ID, _typConnection)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    Private _sTelephoneNo As String
    Private _sFaxNumber As String
    Private _sRePrinted As String
    Private _sContinued As String

    Private _prmParam As New ManageParameters.clsManageParameters

    ''' <summary>
    ''' Builds all pages and then previews them, saves them as PDF, or, with bPreview False and no
    ''' path, only returns them. The row counters and page number are fields that this method does
    ''' not reset, so it relies on a fresh instance.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing, Optional ByVal sPDFPath As String = "") As String()
        Dim iAvailable As Integer
        Dim iFooter As Integer
        Dim iHeader As Integer
        Try
            Dim sHeader As String = ""
            Dim pdpPreview As New Print_Preview.PrintPreview(False)

            ReDim _sPages(-1)
            ' The header is built once and its text reused on every page; its height comes back
            ' through iHeader.
            sHeader = GetHeader(iHeader)
            ' Called here only for the footer height, which is needed to size the line area before
            ' any page is built; the footer text itself is built again for each page.
            GetFooter(iFooter)

            _bMoreToCome = True

            ' Each pass builds one page; GetLines sets _bMoreToCome when it stopped for lack of
            ' space.
            Do While _bMoreToCome = True
                _bMoreToCome = False
                ' From the second pass on, the finished previous page is stored and a new one
                ' started. The page from the last pass is stored after the loop.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeader

                iAvailable = 0
                ' The space for lines is the page height less the header and footer heights; for
                ' example, 297 - 60 - 20 leaves 217. iAvailable comes back holding the height the
                ' lines actually used.
                _stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - iFooter, iAvailable))
                _iCurrPageHeight += iAvailable

                iAvailable = 0
                _stbCurrentPage.Append(GetFooter(iFooter))

            Loop

            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()

            'setup a screw around for the images
            With _typStockorder
                ' Adds barcode images under fixed keys: one for the order number joined to the
                ' back order number by a hyphen, and one for the reference.
                _hstImages("BARCODE_NUMBER") = clsBarCodeInfo.GetBarCodeImage("STOCKORDER_ORDERNO", .OrderNo & "-" & .BackOrderNo, _typConnection, False)
                _hstImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("STOCKORDER_REFERENCE", .Reference, _typConnection, False)
            End With


            ' Page numbers can be filled only once the total is known. With 3 pages, %PageNo%
            ' becomes 1 / 3, 2 / 3 and 3 / 3.
            For iIndex As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iIndex))
                _stbCurrentPage.Replace("%PageNo%", iIndex + 1 & " / " & _sPages.Length)
                _sPages(iIndex) = _stbCurrentPage.ToString

                'setup the images
                clsPrinting.GetPrintingImages(_sPages(iIndex), _hstImages, _typConnection)
            Next

            If bPreview = True Then
                ' Super users get the preview in editing mode.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then pdpPreview.EditingMode = True

                pdpPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                If sPDFPath <> "" Then
                    pdpPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            If sPDFPath <> "" Then ReDim _sPages(-1)
        End Try

        ' Returned even when an exception was handled above, so callers may receive only the pages
        ' built so far. A PDF request that failed returns no pages.
        Return _sPages

    End Function

    ''' <summary>
    ''' Fills the header template with company, principal, receiver and order details; the
    ''' template's height comes back through iSectionHeight. Values are HTML-encoded, so characters
    ''' such as &amp; or &lt; in the data are written as entities rather than as markup.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sHeader As String = ""
        Try

            Dim stbBuffer As New StringBuilder
            Dim sCompanyAdd As String = ""
            Dim sSiteAdd As String = ""
            Dim sClientDetails As String = ""
            Dim sPrincipalNo As String = ""
            Dim sPrincipalName As String = ""
            Dim sPickupClientDetail As String = "" '#2997 - Stock Order Reports: Cannot print Pick up Location as Principal Client

            Dim clsPartyObject As New clsPrincipal
            ' Fills in the principal's number and name, looked up by the principal's ID.
            clsPartyObject.GetDetails(_typStockorder.PrincipalID, sPrincipalNo, sPrincipalName, "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)

            ' Return mode takes the RA template first; otherwise status enum 2 selects the
            ' received layout, and any other status the plain one.
            If _bStockReturnMode = True Then
                stbBuffer.Append(GetReportXML("DocumentHeaderRA", iSectionHeight))
            ElseIf _typStockorder.StatusID = clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2) Then
                stbBuffer.Append(GetReportXML("DocumentHeaderReceived", iSectionHeight))
            Else

                stbBuffer.Append(GetReportXML("DocumentHeader", iSectionHeight))

            End If

            ' %Reprint% is either filled with the translated Reprint text or removed, so no
            ' placeholder is left in the output.
            If _bReprinted = True Then
                stbBuffer.Replace("%Reprint%", _prmParam.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint"))


            Else
                stbBuffer.Replace("%Reprint%", "")

            End If

            If _bStockReturnMode = True Then
                stbBuffer.Replace("%Title%", "Return Authority")
            Else
                ' Status enum 1 or 4 gives "Put Away Plan" when pre-planned rows exist and "Stock
                ' Order Detail" when none do; any other status gives "Put away confirmation".
                Select Case clsParamVar.GetEnum(_typConnection, "STOCK_ORDER_STATUS", _typStockorder.StatusID)
                    Case Is = 1, 4 ' In Progress, Partially Received
                        If Not _dtvPrePlanLines Is Nothing AndAlso _dtvPrePlanLines.Count > 0 Then
                            stbBuffer.Replace("%Title%", "Put Away Plan")
                        Else
                            stbBuffer.Replace("%Title%", "Stock Order Detail")
                        End If
                    Case Else
                        stbBuffer.Replace("%Title%", "Put away confirmation")

                End Select

            End If

            With _typCompanyInfo.PostalAddress
                sCompanyAdd = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            With _typStockorder.ReceiverAddress
                sSiteAdd = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            Dim bIncludePickupName As Boolean = Val(_typStockDefaults.GetValue("INCLUDE_PICKUP_NAME", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes)

            ' In return mode the principal's address goes into the pickup block, and the client
            ' block holds only the number and name. Otherwise the address joins the client block
            ' and %PickupDetails% is emptied. When INCLUDE_PICKUP_NAME is Yes, the order's
            ' principal name is added to whichever block holds the address.
            If _bStockReturnMode = True Then
                With _typStockorder.PrincipalAddress
                    sClientDetails = sPrincipalNo & "-" & sPrincipalName & vbNewLine
                    If bIncludePickupName = True Then
                        sPickupClientDetail = sPickupClientDetail & _typStockorder.PrincipalName & vbNewLine
                    End If
                    sPickupClientDetail = sPickupClientDetail & .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            Else
                With _typStockorder.PrincipalAddress
                    sClientDetails = sPrincipalNo & "-" & sPrincipalName & vbNewLine


                    If bIncludePickupName = True Then
                        sClientDetails = sClientDetails & _typStockorder.PrincipalName & vbNewLine
                    End If
                    sClientDetails = sClientDetails & .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If


            ' Each Replace acts on the whole buffer, so it fills every occurrence of the
            ' placeholder in the template.
            stbBuffer.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbBuffer.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sCompanyAdd))
            stbBuffer.Replace("%CompanyPhone%", HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbBuffer.Replace("%CompanyFax%", HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbBuffer.Replace("%PrincipalNo%", HttpUtility.HtmlEncode(sPrincipalNo))
            stbBuffer.Replace("%PrincipalName%", HttpUtility.HtmlEncode(sPrincipalName))
            stbBuffer.Replace("%PrincipalDetails%", HttpUtility.HtmlEncode(sClientDetails))
            stbBuffer.Replace("%PickupDetails%", HttpUtility.HtmlEncode(sPickupClientDetail)) '#2997 - Stock Order Reports: Cannot print Pick up Location as Principal Client
            stbBuffer.Replace("%ReceiverName%", HttpUtility.HtmlEncode(_typStockorder.ReceiverName))
            stbBuffer.Replace("%ReceiverDetails%", HttpUtility.HtmlEncode(sSiteAdd))
            stbBuffer.Replace("%OrderNo%", HttpUtility.HtmlEncode(_typStockorder.OrderNo))
            stbBuffer.Replace("%BackOrderNo%", HttpUtility.HtmlEncode(_typStockorder.BackOrderNo))
            stbBuffer.Replace("%ReceiptDate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockorder.ReceiptDate, "DATE_Short")))
            stbBuffer.Replace("%OrderDate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockorder.OrderDate, "DATE_Short")))
            stbBuffer.Replace("%ETADate%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockorder.ETADate, "DATE_Short")))
            stbBuffer.Replace("%Instructions%", HttpUtility.HtmlEncode(_typStockorder.Instructions))
            stbBuffer.Replace("%Reference%", HttpUtility.HtmlEncode(_typStockorder.Reference))
            stbBuffer.Replace("%CustReference%", HttpUtility.HtmlEncode(_typStockorder.CustomerReference))

            stbBuffer.Replace("%JobReference%", HttpUtility.HtmlEncode(_typStockorder.JobReference))

            sHeader = stbBuffer.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Fills the footer with the user name and the current date and time. Each call reads Now, so
    ''' every page shows the time it was built.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sFooter As String = ""

        Try
            Dim stbBuffer As New StringBuilder

            stbBuffer.Append(GetReportXML("DocumentFooter", iSectionHeight))

            stbBuffer.Replace("%UserName%", _typConnection.chlHandler.UserName)

            stbBuffer.Replace("%PrintedOn%", _mlpProcessor.FormatDate(Now, "DATE_AndTime"))

            sFooter = stbBuffer.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sFooter
    End Function

    ''' <summary>
    ''' Appends as many product lines as fit in iAvailable, each with its batch or bin rows and
    ''' pre-planned rows, starting at the saved counters; the height used is added to
    ''' iSectionHeight. Placeholders are replaced on the whole buffer right after each template is
    ''' appended, so earlier rows are already filled and only the new row changes. A placeholder
    ''' left unfilled by its own template would take the next row's values.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sRetVal As String = ""
        Try
            Dim stbBuffer As New StringBuilder
            Dim sLineInfo As String = ""
            Dim sBatchInfo As String = ""

            Dim iLineSize As Integer
            Dim iBatchSize As Integer
            Dim iPlanSize As Integer
            Dim bTraceable As Boolean
            Dim iThisItemSize As Integer

            Dim sGRInfo As String = ""
            Dim iGRSize As Integer

            Dim sBinInfo As String = ""
            Dim iBinSize As Integer

            Dim sBinTraceableInfo As String = ""
            Dim iBinTraceableSize As Integer


            ' The options are read once per call; SO_SHOW_GRADELINES adds grade rows for products
            ' that are not traceable.
            Dim _bGradeLinesOption As Boolean = _typStockDefaults.GetValue_DefaultValue("SO_SHOW_GRADELINES") = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes)
            Dim _dblOrderedReceiptedQtyOption As Double = _typStockDefaults.GetValue_DefaultValue("SO_SHOW_ORDEREDRECEIPTEDQTY")
            Dim _dblShowOrdRecQtyOption As Double = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes)

            Dim _bBinLineOption As Boolean = _typStockDefaults.GetValue_DefaultValue("SO_SHOW_BIN_LINES") = clsYesNoVar.Yes(_typConnection)

            Dim bUsingBestBeforeDate As Boolean = _typStockDefaults.GetValue_DefaultValue("SHARE_USEBY_AND_MFGDATE_COLUMN") = clsYesNoVar.Yes(_typConnection)

            'stop printing ref feedback 14428
            If _typStockorder.StatusID <> clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2) Then
                ' Bin rows are printed only for status enum 2.
                _bBinLineOption = False
            End If
            'stop here
            Dim iTmpSectionHeight As Integer = _iCurrPageHeight

            If _typStockorder.StatusID <> clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 2) Then
                ' Status enum 2 uses the received layout for product lines.
                sLineInfo = GetReportXML("LineDetail", iLineSize)
            Else
                sLineInfo = GetReportXML("LineDetailReceived", iLineSize)
            End If

            ' The loop variable is the field itself, so Exit For keeps the row to resume on, and a
            ' completed loop leaves it past the last row.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
                ' A line that does not fit moves wholly to the next page without the continuation
                ' text, since none of its rows were printed.
                If iAvailable < iLineSize Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbBuffer.Append(sLineInfo)

                With _dtvLines(_iLineCounter)
                    ' The line's position markers are set to the running Y; for example, the first
                    ' line under a header 60 high is placed at 60.
                    clsCommonFunctions.SetXMLPosition(stbBuffer, "LineYPlus", iTmpSectionHeight, _typConnection)
                    stbBuffer.Replace("%LineY1%", iTmpSectionHeight)
                    stbBuffer.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbBuffer.Replace("%Product%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbBuffer.Replace("%Description%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbBuffer.Replace("%UOM%", HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    ' A line reprinted after a page break shows the continuation text in place of
                    ' its quantities once, then the flag clears.
                    If _bLineContinued = True Then
                        stbBuffer.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_sContinued))
                        stbBuffer.Replace("%QtyRec%", HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbBuffer.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                        stbBuffer.Replace("%QtyRec%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))
                    End If

                    ' Cubic is the received quantity times the product volume; for example, 12
                    ' received at a volume of 0.5 gives 6.
                    stbBuffer.Replace("%Cubic%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber((.Item("QtyReceived") * .Item("ProductVolume")), "Currency").ToString))


                    bTraceable = clsProductTraceability.GetProductTraceabilityRule(.Item("TraceabilityID"), _typConnection).IsTraceable
                End With


                iSectionHeight += iLineSize
                iTmpSectionHeight += iLineSize
                iAvailable -= iLineSize

                ' Detail rows are printed when the product is traceable, or when grade rows or bin
                ' rows are switched on.
                If bTraceable = True Or _bGradeLinesOption = True Or _bBinLineOption = True Then


                    ' Limits the batch view to this product line's rows; _iBatchLineCounter
                    ' indexes into the filtered view.
                    _dtvBatches.RowFilter = " StockOrderLineID = " & _dtvLines(_iLineCounter).Item("ID")

                    For _iBatchLineCounter = _iBatchLineCounter To _dtvBatches.Count - 1
                        ' With bin rows on, batch rows with nothing received are skipped and take
                        ' no space.
                        If _bBinLineOption = True And _dtvBatches(_iBatchLineCounter).Item("QtyReceived") = 0 Then
                            'Do nothing, no bin information
                        Else
                            ' The row templates are fetched on the first row that needs one and
                            ' kept for the rest of the call.
                            If sBatchInfo = "" Then
                                sBatchInfo = GetReportXML("BatchDetail", iBatchSize)
                                If _bGradeLinesOption = True Then
                                    sGRInfo = GetReportXML("GradeDetail", iGRSize)
                                End If

                                sBinInfo = GetReportXML("BinDetail", iBinSize)
                                sBinTraceableInfo = GetReportXML("BinDetailTraceable", iBinTraceableSize)
                            End If

                            ' Bin rows take priority: BinDetailTraceable for a traceable product,
                            ' else BinDetail. Without bin rows, a traceable product uses
                            ' BatchDetail and any other uses GradeDetail. The chosen template's
                            ' height decides whether the row fits.
                            If _bBinLineOption = True Then
                                If bTraceable = True Then ' Traceable product
                                    iThisItemSize = iBinTraceableSize
                                Else
                                    iThisItemSize = iBinSize
                                End If
                            Else
                                If bTraceable = True Then ' Traceable product
                                    iThisItemSize = iBatchSize
                                Else
                                    iThisItemSize = iGRSize
                                End If
                            End If


                            ' When a detail row does not fit, the line is marked continued and the
                            ' batch counter stays on this row. The next page then repeats the
                            ' product line and resumes here.
                            If iAvailable < iThisItemSize Then
                                _bLineContinued = True
                                _bMoreToCome = True
                                Exit For
                            End If

                            If _bBinLineOption = True Then
                                If bTraceable = True Then
                                    stbBuffer.Append(sBinTraceableInfo)
                                Else
                                    stbBuffer.Append(sBinInfo)
                                End If
                            Else
                                If bTraceable = True Then
                                    stbBuffer.Append(sBatchInfo)
                                Else
                                    stbBuffer.Append(sGRInfo)
                                End If
                            End If


                            With _dtvBatches(_iBatchLineCounter)
                                stbBuffer.Replace("%LineY1%", iTmpSectionHeight)
                                stbBuffer.Replace("%Batch%", HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                                'We have new parameter "SHARE_USEBY_AND_MFGDATE_COLUMN" which means use by and Mfg date share same column
                                'Default is NO, as usual - display use by date
                                'When the parameter is YES - display MfgDate if UseByDate isnull 
                                If IsDBNull(.Item("UseByDate")) = True Then
                                    If IsDBNull(.Item("MfgDate")) = True Or bUsingBestBeforeDate = False Then
                                        stbBuffer.Replace("%UseBy%", "")
                                    Else
                                        stbBuffer.Replace("%UseBy%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(.Item("MfgDate"), "DATE_Short")))
                                    End If
                                Else
                                    stbBuffer.Replace("%UseBy%", HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(.Item("UseByDate"), "DATE_Short")))
                                End If
                                stbBuffer.Replace("%Grade%", HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                                stbBuffer.Replace("%QtyOrd%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                                stbBuffer.Replace("%QtyRec%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))

                                ' Status enum 1 shows the ordered quantity as the batch quantity;
                                ' other statuses show the received quantity.
                                If _typStockorder.StatusID = clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 1) Then
                                    stbBuffer.Replace("%BatchQty%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Currency")))
                                Else
                                    stbBuffer.Replace("%BatchQty%", HttpUtility.HtmlEncode(_mlpProcessor.FormatNumber(.Item("QtyReceived"), "Currency")))
                                End If

                                stbBuffer.Replace("%BinCode%", HttpUtility.HtmlEncode(.Item("BinLocationCode").ToString))

                            End With

                            ' For example, a line at Y 60 with height 10, followed by batch rows
                            ' of height 5, puts the rows at 70, 75 and so on, each taking 5 from
                            ' iAvailable.
                            iSectionHeight += iThisItemSize
                            iTmpSectionHeight += iThisItemSize
                            iAvailable -= iThisItemSize
                        End If

                    Next


                End If

                ' Pre-planned bin rows follow each product line only for status enum 1, once all
                ' its batch rows are printed.
                If _bMoreToCome = False AndAlso _typStockorder.StatusID = clsParamVar.GetID(_typConnection, "STOCK_ORDER_STATUS", 1) Then
                    iPlanSize = 0

                    ' GetPrePlanLines receives the running Y and the remaining space by value, and
                    ' returns the height it used in iPlanSize, which is then added to all three
                    ' totals.
                    stbBuffer.Append(GetPrePlanLines(iPlanSize, iTmpSectionHeight, iAvailable))

                    iSectionHeight += iPlanSize
                    iTmpSectionHeight += iPlanSize
                    iAvailable -= iPlanSize

                    ' When pre-planned rows overflow, the line is repeated on the next page. The
                    ' batch counter was left past its last row, so only the remaining pre-planned
                    ' rows follow the line there.
                    If _bMoreToCome = True Then
                        _bLineContinued = True
                        Exit For
                    End If
                End If

                If _bMoreToCome = True Then
                    Exit For
                End If

                ' Reached only when the whole line fitted, so the next line's batches start from
                ' its first row.
                _iBatchLineCounter = 0

            Next

            sRetVal = stbBuffer.ToString

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sRetVal
    End Function

    ''' <summary>
    ''' Appends the current product line's pre-planned bin rows, resuming at _iPlanLineCounter and
    ''' positioning each row from iHeight. It stops and sets _bMoreToCome when the next row would
    ''' exceed iAvailable. Only iSectionHeight is passed back to the caller.
    ''' </summary>
    Private Function GetPrePlanLines(ByRef iSectionHeight As Integer, ByVal iHeight As Integer, ByVal iAvailable As Integer) As String

        Dim stbBuffer As New StringBuilder
        Try


            Dim sPlanInfo As String = ""
            Dim iPlanSize As Integer

            ' Filters to the current product line, chosen by _iLineCounter.
            _dtvPrePlanLines.RowFilter = "StockOrderLineID = " & _dtvLines(_iLineCounter).Item("ID")


            For _iPlanLineCounter = _iPlanLineCounter To _dtvPrePlanLines.Count - 1
                If sPlanInfo = "" Then
                    ' The template is loaded on the first row, and its height is also used as the
                    ' fit test.
                    sPlanInfo = GetReportXML("PrePlanLine", iPlanSize)
                End If
                If iPlanSize > iAvailable Then
                    _bMoreToCome = True
                    Exit For
                End If
                stbBuffer.Append(sPlanInfo)

                clsCommonFunctions.SetXMLPosition(stbBuffer, "LineYPlus", iHeight, _typConnection)

                With _dtvPrePlanLines(_iPlanLineCounter)


                    ' The grade shown is taken from the product line's first batch row, or left
                    ' blank when the line has none.
                    _dtvBatches.RowFilter = " StockOrderLineID = " & _dtvLines(_iLineCounter).Item("ID")

                    If _dtvBatches.Count > 0 Then
                        stbBuffer.Replace("%Grade%", _dtvBatches(0).Item("GradeCode").ToString)
                    Else
                        stbBuffer.Replace("%Grade%", "")
                    End If
                    stbBuffer.Replace("%BinCode%", .Item("BinLocationCode").ToString)

                    ' QtyPreBooked is converted to Decimal before it is formatted.
                    stbBuffer.Replace("%Quantity%", _mlpProcessor.FormatNumber(CDec(.Item("QtyPreBooked")), "Currency"))

                End With

                iSectionHeight += iPlanSize
                iHeight += iPlanSize
                iAvailable -= iPlanSize

            Next

            ' The counter resets only when all rows fit, so a split resumes at the first unprinted
            ' row.
            If _bMoreToCome = False Then
                _iPlanLineCounter = 0
            End If

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return stbBuffer.ToString
    End Function

    ''' <summary>
    ''' Returns the template text (TextField4) for a code and sets iSectionHeight to its height
    ''' (NumField1). An unknown code returns an empty string and leaves iSectionHeight at the
    ''' caller's value.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer) As String

        Dim _typParam As ManageParameters.cls_Param
        Dim sRetVal As String = ""
        Try

            _typParam = _hstPrintFormats(sReportName)

            If Not _typParam Is Nothing Then
                sRetVal = _typParam.TextField4
                iSectionHeight = _typParam.NumField1
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sRetVal
    End Function

End Class
