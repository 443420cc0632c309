' Builds bulk pick slip pages from text templates stored under the SALES_BULK_PICK_SLIP parameter
' group, then shows them in a preview or sends them to a printer. PrintBulkPickSlip loads the slip
' record and creates an instance. The constructor refreshes the shared template cache, loads
' company, warehouse, customer and manifest details, and reads the bin rows, dangerous-goods rows
' and shipped total. PrintDocument then builds pages in a loop: a header, as many bin and order
' lines as GetLines can fit, the summary once every row is printed, and a footer. Paging state
' such as the bin row cursor, the continued flag and the last printed bin persists across GetLines
' calls.
Imports ManageParameters
Imports Print_Preview

''' <summary>
''' PrintBulkPickSlip creates one instance per print and disposes it afterwards. The template cache
''' is Shared, so it outlives every instance.
''' </summary>
Public Class clsBulkSalesPickSipPrint
    Implements IDisposable

#Region "DECLARATIONS"

    ''' <summary>
    ''' The vertical budget each page is filled against. Header, line, summary and footer heights
    ''' come from each template's NumField1 and are subtracted from it, so template heights must use
    ''' the same units.
    ''' </summary>
    Private Const dPageHeight As Double = 297
    Private Const dLandscapePageHeight As Double = 210
    ''' <summary>
    ''' Maps each parameter Code to its cls_Param. It is Shared so templates are re-read only when
    ''' the language changes or the parameters have been updated since _dteLastUpdated.
    ''' </summary>
    Private Shared _hstPickSlipFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the cached parameter rows. The constructor passes it to
    ''' IsUpdatedSince to decide whether to reload.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language the cache was loaded for. A different current language forces LoadFormats.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    Private _lstSalesOrderIDs As List(Of Long)
    ''' <summary>
    ''' Text of the page being built. When the next page starts, it is moved into _sPages and
    ''' replaced with a new builder.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    Private _sPages() As String
    Private _iPageNumber As Integer
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Cursor into _dtvBinDetails that is kept between GetLines calls, so each page resumes at the
    ''' first row not yet printed. After the last row it equals the row count.
    ''' </summary>
    Private _iBinLineCounter As Integer
    ''' <summary>
    ''' Set when a page break falls inside a bin group. The next page then repeats the bin line with
    ''' the "(Cont.)" text in place of the total quantity.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Raised by GetLines, GetLineDGDetail or GetSummary when something did not fit, which makes
    ''' PrintDocument start another page.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page, reset to 0 for each new page. GetLines uses it as
    ''' the starting y position, and GetSummary positions itself at it.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _dtvBinDetails As DataView
    Private _dtvDGData As DataView
    ''' <summary>
    ''' Bin of the last printed order line, starting at 0. A row whose bin differs from it starts a
    ''' new bin line.
    ''' </summary>
    Private _lLastProdWHBatchBinID As Long
    ''' <summary>
    ''' Filled page by page by clsPrinting.GetPrintingImages and handed to the preview or printer
    ''' call.
    ''' </summary>
    Private _hstImages As Hashtable
    Private _typBulkPickSlip As cls_SalesOrderBulkSlip
    Private _bIsReprint As Boolean
    Private _sReprinted As String
    Private _sFleetNumbers As String
    Private _typManifest As cls_TMS_Manifest
    Private _sRegos As String
    ''' <summary>
    ''' Sum of QtyShipped for the slip, shown as %NumItems%. It stays 0 when the query returns NULL.
    ''' </summary>
    Private _decTotalItems As Decimal
    Private _typWarehouse As New cls_WMS_Warehouse
    Private _typCustomer As New cls_Debtor
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Translated "(Cont.)" text printed as the quantity on a repeated bin line.
    ''' </summary>
    Private _sContinued As String
#End Region
#Region "CONTRUCTOR"


#End Region


#Region "PUBLIC SUBROUTINES/FUNCTIONS"
    ''' <summary>
    ''' Entry point. It loads the bulk slip, builds the instance (which loads all data), then
    ''' previews when no printer settings are given or prints straight to the given settings. Errors
    ''' go to Err_Handler and are not rethrown to the caller.
    ''' </summary>
    Public Shared Sub PrintBulkPickSlip(lstSalesOrderIDs As List(Of Long), lBulkSlipID As Long, bIsReprint As Boolean, typConnection As clsConnectionVars, Optional ByVal pstPrinterSettings As Drawing.Printing.PrinterSettings = Nothing)
        Try
            Dim typBulkPickSlip As cls_SalesOrderBulkSlip = clsSalesOrderBulkSlip.GetSalesOrderBulkSlip(lBulkSlipID, typConnection, False)
            Dim clsPickLoad As New clsBulkSalesPickSipPrint(lstSalesOrderIDs, typBulkPickSlip, bIsReprint, typConnection)
            If pstPrinterSettings IsNot Nothing Then
                clsPickLoad.PrintDocument(False, typConnection, pstPrinterSettings)
            Else
                clsPickLoad.PrintDocument(True, typConnection)
            End If
            ' Releases the DataSets behind the bin and dangerous-goods views.
            clsPickLoad.Dispose()
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the shared template cache from the SALES_BULK_PICK_SLIP parameters. On an error
    ''' result it only reports. On an empty result neither the cache nor the language id changes, so
    ''' any existing cache stays in use.
    ''' </summary>
    Private Sub LoadFormats(Connection As clsConnectionVars)
        Try
            ' Get Parameters
            Dim dstIn As DataSet = Connection.prmParameters.GetParamDataset("SALES_BULK_PICK_SLIP", True, False)
            Dim cntr As Integer
            Dim typParam As cls_Param
            Select Case Connection.dbcConnector.DatasetIsEmpty(dstIn)
                Case DBConnector.TrueFalseErrorType.[Error]
                    Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Connection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.[False]
                    ' Records the language first, so the constructor's language comparison matches
                    ' on the next print.
                    _lLastLanguageID = Connection.chlHandler.Language.CurrentLanguageID
                    ' A new Hashtable replaces the old one rather than clearing it, so parameter
                    ' rows that no longer exist drop out of the cache.
                    _hstPickSlipFormats = New Hashtable
                    ' store parameters into a hashtable
                    For cntr = 0 To dstIn.Tables(0).Rows.Count - 1
                        typParam = Connection.prmParameters.PopulateParam(dstIn, cntr)
                        ' Assigning through Item overwrites on a duplicate Code, so the last row
                        ' with a given Code wins.
                        _hstPickSlipFormats.Item(dstIn.Tables(0).Rows(cntr).Item("Code")) = typParam
                    Next
                    ' Save the most recent date this form was updated
                    With New DataView(dstIn.Tables(0)) ' Use a dataview to find the latest updated record
                        ' Sorting descending puts the newest row at index 0. The False case
                        ' guarantees at least one row exists.
                        .Sort = "LastUpdated DESC"
                        _dteLastUpdated = .Item(0)("LastUpdated")
                    End With
            End Select
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Loads everything the print needs, and the order matters. _typBulkPickSlip must be set before
    ''' GetBinDetails and GetTotalQtyShipped, whose SQL uses its ID. _lstSalesOrderIDs must be set
    ''' before GetDGDetails builds its IN list. An exception is logged and skips all later steps,
    ''' leaving those fields at their defaults.
    ''' </summary>
    Public Sub New(lstSalesOrderIDs As List(Of Long), typBulkPickSlip As cls_SalesOrderBulkSlip, bIsReprint As Boolean, typConnection As clsConnectionVars)
        Try
            Dim typManifest As New clsTMS_Manifest
            Dim sSQL As String = ""
            _lstSalesOrderIDs = lstSalesOrderIDs
            _typBulkPickSlip = typBulkPickSlip
            ' Reloads on first use or after a language change. Otherwise the ElseIf asks the
            ' database whether the parameters changed since the last load.
            If (_hstPickSlipFormats Is Nothing) Or Not (typConnection.chlHandler.Language.CurrentLanguageID = _lLastLanguageID) Then
                LoadFormats(typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "SALES_BULK_PICK_SLIP", typConnection) Then
                LoadFormats(typConnection)
            End If
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            GetBinDetails(typConnection)
            GetDGDetails(typConnection)
            ' Looks up the translated "(Cont.)" text through the TRANSLATIONS parameters.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.CODE, "(Cont.)", ManageParameters.SearchParam_SortByTypes.CODE)


            Dim dtsPickSlip As DataSet
            Dim drwPickSlip As DataRow
            Dim objWarehouse As New clsWarehouse
            Dim objPrincipal As New clsPrincipal
            ' GetHeader tests this ID against 0 to decide whether to print warehouse details. The
            ' same applies to the customer ID below.
            _typWarehouse.ID = typBulkPickSlip.WarehouseID
            objWarehouse.GetDetails(typBulkPickSlip.WarehouseID, _typWarehouse.Code, _typWarehouse.Description, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            _typCustomer.ID = typBulkPickSlip.CustomerID
            objPrincipal.GetDetails(typBulkPickSlip.CustomerID, _typCustomer.DebtorNo, _typCustomer.DebtorName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            _bIsReprint = bIsReprint
            ' Translated "Reprint" text, placed in %Reprint% only when bIsReprint is set.
            _sReprinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.CODE, "Reprint", ManageParameters.SearchParam_SortByTypes.CODE)

            _typManifest = clsTMS_Manifest.GetTMS_Manifest(_typBulkPickSlip.ManifestID, typConnection, True)
            ' Database functions concatenate the manifest's fleet numbers and registrations into
            ' one row. ManifestID is numeric, so it is appended directly into the SQL.
            sSQL = " SELECT dbo.ConcatManifestFleet(" & _typBulkPickSlip.ManifestID & ") AS FleetNo, dbo.ConcatManifestRego(" & _typBulkPickSlip.ManifestID & ") AS Rego"
            dtsPickSlip = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only a non-empty result sets the fleet and rego strings. Otherwise they stay Nothing
            ' and the header placeholders are replaced with nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPickSlip)
                Case DBConnector.TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.[False]
                    drwPickSlip = dtsPickSlip.Tables(0).Rows(0)
                    _sFleetNumbers = dtsPickSlip.Tables(0).Rows(0)("FleetNo").ToString
                    _sRegos = dtsPickSlip.Tables(0).Rows(0)("Rego").ToString
            End Select

            ' Loads the total quantity used by the summary section.
            GetTotalQtyShipped(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds all pages and then previews or prints them. Each loop pass makes one page: header, as
    ''' many lines as fit, the summary once no lines remain, and the footer. _bMoreToCome decides
    ''' whether another pass is needed.
    ''' </summary>
    Friend Sub PrintDocument(bPreview As Boolean, Connection As clsConnectionVars, Optional pstPrinterSettings As Drawing.Printing.PrinterSettings = Nothing)

        Try
            Dim iDocHeight As Integer
            Dim iHdrHeight As Integer
            Dim iFtrHeight As Integer
            Dim sHeader As String = ""

            ' An empty array gives Length 0, so each ReDim Preserve below grows it by exactly one.
            ReDim _sPages(-1)
            ' Without bin data nothing is printed, and the print version is not incremented.
            If _dtvBinDetails Is Nothing OrElse _dtvBinDetails.Table Is Nothing Then Exit Sub


            ' Generate header
            sHeader = GetHeader(iHdrHeight, Connection)
            ' generate footer
            GetFooter(iFtrHeight, Connection)

            ' The earlier GetFooter call only measured iFtrHeight for the space calculations. The
            ' footer text itself is regenerated at the end of each page.
            _bMoreToCome = True
            ' While there is more to come create pages
            While _bMoreToCome

                ' Reset on each pass. GetLines or GetSummary raise it again if their content did
                ' not fit.
                _bMoreToCome = False  ' reset flag

                ' From the second pass on, the finished previous page is stored and a fresh
                ' builder and height are started.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHdrHeight

                ' Get the lines and keep track of the section height
                Dim iSectionHeight As Integer = 0
                ' Space for lines is the page height minus what is used minus the footer. For
                ' example, with a header of 60 and a footer of 20, 297 − 60 − 20 = 217 is passed.
                _stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - iFtrHeight, iSectionHeight, Connection))
                _iCurrPageHeight += iSectionHeight
                iSectionHeight = 0

                ' The summary is attempted only after all rows are printed. If it does not fit,
                ' another page follows. On that page GetLines prints nothing because the cursor is
                ' already past the last row, and the summary gets a fresh page.
                If _bMoreToCome = False Then
                    _stbCurrentPage.Append(GetSummary(dPageHeight - _iCurrPageHeight - iFtrHeight, iSectionHeight, Connection))
                    _iCurrPageHeight += iSectionHeight
                    iSectionHeight = 0
                End If

                _stbCurrentPage.Append(GetFooter(iFtrHeight, Connection))
            End While

            ' The last page is still in the builder when the loop ends, so it is stored here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Replace %PageNo% with a fixed page number
            For iPage As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(iPage))
                _stbCurrentPage.Replace("%PageNo%", iPage + 1 & " / " & _sPages.Length)
                _sPages(iPage) = _stbCurrentPage.ToString

                ' Collects the images referenced in each page into _hstImages for the preview or
                ' printer.
                Call clsPrinting.GetPrintingImages(_sPages(iPage), _hstImages, Connection)
            Next

            Dim objPrintPreview As New Print_Preview.PrintPreview(False)

            ' Suppresses the preview's own error display. On the printer path the stored
            ' ErrorException is checked and logged instead.
            Print_Preview.PrintPreview.SuppressErrors = True

            If bPreview Then    ' if this is for display
                ' Super users get editing mode in the preview.
                If Connection.chlHandler.SecurityObject.IsSuperUser Then
                    objPrintPreview.EditingMode = True
                End If
                objPrintPreview.PrintPreview(_sPages, Connection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else ' if this is for the printer, just print it
                objPrintPreview.PrintToPrinter(_sPages, Connection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                    Connection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException.ToString)
                    ' ErrorException is Shared, so it is cleared so that a later print does not
                    ' log the same error again.
                    Print_Preview.PrintPreview.ErrorException = Nothing
                End If
            End If
            objPrintPreview = Nothing

            ' Runs after a preview as well as after printing. GetHeader prints PrintNumber + 1, so
            ' it depends on this count.
            clsSalesOrderBulkSlip.IncrementPrintVersion(_typBulkPickSlip.ID, Connection)
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "PRINTING"
    ''' <summary>
    ''' Fills the DocumentHeader template with HTML-encoded slip, company, warehouse, customer and
    ''' manifest values. iSectionHeight receives the template height from GetReportXML. On an error
    ''' it returns "". %PageNo% is left for PrintDocument to replace.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, Connection As clsConnectionVars) As String
        GetHeader = ""
        Try
            Dim stbSection As New Text.StringBuilder
            Dim sCompanyDetails As String = ""

            stbSection.Append(GetReportXML("DocumentHeader", iSectionHeight, Connection))

            ' Builds the company postal address as two lines: the street address, then suburb,
            ' state code and postcode.
            With _typCompanyInfo.PostalAddress
                sCompanyDetails = .Address & vbCrLf &
                .Suburb & " " &
                ._StateCode & " " &
                .Postcode
            End With

            stbSection.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbSection.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyDetails))
            ' No warehouse ID means the placeholder is removed rather than showing " - ". The
            ' customer check below works the same way.
            If _typWarehouse.ID > 0 Then
                stbSection.Replace("%WarehouseDetails%", System.Web.HttpUtility.HtmlEncode(_typWarehouse.Code & " - " & _typWarehouse.Description))
            Else
                stbSection.Replace("%WarehouseDetails%", "")
            End If
            stbSection.Replace("%DeliveryRunDetails%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip._DeliveryRunCodes))
            If _typCustomer.ID > 0 Then
                stbSection.Replace("%CustomerDetails%", System.Web.HttpUtility.HtmlEncode(_typCustomer.DebtorNo & " - " & _typCustomer.DebtorName))

            Else
                stbSection.Replace("%CustomerDetails%", "")
            End If

            stbSection.Replace("%SlipNumber%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip.SlipNumber))
            ' %DateWanted% is filled from the slip's DateCreated value.
            stbSection.Replace("%DateWanted%", System.Web.HttpUtility.HtmlEncode(Connection.mlpProcessor.FormatDate(_typBulkPickSlip.DateCreated, "DATE_Medium")))
            If _bIsReprint Then
                stbSection.Replace("%Reprint%", System.Web.HttpUtility.HtmlEncode(_sReprinted))
            Else
                stbSection.Replace("%Reprint%", "")
            End If
            ' Shows the number this print will have. For example, a slip with PrintNumber 2 shows
            ' 3, and IncrementPrintVersion runs after printing.
            stbSection.Replace("%PrintNumber%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip.PrintNumber + 1))
            stbSection.Replace("%FleetNo%", System.Web.HttpUtility.HtmlEncode(_sFleetNumbers))
            stbSection.Replace("%Rego%", System.Web.HttpUtility.HtmlEncode(_sRegos))
            stbSection.Replace("%ManifestNumber%", System.Web.HttpUtility.HtmlEncode(_typManifest.ManifestNumber))
            stbSection.Replace("%ManifestNotes%", System.Web.HttpUtility.HtmlEncode(_typManifest.Note))
            stbSection.Replace("%ManifestCounter%", System.Web.HttpUtility.HtmlEncode(_typBulkPickSlip.ManifestCounter))
            GetHeader = stbSection.ToString
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Fills the DocumentFooter template with the print time and the user name. Because it is
    ''' called once per page, each page carries the time its footer was built.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, Connection As clsConnectionVars) As String
        GetFooter = ""
        Try
            Dim stbSection As New Text.StringBuilder
            stbSection.Append(GetReportXML("DocumentFooter", iSectionHeight, Connection))
            stbSection.Replace("%PrintWhen%", Connection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))
            stbSection.Replace("%PrintedBy%", System.Web.HttpUtility.HtmlEncode(Connection.chlHandler.UserName))
            GetFooter = stbSection.ToString
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Walks the bin rows from _iBinLineCounter. Consecutive rows with the same ProdWHBatchBinID
    ''' form one group: a bin line with the group total and an optional dangerous-goods line, then
    ''' one order line per row. For rows in bins A, A, B the output is bin A, order A1, order A2, a
    ''' gap, bin B, order B1. It stops when space runs out and returns the text and, through
    ''' iSectionHeight, the height it used.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, Connection As clsConnectionVars) As String
        GetLines = ""
        Try
            Dim stbSection As New Text.StringBuilder
            Dim sBinLine As String = ""
            Dim sOrderLine As String = ""
            Dim iLineHeight As Integer
            Dim iPriceLineHeight As Integer
            ' iCurrHght is the absolute y position on the page, written into %LineY1%. iAvailable
            ' is the space left.
            Dim iCurrHght As Integer = _iCurrPageHeight

            ' Each template's height is read with it. A missing template gives "" and leaves the
            ' height variable at 0.
            sBinLine = GetReportXML("Bin Line", iLineHeight, Connection)
            sOrderLine = GetReportXML("Order Line", iPriceLineHeight, Connection)

            ' The field itself is the loop variable. After an Exit For it still points at the
            ' unprinted row, which the next page starts with.
            For _iBinLineCounter = _iBinLineCounter To _dtvBinDetails.Count - 1
                Dim drwLine As DataRowView = _dtvBinDetails.Item(_iBinLineCounter)
                ' A bin line is due when the row's bin differs from the last printed one, or when
                ' a page starts inside a continued group.
                If (Not _lLastProdWHBatchBinID = Val(drwLine("ProdWHBatchBinID").ToString)) Or _bLineContinued Then
                    ' A new bin line is only started when it fits together with its dangerous-goods
                    ' line, at least one order line and the 5-unit gap, so a bin line never ends a
                    ' page on its own.
                    Dim iDGHeight As Integer = 0
                    ' A continued bin line never prints a dangerous-goods line, so its height is
                    ' counted only for new groups.
                    If Not _bLineContinued Then iDGHeight = GetDGLineHeight(Connection)
                    ' For example, a bin line of 8, a dangerous-goods line of 6, an order line of
                    ' 5 and the gap of 5 need 24, so 20 remaining forces a page break.
                    If iAvailable < iLineHeight + iDGHeight + iPriceLineHeight + 5 Then
                        _bMoreToCome = True

                        ' If the break falls before a new bin, the next page starts that bin
                        ' normally. Otherwise the page began with a continued group, and the flag
                        ' stays set so the repeat is attempted again.
                        If _lLastProdWHBatchBinID <> Val(drwLine("ProdWHBatchBinID").ToString) Then
                            Exit For
                        Else
                            _bLineContinued = True
                            Exit For
                        End If
                    Else

                        ' The gap of 5 separates groups. It is skipped for the first bin line in
                        ' the section and when the order line template has no height.
                        If iCurrHght <> _iCurrPageHeight And iPriceLineHeight > 0 Then
                            iCurrHght = iCurrHght + 5
                            iSectionHeight += 5
                            iAvailable = iAvailable - 5
                        End If

                        stbSection.Append(sBinLine)

                        ' Replace works on the whole accumulated section. This works only because
                        ' each appended template is fully filled before the next is appended; a
                        ' placeholder left in an earlier part would take a later row's value.
                        stbSection.Replace("%LineY1%", iCurrHght)
                        clsCommonFunctions.SetXMLPosition(stbSection, "LineYPlus", iCurrHght, Connection)

                        stbSection.Replace("%BinLocationCode%", System.Web.HttpUtility.HtmlEncode(drwLine("BinCode").ToString))
                        stbSection.Replace("%Product%", System.Web.HttpUtility.HtmlEncode(drwLine("ProductCode").ToString))
                        stbSection.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(drwLine("ProductDesc").ToString))
                        stbSection.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(drwLine("SerialBatch").ToString))
                        If IsDBNull(drwLine("UseByDate")) Then
                            stbSection.Replace("%UseBy%", "")
                        Else
                            stbSection.Replace("%UseBy%", System.Web.HttpUtility.HtmlEncode(Connection.mlpProcessor.FormatDate(drwLine("UseByDate"), "DATE_Short")))
                        End If
                        If IsDBNull(drwLine("MfgDate")) Then
                            stbSection.Replace("%MfgDate%", "")
                        Else
                            stbSection.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(Connection.mlpProcessor.FormatDate(drwLine("MfgDate"), "DATE_Short")))
                        End If
                        stbSection.Replace("%Grade%", System.Web.HttpUtility.HtmlEncode(drwLine("GradeCode").ToString))
                        ' A repeated bin line shows the "(Cont.)" text instead of the quantity.
                        If _bLineContinued Then
                            stbSection.Replace("%TotalQty%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                        Else


                            ' The total covers every row of this bin across the whole slip, not
                            ' only the rows that fit on this page.
                            stbSection.Replace("%TotalQty%", Connection.mlpProcessor.FormatNumber(CDbl(GetTotalQty(Val(drwLine("ProdWHBatchBinID").ToString), Connection)), "Decimal"))
                        End If

                        iAvailable = iAvailable - iLineHeight
                        iCurrHght = iCurrHght + iLineHeight
                        iSectionHeight += iLineHeight

                        ' Add DG Detail Line 
                        If Not _bLineContinued Then
                            Dim iTempHeight As Integer = 0
                            stbSection.Append(GetLineDGDetail(iAvailable, iCurrHght, iTempHeight, Connection))

                            iSectionHeight += iTempHeight
                            iCurrHght += iTempHeight
                            iAvailable = iAvailable - iTempHeight
                        End If

                        ' Cleared once the bin line is printed, so the group's following rows do
                        ' not repeat it.
                        _bLineContinued = False

                    End If
                End If
                ' When an order line no longer fits, the row is left for the next page. The
                ' continued flag makes that page repeat the bin line first.
                If iAvailable < iPriceLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If

                stbSection.Append(sOrderLine)
                stbSection.Replace("%LineY1%", iCurrHght)
                stbSection.Replace("%OrderNo%", System.Web.HttpUtility.HtmlEncode(drwLine("OrderNo").ToString))
                stbSection.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(drwLine("LineNumber").ToString))
                stbSection.Replace("%QtyShipped%", Connection.mlpProcessor.FormatNumber(Val(drwLine("QtyShipped").ToString), "Decimal"))
                stbSection.Replace("%DelArea%", System.Web.HttpUtility.HtmlEncode(drwLine("DelArea").ToString))
                If IsDBNull(drwLine("DeliveryDate")) Then
                    stbSection.Replace("%DelDate%", "")
                Else
                    stbSection.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(Connection.mlpProcessor.FormatDate(drwLine("DeliveryDate"), "DATE_Short")))
                End If

                ' Recording the bin after each order line lets the next row of the same bin skip
                ' the bin line.
                _lLastProdWHBatchBinID = Val(drwLine("ProdWHBatchBinID").ToString)
                iSectionHeight += iPriceLineHeight
                iCurrHght = iCurrHght + iPriceLineHeight
                iAvailable = iAvailable - iPriceLineHeight
            Next
            GetLines = stbSection.ToString
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Prints the dangerous-goods line for the product of the current bin row, using the first
    ''' matching row of _dtvDGData. It returns "" when the product has no such row, or when the line
    ''' does not fit, in which case it raises both paging flags. The weight is the group's total
    ''' quantity converted by the row's ProductUOMID, then multiplied by the product's stock-on-hand
    ''' weight.
    ''' </summary>
    Private Function GetLineDGDetail(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, Connection As clsConnectionVars) As String
        Dim sDGDetail As String = ""
        Try
            Dim stbSection As New Text.StringBuilder
            Dim sDGLine As String = ""
            Dim iReportHeight As Integer

            sDGLine = GetReportXML("Line DG Detail", iReportHeight, Connection)

            ' Filtering changes the shared view's state. GetDGLineHeight sets the same filter, so
            ' both see the same rows for the current bin row.
            _dtvDGData.RowFilter = "ProductID=" & _dtvBinDetails(_iBinLineCounter)("ProductID")
            If _dtvDGData.Count = 0 Then Return ""
            If iAvailable < iReportHeight Then
                _bMoreToCome = True
                _bLineContinued = True
                Return ""
            End If
            ' The data is grouped by product and UOM, so a product can have several rows; only the
            ' first is used.
            Dim drwGroup As DataRowView = _dtvDGData.Item(0)

            stbSection.Append(sDGLine)
            stbSection.Replace("%LineY1%", iHeight)
            stbSection.Replace("%Class%", System.Web.HttpUtility.HtmlEncode(drwGroup("DGClassCode").ToString))
            stbSection.Replace("%UNNum%", System.Web.HttpUtility.HtmlEncode(drwGroup("DGUNIDNumber").ToString))
            stbSection.Replace("%PckGrp%", System.Web.HttpUtility.HtmlEncode(drwGroup("DGPackGroupCode").ToString))
            Dim decQty As Decimal = GetTotalQty(Val(_dtvBinDetails(_iBinLineCounter).Item("ProdWHBatchBinID").ToString), Connection)
            ' For example, if the conversion gives 20 and the weight lookup gives 1.5, %TotWeight%
            ' shows 30.
            decQty = clsUnitOfMeasure.GetStockOnHandUOMQty(drwGroup.Item("ProductUOMID"), decQty, Connection)
            decQty *= clsUnitOfMeasure.GetStockOnHandWeight(drwGroup.Item("ProductID"), Connection)
            stbSection.Replace("%TotWeight%", System.Web.HttpUtility.HtmlEncode(Connection.mlpProcessor.FormatNumber(CDbl(decQty), "Decimal")))


            ' Only iSectionHeight reaches the caller, which advances its own position and space by
            ' it.
            iSectionHeight += iReportHeight
            iHeight = iHeight + iReportHeight
            iAvailable = iAvailable - iReportHeight
            sDGDetail = stbSection.ToString

        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sDGDetail
    End Function
    ''' <summary>
    ''' Returns the height of the dangerous-goods line for the product of the current bin row, or
    ''' zero when that product has no dangerous-goods row.
    ''' </summary>
    Private Function GetDGLineHeight(Connection As clsConnectionVars) As Integer
        Dim iReportHeight As Integer = 0
        Try
            _dtvDGData.RowFilter = "ProductID=" & _dtvBinDetails(_iBinLineCounter)("ProductID")
            ' The template is fetched only for its height; its text is discarded.
            If _dtvDGData.Count > 0 Then GetReportXML("Line DG Detail", iReportHeight, Connection)
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iReportHeight
    End Function
    ''' <summary>
    ''' Prints the summary line at the current page height, with the total shipped quantity and the
    ''' number of sales order IDs passed in. If the line does not fit, it returns "" and raises
    ''' _bMoreToCome, so PrintDocument tries again on a new page.
    ''' </summary>
    Private Function GetSummary(dAvail As Double, ByRef dSectionHeight As Double, Connection As clsConnectionVars) As String
        Dim iTotHeight As Integer
        Dim stbSection As New Text.StringBuilder
        Try
            Dim sTotalLine As String = ""
            ' A missing SummaryLine template leaves iTotHeight at 0, so the fit check always
            ' passes.
            sTotalLine = GetReportXML("SummaryLine", iTotHeight, Connection)
            If dAvail < iTotHeight Then
                _bMoreToCome = True
                Return "" ' We can't print the summary at the moment, so return without it
            End If


            stbSection.Append(sTotalLine)
            clsCommonFunctions.SetXMLPosition(stbSection, "LineYPlus", _iCurrPageHeight, Connection)
            stbSection.Replace("%NumItems%", System.Web.HttpUtility.HtmlEncode(Connection.mlpProcessor.FormatNumber(CDbl(_decTotalItems), "Decimal")))
            stbSection.Replace("%NumOrders%", System.Web.HttpUtility.HtmlEncode(_lstSalesOrderIDs.Count))
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbSection.ToString
    End Function
    ''' <summary>
    ''' Sums QtyShipped over every bin row with the given ProdWHBatchBinID. For example, rows of 4
    ''' and 6 give 10.
    ''' </summary>
    Private Function GetTotalQty(lProdWHBatchBinID As Long, Connection As clsConnectionVars) As Decimal
        Dim decQty As Decimal
        Try
            ' A separate view over the same table means the filter does not change the rows
            ' _dtvBinDetails exposes, which GetLines indexes by position.
            Dim dtvBinDetails As New DataView(Me._dtvBinDetails.Table)
            dtvBinDetails.RowFilter = "ProdWHBatchBinID = " & lProdWHBatchBinID
            For i As Integer = 0 To dtvBinDetails.Count - 1
                decQty += dtvBinDetails.Item(i)("QtyShipped")
            Next
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decQty
    End Function
#End Region

#Region "PRIVATE FUNCTIONS"
    ''' <summary>
    ''' Loads the slip's batch detail rows with nonzero shipped quantity, excluding promotion-priced
    ''' lines, and wraps them in _dtvBinDetails. GetLines groups only consecutive rows, so the ORDER
    ''' BY decides which rows share a bin line. It returns False on a query error. An empty result
    ''' still gives an empty view, which prints a page with only the header, summary and footer.
    ''' </summary>
    Private Function GetBinDetails(Connection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "     SELECT * FROM "
            sSQL += " ( SELECT "
            sSQL += "     [SalesOrderBatchDetail].[ID] "
            sSQL += "     , SalesOrderLine.[LineNumber] "
            sSQL += "     , SalesOrderLine.[ProductID] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(Connection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL += "     , SalesOrderBatchDetail.[SerialBatchID] "
            sSQL += "     , SalesOrderBatchDetail.[SerialBatch] "
            sSQL += "     , SalesOrderBatchDetail.[QtyOrdered]  "
            sSQL += "     , SalesOrderBatchDetail.[QtyShipped] "
            sSQL += "     , SalesOrderBatchDetail.[UseByDate] "
            sSQL += "     , SalesOrderBatchDetail.[GradeID] "
            sSQL += "     , SalesOrderBatchDetail.[MfgDate] "
            sSQL += "     , SalesOrderBatchDetail.[SalesOrderLineID]   "
            sSQL += "     , SalesOrderBatchDetail.[SalesOrderID]  "
            sSQL += "     , SalesOrderBatchDetail.[ProdWHBatchBinID] "
            sSQL += "     , WMS_ProdWHBatchBin.[BinLocationID] "
            sSQL += "     , SalesOrderBatchDetail.[SOHQtyShipped] "
            ' The order number is printed as OrderNo, a dash, then BackOrderNo.
            sSQL += "     , SalesOrder.OrderNo + '-' + SalesOrder.BackOrderNo AS OrderNo "
            sSQL += "     , [PickUpDeliveryArea].[Code] AS DelArea "
            sSQL += "     , [SalesOrder].[DeliveryDate] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinCode")
            sSQL += ", [WMS_BinLocation].PickSequenceNo " & vbNewLine
            sSQL += " FROM SalesOrderBatchDetail "
            sSQL += " LEFT JOIN [SalesOrderLine] ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            sSQL += " INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderBatchDetail.SalesOrderID "
            sSQL += " LEFT JOIN Param AS [GradeParam] ON [GradeParam].[ID] = [SalesOrderBatchDetail].[GradeID] "
            sSQL += " LEFT JOIN Param_ML AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] "
            sSQL += " AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL += " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID "
            sSQL += " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID "
            sSQL += " LEFT JOIN WMS_BinLocation_ML ON WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            sSQL += " LEFT JOIN PickUpDeliveryArea ON PickUpDeliveryArea.ID = SalesOrder.DestinationAreaID "
            sSQL += " LEFT JOIN PickUpDeliveryArea_ML ON (PickUpDeliveryArea_ML.PickUpDeliveryAreaID = PickUpDeliveryArea.ID AND PickUpDeliveryArea_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            sSQL += " LEFT JOIN Product ON Product.ID = SalesOrderLine.ProductID "
            sSQL += " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID & ") "
            sSQL += " WHERE SalesOrder.BulkPickSlipID = " & _typBulkPickSlip.ID
            sSQL += " AND SalesOrderBatchDetail.QtyShipped <> 0 "
            sSQL += " AND SalesOrderLine.PromotionPriceID = 0 "
            sSQL += " ) AS BinDetails "
            ' Sorting on the outer query lets it use the ML-field aliases such as BinCode and
            ' ProductCode.
            sSQL += " ORDER BY PickSequenceNo, BinCode, ProductCode, SerialBatch, GradeCode, LineNumber"
            Dim dstBinDetails As DataSet = Connection.dbcConnector.GetDataSet(sSQL)
            If Connection.dbcConnector.DatasetIsEmpty(dstBinDetails) = DBConnector.TrueFalseErrorType.[Error] Then
                Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Connection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            _dtvBinDetails = New DataView(dstBinDetails.Tables(0))
            Return True
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sums shipped quantities per product and line UOM across the given sales orders. It joins the
    ''' product's translated dangerous-goods class, subclass, pack group and weights, and keeps only
    ''' products with DGClassID above 0. GetDGLineHeight and GetLineDGDetail filter the result by
    ''' ProductID.
    ''' </summary>
    Private Sub GetDGDetails(Connection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            sSQL = "  SELECT "
            sSQL += "  DGClassID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode")

            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc")

            sSQL += ", DGSubClassID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode")

            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc")

            sSQL += ", DGPackGroupID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode")

            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc")

            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")

            sSQL += ", DGUNIDNumber "
            sSQL += ", DGEPGNumber "
            sSQL += ", DGUOM.ID AS DGPackTypeUOMID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")

            sSQL += ", Product.ID as ProductID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "Code", "Product", "Product_ML", "ProductCode")

            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(Connection, "ShortDescription", "Product", "Product_ML", "ProductDesc")


            sSQL += ", ProdAltUOM.Weight AS NetWeight "

            sSQL += ", SalesOrderProducts.QtyShipped "
            sSQL += ", LineUOM.ConversionQty * SalesOrderProducts.QTYShipped AS SOHQuantity "
            sSQL += ", SalesOrderProducts.ProductUOMID "
            sSQL += ", LineUOM.ConversionQty * SalesOrderProducts.QTYShipped * "

            sSQL += "  ProdAltUOM.Weight as TotalWeight "

            sSQL += "  FROM  "
            sSQL += "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
            sSQL += "  , SUM(QTYShipped) AS QTYShipped , SalesOrderLine.ProductUOMID"
            sSQL += "  FROM SalesOrderLine WHERE SalesOrderID IN ("

            ' The IDs are joined with commas. For example, IDs 5 and 7 give "IN (5, 7 )".
            For i As Integer = 0 To _lstSalesOrderIDs.Count - 1
                If i > 0 Then sSQL += ", "
                sSQL &= _lstSalesOrderIDs(i)
            Next
            sSQL += " ) "
            sSQL += "    GROUP BY ProductID, SalesOrderLine.ProductUOMID) AS SalesOrderProducts "
            sSQL += "  INNER JOIN Product ON Product.ID = SalesOrderProducts.ProductID "
            sSQL += "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL += "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSQL += "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
            sSQL += "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL += "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
            sSQL += "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
            sSQL += "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL += "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
            sSQL += "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
            sSQL += "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL += "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
            sSQL += "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
            sSQL += "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL += "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSQL += "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSQL += "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
            sSQL += "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "
            sSQL += "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = SalesOrderProducts.ProductUOMID "
            sSQL += "  WHERE Product.DGClassID > 0 "
            _dtvDGData = Connection.dbcConnector.GetDataView(sSQL)
            ' A failed GetDataView is detected here by the view having no Table.
            If _dtvDGData.Table Is Nothing Then
                Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Connection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Sums QtyShipped for the slip using the same slip, nonzero and promotion filters as
    ''' GetBinDetails, and stores the result for the summary's %NumItems%.
    ''' </summary>
    Private Sub GetTotalQtyShipped(Connection As clsConnectionVars)

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT SUM(SalesOrderBatchDetail.[QtyShipped]) AS QtyShipped "
            sSQL += " FROM SalesOrderBatchDetail "
            sSQL += " LEFT JOIN [SalesOrderLine] ON SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID "
            sSQL += " INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderBatchDetail.SalesOrderID "
            sSQL += " WHERE SalesOrder.BulkPickSlipID = " & _typBulkPickSlip.ID
            sSQL += " AND SalesOrderBatchDetail.QtyShipped <> 0 "
            sSQL += " AND SalesOrderLine.PromotionPriceID = 0 "
            Dim dstBinDetails As DataSet = Connection.dbcConnector.GetDataSet(sSQL)
            Select Case Connection.dbcConnector.DatasetIsEmpty(dstBinDetails)
                Case DBConnector.TrueFalseErrorType.[Error]
                    Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Connection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.[False]
                    ' SUM returns NULL when no row matches, so the total keeps its default of 0.
                    If Not IsDBNull(dstBinDetails.Tables(0).Rows(0).Item("QtyShipped")) Then
                        _decTotalItems = dstBinDetails.Tables(0).Rows(0).Item("QtyShipped")
                    End If
            End Select
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Looks up a template by name in the shared cache. TextField4 holds the template text and
    ''' NumField1 its height. An unknown name returns "" and leaves the caller's height variable
    ''' unchanged.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal Connection As clsConnectionVars) As String
        GetReportXML = "" 'return empty string if there is a problem getting the XML
        Try
            Dim typReportRecord As cls_Param = _hstPickSlipFormats(sReportName)
            If typReportRecord Is Nothing Then Exit Function
            GetReportXML = typReportRecord.TextField4
            iSectionHeight = typReportRecord.NumField1
        Catch ex As Exception
            Connection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' On the first call it disposes the DataSets behind both views, then the views, and drops
        ' the references. Later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _dtvBinDetails IsNot Nothing Then
                    If _dtvBinDetails.Table IsNot Nothing AndAlso _dtvBinDetails.Table.DataSet IsNot Nothing Then _dtvBinDetails.Table.DataSet.Dispose()
                    _dtvBinDetails.Dispose()
                End If
                _dtvBinDetails = Nothing
                If _dtvDGData IsNot Nothing Then
                    If _dtvDGData.Table IsNot Nothing AndAlso _dtvDGData.Table.DataSet IsNot Nothing Then _dtvDGData.Table.DataSet.Dispose()
                    _dtvDGData.Dispose()
                End If
                _dtvDGData = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer work remains once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
