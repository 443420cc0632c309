' Builds a two-part production report for a date range, a per-product detail listing followed by a
' per-shift daily listing with overhead and profit, as paged markup strings, then sends them to a
' print preview or straight to a printer. Layout templates and their section heights come from a
' shared cache of PRODUCTION_PRINT_FORMAT parameters, which is reloaded when it is missing, the
' language differs or the parameters were edited. PrintDocument runs everything in a fixed order:
' orphan corrections, then the detail query and pagination, then the daily query and pagination,
' then page numbering and output. Both passes share _dtvView, _iLineCounter, _stbCurrentPage,
' _dCurrPageHeight and _sPages, so each Init_ call must come before its print pass and the pages
' of both reports form one numbered sequence. Pagination subtracts section heights from a fixed
' page height, and the line builders stop when the next row no longer fits.
Imports CentralHandlerLibrary
Imports ManageParameters
Imports System.Text
Imports System.Web
Imports AdvancedTextBox
Imports DBConnector
Imports ICS_Enums
Imports System.Drawing.Printing
Imports Print_Preview

''' <summary>
''' Each instance holds the paging state of one report run; counters such as _iManPageNumber and
''' _iLineCounter start at zero only on a new instance.
''' </summary>
Public Class clsProductionPrint

#Region "Variables"
    ''' <summary>
    ''' Fixed page height in the same units the format records use for section heights; every row
    ''' budget is this value minus the header, footer and totals heights.
    ''' </summary>
    Private Const _kdPageHeight As Double = 210
    ''' <summary>
    ''' Report range, substituted into both queries as %StartDate% and %EndDate% and shown in each
    ''' header through BuildDateDescription.
    ''' </summary>
    Private _dtStartDate As Date
    Private _dtEndDate As Date
    ''' <summary>
    ''' Extra SQL condition text; when non-empty it replaces %ExtraWhere% with WHERE in front of it,
    ''' otherwise the placeholder is removed.
    ''' </summary>
    Private _sExtraWhere As String
    Private _bUsingCustomerGroup As Boolean
    ''' <summary>
    ''' -1 when no group was chosen. A value above 0 selects the WithFocus detail totals template,
    ''' and the value is sent to both queries as %CustGroupID%.
    ''' </summary>
    Private _lCustomerGroupID As Long
    ''' <summary>
    ''' Shown through the %CustomerGroup% placeholder in the footers, either as "code : description"
    ''' or as "All customers".
    ''' </summary>
    Private _sCustomerGroupText As String
    Private _sCustomerGroupClause As String
    ''' <summary>
    ''' Rows of whichever report query ran last; Init_DetailForDayReport and Init_ListDayReport each
    ''' replace it before their print pass.
    ''' </summary>
    Private _dtvView As DataView
    ''' <summary>
    ''' Markup of the page being built; moved into _sPages whenever a new page starts and once more
    ''' at the end of PrintDocument.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages in print order, grown one slot at a time with ReDim Preserve, so it must be a
    ''' non-Nothing array before the first flush.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Pages started so far across both reports. Once it is above 0, each new page first flushes
    ''' the page in progress, so the daily report's first page also closes the detail report's last
    ''' page.
    ''' </summary>
    Private _iManPageNumber As Integer
    ''' <summary>
    ''' Index in _dtvView of the next row to render; it is kept between line-builder calls so that a
    ''' page break resumes at the row that did not fit.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Set by the line builders when a row did not fit; it drives the page loops in both print
    ''' passes.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Vertical space already used on the current page; line Y positions and the offsets of the
    ''' totals sections start from it.
    ''' </summary>
    Private _dCurrPageHeight As Double
    ''' <summary>
    ''' Images referenced by the pages, gathered by clsPrinting.GetPrintingImages and passed on to
    ''' the printer or preview call.
    ''' </summary>
    Private _hstImages As Hashtable
    ''' <summary>
    ''' Supplies %CompanyName% in both headers.
    ''' </summary>
    Private _typCompanyInfo As New cls_CompanyInfo

    ''' <summary>
    ''' Format templates keyed by their Code. The table is shared by all instances, so one load
    ''' serves later reports.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    ''' <summary>
    ''' Compared with the current language in the constructor to decide whether the cached formats
    ''' must be reloaded.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Newest LastUpdated stamp of the cached formats, passed to IsUpdatedSince to detect later
    ''' edits.
    ''' </summary>
    Private Shared _dteLastUpdated As Date

    Private _sdDateTotals As SortedDictionary(Of Date, cls_RepTotalData)

    ''' <summary>
    ''' GL periods searched by date in GetDailyLines to find which period's overhead applies; loaded
    ''' at the start of PrintDailyDocument.
    ''' </summary>
    Private _glGLPeriods As List(Of cls_FMS_GL_Calendar)


#End Region

#Region "New"
    ''' <summary>
    ''' Captures the range, filter and customer group, loads company info and refreshes the shared
    ''' format cache when needed. Errors are reported to the central handler rather than thrown, so
    ''' fields assigned after a failing step keep their defaults.
    ''' </summary>
    Public Sub New(ByVal dtStart As Date, ByVal dtEnd As Date, ByVal sExtraWhere As String, ByVal txtCustGroup As AdvancedTextBox.AdvancedTextBox, ByVal typConnection As clsConnectionVars)
        Try
            _dtStartDate = dtStart
            _dtEndDate = dtEnd
            _sExtraWhere = sExtraWhere

            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' An ID of 0 or below means no group. The -1 stored instead is passed to the queries
            ' and makes GetDailyDetailTotal pick the plain totals template.
            If txtCustGroup.ID > 0 Then
                _lCustomerGroupID = txtCustGroup.ID
                _sCustomerGroupText = txtCustGroup.Code & " : " & txtCustGroup.Description
            Else
                _lCustomerGroupID = -1
                _sCustomerGroupText = "All customers"
            End If

            ' Or evaluates both sides. A different language forces a reload even when nothing was
            ' edited; otherwise the timestamp check keeps an unchanged cache.
            If _hstFormats Is Nothing Or Not _lLastLanguageID = sysInfo.CurrentLanguageID Then
                LoadFormats(typConnection)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PRODUCTION_PRINT_FORMAT", typConnection) = True Then
                    LoadFormats(typConnection)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Procedure to load the print formats "
    ''' <summary>
    ''' Reads every PRODUCTION_PRINT_FORMAT parameter into a new table keyed by Code and records the
    ''' newest LastUpdated. When two rows share a Code, the later row overwrites the earlier one.
    ''' </summary>
    Private Sub LoadFormats(ByVal typConnection As clsConnectionVars)
        Try

            Dim dsFormats As DataSet = typConnection.prmParameters.GetParamDataset("PRODUCTION_PRINT_FORMAT", True, False)

            ' An error result is reported. An empty result (True) matches no case, so the existing
            ' cache is left as it was.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsFormats)
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.[False]
                    ' A fresh table replaces the shared one, so formats removed since the last
                    ' load drop out of the cache.
                    _hstFormats = New Hashtable()

                    ' Each row becomes a cls_Param through PopulateParam and is stored under the
                    ' row's Code column.
                    For intCount As Integer = 0 To dsFormats.Tables(0).Rows.Count - 1
                        Dim typParam As cls_Param = typConnection.prmParameters.PopulateParam(dsFormats, intCount)
                        _hstFormats(dsFormats.Tables(0).Rows(intCount).Item("Code")) = typParam
                    Next

                    ' Sorting a view by LastUpdated descending and taking row 0 gives the latest
                    ' stamp. This branch runs only when the table has rows, so row 0 exists.
                    _dteLastUpdated = (New DataView(dsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}).Item(0).Item("LastUpdated")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " List Reports "
    ''' <summary>
    ''' Fills _dtvView with the per-shift daily rows. It takes the prnProductionDailyReport SQL
    ''' template, substitutes its placeholders and orders the rows by shift start. It also rewinds
    ''' _iLineCounter so that GetDailyLines starts at the first row.
    ''' </summary>
    Private Sub Init_ListDayReport(ByVal typConnection As clsConnectionVars)
        Try
            Dim typSQLObject As New cls_SQLStatements
            Dim strStatement As String = ""

            ' %StartDate% is replaced on the fetched text before the empty check, so that check
            ' catches a template that has no statement text.
            strStatement = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnProductionDailyReport'", typConnection).SQL_Statement.Replace("%StartDate%", typConnection.dbcConnector.Date2SQL(_dtStartDate))

            If strStatement = "" Then
                Throw New Exception("It seems the 'prnProductionDailyReport' SQL Statement does not exist in current database.")
            End If
            strStatement = strStatement.Replace("%EndDate%", typConnection.dbcConnector.Date2SQL(_dtEndDate))
            strStatement = strStatement.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            ' The Long converts to its digits, so "all customers" reaches the SQL as -1.
            strStatement = strStatement.Replace("%CustGroupID%", _lCustomerGroupID)
            strStatement = strStatement.Replace("%UseOverheadPerc%", "1")

            ' The condition text is inserted as written after WHERE, so the template must place
            ' %ExtraWhere% where a WHERE clause can follow.
            If _sExtraWhere <> "" Then
                strStatement = strStatement.Replace("%ExtraWhere%", " WHERE " & _sExtraWhere)
            Else
                strStatement = strStatement.Replace("%ExtraWhere%", "")
            End If

            ' Appended at the very end, so the template's text must end where an ORDER BY can
            ' follow.
            strStatement &= " ORDER BY ShiftStartDateTime "

            _dtvView = typConnection.dbcConnector.GetDataView(strStatement)
            ' Rewound here because the detail pass leaves the counter past its last row.
            _iLineCounter = 0

            ' GetDataView reports failure through GetErrorException rather than by throwing. The
            ' error is cleared after it is reported, so it does not show up again after the next
            ' query.
            If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills _dtvView with per-product detail rows from the prnProductionDailyDetailReport
    ''' template, ordered by the template's own Order_By. _iLineCounter is not reset here, so the
    ''' detail pass starts from whatever index the counter holds, which is 0 on a new instance.
    ''' </summary>
    Private Sub Init_DetailForDayReport(ByVal typConnection As clsConnectionVars)
        Try
            Dim typSQLObject As New cls_SQLStatements
            Dim strStatement As String = ""
            Dim lngProductID As Long = -1 'MUST ALWAYS BE -1 in Detail Reports

            ' The whole template object is kept because its Order_By is still needed after
            ' substitution.
            typSQLObject = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnProductionDailyDetailReport'", typConnection)

            strStatement = typSQLObject.SQL_Statement.Replace("%StartDate%", typConnection.dbcConnector.Date2SQL(_dtStartDate))
            strStatement = strStatement.Replace("%EndDate%", typConnection.dbcConnector.Date2SQL(_dtEndDate))
            strStatement = strStatement.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            strStatement = strStatement.Replace("%CustGroupID%", _lCustomerGroupID)
            strStatement = strStatement.Replace("%UseOverheadPerc%", "1")

            If strStatement = "" Then
                Throw New Exception("It seems the 'prnProductionDailyDetailReport' SQL Statement does not exist in current database.")
            End If

            If _sExtraWhere <> "" Then
                strStatement = strStatement.Replace("%ExtraWhere%", " WHERE " & _sExtraWhere)
            Else
                strStatement = strStatement.Replace("%ExtraWhere%", "")
            End If

            ' %ProductID% is filled after %ExtraWhere%, so that placeholder is also replaced if it
            ' appears in the extra condition text.
            strStatement = strStatement.Replace("%ProductID%", lngProductID)

            strStatement &= " ORDER BY " & typSQLObject.Order_By

            _dtvView = typConnection.dbcConnector.GetDataView(strStatement)

            If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region


#Region " PrintDocument - Daily Detail Report "
    ''' <summary>
    ''' Paginates the detail rows. Each page gets the header, as many rows as fit, and then either
    ''' the every-page footer or, on the last page, the totals section and the final footer. The
    ''' heights of the footers and the totals are measured before the loop so the row budget can
    ''' reserve room for them.
    ''' </summary>
    Private Sub PrintDailyDetailDocument(ByVal typConnection As clsConnectionVars)
        Try
            Dim strHeader As String = ""
            Dim strFooter As String = ""
            Dim strTotalStr As String = ""


            Dim clsTotalData As New cls_RepTotalData

            Dim dDetailsHeight As Double
            Dim dHeaderHeight As Double
            Dim dLinesHeight As Double
            Dim dFinalPageReserveHeight As Double
            Dim dEveryPageReserveHeight As Double
            Dim dTotalFinalFooterPositon As Double

            Dim bNewPageCreated As Boolean = False

            ' Called with position 0 only to get the two footer heights through the ByRef
            ' arguments; the returned strings are overwritten before use.
            strFooter = GetDailyDetailFinalPageFooter(0, clsTotalData, dFinalPageReserveHeight, typConnection)
            strFooter = GetDailyDetailEveryPageFooter(0, clsTotalData, dEveryPageReserveHeight, typConnection)

            ' Measures the totals section height into dDetailsHeight. The text is built again on
            ' the last page, once the real _dCurrPageHeight offset is known.
            strTotalStr = GetDailyDetailTotal(clsTotalData, dDetailsHeight, typConnection)
            ' Sums every detail row up front, so the totals are complete whichever page they land
            ' on.
            GetDailyDetailGrandTotals(clsTotalData, typConnection)

            _bMoreToCome = True
            While _bMoreToCome = True
                strHeader = GetDailyDetailHeader(dHeaderHeight, typConnection)
                _bMoreToCome = False
                bNewPageCreated = False

                ' Skipped only for the very first page of the document. After that, the page in
                ' progress is appended to _sPages and the height starts again at 0.
                If _iManPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _dCurrPageHeight = 0
                End If
                _iManPageNumber += 1

                _stbCurrentPage.Append(strHeader)
                _dCurrPageHeight += dHeaderHeight

                dLinesHeight = 0
                ' The first try reserves room for the final footer and the totals, so the report
                ' can end on this page. Example: header 30, final footer 20 and totals 25 give 210
                ' − 30 − 20 − 25 = 135; with rows 10 high, 13 rows fit and the 14th sets
                ' _bMoreToCome.
                _stbCurrentPage.Append(GetDailyDetailLines(_kdPageHeight - _dCurrPageHeight - dFinalPageReserveHeight - dDetailsHeight, dLinesHeight, clsTotalData, typConnection))
                _dCurrPageHeight += dLinesHeight

                ' The row that did not fit may still fit once only the every-page footer is
                ' reserved. Continuing the example with an every-page footer of 15: 210 − 160 − 15
                ' = 35, so 3 more rows are added. _bMoreToCome is still True from the first call,
                ' so another page always follows, and the totals and final footer move there even
                ' if no rows remain.
                If _bMoreToCome = True Then
                    dLinesHeight = 0
                    _stbCurrentPage.Append(GetDailyDetailLines(_kdPageHeight - _dCurrPageHeight - dEveryPageReserveHeight, dLinesHeight, clsTotalData, typConnection))
                    _dCurrPageHeight += dLinesHeight
                    bNewPageCreated = True
                End If

                dLinesHeight = 0

                ' Reached only when every remaining row fit under the final reservation. The
                ' totals are built again here so that their %LineY offsets start at the current
                ' height.
                If bNewPageCreated = False Then
                    strTotalStr = GetDailyDetailTotal(clsTotalData, dDetailsHeight, typConnection)
                    _stbCurrentPage.Append(strTotalStr)

                    If _dCurrPageHeight <= _kdPageHeight - dFinalPageReserveHeight Then
                        dTotalFinalFooterPositon = _kdPageHeight - dFinalPageReserveHeight
                    Else
                        dTotalFinalFooterPositon = _kdPageHeight - dFinalPageReserveHeight
                    End If

                    strFooter = GetDailyDetailFinalPageFooter(dTotalFinalFooterPositon, clsTotalData, dFinalPageReserveHeight, typConnection)
                    _stbCurrentPage.Append(strFooter)
                Else
                    ' Pages that are not the last end with the plain every-page footer.
                    strFooter = GetDailyDetailEveryPageFooter(dTotalFinalFooterPositon, clsTotalData, dEveryPageReserveHeight, typConnection)
                    _stbCurrentPage.Append(strFooter)
                End If
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region " Prepare Data for Report "
    ''' <summary>
    ''' Runs the orphaned batch card and master batch correction SQL before any report query is
    ''' built.
    ''' </summary>
    Private Sub PrepareDataForReport(ByVal typConnection As clsConnectionVars)
        Try
            Dim strsql As String = ""

            '#26924 - this needs done for before the report reports so that the hours have been picked up correctly
            strsql = clsBatchCard.GetSQL_CorrectOrphanedBatchCard(typConnection)
            '#44729 Correct the MB's that aren't linked to batches should not be there and are causing negative hours on B'cards.
            strsql &= clsMasterBatch.GetSQL_CorrectOrphanedMasterBatch(typConnection)
            ' Both statements are joined and sent in a single ExecSQL call. Any exception is
            ' reported here rather than passed back to PrintDocument.
            typConnection.dbcConnector.ExecSQL(strsql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " PrintDocument - Control Procedure "

    ''' <summary>
    ''' Builds and outputs the whole report. The order matters: the corrections come first, then the
    ''' detail pass, then the daily pass, because both passes append to the same page buffer, and
    ''' the final flush and the page numbering need every page to exist. With bSendToPrinterOnly the
    ''' pages go straight to the printer, using pstSettings when given; otherwise a preview opens.
    ''' </summary>
    Public Sub PrintDocument(ByVal typConnection As clsConnectionVars, Optional bSendToPrinterOnly As Boolean = False, Optional pstSettings As PrinterSettings = Nothing)
        Try
            ' Starts from an empty array rather than Nothing, so _sPages.Length is 0 and the ReDim
            ' Preserve flushes can grow it.
            ReDim _sPages(-1)

            PrepareDataForReport(typConnection)
            Init_DetailForDayReport(typConnection)
            PrintDailyDetailDocument(typConnection)

            Init_ListDayReport(typConnection)
            PrintDailyDocument(typConnection)

            ' The page loops flush a page only when the next one starts, so the daily report's
            ' last page is still in the buffer and is added here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Images are collected after all pages exist, so the images of both reports end up in
            ' one table.
            For Each sPage As String In _sPages
                clsPrinting.GetPrintingImages(sPage, _hstImages, typConnection)
            Next

            Dim intCounter As Integer
            ' %NumPages% is known only once every page is stored, so the page numbers are filled
            ' in this second pass. With 5 pages, index 2 gets %PageNo% 3 and %NumPages% 5.
            For intCounter = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(intCounter))

                _stbCurrentPage.Replace("%PageNo%", intCounter + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)

                _sPages(intCounter) = _stbCurrentPage.ToString
            Next

            Dim prpPrintPreview As New Print_Preview.PrintPreview(False)
            ' Super users get an editable preview.
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                prpPrintPreview.EditingMode = True
            End If
            If bSendToPrinterOnly Then
                ' With printer settings the settings overload is used; without them the call
                ' passes False in their place.
                If pstSettings IsNot Nothing Then
                    prpPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
                Else
                    prpPrintPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, False)
                End If
            Else
                prpPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region " PrintDocument - Daily Report "
    ''' <summary>
    ''' Paginates the per-shift rows in the same way as the detail pass. Here one footer template
    ''' serves every page and is placed at the bottom of each, and the totals section follows the
    ''' rows only on the last page. Overhead and profit are not part of the up-front sums;
    ''' GetDailyLines adds them as it renders rows.
    ''' </summary>
    Private Sub PrintDailyDocument(ByVal typConnection As clsConnectionVars)
        Try
            Dim strHeader As String = ""
            Dim strFooter As String = ""
            Dim strTotalStr As String = ""

            Dim clsTotalData As New cls_RepTotalData

            Dim dLinesHeight As Double
            Dim dFooterHeight As Double
            Dim dHeaderHeight As Double
            Dim dFinalFooterPosition As Double
            Dim dTotalHeight As Double

            Dim bNewPageCreated As Boolean = False

            ' Must be loaded before any GetDailyLines call, which looks up each row's period in
            ' this list.
            _glGLPeriods = clsGL_Calendar.GetFMS_GL_Calendars("", typConnection, -1)

            ' Called with position 0 only to learn dFooterHeight and dTotalHeight; both strings
            ' are built again later.
            strFooter = GetDailyFooter(0, clsTotalData, dFooterHeight, typConnection)
            strTotalStr = GetDailyTotal(clsTotalData, dTotalHeight, typConnection)
            GetDailyGrandTotals(clsTotalData, typConnection)
            _bMoreToCome = True
            While _bMoreToCome = True
                strHeader = GetDailyHeader(dHeaderHeight, typConnection)
                _bMoreToCome = False
                bNewPageCreated = False
                ' On the first daily page this flushes the detail report's final page, because
                ' _iManPageNumber already counts the detail pages.
                If _iManPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _dCurrPageHeight = 0
                End If
                _iManPageNumber += 1
                _stbCurrentPage.Append(strHeader)
                _dCurrPageHeight += dHeaderHeight
                dLinesHeight = 0
                ' Reserves room for the footer and the totals so the report can end on this page;
                ' for example 210 − 30 − 15 − 25 = 140 is left for rows.
                _stbCurrentPage.Append(GetDailyLines(_kdPageHeight - _dCurrPageHeight - dFooterHeight - dTotalHeight, dLinesHeight, clsTotalData, typConnection))
                _dCurrPageHeight += dLinesHeight

                If _bMoreToCome = True Then
                    dLinesHeight = 0
                    ' Retries with only the footer reserved. _bMoreToCome stays True, so once the
                    ' first try overflowed the totals always go to a following page.
                    _stbCurrentPage.Append(GetDailyLines(_kdPageHeight - _dCurrPageHeight - dFooterHeight, dLinesHeight, clsTotalData, typConnection))
                    _dCurrPageHeight += dLinesHeight
                    bNewPageCreated = True
                End If
                If bNewPageCreated = False Then
                    ' Built again only on the last page, so its %LineY offsets use the height
                    ' reached by the final row.
                    strTotalStr = GetDailyTotal(clsTotalData, dTotalHeight, typConnection)
                    _stbCurrentPage.Append(strTotalStr)

                End If
                ' The footer goes at the bottom of every page: a footer height of 15 gives 195,
                ' which GetDailyFooter adds to each %FP value.
                dFinalFooterPosition = _kdPageHeight - dFooterHeight
                strFooter = GetDailyFooter(dFinalFooterPosition, clsTotalData, dFooterHeight, typConnection)
                _stbCurrentPage.Append(strFooter)
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region


#Region " Daily Report Getter Functions "

    ''' <summary>
    ''' Sums every row of _dtvView into clsTotalData before paging starts. Overhead and profit are
    ''' zeroed but not summed here, because GetDailyLines computes them per row and adds them as
    ''' rows print.
    ''' </summary>
    Private Sub GetDailyGrandTotals(ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As clsConnectionVars)
        Try
            clsTotalData.dSellingValue = 0
            clsTotalData.dRawMaterialValue = 0
            clsTotalData.dPackingValue = 0
            clsTotalData.dFreightValue = 0

            clsTotalData.dStdLabourHours = 0
            clsTotalData.dActualLabourHours = 0

            clsTotalData.dStdLabourValue = 0
            clsTotalData.dActualLabourValue = 0

            clsTotalData.dProductContribution = 0

            clsTotalData.dOverhead = 0
            clsTotalData.dProfit = 0
            clsTotalData.dNSLPayHours = 0
            clsTotalData.dNSLPayValue = 0

            For lngLoop As Long = 0 To _dtvView.Count - 1
                With _dtvView(lngLoop)

                    clsTotalData.dSellingValue += gcmlFunction.GetValue(.Item("TotalSalesOrderValue").ToString, 2)
                    clsTotalData.dRawMaterialValue += gcmlFunction.GetValue(.Item("TotalMaterialValue").ToString, 2)
                    clsTotalData.dPackingValue += gcmlFunction.GetValue(.Item("TotalPackagingValue").ToString, 2)
                    clsTotalData.dFreightValue += gcmlFunction.GetValue(.Item("TotalFreightValue").ToString, 2)

                    clsTotalData.dStdLabourHours += gcmlFunction.GetValue(.Item("TotalStdLabourHours").ToString, 2)
                    clsTotalData.dActualLabourHours += gcmlFunction.GetValue(.Item("TotalActualLabourHours").ToString, 2)

                    clsTotalData.dStdLabourValue += gcmlFunction.GetValue(.Item("TotalStdLabourValue").ToString, 2)
                    clsTotalData.dActualLabourValue += gcmlFunction.GetValue(.Item("TotalActualLabourValue").ToString, 2)

                    ' These two contribution fields are not zeroed above; they start at 0 only
                    ' because the caller passes a new cls_RepTotalData.
                    clsTotalData.dOtherGroup_ProductContribution += gcmlFunction.GetValue(.Item("OtherGroupContribution").ToString, 2)
                    clsTotalData.dCustGroup_ProductContribution += gcmlFunction.GetValue(.Item("CustGroupContribution").ToString, 2)
                    clsTotalData.dProductContribution += gcmlFunction.GetValue(.Item("TotalContribution").ToString, 2)


                    ' The NSL figures feed only the totals section; no daily line uses them.
                    clsTotalData.dNSLPayHours += gcmlFunction.GetValue(.Item("NSLTotalPayHours").ToString, 2)
                    clsTotalData.dNSLPayValue += gcmlFunction.GetValue(.Item("NSLActualLabourCost").ToString, 2)

                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Formats the report range for the headers. Only the start date decides whether a time is
    ''' shown: a nonzero time of day picks DATE_DayandTime for both ends, otherwise DATE_Medium is
    ''' used. An equal start and end give a single value instead of a range.
    ''' </summary>
    Private Function BuildDateDescription(ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            If _dtStartDate = _dtEndDate Then
                If _dtStartDate.TimeOfDay.Ticks > 0 Then
                    strReturn = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_DayandTime")
                Else
                    strReturn = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_Medium")
                End If
            Else
                If _dtStartDate.TimeOfDay.Ticks > 0 Then
                    strReturn = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_DayandTime") & " to " & typConnection.mlpProcessor.FormatDate(_dtEndDate, "DATE_DayandTime")
                Else
                    strReturn = typConnection.mlpProcessor.FormatDate(_dtStartDate, "DATE_Medium") & " to " & typConnection.mlpProcessor.FormatDate(_dtEndDate, "DATE_Medium")
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Fills the daily header template with the print time, user, company and date range. Every
    ''' value is HTML-encoded because it goes into markup, and the section height comes back through
    ''' dSectionHeight from the format.
    ''' </summary>
    Private Function GetDailyHeader(ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            Dim stbSection As New StringBuilder

            stbSection.Append(GetReportXML("DailyHeader", dSectionHeight, typConnection))

            ' Now() is read each time a header is built, so each page shows the moment it was laid
            ' out.
            stbSection.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")))
            stbSection.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))


            stbSection.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbSection.Replace("%DateRangeDesc%", HttpUtility.HtmlEncode(BuildDateDescription(typConnection)))


            strReturn = stbSection.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Returns the footer template moved down the page. Each %FPn% placeholder holds an offset
    ''' inside the footer and is replaced by n + dPreferredStartHeight; for example, position 195
    ''' turns %FP2.5% into 197.5. Called with 0 it serves only to measure the height.
    ''' </summary>
    Private Function GetDailyFooter(ByVal dPreferredStartHeight As Double, ByVal clsFootData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim stbSection As New StringBuilder
        Dim dMoveBy As Double = dPreferredStartHeight
        Try
            ' Matches %FP followed by a number with optional decimals; group 1 captures the
            ' number.
            Dim rgxFindTotals As New Text.RegularExpressions.Regex("%FP((\d)+(\.(\d)+)?)%")
            stbSection.Append(GetReportXML("DailyFooter", dSectionHeight, typConnection))

            Dim mtcTotalFields As Text.RegularExpressions.MatchCollection
            mtcTotalFields = rgxFindTotals.Matches(stbSection.ToString)

            Dim intTotalAddition As Integer = 0
            ' Match indices refer to the original text, so intTotalAddition carries the running
            ' change in length. Replacing %FP2.5% (7 characters) with 197.5 (5 characters) shifts
            ' later matches left by 2.
            For Each line As Text.RegularExpressions.Match In mtcTotalFields
                Dim intIndex As Integer = line.Groups(0).Index
                Dim intLength As Integer = line.Groups(0).Length
                Dim dNewValue As Double = Double.Parse(line.Groups(1).Value) + dMoveBy
                Dim strReplace As String = dNewValue.ToString
                stbSection.Remove(intIndex + intTotalAddition, intLength)
                stbSection.Insert(intIndex + intTotalAddition, dNewValue.ToString)
                intTotalAddition += strReplace.Length - intLength
            Next

            ' Replaced after the offset splicing, so the length of the group text cannot disturb
            ' the match positions.
            stbSection.Replace("%CustomerGroup%", HttpUtility.HtmlEncode(_sCustomerGroupText))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbSection.ToString
    End Function

    ''' <summary>
    ''' Appends daily rows starting at _iLineCounter until the rows run out or the next row does not
    ''' fit in dAvailable. In that case _bMoreToCome is set and _iLineCounter is left on that row.
    ''' Each rendered row adds its height to dSectionHeight and its overhead and profit to
    ''' clsTotalData.
    ''' </summary>
    Private Function GetDailyLines(ByVal dAvailable As Double, ByRef dSectionHeight As Double, ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            Dim stbLines As New StringBuilder

            Dim dHeight As Double
            Dim dNowY As Double
            Dim strLine As String = ""

            Dim dXMLHeight As Double
            Dim dXMLWidth1 As Double
            Dim dXMLWidth2 As Double

            ' Loaded on every call; each row looks up its shift by ShiftID to get
            ' DailyOverheadPerc.
            Dim hstShifts As SortedDictionary(Of Long, cls_Shift) = clsShift.GetAllShifts(typConnection)

            Dim decProfit As Decimal = 0

            ' Rows start just below what the caller has already placed on the page.
            dNowY = _dCurrPageHeight

            strLine = GetReportXML("DailyLine", dXMLHeight, typConnection, dXMLWidth1, dXMLWidth2)
            dHeight = dXMLHeight

            ' Nothing is left to render, as on the second call for a page or on the closing page
            ' after an overflow. It returns an empty string and leaves _bMoreToCome unchanged.
            If _iLineCounter > _dtvView.Count - 1 Then
                strReturn = stbLines.ToString
                Return strReturn
            End If

            ' The loop variable is the shared counter itself. On Exit For it stays on the row that
            ' did not fit; after a full run it equals _dtvView.Count, which the check above treats
            ' as finished.
            For _iLineCounter = _iLineCounter To _dtvView.Count - 1
                ' All daily rows share the fixed line height from the format, so this compares the
                ' remaining space against that one value.
                If dAvailable < dXMLHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                ' Rows without a reporting date are skipped and take up no space.
                If IsDBNull(_dtvView(_iLineCounter).Item("ShiftReportingDate")) = False Then

                    dXMLHeight = dHeight

                    stbLines.Append(strLine)
                    ' Replace acts on the whole builder. Only the line just appended still holds
                    ' these placeholders, because each earlier line had them filled on its own
                    ' pass.
                    stbLines.Replace("%LineY1%", dNowY)
                    stbLines.Replace("%LineY2%", dNowY + 1)
                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYUnder", dNowY, typConnection)

                    With _dtvView(_iLineCounter)

                        Dim typShift As cls_Shift = hstShifts(.Item("ShiftID"))

                        stbLines.Replace("%Date%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.Item("ShiftReportingDate"), "DATE_Medium")))
                        stbLines.Replace("%Shift%", HttpUtility.HtmlEncode(.Item("ShiftCode").ToString))
                        stbLines.Replace("%SellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalSalesOrderValue").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalMaterialValue").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%PackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalPackagingValue").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%Freight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalFreightValue").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%StdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalStdLabourHours").ToString, 2), "Currency")))
                        stbLines.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalActualLabourHours").ToString, 2), "Currency")))
                        stbLines.Replace("%StdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalStdLabourValue").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalActualLabourValue").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%CustomerGroupContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("CustGroupContribution").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%OtherContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("OtherGroupContribution").ToString, 2), "SignedCurrency")))
                        stbLines.Replace("%TotalContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalContribution").ToString, 2), "SignedCurrency")))

                        ' Available days in the row's month for the FML unavailable-date type; the
                        ' period overhead is spread over this count.
                        Dim lstAvailableDays As List(Of Date) = _
                            clsUnavailableDates.GetAllAvailableDays(Year(.Item("ShiftReportingDate")), Month(.Item("ShiftReportingDate")), Nothing, typConnection, e_UnavailableDateType.FML, False)


                        ' Finds the GL period whose start and end dates contain the row's
                        ' reporting date, or gives 0 when none does.
                        Dim lngPeriodID As Long = _glGLPeriods.Where(Function(x) .Item("ShiftReportingDate") >= x.PeriodStartDate And .Item("ShiftReportingDate") <= x.PeriodEndDate).Select(Function(x) x.ID).DefaultIfEmpty(0).First


                        ' Overhead amount for that period, read through clsParamVar by period ID
                        ' with NumField1 as the return field; Val turns a non-numeric result into
                        ' 0.
                        Dim decOverhead2 As Decimal = Val(clsParamVar.GetValue(typConnection, "OVERHEAD_BY_PERIOD", ReturnTypes.ID, lngPeriodID, ReturnTypes.NumField1, _iLineCounter = 0, False).ToString())
                        Dim decOverhead As Decimal

                        ' Shift overhead = period overhead / available days × DailyOverheadPerc /
                        ' 100. Example: 3000 over 20 days is 150 a day; at 50% the shift carries
                        ' 75, and a contribution of 200 leaves a profit of 125. With no available
                        ' days the whole period amount is used before the percentage is applied.
                        If lstAvailableDays.Count > 0 Then
                            decOverhead = decOverhead2 / lstAvailableDays.Count
                        Else
                            decOverhead = decOverhead2
                        End If

                        decOverhead = decOverhead * (typShift.DailyOverheadPerc / 100)

                        decProfit = Val(.Item("TotalContribution").ToString()) - decOverhead

                        stbLines.Replace("%Overhead%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decOverhead, "SignedCurrency")))
                        stbLines.Replace("%Profit%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decProfit, "SignedCurrency")))

                        ' Only rows actually rendered are added. The totals section is built after
                        ' the last row, so by then it covers every dated row.
                        clsTotalData.dOverhead += decOverhead
                        clsTotalData.dProfit += decProfit

                        ' Moves Y down, reports the used height to the caller and shrinks the
                        ' remaining budget for the next fit test.
                        dNowY += dXMLHeight
                        dSectionHeight += dXMLHeight
                        dAvailable -= dXMLHeight

                    End With
                End If

            Next

            strReturn = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Builds the daily totals section from clsTotalData and shifts each %LineYn% placeholder down
    ''' by _dCurrPageHeight so the section sits under the last row. For example, a current height of
    ''' 150 turns %LineY4% into 154.
    ''' </summary>
    Private Function GetDailyTotal(ByRef clsTotalData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim stbSection As New StringBuilder
        Dim dMoveBy As Double = _dCurrPageHeight
        Try
            ' Uses the same offset-and-splice method as GetDailyFooter, here for %LineY
            ' placeholders.
            Dim rgxFindTotals As New Text.RegularExpressions.Regex("%LineY((\d)+(\.(\d)+)?)%")
            stbSection.Append(GetReportXML("DailyReportTotal", dSectionHeight, typConnection))

            Dim mtcTotalFields As Text.RegularExpressions.MatchCollection
            mtcTotalFields = rgxFindTotals.Matches(stbSection.ToString)

            Dim intTotalAddition As Integer = 0
            For Each line As Text.RegularExpressions.Match In mtcTotalFields
                Dim intIndex As Integer = line.Groups(0).Index
                Dim intLength As Integer = line.Groups(0).Length
                Dim dNewValue As Double = Double.Parse(line.Groups(1).Value) + dMoveBy
                Dim strReplace As String = dNewValue.ToString
                stbSection.Remove(intIndex + intTotalAddition, intLength)
                stbSection.Insert(intIndex + intTotalAddition, dNewValue.ToString)
                intTotalAddition += strReplace.Length - intLength
            Next


            stbSection.Replace("%SellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dSellingValue, "SignedCurrency")))
            stbSection.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dRawMaterialValue, "SignedCurrency")))
            stbSection.Replace("%PackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPackingValue, "SignedCurrency")))
            stbSection.Replace("%Freight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dFreightValue, "SignedCurrency")))
            stbSection.Replace("%StdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourHours, "Currency")))
            stbSection.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourHours, "Currency")))
            stbSection.Replace("%NSLLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dNSLPayHours, "Currency")))
            ' Total labour adds the NSL figures to the actual ones; for example, 40 actual and 5
            ' NSL hours show 45.
            stbSection.Replace("%TotalLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourHours + clsTotalData.dNSLPayHours, "Currency")))
            stbSection.Replace("%StdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourValue, "SignedCurrency")))
            stbSection.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourValue, "SignedCurrency")))
            stbSection.Replace("%NSLLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dNSLPayValue, "SignedCurrency")))
            stbSection.Replace("%TotalLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dNSLPayValue + clsTotalData.dActualLabourValue, "SignedCurrency")))

            stbSection.Replace("%CustomerGroupContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ProductContribution, "SignedCurrency")))
            stbSection.Replace("%OtherContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ProductContribution, "SignedCurrency")))
            stbSection.Replace("%TotalContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dProductContribution, "SignedCurrency")))

            stbSection.Replace("%Overhead%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOverhead, "SignedCurrency")))
            stbSection.Replace("%Profit%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dProfit, "SignedCurrency")))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbSection.ToString
    End Function

#End Region

#Region " Daily Detail Report Getter Functions"

    ''' <summary>
    ''' Sums all detail rows into overall, customer-group and other-group figures before paging, so
    ''' the totals section is complete on whichever page it lands. Only the overall fields and
    ''' overhead/profit are reset; the group fields start at 0 because the caller passes a new
    ''' instance.
    ''' </summary>
    Private Sub GetDailyDetailGrandTotals(ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As clsConnectionVars)
        Try
            clsTotalData.dSellingValue = 0
            clsTotalData.dRawMaterialValue = 0
            clsTotalData.dPackingValue = 0
            clsTotalData.dFreightValue = 0

            clsTotalData.dStdLabourHours = 0
            clsTotalData.dActualLabourHours = 0

            clsTotalData.dStdLabourValue = 0
            clsTotalData.dActualLabourValue = 0

            clsTotalData.dProductContribution = 0

            clsTotalData.dOverhead = 0
            clsTotalData.dProfit = 0

            For lngLoop As Long = 0 To _dtvView.Count - 1
                With _dtvView(lngLoop)

                    clsTotalData.dSellingValue += gcmlFunction.GetValue(.Item("TotalSalesOrderValue").ToString, 2)
                    clsTotalData.dRawMaterialValue += gcmlFunction.GetValue(.Item("TotalMaterialValue").ToString, 2)
                    clsTotalData.dPackingValue += gcmlFunction.GetValue(.Item("TotalPackagingValue").ToString, 2)
                    clsTotalData.dFreightValue += gcmlFunction.GetValue(.Item("TotalFreightValue").ToString, 2)

                    clsTotalData.dStdLabourHours += gcmlFunction.GetValue(.Item("TotalStdLabourHours").ToString, 2)
                    clsTotalData.dActualLabourHours += gcmlFunction.GetValue(.Item("TotalActualLabourHours").ToString, 2)

                    clsTotalData.dStdLabourValue += gcmlFunction.GetValue(.Item("TotalStdLabourValue").ToString, 2)
                    clsTotalData.dActualLabourValue += gcmlFunction.GetValue(.Item("TotalActualLabourValue").ToString, 2)

                    clsTotalData.dProductContribution += gcmlFunction.GetValue(.Item("TotalContribution").ToString, 2)

                    clsTotalData.dCustGroup_SellingValue += gcmlFunction.GetValue(.Item("CustGroupSellingValue").ToString, 2)
                    clsTotalData.dCustGroup_RawMaterialValue += gcmlFunction.GetValue(.Item("CustGroupMaterialValue").ToString, 2)
                    clsTotalData.dCustGroup_PackingValue += gcmlFunction.GetValue(.Item("CustGroupPackagingValue").ToString, 2)
                    clsTotalData.dCustGroup_FreightValue += gcmlFunction.GetValue(.Item("CustGroupFreightValue").ToString, 2)

                    clsTotalData.dCustGroup_StdLabourHours += gcmlFunction.GetValue(.Item("CustGroupStdLabourHours").ToString, 2)
                    clsTotalData.dCustGroup_ActualLabourHours += gcmlFunction.GetValue(.Item("CustGroupActualLabourHours").ToString, 2)

                    clsTotalData.dCustGroup_StdLabourValue += gcmlFunction.GetValue(.Item("CustGroupStdLabourValue").ToString, 2)
                    clsTotalData.dCustGroup_ActualLabourValue += gcmlFunction.GetValue(.Item("CustGroupActualLabourValue").ToString, 2)

                    clsTotalData.dCustGroup_ProductContribution += gcmlFunction.GetValue(.Item("CustGroupContribution").ToString, 2)

                    clsTotalData.dOtherGroup_SellingValue += gcmlFunction.GetValue(.Item("OtherGroupSellingValue").ToString, 2)
                    clsTotalData.dOtherGroup_RawMaterialValue += gcmlFunction.GetValue(.Item("OtherGroupMaterialValue").ToString, 2)
                    clsTotalData.dOtherGroup_PackingValue += gcmlFunction.GetValue(.Item("OtherGroupPackagingValue").ToString, 2)
                    clsTotalData.dOtherGroup_FreightValue += gcmlFunction.GetValue(.Item("OtherGroupFreightValue").ToString, 2)

                    clsTotalData.dOtherGroup_StdLabourHours += gcmlFunction.GetValue(.Item("OtherGroupStdLabourHours").ToString, 2)
                    clsTotalData.dOtherGroup_ActualLabourHours += gcmlFunction.GetValue(.Item("OtherGroupActualLabourHours").ToString, 2)

                    clsTotalData.dOtherGroup_StdLabourValue += gcmlFunction.GetValue(.Item("OtherGroupStdLabourValue").ToString, 2)
                    clsTotalData.dOtherGroup_ActualLabourValue += gcmlFunction.GetValue(.Item("OtherGroupActualLabourValue").ToString, 2)

                    clsTotalData.dOtherGroup_ProductContribution += gcmlFunction.GetValue(.Item("OtherGroupContribution").ToString, 2)

                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Applies the same substitutions as GetDailyHeader to the DailyDetailHeader format.
    ''' </summary>
    Private Function GetDailyDetailHeader(ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            Dim stbSection As New StringBuilder

            stbSection.Append(GetReportXML("DailyDetailHeader", dSectionHeight, typConnection))

            stbSection.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")))
            stbSection.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))


            stbSection.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbSection.Replace("%DateRangeDesc%", HttpUtility.HtmlEncode(BuildDateDescription(typConnection)))

            strReturn = stbSection.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Returns the DailyDetailFinalFooter format with the customer group text filled in; its height
    ''' comes back through dSectionHeight.
    ''' </summary>
    Private Function GetDailyDetailFinalPageFooter(ByVal dPreferredStartHeight As Double, ByVal clsFootData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim stbSection As New StringBuilder
        Try
            Dim rgxFindTotals As New Text.RegularExpressions.Regex("%FP((\d)+(\.(\d)+)?)%")
            stbSection.Append(GetReportXML("DailyDetailFinalFooter", dSectionHeight, typConnection))

            stbSection.Replace("%CustomerGroup%", HttpUtility.HtmlEncode(_sCustomerGroupText))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbSection.ToString
    End Function

    ''' <summary>
    ''' Returns the DailyDetailFooter format as stored; any %PageNo% or %NumPages% in it is filled
    ''' later by PrintDocument's pass over the whole page.
    ''' </summary>
    Private Function GetDailyDetailEveryPageFooter(ByVal dPreferredStartHeight As Double, ByVal clsFootData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim stbSection As New StringBuilder
        Try
            Dim rgxFindTotals As New Text.RegularExpressions.Regex("%FP((\d)+(\.(\d)+)?)%")
            stbSection.Append(GetReportXML("DailyDetailFooter", dSectionHeight, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbSection.ToString
    End Function
    ''' <summary>
    ''' Picks the WithFocus template when a customer group was chosen, moves its %LineYn%
    ''' placeholders down by _dCurrPageHeight, and fills the overall, customer-group and other-group
    ''' totals. Replace does nothing for placeholders the chosen template lacks, so one set of
    ''' replacements serves both templates.
    ''' </summary>
    Private Function GetDailyDetailTotal(ByRef clsTotalData As cls_RepTotalData, ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars) As String
        Dim stbSection As New StringBuilder
        Dim dMoveBy As Double = _dCurrPageHeight
        Try
            Dim rgxFindTotals As New Text.RegularExpressions.Regex("%LineY((\d)+(\.(\d)+)?)%")
            If _lCustomerGroupID > 0 Then
                stbSection.Append(GetReportXML("DailyDetailReportTotalWithFocus", dSectionHeight, typConnection))
            Else
                stbSection.Append(GetReportXML("DailyDetailReportTotal", dSectionHeight, typConnection))
            End If

            Dim mtcTotalFields As Text.RegularExpressions.MatchCollection
            mtcTotalFields = rgxFindTotals.Matches(stbSection.ToString)

            Dim intTotalAddition As Integer = 0
            For Each line As Text.RegularExpressions.Match In mtcTotalFields
                Dim intIndex As Integer = line.Groups(0).Index
                Dim intLength As Integer = line.Groups(0).Length
                Dim dNewValue As Double = Double.Parse(line.Groups(1).Value) + dMoveBy
                Dim strReplace As String = dNewValue.ToString
                stbSection.Remove(intIndex + intTotalAddition, intLength)
                stbSection.Insert(intIndex + intTotalAddition, dNewValue.ToString)
                intTotalAddition += strReplace.Length - intLength
            Next

            stbSection.Replace("%SellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dSellingValue, "SignedCurrency")))
            stbSection.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dRawMaterialValue, "SignedCurrency")))
            stbSection.Replace("%PackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPackingValue, "SignedCurrency")))
            stbSection.Replace("%Freight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dFreightValue, "SignedCurrency")))
            stbSection.Replace("%StdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourHours, "Currency")))
            stbSection.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourHours, "Currency")))
            stbSection.Replace("%StdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dStdLabourValue, "SignedCurrency")))
            stbSection.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dActualLabourValue, "SignedCurrency")))
            stbSection.Replace("%ProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dProductContribution, "SignedCurrency")))


            stbSection.Replace("%CustGroupSellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_SellingValue, "SignedCurrency")))
            stbSection.Replace("%CustGroupRawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_RawMaterialValue, "SignedCurrency")))
            stbSection.Replace("%CustGroupPackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_PackingValue, "SignedCurrency")))
            stbSection.Replace("%CustGroupFreight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_FreightValue, "SignedCurrency")))

            stbSection.Replace("%CustGroupStdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_StdLabourHours, "Currency")))
            stbSection.Replace("%CustGroupActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ActualLabourHours, "Currency")))

            stbSection.Replace("%CustGroupStdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_StdLabourValue, "SignedCurrency")))
            stbSection.Replace("%CustGroupActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ActualLabourValue, "SignedCurrency")))

            stbSection.Replace("%CustGroupProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dCustGroup_ProductContribution, "SignedCurrency")))


            stbSection.Replace("%OtherGroupSellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_SellingValue, "SignedCurrency")))
            stbSection.Replace("%OtherGroupRawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_RawMaterialValue, "SignedCurrency")))
            stbSection.Replace("%OtherGroupPackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_PackingValue, "SignedCurrency")))
            stbSection.Replace("%OtherGroupFreight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_FreightValue, "SignedCurrency")))

            stbSection.Replace("%OtherGroupStdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_StdLabourHours, "Currency")))
            stbSection.Replace("%OtherGroupActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ActualLabourHours, "Currency")))

            stbSection.Replace("%OtherGroupStdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_StdLabourValue, "SignedCurrency")))
            stbSection.Replace("%OtherGroupActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ActualLabourValue, "SignedCurrency")))

            stbSection.Replace("%OtherGroupProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dOtherGroup_ProductContribution, "SignedCurrency")))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return stbSection.ToString
    End Function


    ''' <summary>
    ''' Works like GetDailyLines, but rows vary in height. Product code and description are measured
    ''' wrapped to the format's widths, and a row takes the largest of its base height and the two
    ''' wrapped heights. It stops with _bMoreToCome set when the next row does not fit, leaving
    ''' _iLineCounter on that row.
    ''' </summary>
    Private Function GetDailyDetailLines(ByVal dAvailable As Double, ByRef dSectionHeight As Double, ByRef clsTotalData As cls_RepTotalData, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            Dim stbLines As New StringBuilder

            Dim dProductCodeHeight As Double
            Dim dProductDescHeight As Double
            Dim dHeight As Double
            Dim dNowY As Double
            Dim strLine As String = ""

            Dim dXMLHeight As Double
            Dim dXMLWidth1 As Double
            Dim dXMLWidth2 As Double
            Dim strDate As String = ""

            dNowY = _dCurrPageHeight

            strLine = GetReportXML("DailyDetailLine", dXMLHeight, typConnection, dXMLWidth1, dXMLWidth2)
            dHeight = dXMLHeight

            If _iLineCounter > _dtvView.Count - 1 Then
                strReturn = stbLines.ToString
                Return strReturn
            End If

            For _iLineCounter = _iLineCounter To _dtvView.Count - 1
                ' A width of 0 in the format means the column is not measured for wrapping and
                ' cannot raise the row height. For example, with a base of 5 and a description
                ' measuring 10, the row is 10 high.
                If dXMLWidth1 <> 0 Then
                    dProductCodeHeight = clsCommonFunctions.GetWrappedTextHeight(_dtvView(_iLineCounter)("ProductCode").ToString, dXMLWidth1, typConnection, dHeight, "Calibri", 8, Drawing.FontStyle.Regular)
                Else
                    dProductCodeHeight = 0
                End If

                If dXMLWidth2 <> 0 Then
                    dProductDescHeight = clsCommonFunctions.GetWrappedTextHeight(_dtvView(_iLineCounter)("ProductDesc").ToString, dXMLWidth2, typConnection, dHeight, "Calibri", 8, Drawing.FontStyle.Regular)
                Else
                    dProductDescHeight = 0
                End If

                ' dHeight keeps the format's base height and dXMLHeight is worked out again for
                ' each row, so one tall row does not enlarge the next.
                dXMLHeight = Math.Max(dHeight, Math.Max(dProductCodeHeight, dProductDescHeight))

                ' The test runs after this row's wrapped height is measured, so it compares
                ' against this row's own height.
                If dAvailable < dXMLHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbLines.Append(strLine)
                stbLines.Replace("%LineY1%", dNowY)
                stbLines.Replace("%LineY2%", dNowY + 1)
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYUnder", dNowY, typConnection)

                With _dtvView(_iLineCounter)

                    stbLines.Replace("%ProductCode%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLines.Replace("%ProductDesc%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))

                    ' Date and shift are filled only when the query returned a ShiftReportingDate
                    ' column; the date is shown as day/month.
                    If _dtvView.Table.Columns("ShiftReportingDate") Is Nothing = False Then
                        strDate = Format(.Item("ShiftReportingDate"), "dd/MM")
                        stbLines.Replace("%Date%", HttpUtility.HtmlEncode(strDate))
                        stbLines.Replace("%Shift%", HttpUtility.HtmlEncode(.Item("ShiftCode").ToString))
                    End If

                    stbLines.Replace("%Qty%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("Quantity").ToString, 2), "Thousand_2")))
                    stbLines.Replace("%UOM%", HttpUtility.HtmlEncode(.Item("UOMCode").ToString))
                    stbLines.Replace("%SellingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalSalesOrderValue").ToString, 2), "SignedCurrency")))
                    stbLines.Replace("%RawMaterialValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalMaterialValue").ToString, 2), "SignedCurrency")))
                    stbLines.Replace("%PackingValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalPackagingValue").ToString, 2), "SignedCurrency")))
                    stbLines.Replace("%Freight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalFreightValue").ToString, 2), "SignedCurrency")))

                    stbLines.Replace("%StdLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalStdLabourHours").ToString, 2), "Currency")))
                    stbLines.Replace("%ActualLabourHours%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalActualLabourHours").ToString, 2), "Currency")))
                    stbLines.Replace("%StdLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalStdLabourValue").ToString, 2), "SignedCurrency")))
                    stbLines.Replace("%ActualLabourValue%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalActualLabourValue").ToString, 2), "SignedCurrency")))

                    stbLines.Replace("%ProductContribution%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("TotalContribution").ToString, 2), "SignedCurrency")))

                    ' Formatted with Thousand_2, and a literal percent sign is appended after
                    ' formatting.
                    stbLines.Replace("%LabourEfficiency%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(gcmlFunction.GetValue(.Item("LabourEfficiency").ToString, 2), "Thousand_2") & "%"))


                    dNowY += dXMLHeight
                    dSectionHeight += dXMLHeight
                    dAvailable -= dXMLHeight


                End With
            Next

            strReturn = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function

#End Region

#Region " Support Procedures "

    ''' <summary>
    ''' Looks up a format by name in the shared cache and returns its markup from TextField4, its
    ''' section height from NumField1 and the two wrap widths from NumField2 and NumField3. An
    ''' unknown name returns an empty string and leaves the ByRef values as they were.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef dSectionHeight As Double, ByVal typConnection As clsConnectionVars, Optional ByRef dWordWrapWidth1 As Double = 0, Optional ByRef dWordWrapWidth2 As Double = 0) As String
        Dim strReturn As String = ""

        Try
            Dim typFormat As cls_Param = CType(_hstFormats.Item(sReportName), cls_Param)

            If Not typFormat Is Nothing Then
                strReturn = typFormat.TextField4
                dSectionHeight = typFormat.NumField1
                dWordWrapWidth1 = typFormat.NumField2
                dWordWrapWidth2 = typFormat.NumField3
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function

#End Region

    ''' <summary>
    ''' Running totals for one report pass, held as Decimal. The plain fields cover all rows, and
    ''' the CustGroup_ and OtherGroup_ fields split them by customer group. Overhead, Profit and the
    ''' NSL fields are filled only by the daily report.
    ''' </summary>
    Private Class cls_RepTotalData
        Public dSellingValue As Decimal = 0
        Public dRawMaterialValue As Decimal = 0
        Public dPackingValue As Decimal = 0
        Public dFreightValue As Decimal = 0

        Public dStdLabourHours As Decimal = 0
        Public dActualLabourHours As Decimal = 0
        Public dStdLabourValue As Decimal = 0
        Public dActualLabourValue As Decimal = 0

        Public dProductContribution As Decimal = 0
        Public dOverhead As Decimal = 0
        Public dProfit As Decimal = 0
        Public dNSLPayHours As Decimal = 0
        Public dNSLPayValue As Decimal = 0

        Public dCustGroup_SellingValue As Decimal = 0
        Public dCustGroup_RawMaterialValue As Decimal = 0
        Public dCustGroup_PackingValue As Decimal = 0
        Public dCustGroup_FreightValue As Decimal = 0

        Public dCustGroup_StdLabourHours As Decimal = 0
        Public dCustGroup_ActualLabourHours As Decimal = 0
        Public dCustGroup_StdLabourValue As Decimal = 0
        Public dCustGroup_ActualLabourValue As Decimal = 0

        Public dCustGroup_ProductContribution As Decimal = 0

        Public dOtherGroup_SellingValue As Decimal = 0
        Public dOtherGroup_RawMaterialValue As Decimal = 0
        Public dOtherGroup_PackingValue As Decimal = 0
        Public dOtherGroup_FreightValue As Decimal = 0

        Public dOtherGroup_StdLabourHours As Decimal = 0
        Public dOtherGroup_ActualLabourHours As Decimal = 0
        Public dOtherGroup_StdLabourValue As Decimal = 0
        Public dOtherGroup_ActualLabourValue As Decimal = 0

        Public dOtherGroup_ProductContribution As Decimal = 0
    End Class

End Class
