Imports Print_Preview
Imports Multilingual
Imports System.Drawing.Printing
Imports ManageParameters


''' <summary>
''' Builds the receipt as an array of page markup strings from layout snippets stored as parameters,
''' then sends the pages to the printer. Paging state lives in fields, so one instance prints one
''' document.
''' </summary>
Public Class clsPrintStockOrderReceipt
    ''' <summary>
    ''' Page height used when the header layout gives none. It is replaced by the
    ''' DocumentHeaderStock page height when that is above zero.
    ''' </summary>
    Private _decPageHeight As Double = 210
    Private _stbCurrentPage As New Text.StringBuilder
    Private _sPages() As String
    Private _iPageNumber As Integer
    ''' <summary>
    ''' _iLineCounter and _iBatchLineCounter carry over between pages, so the next page resumes at
    ''' the line and batch row where the previous page stopped.
    ''' </summary>
    Private _iLineCounter As Integer        'Line Dataview Counter
    Private _iBatchLineCounter As Integer   'Batch Line Counter
    Private _iQuestionCounter As Integer
    ''' <summary>
    ''' Set when a line's batch rows ran out of space. The next page repeats that line with the
    ''' continued text in its quantity field.
    ''' </summary>
    Private _bLineContinued As Boolean
    Private _bMoreToCome As Boolean
    Private _iCurrPageHeight As Integer
    Private _typStockOrder As cls_StockOrder
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _dtvLines As DataView
    Private _dicNumBatches As Dictionary(Of Long, Integer)
    Private _dteReceiptDate As Date             ' Receipt date

    Private _typConnection As clsConnectionVars
    Private _mlpProcessor As Processor
    Private _dbcConnector As DBConnector.SQLServer

    'The print layout elements
    Private _hstPrintFormats As Hashtable
    Private _dteLastUpdated As DateTime
    Private _lLastLanguageID As Long
    Private _sContinued As String

    ' Default Values ...
    Private _typDefaultValueVar As clsDefaultValueVar

    'Parameter object
    Private _prmParam As New ManageParameters.clsManageParameters

    'Calls the functions that print a stock order receipt document
    Public Sub PrintReceiptDocument(ByVal typStockOrder As cls_StockOrder, ByVal dicNumBatches As Dictionary(Of Long, Integer), ByVal sPrinterName As String, ByVal dteReceiptDate As Date)
        ' A separate instance does the printing so its paging counters start at zero. This
        ' instance only lends its connection, so it must have been built with one.
        Try
            'Create an instance of this object
            Dim obj As New clsPrintStockOrderReceipt(typStockOrder, dicNumBatches, dteReceiptDate, _typConnection)
            'Print the stock order receipt
            obj.PrintDocument(sPrinterName)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub LoadFormats()
        Try
            Dim dstData As DataSet
            Dim iCount As Integer
            Dim prmItem As ManageParameters.cls_Param
            Dim dvwParams As DataView

            ' DatasetIsEmpty: Error is logged and the load stops, False (rows present) continues,
            ' and any other result leaves the previous formats in place.
            dstData = _prmParam.GetParamDataset("PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", True)
            Select Case _dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException)
                    Exit Sub
                Case DBConnector.TrueFalseErrorType.False
                Case Else
                    Exit Sub
            End Select

            'Set current language ID number
            _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

            'Populate the print parameters hashtable 
            _hstPrintFormats = New Hashtable

            ' Formats are keyed by Code. If two rows share a Code, the later row wins.
            For iCount = 0 To dstData.Tables(0).Rows.Count - 1
                prmItem = _prmParam.PopulateParam(dstData, iCount)
                _hstPrintFormats.Item(dstData.Tables(0).Rows(iCount).Item("Code")) = prmItem
            Next

            dvwParams = New DataView(dstData.Tables(0))
            ' Newest LastUpdated first, so row 0 gives the latest change time used later by
            ' IsUpdatedSince.
            dvwParams.Sort = "LastUpdated DESC"

            'Set the last date that parameters were updated
            _dteLastUpdated = dvwParams(0)("LastUpdated")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try

            _typConnection = typConnection

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    Public Sub New(ByVal typStockOrder As cls_StockOrder, ByVal dicNumBatches As Dictionary(Of Long, Integer), ByVal dteReceiptDate As Date, ByVal typConnection As clsConnectionVars)
        Try
            'Initializes a new instance of the clsPrintStockOrderReceipt class.
            'instance parameters:
            '   typConnection: clsConnectionVars
            _typConnection = typConnection

            'Store global variables
            _typStockOrder = typStockOrder
            _dicNumBatches = dicNumBatches
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            _dteReceiptDate = dteReceiptDate

            _mlpProcessor = _typConnection.chlHandler.MultiLingualObject
            _dbcConnector = _typConnection.chlHandler.DatabaseObject

            'Set Parameter connector
            _prmParam.CentralHandler = _typConnection.chlHandler

            ' Get Default Values
            If (_typDefaultValueVar Is Nothing) Then
                ' On a new instance this is always Nothing, so default values load every time.
                _typDefaultValueVar = New clsDefaultValueVar(_typConnection, "STOCK_ORDER")
            End If

            'Load printing formats if the hashtable has not yet been loaded
            If Me._hstPrintFormats Is Nothing Or Not _typConnection.chlHandler.Language.CurrentLanguageID = _lLastLanguageID Then
                'Load formats only for the first time the hashtable is filled.
                LoadFormats()
                ' Translated text printed in place of the quantity when a line resumes on a new
                ' page.
                _sContinued = _prmParam.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "(Cont.)", ManageParameters.SearchParam_SortByTypes.Description)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_RECEIPT_PRINT_FORMAT", _typConnection) Then
                'Reload formats only if they have been updated. Check if they have been updated since the last time we loaded it to this hashtable
                LoadFormats()
            End If

            'Pick a dummy grid in case we have to use it for the lines dataview
            _dtvLines = clsStockOrderLine.GetStockOrderLines(typStockOrder.ID, _typConnection, "grdStockOrderProduct")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    Private Sub PrintDocument(ByVal sPrinterName As String)
        'Purpose: Calls all functions that print the stock order receipt information

        '   Input:  sPrinterName: String   

        Dim iSectionHeight As Integer

        'The following are the section heights of the various parts of the report
        Dim iFooterHeight As Integer
        Dim iHeaderHeight As Integer

        Dim iNumNoteRecords As Integer  'The number of note records
        Dim sHeader As String       'String contain the header section of a page
        Dim iPageNumber As Integer  'Index for the current page number
        Dim iSpacingAvailable As Integer  'The space available for the line item and notes sections
        Dim dsMultiCurrency As DataSet
        Dim objPOLineBL As clsStockOrderLine

        Try

            sHeader = ""
            Dim oLine As cls_StockOrderLine

            'Create a new instance of the PrinterSettings class and set the printer name
            '   so the printing class can correctly calculate the length and width of the
            '   items to be printed
            Dim objPrintSettings As New PrinterSettings
            objPrintSettings.PrinterName = sPrinterName

            Dim iCurrentHeight As Integer
            Dim iNumFooterNotes As Integer

            'Clear the pages array, because all the pages have to be determined before
            '  printing
            ReDim _sPages(-1)

            'Get the header and the footer
            sHeader = GetHeader(iHeaderHeight)

            ' Called here only for its height, which the first page needs before the body is laid
            ' out.
            GetFooter(iFooterHeight)

            'Set _bMoreToCome to true so that loop starts
            _bMoreToCome = True

            ' Each pass builds one page. GetLines or GetBatchLines set _bMoreToCome when something
            ' did not fit, and that starts another pass.
            Do While _bMoreToCome
                'Set _bMoreToCome to false. If it is needed, GetLines will set it to true
                _bMoreToCome = False
                ' From the second pass on, the previous page is stored and the builder and running
                ' height are reset.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                'Increment the page number to indicate start of next page
                _iPageNumber += 1
                'Add header to the page
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight

                'Get the length of the Body section
                iSpacingAvailable = 0

                'GetLines sets _bMoreToCome to true if lines do not fit on one page
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iSpacingAvailable))

                _iCurrPageHeight += iSpacingAvailable   'Increment iCurrentHeight

                iSpacingAvailable = 0

                'Add footer and finalise currpage
                _stbCurrentPage.Append(GetFooter(iFooterHeight))

            Loop

            ' The last page is still in the builder when the loop ends.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Page numbers are filled in only now, because the total is known only after all pages
            ' are built. Example: with 3 pages, the second page shows 2 and 3.
            For iPageNumber = 0 To _sPages.Length - 1

                _stbCurrentPage = New Text.StringBuilder(_sPages(iPageNumber))
                _stbCurrentPage.Replace("%PageNo%", iPageNumber + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iPageNumber) = _stbCurrentPage.ToString

            Next

            ' Only the first page's markup is passed when collecting images.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)
            Dim prtPrintView As New Print_Preview.PrintPreview(False)
            ' Superusers get the preview in editing mode.
            If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prtPrintView.EditingMode = True
            End If
            'Print the page
            prtPrintView.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, objPrintSettings, _hstImages)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        'This function populates and returns the header section
        Dim sHeader As String = ""

        Dim iTemp As Integer

        Try
            Dim stbHeader As New Text.StringBuilder
            Dim sDebtorDetails As String
            Dim objSupplier As clsCreditor

            Dim iSalesmanCode As Integer

            Dim iManagerCode As Integer
            Dim sSalesmanSurname As String
            Dim sSalesmanFirstname As String
            Dim sManagerSurname As String
            Dim sManagerFirstname As String
            Dim sHelpString As String
            Dim sSupplierCode As String = ""
            Dim sSupplierName As String = ""
            Dim objUser As ICS_Security.clsUser
            Dim sUserCode As String
            Dim sUserName As String = ""

            objSupplier = New clsCreditor
            objUser = New ICS_Security.clsUser

            Dim decDocHeaderheight As Decimal = 0
            ' The header format's page height comes back through the Integer ByRef parameter and
            ' is converted into this Decimal.
            stbHeader.Append((GetReportXML("DocumentHeaderStock", iSectionHeight, decDocHeaderheight)))
            If decDocHeaderheight > 0 Then
                _decPageHeight = decDocHeaderheight
            End If
            ' Get Supplier Details
            objSupplier.GetDetails(_typStockOrder.SupplierID, sSupplierCode, sSupplierName, "", "", AdvancedTextBox.eSearchField.ID, _typConnection.chlHandler)

            objUser.GetDetails(_typStockOrder.EnteredByID, "", sUserName)

            ' Values are HTML-encoded because they are inserted into markup snippets.
            stbHeader.Replace("%CompanyName%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            ' Order number and back order number are joined with a hyphen, e.g. 1042 and 2 give
            ' "1042-2".
            stbHeader.Replace("%OrderNo%", _typStockOrder.OrderNo & "-" & _typStockOrder.BackOrderNo)
            stbHeader.Replace("%OrderDate%", Web.HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_typStockOrder.OrderDate, "DATE_Short")))
            stbHeader.Replace("%ReceiptDate%", Web.HttpUtility.HtmlEncode(_mlpProcessor.FormatDate(_dteReceiptDate, "DATE_Short")))
            stbHeader.Replace("%ABN%", Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbHeader.Replace("%SupplierNo%", Web.HttpUtility.HtmlEncode(sSupplierCode))
            stbHeader.Replace("%SupplierName%", Web.HttpUtility.HtmlEncode(sSupplierName))
            stbHeader.Replace("%EnteredByName%", Web.HttpUtility.HtmlEncode(sUserName))

            stbHeader.Replace("%OrderWantedBy%", _mlpProcessor.FormatDate(_typStockOrder.DateWanted, "DATE_Short"))
            stbHeader.Replace("%Reference%", Web.HttpUtility.HtmlEncode(_typStockOrder.Reference))
            stbHeader.Replace("%DeliveryDocketNo%", Web.HttpUtility.HtmlEncode(_typStockOrder.DeliveryDocketNo))

            sHeader = stbHeader.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sHeader
    End Function
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        'This function returns the Footer for the document
        Dim sFooter As String = ""
        Try
            Dim stbFooter As New Text.StringBuilder
            stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))

            sFooter = stbFooter.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sFooter
    End Function
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        'Populates and returns the ordered lines in the available height
        Dim sSplitLines As String() = Nothing
        Dim sLine As String = ""
        Dim stbBody As New Text.StringBuilder
        Dim sLineFormat As String
        Dim sBatchLineFormat As String
        Dim iLineHeight, iTempHeight, iBatchLineHeight As Integer

        Dim iTemp As Integer
        Dim iPOLineHeight As Integer


        Try
            sLineFormat = ""
            Dim iLineCounter As Integer
            Dim iExtraText As Integer
            Dim sTemp As String

            ' Y positions are absolute on the page and start below the header already placed.
            iTempHeight = _iCurrPageHeight
            ' Only the BatchLine height is needed here. Its snippet is fetched again in
            ' GetBatchLines.
            sLineFormat = GetReportXML("LineDetails", iLineHeight)
            GetReportXML("BatchLine", iBatchLineHeight)

            ' The loop counter is the field itself, so a call resumes at the line where the last
            ' page stopped. After the last line it equals Count, and later calls add nothing.
            For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
                'If there is enough room for the product details and totals or
                '   if there is enough room to print at least the name of the product and
                '   information to be continued
                If iAvailable < iLineHeight + iBatchLineHeight Then
                    _bMoreToCome = True
                    Exit For
                Else

                    stbBody.Append(sLineFormat)

                    With CType(_dtvLines.Item(_iLineCounter), DataRowView)
                        'Check whether this is a new line or a continuation from the previous page
                        If _bLineContinued Then
                            'Print 'Continued text in the quantity field
                            stbBody.Replace("%Quantity%", Web.HttpUtility.HtmlEncode(_sContinued))
                            _bLineContinued = False
                        Else
                            stbBody.Replace("%Quantity%", _mlpProcessor.FormatNumber(.Item("QtyOrdered"), "Decimal"))
                        End If
                        stbBody.Replace("%LineY1%", iTempHeight)
                        stbBody.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                        stbBody.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                        stbBody.Replace("%ProductDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                        stbBody.Replace("%ProductUOMCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                        stbBody.Replace("%Notes%", Web.HttpUtility.HtmlEncode(.Item("Notes").ToString))

                        iTempHeight += iLineHeight
                        iAvailable -= iLineHeight
                        iSectionHeight += iLineHeight

                        ' GetBatchLines returns the total height of the batch rows it placed
                        ' through iBatchLineHeight, so positions advance by that total, not by one
                        ' row. Example: 3 rows of 8 add 24.
                        stbBody.Append(GetBatchLines(iTempHeight, iBatchLineHeight, iAvailable))
                        iTempHeight += iBatchLineHeight
                        iSectionHeight += iBatchLineHeight
                        iAvailable -= iBatchLineHeight

                        GetReportXML("BatchLine", iBatchLineHeight)
                        'Exit the loop if lines do not fit on a page
                        If _bMoreToCome Then
                            _bLineContinued = True  'So we know when we print the next page that we need the "cont - (continued)" message
                            Exit For
                        End If

                    End With
                End If

                'Setup for printing of next line
                _iBatchLineCounter = 0

            Next


            sLine = stbBody.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sLine
    End Function
    Private Function GetRequiredBatchLineNumber(ByVal sSnippetIn As String, ByVal bRequired As Boolean, ByVal iBatchNumber As Integer, ByVal iNumberOfBatches As Integer) As String
        'Replaces the %BatchNumber% section with line number.
        Dim sLine As String

        Try
            sLine = ""
            'If there is only one batch, then we do not put in a line number. We are only concerned with whether the batch is required.
            'If there is an asterisk next to that line and there is more than one row, then the asterisk represents the required field.
            If iNumberOfBatches <= 1 Then
                If bRequired Then
                    sLine = sSnippetIn.Replace("%BatchNumber%", "*")
                Else
                    sLine = sSnippetIn.Replace("%BatchNumber%", "")
                End If
            Else
                'The asterisk represents the line number if there is more than one batch line and we are then concerned with whether it is required
                If bRequired Then
                    sLine = sSnippetIn.Replace("%BatchNumber%", " " & "*" & iBatchNumber.ToString)
                Else
                    sLine = sSnippetIn.Replace("%BatchNumber%", " " & iBatchNumber.ToString)
                End If
            End If

            Return sLine

        Catch ex As Exception
            ' After an error nothing is returned, so the caller appends nothing for this field.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Function
    Private Function GetBatchLines(ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal iAvailable As Integer) As String
        Dim objTrace As cls_ProductTraceability
        Dim stbBatchLines As New Text.StringBuilder
        Dim iNumberOfBatches As Integer
        Dim sSnippetIn As String
        Dim iBatchLineHeight As Integer
        Dim bShown As Boolean

        Try

            sSnippetIn = ""

            'Get the traceability rule for a product
            objTrace = clsProductTraceability.GetProductTraceabilityRule(_dtvLines(_iLineCounter).Item("TraceabilityID"), _typConnection)
            bShown = False
            'Get the number of batch lines required
            sSnippetIn = GetReportXML("BatchLine", iBatchLineHeight)
            ' Lines missing from the dictionary get no batch rows, only the line itself.
            If _dicNumBatches.ContainsKey(_dtvLines(_iLineCounter).Item("ID")) Then
                iNumberOfBatches = _dicNumBatches.Item(_dtvLines(_iLineCounter).Item("ID"))
            End If
            ' Reset so the ByRef result is the height placed on this page only.
            iSectionHeight = 0
            ' Starts at the saved batch row, so a continued line prints only the rows left over.
            For _iBatchLineCounter = _iBatchLineCounter To iNumberOfBatches - 1

                'Stop if the batch line does not fit in the space left
                If iAvailable < iBatchLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbBatchLines.Append(sSnippetIn)
                If Not bShown Then
                    ' Field snippets are appended under each batch row. Numbering uses the running
                    ' batch index, so it continues across pages.
                    If objTrace.BatchSerialEnterable Then
                        'Add Serial Numbers
                        sSnippetIn = GetReportXML("BatchLine_Serial")
                        'Replace the %BatchNumber% tag, marking it with '*' if the field is compulsory.
                        stbBatchLines.Append(GetRequiredBatchLineNumber(sSnippetIn, objTrace.BatchSerialRequired, _iBatchLineCounter + 1, iNumberOfBatches))
                    End If
                    If objTrace.UseByDateEnterable Then
                        'Add Useby dates
                        sSnippetIn = GetReportXML("BatchLine_UseBy")
                        'Replace the %BatchNumber% tag, marking it with '*' if the field is compulsory.
                        stbBatchLines.Append(GetRequiredBatchLineNumber(sSnippetIn, objTrace.UseByDateRequired, _iBatchLineCounter + 1, iNumberOfBatches))
                    End If
                    If objTrace.ManufactureDateEnterable Then
                        'Add Manufacture dates
                        sSnippetIn = GetReportXML("BatchLine_MfgDate")
                        'Replace the %BatchNumber% tag, marking it with '*' if the field is compulsory.
                        stbBatchLines.Append(GetRequiredBatchLineNumber(sSnippetIn, objTrace.ManufactureDateRequired, _iBatchLineCounter + 1, iNumberOfBatches))
                    End If
                    ' sSnippetIn was reused for the field snippets, so it is set back to the row
                    ' snippet for the next pass.
                    sSnippetIn = GetReportXML("BatchLine")
                End If

                ' Tags in the row and its field snippets get this row's Y. LineY2 is 4 below it,
                ' e.g. 120 and 124.
                stbBatchLines.Replace("%LineY1%", iHeight)
                stbBatchLines.Replace("%LineY2%", iHeight + 4)
                iSectionHeight += iBatchLineHeight
                iHeight += iBatchLineHeight
                iAvailable -= iBatchLineHeight

            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return stbBatchLines.ToString
    End Function
    Private Function GetReportXML(ByVal sReportName As String, Optional ByRef iSectionHeight As Integer = 0, Optional ByRef iPageHeight As Integer = 0) As String
        'Purpose: Returns the specified snippet of code
        'Input: sReportName: Name of print format

        Dim sSnippetIn As String    'String contains snippet of code
        Dim prmCurrentPrint As cls_Param        'Parameter that specifies the layout for the snippet
        sSnippetIn = ""

        Try
            'Gets the correct parameter
            prmCurrentPrint = CType(_hstPrintFormats.Item(sReportName), cls_Param)
            ' Unknown format codes give an empty snippet and leave the caller's height values
            ' unchanged.
            If prmCurrentPrint IsNot Nothing Then
                sSnippetIn = prmCurrentPrint.TextField4
                ' NumField1 is the section height and NumField2 the page height. CInt rounds to
                ' the nearest whole number, with halves going to even (12.5 gives 12).
                iSectionHeight = CInt(prmCurrentPrint.NumField1)
                iPageHeight = CInt(prmCurrentPrint.NumField2)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSnippetIn

    End Function
End Class
