' Turns one stock movement into printable page markup and sends it to the preview or a printer.
' PrintStockMovement sets the shared pick, reprint and transfer flags. The constructor loads the
' movement, its lines and batch bin rows, both warehouses, company details and the section
' templates. PrintDocument then builds pages from header, line and footer templates by filling
' their %Name% placeholders. Pagination works by heights: GetLines and GetBatchBinLines stop when
' a template no longer fits and keep their row counters in fields, so the next page resumes at the
' same row.
Option Explicit On
Option Infer On

''' <summary>
''' Each instance prints one movement. The pick, reprint, transfer and batch-on-line flags, the
''' defaults and the active format table are Shared, so they are set per print by PrintStockMovement
''' and PrintDocument and then read by the header, line and footer builders.
''' </summary>
Public Class clsStockMovementPrint
    Private Shared _bPick As Boolean
    Private Shared _bReprint As Boolean
    Private _dtsMovementLines As DataSet
    Private _dtvBinDetails As DataView
    Private _dtvProdBinDetails As DataView
    Private Shared _bTransfer As Boolean
    ''' <summary>
    ''' Created on the first construction in the process and reused afterwards; PrintDocument reads
    ''' SM_PRINT_PRODUCTBATCHLINE from it.
    ''' </summary>
    Private Shared _typMovementDefaults As clsDefaultValueVar
    ''' <summary>
    ''' When True, each printed product line comes from the batch detail query, one line per batch
    ''' detail, and GetBatchBinLines is skipped. When False, the movement lines print with their
    ''' batch bin rows beneath.
    ''' </summary>
    Private Shared _bBatchBinOnProductLine As Boolean
    Private _sContinued As String
    Private Const dLandscapePageHeight As Double = 210
    ''' <summary>
    ''' Usable page height in the same units as template section heights. It starts at 297 and is
    ''' replaced by the header format's page height when that value is above zero.
    ''' </summary>
    Private _decPageHeight As Double = 297
    Private _sCompanyName As String
    ''' <summary>
    ''' Markup of the page being built. It is moved into _sPages when the next page starts and is
    ''' reused as scratch when placeholders are filled afterwards.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    Private _sPages() As String
    ''' <summary>
    ''' Pages started so far. Zero tells PrintDocument that no earlier page exists to store yet.
    ''' </summary>
    Private _iPageNumber As Integer
    Private _lCurrentID As Long
    ''' <summary>
    ''' Index of the next product row to print. It is kept across GetLines calls so that a new page
    ''' resumes at the row that did not fit.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index of the next batch bin row within the current product line. It returns to 0 only after
    ''' all rows of that line have printed.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines or GetBatchBinLines when a section does not fit. PrintDocument clears it at
    ''' the start of each page and keeps building pages while it is True.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page. It is also the Y position where the first row of
    ''' the page is placed.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Images referenced by the finished pages, gathered page by page through
    ''' clsPrinting.GetPrintingImages and passed to the preview or printer.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    Private _typFromWarehouse As cls_WMS_Warehouse
    Private _typToWarehouse As cls_WMS_Warehouse
    Private _typStockMovement As cls_StockMovement
    ''' <summary>
    ''' Format table that GetReportXML reads, keyed by section name such as DocumentHeader-Transfer.
    ''' The constructor points it at _hstStandardFormats.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Language and newest LastUpdated of the loaded formats, written by LoadPrintFormat through
    ''' ByRef and compared on later constructions to decide whether to reload.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    Private Shared _dteLastUpdated As Date
    Private _hstStandardFormats As Hashtable
    Private _hstAlternativeFormats As Hashtable
    Private _dteAltLastUpdated As Date
    Private _lAltCurrentLanguageID As Long
    Private _typPrintField As ManageParameters.cls_Param
    Private _typAltFormatLink As ManageParameters.cls_Param
    Private _typAltFormat As ManageParameters.cls_Param
    Private _lAltFieldID As Long
    Private _lAltFormatID As Long
    Private _sFormatName As String

    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    'ARGUMENTS        :   lStockMovementID  - The ID of the stock movement being printed
    '                       bPick       - Print the Pick Ticket? True or False
    '                       typConnection - The database connection to use when connecting to the database
    'RETURNS          :   NOTHING
    'PURPOSE          :   Pass the arguments to the appropriate private consructor
    Public Shared Sub PrintStockMovement(ByVal lStockMovementID As Long, ByVal bPick As Boolean,
                                ByVal typConnection As clsConnectionVars, Optional ByVal bReprint As Boolean = False,
                                Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        ' Entry point for a print. The order matters: the movement is loaded first, then the
        ' shared flags are set, then the instance is built and printed.
        Dim typStockMovement As cls_StockMovement
        Dim prtStockMovement As clsStockMovementPrint

        Try
            ' Different from and to warehouses make this a transfer. That switches templates,
            ' titles and the ToBin columns, and turns on the extra copies.
            typStockMovement = clsStockMovement.GetStockMovement(lStockMovementID, typConnection)
            ' The shared flags must be set before the constructor and PrintDocument run, because
            ' the builders read them instead of taking arguments. Resetting to False first keeps a
            ' previous transfer print from carrying into this one.
            _bTransfer = False
            If typStockMovement.FromWarehouseID <> typStockMovement.ToWarehouseID Then
                _bTransfer = True
            End If
            _bPick = bPick
            _bReprint = bReprint

            prtStockMovement = New clsStockMovementPrint(typStockMovement, typConnection)
            ' Always requests a preview. PrintDocument still sends straight to the printer when
            ' printer settings are given.
            prtStockMovement.PrintDocument(True, typConnection, pstPrinterSettings)

        Catch Excep As Exception
            ' Exceptions are reported through the connection's handler and not rethrown, so the
            ' caller receives no failure result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub
    'RETURNS          :   NOTHING
    'PURPOSE          :   Load the stock movement, its warehouses, the printing defaults
    '                       and the stock movement print templates
    Private Sub New(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As clsConnectionVars)
        ' Everything loaded here feeds the header, the lines and the template lookup. On an
        ' exception the error is reported and the instance keeps whatever was loaded before the
        ' failure.
        Try
            _sCompanyName = typConnection.prmParameters.GetParamID("SYS_PREFERENCES", ManageParameters.SearchParam_Types.Code, "TITLE", ManageParameters.SearchParam_SortByTypes.Description)
            _typStockMovement = typStockMovement

            ' These lines are replaced by the query in GetBinDetails further down.
            _dtsMovementLines = clsStockMovementLine.GetStockMovementLines(_typStockMovement, typConnection)

            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            _typFromWarehouse = clsWarehouse.GetWarehouse(typConnection, typStockMovement.FromWarehouseID, True, False)
            ' GetAddress fills the warehouse's Address object from its AddressID. GetHeader
            ' formats these into the From and To address blocks.
            clsAddress.GetAddress(typConnection, _typFromWarehouse.AddressID, _typFromWarehouse.Address)

            _typToWarehouse = clsWarehouse.GetWarehouse(typConnection, typStockMovement.ToWarehouseID, True, False)
            clsAddress.GetAddress(typConnection, _typToWarehouse.AddressID, _typToWarehouse.Address)

            ' Defaults are loaded once and then kept for later prints in the process.
            If _typMovementDefaults Is Nothing Then
                _typMovementDefaults = New clsDefaultValueVar(typConnection, "STOCK_MOVEMENT")
            End If
            ' Formats reload when none are held or the language differs from the one recorded at
            ' the last load. Otherwise they reload only if the STOCK_MOVEMENT_PRINT_FORMAT entries
            ' changed after the recorded LastUpdated.
            If _hstStandardFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
                _hstStandardFormats = LoadPrintFormat("STOCK_MOVEMENT_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "STOCK_MOVEMENT_PRINT_FORMAT", typConnection) Then
                _hstStandardFormats = LoadPrintFormat("STOCK_MOVEMENT_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
            End If
            ' GetReportXML reads only the shared table, so it must point at the loaded formats
            ' before any section is built.
            _hstPrintFormats = _hstStandardFormats

            ' Must run after _typStockMovement is set, because both of its queries filter on the
            ' movement ID. It returns False when the batch query gives no rows, and in that case
            ' the bin views stay Nothing.
            GetBinDetails(typConnection)
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "(Cont.)", ManageParameters.SearchParam_SortByTypes.Description)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)

        End Try
    End Sub
    'ARGUMENTS        :   sParamName      - Name of the parameter to load the format settings from
    '                       typConnection   - Database connection to use for connection to DB
    'RETURNS          :   DBCollection    - Hashtable containing the readonly settings for printing
    Private Function LoadPrintFormat(ByVal sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long, ByVal typConnection As clsConnectionVars) As Hashtable
        ' Builds a table from each parameter Code to its full parameter record; TextField4 holds a
        ' section's markup, and NumField1 and NumField2 hold its heights. Through ByRef it also
        ' reports the newest LastUpdated and the current language for the cache checks.
        Dim dstPrintFormat As DataSet
        Dim dtvFormatList As DataView
        Dim iLoop As Integer
        Dim typParam As ManageParameters.cls_Param
        Dim hstPrintFormat As New Hashtable

        Try
            dstPrintFormat = typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            ' On an empty result the error is reported and an empty table is returned. Every
            ' section then renders as an empty string, and dteLastUpdated keeps its old value.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstPrintFormat)
                Case True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case False
                    hstPrintFormat = New Hashtable
                    For iLoop = 0 To dstPrintFormat.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dstPrintFormat, iLoop)
                        ' A repeated Code overwrites the earlier entry, so the last row with that
                        ' code wins.
                        hstPrintFormat(dstPrintFormat.Tables(0).Rows(iLoop).Item("Code")) = typParam
                    Next iLoop
                    dtvFormatList = New DataView(dstPrintFormat.Tables(0))
                    ' Sorting newest first makes row 0 the most recent change. That value is what
                    ' IsUpdatedSince is later compared against.
                    dtvFormatList.Sort = "LastUpdated DESC"
                    dteLastUpdated = CDate(dtvFormatList.Item(0).Item("LastUpdated"))
            End Select
            ' The language is recorded even when loading failed, so a later construction does not
            ' reload just because of a language change.
            lCurrentLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return hstPrintFormat
    End Function
    'ARGUMENTS        :   typConnection       -   Database connection to use when connecting to the database
    'RETURNS          :   True/False  -   set to TRUE if all successful
    'PURPOSE          :   Load the stock movement lines, the product bin details grid
    '                     and the batch bin details grids
    Private Function GetBinDetails(ByVal typConnection As clsConnectionVars) As Boolean
        ' Re-reads the movement lines and runs the batch bin query. Both results serve GetLines
        ' and GetBatchBinLines for the whole print.
        Dim sSQLString As String
        Dim sSourceTableSQL As String
        Dim dstDetails As DataSet

        Try
            'Get the details for the product details grid
            sSQLString = ""
            sSourceTableSQL = ""
            ' The movement ID is numeric and is concatenated as digits into the WHERE clause
            ' passed to clsStockMovementLine's SQL builder.
            sSourceTableSQL = " WHERE StockMovementID= " & CStr(_typStockMovement.ID) & vbNewLine
            sSQLString = clsStockMovementLine.GetSQL_StockMovementLine(typConnection, sSourceTableSQL)
            ' Overwrites the lines the constructor loaded. This is the set GetLines prints when
            ' batch bins are not on the product line.
            _dtsMovementLines = typConnection.dbcConnector.GetDataSet(sSQLString)

            '      Get the batch bin details
            sSQLString = " SELECT " & vbNewLine
            ' Produces one row per batch detail of each line. Because StockMovementBatchDetail is
            ' LEFT JOINed, a line with no batch details still yields one row with null batch and
            ' bin columns, and a line with three details yields three rows that share the line's
            ' ID.
            sSQLString &= " 	  SML.ID " & vbNewLine
            sSQLString &= " 	, SML.StockMovementID " & vbNewLine
            sSQLString &= " 	, SML.ProductID " & vbNewLine
            sSQLString &= " 	, P.Code AS ProductCode " & vbNewLine
            sSQLString &= " 	, P.LongDescription AS ProductDesc " & vbNewLine
            sSQLString &= " 	, P.ShortDescription AS ProductShortDesc " & vbNewLine
            sSQLString &= " 	, SML.UOMID " & vbNewLine
            sSQLString &= " 	, UOM.Code AS UOMCode " & vbNewLine
            sSQLString &= " 	, UOM.Description AS UOMDesc " & vbNewLine
            sSQLString &= " 	, SML.TransferQty " & vbNewLine
            sSQLString &= " 	, SML.SOHQuantity " & vbNewLine

            sSQLString &= " 	, SMB.SerialBatch " & vbNewLine
            sSQLString &= " 	, SMB.GradeID " & vbNewLine
            sSQLString &= " 	, Grade.Code AS GradeCode " & vbNewLine
            sSQLString &= " 	, Grade.Description As GradeDesc " & vbNewLine
            sSQLString &= " 	, SMB.MfgDate " & vbNewLine
            sSQLString &= " 	, SMB.UseByDate " & vbNewLine
            sSQLString &= " 	, SMB.TransferQty AS BatchTfrQty " & vbNewLine
            sSQLString &= " 	, SMB.SOHQuantity AS BatchSOHQty " & vbNewLine
            sSQLString &= " 	, SMB.FromProdWHBatchBinID " & vbNewLine
            ' The from bin is reached through the product warehouse batch bin record, while the to
            ' bin is stored directly on the batch detail.
            sSQLString &= " 	, PWBB.BinLocationID AS FromBinLocationID " & vbNewLine
            sSQLString &= " 	, FBin.Code AS FromBinCode " & vbNewLine
            sSQLString &= " 	, FBin.Description AS FromBinDesc " & vbNewLine
            sSQLString &= " 	, SMB.ToBinLocationID " & vbNewLine
            sSQLString &= " 	, TBin.Code AS ToBinCode " & vbNewLine
            sSQLString &= " 	, TBin.Description AS ToBinDesc " & vbNewLine

            ' Selected so GetBatchBinLines can use it as the first sort key.
            sSQLString &= " 	, FBin.PickSequenceNo " & vbNewLine

            ' Stock on hand of the product in the from and to warehouses, joined through the
            ' movement header's warehouse IDs. For a non-transfer movement both IDs are the same
            ' warehouse.
            sSQLString &= " 	, FPW.SOHQty AS FromWH_SOHQty " & vbNewLine
            sSQLString &= " 	, TPW.SOHQty AS ToWH_SOHQty " & vbNewLine

            sSQLString &= " FROM StockMovementLine SML " & vbNewLine
            sSQLString &= " LEFT JOIN StockMovementBatchDetail SMB ON SMB.StockMovementLineID = SML.ID " & vbNewLine
            sSQLString &= " LEFT JOIN Product P ON P.ID = SML.ProductID " & vbNewLine
            sSQLString &= " LEFT JOIN ProdAltUOM PAU ON PAU.ID = SML.UOMID " & vbNewLine
            sSQLString &= " LEFT JOIN Param UOM ON UOM.ID = PAU.UOMID " & vbNewLine
            sSQLString &= " LEFT JOIN Param Grade ON Grade.ID = SMB.GradeID " & vbNewLine
            sSQLString &= " LEFT JOIN WMS_ProdWHBatchBin PWBB ON PWBB.ID = SMB.FromProdWHBatchBinID " & vbNewLine
            sSQLString &= " LEFT JOIN WMS_BinLocation FBin ON FBin.ID = PWBB.BinLocationID " & vbNewLine
            sSQLString &= " LEFT JOIN WMS_BinLocation TBin ON TBin.ID = SMB.ToBinLocationID " & vbNewLine
            sSQLString &= " LEFT JOIN StockMovement SM ON SM.ID = SML.StockMovementID " & vbNewLine
            sSQLString &= " LEFT JOIN WMS_ProdWH FPW ON FPW.WarehouseID = SM.FromWarehouseID AND FPW.ProductID = SML.ProductID " & vbNewLine
            sSQLString &= " LEFT JOIN WMS_ProdWH TPW ON TPW.WarehouseID = SM.ToWarehouseID AND TPW.ProductID = SML.ProductID " & vbNewLine
            sSQLString &= " WHERE SML.StockMovementID = " & CStr(_typStockMovement.ID) & vbNewLine

            dstDetails = typConnection.dbcConnector.GetDataSet(sSQLString)
            If typConnection.dbcConnector.DatasetIsEmpty(dstDetails) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' Two views over one table, so the per-line RowFilter set on _dtvBinDetails never
            ' hides rows from _dtvProdBinDetails, which GetLines reads whole.
            _dtvBinDetails = New DataView(dstDetails.Tables(0))
            _dtvProdBinDetails = New DataView(dstDetails.Tables(0))
            Return True

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds every page, fills page numbers and copy titles, collects images, and then previews or
    ''' prints. The page array is returned even after a reported exception, holding whatever was
    ''' built.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing) As String()
        Dim iTempPageHeight As Integer, iNewHeight As Integer
        Dim sHeader As String
        Dim iTempLineHeight As Integer
        Dim iLoop As Integer
        Dim iTotalPageCount As Integer
        Dim bIssueMultiple As Boolean

        Try
            ' A ReDim to -1 gives a zero-length array, so pages can be appended by growing it one
            ' slot at a time.
            ReDim _sPages(-1)
            bIssueMultiple = _bTransfer
            ' Compares the stored default with the ID of the Yes value; a match turns on one
            ' printed line per batch detail. The flag is only turned on here.
            If _typMovementDefaults.GetValue_DefaultValue("SM_PRINT_PRODUCTBATCHLINE") = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                _bBatchBinOnProductLine = True
            End If
            'loop till all lines are done
            sHeader = GetHeader(iTempPageHeight, typConnection)
            ' The header is built once and reused on every page, and it may replace
            ' _decPageHeight, so it runs before any available height is worked out. The footer
            ' call is made only for its ByRef height, and its text is discarded. That height
            ' reserves room at the bottom of each page.
            GetFooter(iNewHeight, typConnection)

            _bMoreToCome = True
            ' Each pass builds one page. Example: with page height 297, header 60 and footer 25,
            ' GetLines gets 212 units for rows. If rows stop fitting, _bMoreToCome is set and
            ' another pass follows.
            Do While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the previous page is stored and the height counter is
                ' reset. On the first pass there is nothing to store.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iTempPageHeight
                iTempLineHeight = 0
                ' Available height is what remains after the header and the footer's reserve.
                ' GetLines adds the height it used to iTempLineHeight.
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iNewHeight), iTempLineHeight, typConnection))
                _iCurrPageHeight += iTempLineHeight
                iTempLineHeight = 0
                ' The footer is rebuilt on every page, which also repeats its user name lookup
                ' each time.
                _stbCurrentPage.Append(GetFooter(iNewHeight, typConnection))
            Loop
            ' Stores the page that is still open when the loop ends.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            iTotalPageCount = _sPages.Length - 1
            ' Page numbers need the final count, so they are filled only after all pages exist.
            ' With 3 pages, the second page shows 2 / 3.
            For iLoop = 0 To iTotalPageCount
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(iLoop))
                _stbCurrentPage.Replace("%PageNo%", CStr(iLoop + 1) & " / " & CStr(_sPages.Length))
                _sPages(iLoop) = _stbCurrentPage.ToString
                ' Images are gathered from the numbered pages before any copies are made.
                clsPrinting.GetPrintingImages(_sPages(iLoop), _hstImages, typConnection)
            Next iLoop

            ' Only transfers get extra copies. Every copy repeats the same page numbers, e.g. 1 /
            ' 2 and 2 / 2.
            If bIssueMultiple Then
                MakeMultipleCopies(typConnection)
            End If

            ' Super users open the preview in editing mode. When messages are suppressed on the
            ' connection, the preview component's errors are silenced too.
            Dim prtPreview As New Print_Preview.PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prtPreview.EditingMode = True
            End If
            If typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If
            ' A preview happens only when bPreview is True and no printer settings are given. Any
            ' printer settings send the pages straight to that printer, and with neither condition
            ' met nothing is output.
            If bPreview And pstPrinterSettings Is Nothing Then
                prtPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf pstPrinterSettings IsNot Nothing Then
                prtPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
            End If
            ' The preview component reports failures through a shared ErrorException. It is
            ' cleared after reporting so a later print does not report it again.
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If


        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)

        End Try
        Return _sPages
    End Function
    'ARGUMENTS        :   typConnection -Database connection to communicate through
    'RETURNS          :   NOTHING
    'PURPOSE          :   Duplicate the pages for each additional 'copy' needed
    Private Sub MakeMultipleCopies(ByVal typConnection As clsConnectionVars)
        ' Each row of STOCK_MOVEMENT_TRANSFER_COPIES is one copy whose Description fills
        ' %CopyType%. Afterwards _sPages holds every copy back to back.
        Dim sCopyText As String
        Dim dstQuoteCopies As DataSet
        Dim iTotalPageCount As Integer
        Dim iPage As Integer
        Dim iCopy As Integer
        Dim iCopies As Integer
        Dim iTotalPages As Integer
        Dim asOtherCopies()() As String

        Try
            sCopyText = ""
            ReDim asOtherCopies(-1)

            dstQuoteCopies = typConnection.prmParameters.GetParamDataset("STOCK_MOVEMENT_TRANSFER_COPIES", True, True)
            ' When the parameter set is empty, the error is reported and the pages keep their
            ' %CopyType% placeholder unfilled.
            If typConnection.dbcConnector.DatasetIsEmpty(dstQuoteCopies) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' With one row no clones are made, and the original pages take that row's text.
            iCopies = dstQuoteCopies.Tables(0).Rows.Count
            If iCopies = 0 Then iCopies = 1

            If iCopies > 1 Then
                ReDim asOtherCopies(iCopies - 2) 'because we're already going to have one at the end of the _psPages array
                For iCopy = 0 To iCopies - 2 'again -2 just because we've already got the original in _sPages
                    ReDim asOtherCopies(iCopy)(_sPages.Length - 1)
                    ' Array.Copy copies the page string references. Strings are immutable, so
                    ' filling a clone builds a new string and leaves the original page unchanged.
                    Array.Copy(_sPages, 0, asOtherCopies(iCopy), 0, _sPages.Length)
                Next iCopy
            End If

            For iCopy = 0 To dstQuoteCopies.Tables(0).Rows.Count - 1
                ' Counts the copy rows handled so far, starting at 1 for the first row. It does
                ' not count pages.
                iTotalPages = iTotalPages + 1
                sCopyText = dstQuoteCopies.Tables(0).Rows(iCopy).Item("Description").ToString
                For iPage = 0 To _sPages.Length - 1
                    ' Example with rows A, B and C: A and B fill clones 0 and 1, and C, the last
                    ' row, fills the original pages.
                    If iTotalPages = iCopies Then 'because we've already got the original in _sPages, skip the last copy, _PSPages (which is the original) and replace the title text with blank text.
                        _stbCurrentPage = New System.Text.StringBuilder(_sPages(iPage))
                        _stbCurrentPage.Replace("%CopyType%", sCopyText)
                        _sPages(iPage) = _stbCurrentPage.ToString
                    Else
                        _stbCurrentPage = New System.Text.StringBuilder(asOtherCopies(iTotalPages - 1)(iPage))
                        _stbCurrentPage.Replace("%CopyType%", sCopyText)
                        asOtherCopies(iTotalPages - 1)(iPage) = _stbCurrentPage.ToString
                    End If
                Next iPage
            Next iCopy


            'Join the pages together.
            If iCopies > 1 Then
                ' The original comes first, then the clones in row order. With 2 pages and rows A,
                ' B and C, _sPages grows to 6: pages 0-1 carry C, pages 2-3 carry A, and pages 4-5
                ' carry B.
                iTotalPageCount = _sPages.Length
                Dim iPages As Integer
                ' iTotalPages equals the row count here, so the new length is pages times copies.
                iPages = iTotalPageCount * iTotalPages

                ReDim Preserve _sPages(iPages - 1)
                For iCopy = 0 To asOtherCopies.Length - 1
                    For iPage = 0 To iTotalPageCount - 1
                        _sPages((iCopy + 1) * iTotalPageCount + iPage) = asOtherCopies(iCopy)(iPage)
                    Next iPage
                Next iCopy
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub
    'RETURNS          :   String - the header text
    'PURPOSE          :   Put together the text for the header of the form
    Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        ' Chooses the header template by mode, fills the company, warehouse and movement
        ' placeholders, and returns the markup with its section height in iSectionHeight. On an
        ' exception it returns an empty string.
        Dim sReturnString As String = ""
        Dim sHeader As System.Text.StringBuilder
        Dim iPageHeight As Integer = 0
        Dim sFromWHAddress As String = ""
        Dim sToWHAddress As String = ""
        Dim sCompanyAddress As String = ""
        Dim sFromWHTelephone As String = ""
        Dim sFromWHEmail As String = ""
        Dim sToWHTelephone As String = ""
        Dim sToWHEmail As String = ""
        Dim typBinLocation As New clsBinLocation
        Dim usrUser As New ICS_Security.clsUser
        Dim sUserName As String = ""
        Try
            sHeader = New System.Text.StringBuilder
            ' Pick transfers, pick movements and non-pick prints each have their own template. A
            ' non-pick print uses the Transfer template whether or not the warehouses differ.
            If _bPick Then
                If _bTransfer Then
                    sHeader.Append(GetReportXML("DocumentHeader-PickTransfer", iSectionHeight, typConnection, iPageHeight))
                Else
                    sHeader.Append(GetReportXML("DocumentHeader-PickMovement", iSectionHeight, typConnection, iPageHeight))
                End If
            Else
                sHeader.Append(GetReportXML("DocumentHeader-Transfer", iSectionHeight, typConnection, iPageHeight))
            End If
            ' Only the header format supplies a page height. A zero or missing value keeps the
            ' current height, 297 by default.
            If iPageHeight > 0 Then
                _decPageHeight = iPageHeight
            End If

            ' The reprint marker is a translated word from the TRANSLATIONS parameters. A first
            ' print clears the placeholder so it leaves no text.
            If _bReprint Then
                sHeader.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Reprint", ManageParameters.SearchParam_SortByTypes.Description))
            Else
                sHeader.Replace("%Reprint%", "")
            End If

            If _bPick Then
                If _bTransfer Then
                    sHeader.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Stock Transfer Pick", ManageParameters.SearchParam_SortByTypes.Description))
                Else
                    sHeader.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Stock Movement", ManageParameters.SearchParam_SortByTypes.Description))
                End If
            Else
                sHeader.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Stock Transfer", ManageParameters.SearchParam_SortByTypes.Description))
            End If
            If _bTransfer Then
                sHeader.Replace("%DocumentNo%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Transfer No", ManageParameters.SearchParam_SortByTypes.Description))
            Else
                sHeader.Replace("%DocumentNo%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Movement No", ManageParameters.SearchParam_SortByTypes.Description))
            End If

            ' With the Accounting_Australia module installed, the state prints by description;
            ' otherwise it prints by code. Each address is two lines: street, then suburb, state
            ' and postcode.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Accounting_Australia, typConnection, False) Then
                With _typCompanyInfo.PostalAddress
                    sCompanyAddress = .Address & ControlChars.CrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
                With _typFromWarehouse.Address
                    sFromWHAddress = .Address & ControlChars.CrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
                With _typToWarehouse.Address
                    sToWHAddress = .Address & ControlChars.CrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
            Else
                With _typCompanyInfo.PostalAddress
                    sCompanyAddress = .Address & ControlChars.CrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                With _typFromWarehouse.Address
                    sFromWHAddress = .Address & ControlChars.CrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
                With _typToWarehouse.Address
                    sToWHAddress = .Address & ControlChars.CrLf & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If
            ' Each warehouse's default telephone and email are read fresh for every print.
            sFromWHTelephone = clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.WAREHOUSE, _typFromWarehouse.ID, TelephoneType.Telephone, typConnection)
            sToWHTelephone = clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.WAREHOUSE, _typToWarehouse.ID, TelephoneType.Telephone, typConnection)
            sFromWHEmail = clsEmail.GetDefaultEmail(ReferenceType.WAREHOUSE, _typFromWarehouse.ID, typConnection).EmailAddress
            sToWHEmail = clsEmail.GetDefaultEmail(ReferenceType.WAREHOUSE, _typToWarehouse.ID, typConnection).EmailAddress

            ' Every value is HtmlEncoded before insertion, so characters such as & or < in names
            ' and addresses do not break the markup template.
            sHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            sHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            sHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
            sHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            sHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            sHeader.Replace("%WebAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            sHeader.Replace("%EmailAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))

            sHeader.Replace("%FromWHCode%", System.Web.HttpUtility.HtmlEncode(_typFromWarehouse.Code))
            sHeader.Replace("%FromWHDesc%", System.Web.HttpUtility.HtmlEncode(_typFromWarehouse.Description))
            sHeader.Replace("%FromWHAddress%", System.Web.HttpUtility.HtmlEncode(sFromWHAddress))
            sHeader.Replace("%FromWHTelephone%", System.Web.HttpUtility.HtmlEncode(sFromWHTelephone))
            sHeader.Replace("%FromWHEmail%", System.Web.HttpUtility.HtmlEncode(sFromWHEmail))
            sHeader.Replace("%FromWHContact%", System.Web.HttpUtility.HtmlEncode(_typFromWarehouse.ContactPerson))

            sHeader.Replace("%ToWHCode%", System.Web.HttpUtility.HtmlEncode(_typToWarehouse.Code))
            sHeader.Replace("%ToWHDesc%", System.Web.HttpUtility.HtmlEncode(_typToWarehouse.Description))
            sHeader.Replace("%ToWHAddress%", System.Web.HttpUtility.HtmlEncode(sToWHAddress))
            sHeader.Replace("%ToWHTelephone%", System.Web.HttpUtility.HtmlEncode(sToWHTelephone))
            sHeader.Replace("%ToWHEmail%", System.Web.HttpUtility.HtmlEncode(sToWHEmail))
            sHeader.Replace("%ToWHContact%", System.Web.HttpUtility.HtmlEncode(_typToWarehouse.ContactPerson))

            sHeader.Replace("%MovementNo%", System.Web.HttpUtility.HtmlEncode(_typStockMovement.StockMovementNo))
            sHeader.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(_typStockMovement.Reference))
            sHeader.Replace("%MovementDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typStockMovement.StockMovementDate, "DATE_Short")))
            ' The print date uses a fixed dd/MM/yyyy pattern, while the movement date above uses
            ' the configured DATE_Short format.
            sHeader.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(Format(DateTime.Today, "dd/MM/yyyy")))

            ' Looks up the user who recorded the movement by ID and returns the name through
            ' sUserName.
            usrUser.GetDetails(_typStockMovement.UserID, "", sUserName, CStr(_typStockMovement.UserID), "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            sHeader.Replace("%UserName%", System.Web.HttpUtility.HtmlEncode(sUserName))
            ' Any %PageNo% or %CopyType% placeholder is left in the text for PrintDocument and
            ' MakeMultipleCopies to fill once all pages exist.
            sReturnString = sHeader.ToString
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return sReturnString
    End Function
    'RETURNS          :   String - the footer text
    'PURPOSE          :   Put together the text for the footer of the form
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, Optional ByVal bIsPackingSlip As Boolean = False) As String
        ' Builds the footer for the current mode and returns its height through iSectionHeight.
        ' PrintDocument calls it once for the height alone and then once per page.
        Dim sReturnString As String = ""
        Dim sFooter As System.Text.StringBuilder
        Dim sExtraContent As String = ""
        Dim usrUser As New ICS_Security.clsUser
        Dim sUserName As String = ""

        Try
            sFooter = New System.Text.StringBuilder
            ' Uses the same three-way template choice as GetHeader, so header, rows and footer
            ' always come from the same mode.
            If _bPick Then
                If _bTransfer Then
                    sFooter.Append(GetReportXML("DocumentFooter-PickTransfer", iSectionHeight, typConnection))
                Else
                    sFooter.Append(GetReportXML("DocumentFooter-PickMovement", iSectionHeight, typConnection))
                End If
            Else
                sFooter.Append(GetReportXML("DocumentFooter-Transfer", iSectionHeight, typConnection))
            End If
            sFooter.Append(sExtraContent)

            sFooter.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(Format(DateTime.Today, "dd/MM/yyyy")))

            usrUser.GetDetails(_typStockMovement.UserID, "", sUserName, CStr(_typStockMovement.UserID), "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            sFooter.Replace("%UserName%", System.Web.HttpUtility.HtmlEncode(sUserName))
            sReturnString = sFooter.ToString

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return sReturnString
    End Function
    'ARGUMENTS        :   iAvailable  - height available
    '                   iSectionHeight - return parameter that holds the height of the section
    '                   typConnection   - Database connection to use for communication with the db
    'RETURNS          :   String - the text of the lines
    'PURPOSE          :   Print off the stock movement lines.
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        ' Appends product rows from _iLineCounter onward until the next row template no longer
        ' fits in iAvailable, adding the height used to iSectionHeight. Rows are placed at
        ' absolute Y positions.
        Dim sReturnString As String = ""
        Dim iHeight As Integer
        Dim iLines As Integer
        Dim lLineID As Long
        Dim sLine As String = ""
        Dim stbLine As System.Text.StringBuilder
        Dim iBatchBinHeight As Integer
        Dim iYPosition As Integer
        Dim drwLines() As DataRow
        Try
            iLines = 0
            stbLine = New System.Text.StringBuilder
            sLine = ""

            ' Rows start directly below what the page already holds, which is the header.
            iYPosition = CInt(_iCurrPageHeight)
            ' With no batch detail rows there is nothing to read in batch-per-line mode, so the
            ' plain movement lines are used instead.
            If _dtvProdBinDetails.Count = 0 Then
                _bBatchBinOnProductLine = False
            End If
            If _bBatchBinOnProductLine Then
                ' ToTable copies the view's rows, so with batch-per-line on, each batch detail
                ' becomes its own printed line, in query order.
                drwLines = _dtvProdBinDetails.ToTable.Select()
            Else
                drwLines = _dtsMovementLines.Tables(0).Select()
            End If

            ' The field is the loop variable. After Exit For it keeps the index of the row not yet
            ' finished, and the next call resumes there. After a normal finish it equals the row
            ' count, and later calls print nothing.
            For _iLineCounter = _iLineCounter To drwLines.Count - 1
                iLines = iLines + 1

                If _bPick Then
                    If _bTransfer Then
                        ' GetReportXML also sets iHeight to the template's section height, which
                        ' is the space one product row needs.
                        sLine = GetReportXML("LineDetail-PickTransfer", iHeight, typConnection)
                    Else
                        sLine = GetReportXML("LineDetail-PickMovement", iHeight, typConnection)
                    End If
                Else
                    sLine = GetReportXML("LineDetail-Transfer", iHeight, typConnection)
                End If


                ' A row that does not fit is left for the next page, because Exit For skips the
                ' Next step that would advance the counter. Example: with iAvailable 10 and a row
                ' height of 12, the page ends before that row.
                If iAvailable < iHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With drwLines(_iLineCounter)
                    lLineID = CLng(Val(.Item("ID").ToString))
                    ' The replacements below act on the whole builder. Earlier rows have no
                    ' placeholders left, so only the row just appended gets filled. Every
                    ' placeholder must therefore be replaced on every row, which is why the else
                    ' branch blanks the batch fields.
                    stbLine.Append(sLine)

                    'add standard fields
                    clsCommonFunctions.SetXMLPosition(stbLine, "%LineYPlus%", iYPosition, typConnection)
                    stbLine.Replace("%LineY1%", CStr(iYPosition))
                    stbLine.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLine.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbLine.Replace("%ProductShortDesc%", System.Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString))
                    ' Val turns a null column, whose text is empty, into 0, so missing quantities
                    ' print as a formatted zero.
                    stbLine.Replace("%TfrQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("TransferQty").ToString), "STOCKMOVEMENT_QTY")))
                    stbLine.Replace("%SOHQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("SOHQuantity").ToString), "STOCKMOVEMENT_QTY")))
                    stbLine.Replace("%UOMCode%", System.Web.HttpUtility.HtmlEncode(.Item("UOMCode").ToString))
                    stbLine.Replace("%UOMDesc%", System.Web.HttpUtility.HtmlEncode(.Item("UOMDesc").ToString))
                    If _bBatchBinOnProductLine Then

                        stbLine.Replace("%BatchTfrQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("BatchTfrQty").ToString), "STOCKMOVEMENT_QTY")))
                        stbLine.Replace("%BatchSOHQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("BatchSOHQty").ToString), "STOCKMOVEMENT_QTY")))

                        stbLine.Replace("%FromWH_SOHQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("FromWH_SOHQty").ToString), "STOCKMOVEMENT_QTY")))
                        stbLine.Replace("%ToWH_SOHQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("ToWH_SOHQty").ToString), "STOCKMOVEMENT_QTY")))

                        stbLine.Replace("%FromBinCode%", System.Web.HttpUtility.HtmlEncode(.Item("FromBinCode").ToString))
                        stbLine.Replace("%FromBinDesc%", System.Web.HttpUtility.HtmlEncode(.Item("FromBinDesc").ToString))
                        ' For transfers the destination bin is blanked even when the row holds
                        ' one.
                        If _bTransfer Then
                            stbLine.Replace("%ToBinCode%", System.Web.HttpUtility.HtmlEncode(""))
                            stbLine.Replace("%ToBinDesc%", System.Web.HttpUtility.HtmlEncode(""))
                        Else
                            stbLine.Replace("%ToBinCode%", System.Web.HttpUtility.HtmlEncode(.Item("ToBinCode").ToString))
                            stbLine.Replace("%ToBinDesc%", System.Web.HttpUtility.HtmlEncode(.Item("ToBinDesc").ToString))
                        End If

                        stbLine.Replace("%SerialBatch%", System.Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                        ' Null dates print as empty text instead of going through CDate.
                        If IsDBNull(.Item("UseByDate")) Then
                            stbLine.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(""))
                        Else
                            stbLine.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("UseByDate")), "DATE_Short")))
                        End If

                        If IsDBNull(.Item("MfgDate")) Then
                            stbLine.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(""))
                        Else
                            stbLine.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("MfgDate")), "DATE_Short")))
                        End If
                        stbLine.Replace("%GradeCode%", System.Web.HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                        stbLine.Replace("%GradeDesc%", System.Web.HttpUtility.HtmlEncode(.Item("GradeDesc").ToString))
                    Else
                        stbLine.Replace("%BatchTfrQty%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%BatchSOHQty%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%FromBinCode%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%FromBinDesc%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%ToBinCode%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%ToBinDesc%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%SerialBatch%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%GradeCode%", System.Web.HttpUtility.HtmlEncode(""))
                        stbLine.Replace("%GradeDesc%", System.Web.HttpUtility.HtmlEncode(""))
                    End If
                    ' The height is charged to the section total, the Y position and the remaining
                    ' space together, so the batch rows below start right under this row.
                    iSectionHeight += iHeight
                    iYPosition += iHeight
                    iAvailable -= iHeight
                End With
                ' In plain mode the line's batch bin rows follow directly beneath it, limited to
                ' the space that is left.
                If Not _bBatchBinOnProductLine Then
                    iBatchBinHeight = 0
                    stbLine.Append(GetBatchBinLines(iAvailable, iYPosition, iBatchBinHeight, typConnection, lLineID))
                    iSectionHeight += iBatchBinHeight
                    iYPosition += iBatchBinHeight
                    iAvailable -= iBatchBinHeight
                End If

                _bLineContinued = False
                ' If the batch rows ran out of space, the line counter stays on this product line.
                ' The next page then repeats the product row and continues its batch rows from
                ' _iBatchLineCounter.
                If _bMoreToCome Then
                    Exit For
                End If

            Next _iLineCounter

            sReturnString = stbLine.ToString
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return sReturnString
    End Function
    'ARGUMENTS        :   iAvailable  - height available
    '                   iHeight - Y position to start the lines at
    '                   iSectionHeight - return parameter that holds the height of the section
    '                   typConnection   - Database connection to use for communication with the db
    '                   lMovementLineID - the stock movement line to print the batch bin lines for
    'RETURNS          :   String - the text of the batch bin lines
    'PURPOSE          :   Print off the batch bin lines of a stock movement line.
    Private Function GetBatchBinLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, ByVal lMovementLineID As Long) As String
        ' Appends the batch bin rows of one movement line, starting at Y position iHeight and at
        ' row _iBatchLineCounter, until a row no longer fits in iAvailable.
        Dim sReturnString As String = ""
        Dim stbSection As System.Text.StringBuilder
        Dim sLine As String = ""
        Dim iLineHeight As Integer
        Dim lFromBinLocationID As Long
        Try
            stbSection = New System.Text.StringBuilder
            sLine = ""

            If _bPick Then
                If _bTransfer Then
                    sLine = GetReportXML("BatchBinDetail-PickTransfer", iLineHeight, typConnection)
                Else
                    sLine = GetReportXML("BatchBinDetail-PickMovement", iLineHeight, typConnection)
                End If
            Else
                sLine = GetReportXML("BatchBinDetail-Transfer", iLineHeight, typConnection)
            End If

            ' The filter keeps only this line's batch details. The sort must give the same order
            ' on every call, so that a resumed index points at the same row as before.
            _dtvBinDetails.RowFilter = " ID = " & CStr(lMovementLineID)
            _dtvBinDetails.Sort = " PickSequenceNo, FromBinCode, UseByDate, MfgDate, SerialBatch, GradeCode"

            'Loop through each of the batch bin lines for this product line
            For _iBatchLineCounter = _iBatchLineCounter To _dtvBinDetails.Count - 1
                ' The loop variable is the field, so an early exit leaves it on the row that did
                ' not fit.
                With _dtvBinDetails.Item(_iBatchLineCounter)
                    ' Running out of space flags both another page and a continued line.
                    If iAvailable < iLineHeight Then
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If

                    stbSection.Append(sLine)
                    ' Each row spans iLineHeight units: at Y 120 with height 8, LineY1 is 120 and
                    ' LineY2 is 127.
                    stbSection.Replace("%LineY1%", CStr(iHeight))
                    stbSection.Replace("%LineY2%", CStr(iHeight + iLineHeight - 1))
                    stbSection.Replace("%BatchTfrQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("BatchTfrQty").ToString), "STOCKMOVEMENT_QTY")))
                    stbSection.Replace("%BatchSOHQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("BatchSOHQty").ToString), "STOCKMOVEMENT_QTY")))

                    ' Bin code and description print only when the from bin differs from the
                    ' previous row's, so rows in bins 5, 5, 7 show the bin on the first and third
                    ' rows only. The tracker starts at 0 on each call, so the first row on a new
                    ' page shows its bin unless that bin ID is empty or 0.
                    If lFromBinLocationID <> Val(.Item("FromBinLocationID").ToString) Then
                        stbSection.Replace("%FromBinCode%", System.Web.HttpUtility.HtmlEncode(.Item("FromBinCode").ToString))
                        stbSection.Replace("%FromBinDesc%", System.Web.HttpUtility.HtmlEncode(.Item("FromBinDesc").ToString))
                    Else
                        stbSection.Replace("%FromBinCode%", System.Web.HttpUtility.HtmlEncode(""))
                        stbSection.Replace("%FromBinDesc%", System.Web.HttpUtility.HtmlEncode(""))
                    End If

                    lFromBinLocationID = CLng(Val(.Item("FromBinLocationID").ToString))

                    If _bTransfer Then
                        stbSection.Replace("%ToBinCode%", System.Web.HttpUtility.HtmlEncode(""))
                        stbSection.Replace("%ToBinDesc%", System.Web.HttpUtility.HtmlEncode(""))
                    Else
                        stbSection.Replace("%ToBinCode%", System.Web.HttpUtility.HtmlEncode(.Item("ToBinCode").ToString))
                        stbSection.Replace("%ToBinDesc%", System.Web.HttpUtility.HtmlEncode(.Item("ToBinDesc").ToString))
                    End If

                    stbSection.Replace("%SerialBatch%", System.Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                    If IsDBNull(.Item("UseByDate")) Then
                        stbSection.Replace("%UseByDate%", "")
                    Else
                        stbSection.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("UseByDate")), "DATE_Short")))
                    End If
                    If IsDBNull(.Item("MfgDate")) Then
                        stbSection.Replace("%MfgDate%", "")
                    Else
                        stbSection.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("MfgDate")), "DATE_Short")))
                    End If
                    stbSection.Replace("%GradeCode%", System.Web.HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                    stbSection.Replace("%GradeDesc%", System.Web.HttpUtility.HtmlEncode(.Item("GradeDesc").ToString))

                    iSectionHeight += iLineHeight
                    iHeight += iLineHeight
                    iAvailable -= iLineHeight

                    If _bMoreToCome Then
                        Exit For
                    End If
                End With
            Next _iBatchLineCounter
            ' The index resets only after all of this line's rows have printed. When space ran
            ' out, it is kept for the continuation on the next page.
            If Not _bMoreToCome Then _iBatchLineCounter = 0
            sReturnString = stbSection.ToString
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return sReturnString
    End Function
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
        Dim typParam As ManageParameters.cls_Param
        Dim sXMLString As String = ""

        Try
            ' Looks the section up by name in the shared format table. An unknown name returns an
            ' empty string and leaves both ByRef heights as they were.
            typParam = CType(_hstPrintFormats(sReportName), ManageParameters.cls_Param)
            If typParam IsNot Nothing Then
                sXMLString = typParam.TextField4
                iSectionHeight = CInt(typParam.NumField1)
                iPageHeight = CInt(typParam.NumField2)
            End If
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
        Return sXMLString

    End Function


End Class
