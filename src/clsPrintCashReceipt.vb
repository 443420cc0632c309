' Builds a printable cash receipt as a set of page strings by filling placeholders in XML layout
' templates stored as parameters, then previews it, prints it or writes it to PDF. The shared
' entry points load a receipt, construct an instance and call PrintDocument; the constructor
' gathers company, debtor, address, template and translation data that the section builders read
' later. PrintDocument works page by page, adding the header, then as many receipt lines,
' sub-lines and withholding-tax rows as fit above the footer, and keeps the next row index and
' completion flags in fields between pages. After paging it numbers the pages, collects images and
' duplicates pages for each configured copy before output. GetHeader must run before the section
' builders because it can switch withholding-tax printing off, which changes the templates they
' pick.
Imports System.Text
Imports DBStructure.ICS_Security.RibbonOptions
Imports ICS_Enums
Imports ManageParameters
Imports Print_Preview

''' <summary>
''' Holds its paging state in fields, so one instance renders one receipt; Dispose drops the loaded
''' data and page text.
''' </summary>
Public Class clsPrintCashReceipt
    Implements IDisposable


    ''' <summary>
    ''' Page height in millimetres from which PrintDocument subtracts the header, sections and
    ''' footer; GetHeader replaces it with the DocumentHeader format's page height whenever that
    ''' value is above zero.
    ''' </summary>
    Private _decPageHeight As Decimal = 297.0 '/ mm
    ''' <summary>
    ''' Layout templates keyed by their parameter Code, as built by LoadFormats and read by
    ''' GetReportXML.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Images found in the finished pages by clsPrinting.GetPrintingImages, passed to the preview
    ''' or printer with the page text and exposed through Images for batch printing.
    ''' </summary>
    Private _hstImages As New Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the loaded formats, written through a ByRef argument of
    ''' LoadFormats and compared by IsUpdatedSince to decide whether to reload.
    ''' </summary>
    Private ReadOnly _dteLastUpdated As Date
    ''' <summary>
    ''' Language ID captured when the formats were loaded; a different current language makes the
    ''' constructor load them again.
    ''' </summary>
    Private ReadOnly _lCurrentLanguageID As Object

    ''' <summary>
    ''' Text of the page being built; PrintDocument and MakeMultipleCopies also reuse it as scratch
    ''' space for placeholder replacement after paging.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages in print order; PrintDocument returns this array, and an exception there
    ''' leaves it empty.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Count of pages started; PrintDocument only checks whether it is above zero, to know that a
    ''' previous page must be stored in _sPages first.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Set by a section builder when a header or row did not fit; it ends the current page, selects
    ''' the PageFooter template and makes the loop start another page.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page: the header plus each section height added so far,
    ''' reset to zero when a new page starts.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    'Line var
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Like _iLineCounter, the sub-line, withholding-tax and adjustment counters serve as the For
    ''' loop variables of their builders, so each holds the index of the first row not yet printed
    ''' and a later page resumes from there.
    ''' </summary>
    Private _iSubLineCounter As Integer
    Private _iWTLineCounter As Integer
    Private _iAdjLineCounter As Integer

    ''' <summary>
    ''' Settings of the CASH_RECEIPTS group, read for the copies switch and for hiding the
    ''' settlement discount.
    ''' </summary>
    Private ReadOnly _typDefaultValueVar_CR As clsDefaultValueVar
    Private ReadOnly _bPrintAdjustments As Boolean
    ''' <summary>
    ''' True when the withholding-tax module is installed; GetHeader clears it for receipts without
    ''' withholding tax, and it then decides the _WT line templates, the WT section and the
    ''' DocumentFooter_WT footer.
    ''' </summary>
    Private _bPrintWithholdingTax As Boolean
    ''' <summary>
    ''' Completion flags per section, set when the last row of that section has been emitted;
    ''' PrintDocument skips a finished section on later pages.
    ''' </summary>
    Private _bLinesComplete As Boolean
    Private _bSubLinesComplete As Boolean
    Private _bWTComplete As Boolean
    Private _bAdjComplete As Boolean

    Private _typCashReceipt As New cls_FMS_CashReceiptsHeader
    Private _typCompanyInfo As New cls_CompanyInfo
    Private _typDebtor As New cls_Debtor
    Private _typDebtorAddress As New cls_Address
    Private ReadOnly _sReprint As String
    ''' <summary>
    ''' Translated labels looked up in the constructor; _sChequeNo fills %ChequeDesc% for manual
    ''' cheque payments.
    ''' </summary>
    Private ReadOnly _sChequeNo As String
    Private ReadOnly _typConnection As clsConnectionVars

    ''' <summary>
    ''' Running totals increased by GetWTLines and GetAdjLines for each row they emit; the
    ''' withholding-tax total is shown in the footer through %WTaxAmount%.
    ''' </summary>
    Private _dWTAmount As Double = 0
    Private _dAdjAmount As Double = 0
    ''' <summary>
    ''' Returns the table the instance fills itself, so it holds the images of the most recent
    ''' PrintDocument call.
    ''' </summary>
    Public ReadOnly Property Images As Hashtable
        Get
            Return _hstImages

        End Get
    End Property

#Region " Static Methods "

    ''' <summary>
    ''' Renders one receipt straight to a PDF and reports success as whether any page was produced.
    ''' Folder and file name are joined by plain concatenation, so the folder must already end with
    ''' a path separator. A receipt passed in is used as is; otherwise it is loaded by ID. Errors go
    ''' to the connection's handler and the result stays False.
    ''' </summary>
    Public Shared Function PrintCashReceiptToPDF(ByVal lCashReceiptID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars, Optional ByVal typCashReceipt As cls_FMS_CashReceiptsHeader = Nothing) As Boolean
        PrintCashReceiptToPDF = False
        Dim oPrintCashReceipt As clsPrintCashReceipt
        Dim sPages() As String

        Try

            If typCashReceipt Is Nothing Then
                typCashReceipt = clsCashReceipt.GetCashReceiptDetail(lCashReceiptID, typConnection)
            End If

            oPrintCashReceipt = New clsPrintCashReceipt(typCashReceipt, typConnection)

            ' Preview off and no printer settings, so PrintDocument takes its PDF branch because
            ' the path is not empty.
            sPages = oPrintCashReceipt.PrintDocument(False, , sPdfOutputFolder & sFilename)

            ' PrintDocument empties its page array when it catches an exception, so a zero length
            ' here means rendering failed.
            If sPages.Length > 0 Then
                PrintCashReceiptToPDF = True
            End If

            oPrintCashReceipt.Dispose()

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Shows the receipt in the preview window when no printer settings are given; with settings it
    ''' prints directly, without a preview.
    ''' </summary>
    Public Shared Sub PrintCashReceipt(ByVal lCashReceiptID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typCashReceipt As cls_FMS_CashReceiptsHeader = Nothing, Optional ByVal pstPrinterSettings As Printing.PrinterSettings = Nothing)

        Dim oPrintCashReceipt As clsPrintCashReceipt

        Try

            If typCashReceipt Is Nothing Then
                typCashReceipt = clsCashReceipt.GetCashReceiptDetail(lCashReceiptID, typConnection)
            End If

            oPrintCashReceipt = New clsPrintCashReceipt(typCashReceipt, typConnection)

            If pstPrinterSettings IsNot Nothing Then
                oPrintCashReceipt.PrintDocument(False, pstPrinterSettings)
            Else
                oPrintCashReceipt.PrintDocument(True)
            End If
                

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Prints many receipts after a single print dialog, grouping their pages into print jobs sized
    ''' by the MaxPagePerPrintJob setting of the PRINTING group. Only the dictionary keys are used,
    ''' as receipt IDs. The progress bar and label count receipts, not pages.
    ''' </summary>
    Public Shared Sub PrintBatchCashReceipts(ByVal dicCashReceiptIDs As Dictionary(Of Long, String), ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label, ByVal typConnection As clsConnectionVars)

        Dim sAllPages() As String
        Dim iStartIndex As Integer
        Dim iPrintedCount As Integer
        Dim typCashReceipt As cls_FMS_CashReceiptsHeader
        Dim sPages() As String
        Dim iRow As Integer
        Dim hstImages As Hashtable
        Dim pstPrinterSettings As Printing.PrinterSettings
        Dim preview As PrintPreview
        Dim iReceiptCount As Integer
        Dim iMaxPagesPerJob As Integer
        Dim typDefaultValueVar As clsDefaultValueVar

        Try
            hstImages = New Hashtable
            pstPrinterSettings = New Printing.PrinterSettings
            preview = New PrintPreview(False)
            typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRINTING")

            ' Cancelling the dialog ends the batch before any receipt is loaded.
            If preview.ShowPrintDialog(pstPrinterSettings) <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            ' Val turns a missing or non-numeric setting into 0, which the next line replaces with
            ' 10 pages per job.
            iMaxPagesPerJob = CInt(Val(typDefaultValueVar.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            If iMaxPagesPerJob = 0 Then
                iMaxPagesPerJob = 10
            End If

            ' ReDim to upper bound -1 gives an empty array, so Length starts at 0 and the first
            ' receipt's pages start at index 0.
            ReDim sAllPages(-1)
            iReceiptCount = 0

            prgProgress.Value = 0
            prgProgress.Maximum = dicCashReceiptIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicCashReceiptIDs.Count

            For Each lCashReceiptID As Long In dicCashReceiptIDs.Keys
                typCashReceipt = clsCashReceipt.GetCashReceiptDetail(lCashReceiptID, typConnection)

                Dim oPrintCashReceipt As New clsPrintCashReceipt(typCashReceipt, typConnection)
                ' Preview off, no printer settings and an empty PDF path make PrintDocument only
                ' build and return the pages, so this loop sends them itself.
                sPages = oPrintCashReceipt.PrintDocument(False, Nothing, "")
                hstImages = oPrintCashReceipt.Images
                iReceiptCount += 1

                'Append the pages of this receipt to the current print job
                iStartIndex = sAllPages.Length
                ' Example: with 3 pages queued and a 2-page receipt the upper bound becomes 4, and
                ' the copy loop below fills indexes 3 and 4.
                ReDim Preserve sAllPages(sAllPages.Length + sPages.Length - 1)

                For iRow = 0 To sPages.Length - 1
                    sAllPages(iStartIndex + iRow) = sPages(iRow)
                Next

                ' A job is only sent after whole receipts are added, so it can exceed the limit:
                ' with a limit of 10 and 4-page receipts, the third receipt brings the queue to 12
                ' pages and all 12 go as one job before the queue is emptied.
                If sAllPages.Length >= iMaxPagesPerJob Then
                    preview.PrintToPrinter(sAllPages, Nothing, pstPrinterSettings, hstImages)
                    ReDim sAllPages(-1)
                End If

                prgProgress.Increment(1)
                iPrintedCount += 1
                lblProgress.Text = iPrintedCount & " / " & dicCashReceiptIDs.Count
                ' DoEvents lets the form repaint the progress bar and label while this loop keeps
                ' the UI thread busy.
                System.Windows.Forms.Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum

            ' Sends the remaining pages that never reached the limit, here passing the application
            ' object, unlike the jobs sent inside the loop.
            If sAllPages.Length > 0 Then
                preview.PrintToPrinter(sAllPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, hstImages)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Reads every row of a parameter group into a table keyed by each row's Code, and returns the
    ''' newest LastUpdated and the current language ID through its ByRef arguments. On a dataset
    ''' error it reports the error and returns an empty table; on an empty dataset it returns an
    ''' empty table and leaves the date unchanged. The language ID is captured in both cases.
    ''' </summary>
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As DateTime, ByRef lCurrentLanguageID As Long) As Hashtable

        Dim hstPrintFormats As New Hashtable
        Dim ds As DataSet
        Dim iRowCtr As Integer
        Dim paramPrintFormat As cls_Param
        Dim oDataView As DataView
        Dim eDatasetEmpty As DBConnector.TrueFalseErrorType

        Try

            ds = _typConnection.prmParameters.GetParamDataset(sParamName, True, False)

            eDatasetEmpty = _typConnection.dbcConnector.DatasetIsEmpty(ds)

            ' -1 is the connector's error result; only a definite False, meaning rows are present,
            ' builds the table.
            If eDatasetEmpty = -1 Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf eDatasetEmpty = DBConnector.TrueFalseErrorType.False Then

                'Return the statement dataset
                hstPrintFormats = New Hashtable

                For iRowCtr = 0 To ds.Tables(0).Rows.Count - 1
                    paramPrintFormat = _typConnection.prmParameters.PopulateParam(ds, iRowCtr)
                    ' A later row with the same Code overwrites the earlier entry.
                    hstPrintFormats(ds.Tables(0).Rows(iRowCtr).Item("Code")) = paramPrintFormat
                Next

                oDataView = New DataView(ds.Tables(0))
                ' Sorting newest first puts the latest change in row 0 of the view; the dataset is
                ' known to have rows here, so row 0 exists.
                oDataView.Sort = "LastUpdated DESC"
                dteLastUpdated = oDataView(0).Item("LastUpdated")

            End If

            lCurrentLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hstPrintFormats

    End Function

    ''' <summary>
    ''' Loads the data PrintDocument needs: company details, the receipt's debtor and postal
    ''' address, the CASH_RECEIPT_PRINT_FORMAT templates and translated labels. Any exception goes
    ''' to the connection's error handler and leaves the fields after the failing step unset.
    ''' </summary>
    Public Sub New(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _typCashReceipt = typCashReceipt

            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            _typDebtor = clsDebtor.GetDebtor(_typCashReceipt.CustomerID, typConnection, True, False)
            clsAddress.GetAddress(typConnection, _typDebtor.PostalAddressID, _typDebtorAddress)

            ' Formats and labels load when no table is held or the language differs from the one
            ' captured with it; otherwise the templates reload only if the group changed since the
            ' stored date.
            If _hstPrintFormats Is Nothing Or _lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                _hstPrintFormats = LoadFormats("CASH_RECEIPT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)


                _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint", SearchParam_SortByTypes.Description)
                _sChequeNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Cheque No", SearchParam_SortByTypes.Description)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "CASH_RECEIPT_PRINT_FORMAT", typConnection) Then
                    _hstPrintFormats = LoadFormats("CASH_RECEIPT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                End If
            End If

            If Me._typDefaultValueVar_CR Is Nothing Then _typDefaultValueVar_CR = New clsDefaultValueVar(typConnection, "CASH_RECEIPTS")

            ' Withholding-tax printing starts on only when the module is installed; GetHeader can
            ' still switch it off for this receipt.
            If clsModulesInstalled.IsModuleInst(enumICSModules.FinancialSuite_WithholdingTax, typConnection, False) Then _bPrintWithholdingTax = True


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Pages the receipt, then sends it to the preview, a PDF or a printer, returning the page
    ''' strings in each case. Preview takes priority; without preview a non-empty PDF path wins over
    ''' printer settings, and with neither the pages are only returned. Each page is the header, the
    ''' sections in a fixed order, then a footer.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As Printing.PrinterSettings = Nothing, Optional ByVal sPDFPath As String = "") As String()

        Dim iCurrentSpacing As Integer

        Try

            Dim sPageTxt As String = ""

            Dim iFooterHeight As Integer
            Dim iHeaderHeight As Integer
            Dim iRow As Integer

            ' Section flags are cleared so the render starts these sections as unfinished.
            _bLinesComplete = False
            _bSubLinesComplete = False
            _bWTComplete = False

            'Get formats 
            ReDim _sPages(-1)

            ' GetHeader runs first because it can set the page height and clear
            ' _bPrintWithholdingTax, and both feed the footer choice and the space calculation
            ' below. The header text is built once and reused on every page.
            sPageTxt = GetHeader(iHeaderHeight)
            ' With _bMoreToCome still False this measures the final document footer, so each page
            ' reserves that height even when it gets the PageFooter template instead; the returned
            ' text is discarded.
            GetFooter(iFooterHeight)

            ' Forces at least one pass; each pass clears it and a section that runs out of space
            ' sets it again.
            _bMoreToCome = True

            Do While _bMoreToCome
                'Set More To Come = False
                _bMoreToCome = False

                'Start a new page if the page number is <> 1
                If _iPageNumber > 0 Then
                    'Add page to array
                    ReDim Preserve _sPages(_sPages.Length)
                    ' The array grows by one before each store: with 2 pages held the ReDim sets
                    ' upper bound 2 and the page lands at index 2.
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

                    'Clear sb variables
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                'Add page Header
                _iPageNumber += 1

                _stbCurrentPage.Append(sPageTxt)
                _iCurrPageHeight += iHeaderHeight

                'Reset Current Spacing
                iCurrentSpacing = 0

                'Lines

                'Laufende
                If Not _bLinesComplete Then
                    ' Space for this section is the page height minus the height used minus the
                    ' reserved footer, converted to Integer for the parameter. Example: 297 mm, an
                    ' 80 mm header and a 40 mm footer leave 177 mm for the lines.
                    _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iCurrentSpacing))
                    _iCurrPageHeight += iCurrentSpacing

                    iCurrentSpacing = 0
                End If


                'Subbuchungen
                If Not _bMoreToCome And Not _bSubLinesComplete Then 'so complete doc yet
                    ' Sub-lines only start once all receipt lines are printed and nothing
                    ' overflowed on this page, which keeps the sections in order across pages.
                    _stbCurrentPage.Append(GetSubLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iCurrentSpacing))

                    _iCurrPageHeight += iCurrentSpacing

                    iCurrentSpacing = 0
                End If
                  
                'With holing Tax
                If _bPrintWithholdingTax And Not _bMoreToCome And Not _bWTComplete Then 'so complete doc yet
                    ' Same chaining as the sub-lines, and skipped completely when withholding tax
                    ' is not printed for this receipt.
                    _stbCurrentPage.Append(GetWTLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iCurrentSpacing))

                    'Total up current page height
                    _iCurrPageHeight += iCurrentSpacing

                    iCurrentSpacing = 0
                End If
                'Adjustments hidden always
                If Me._bPrintAdjustments And Not _bMoreToCome And Not _bAdjComplete Then

                    ' Runs only when _bPrintAdjustments is set and all earlier sections fitted on
                    ' this page.
                    _stbCurrentPage.Append(GetAdjLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iCurrentSpacing))

                    _iCurrPageHeight += iCurrentSpacing

                    iCurrentSpacing = 0
                End If

                ' The footer is built after the sections, so _bMoreToCome now chooses between the
                ' page footer and the final document footer, and the withholding-tax total already
                ' includes every row emitted so far.
                _stbCurrentPage.Append(GetFooter(iFooterHeight))
            Loop

            'Add page to array
            ReDim Preserve _sPages(_sPages.Length)
            ' The last page is never stored inside the loop, so it is added here.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'The last thing to do is add the page numbers
            For iRow = 0 To _sPages.Length - 1
                ' Page numbers are filled only once the total is known: with 3 pages, the second
                ' page gets %PageNo% 2 and %NumPages% 3.
                _stbCurrentPage = New StringBuilder(_sPages(iRow))
                _stbCurrentPage.Replace("%PageNo%", (iRow + 1).ToString)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length.ToString)
                _sPages(iRow) = _stbCurrentPage.ToString
            Next


            ' The scan covers every numbered page, and runs before copy labels are substituted.
            For iRow = 0 To _sPages.Length - 1
                Call clsPrinting.GetPrintingImages(_sPages(iRow), _hstImages, _typConnection)
            Next
            ' Copies are made after numbering, so each copy carries the same page numbers, 1 to
            ' the original count.
            MakeMultipleCopies()
            'Present the print preview
            Dim preview As New PrintPreview(False) 'Testing True childscreen too buggy

            ' Shared PrintPreview flag: errors are then kept in PrintPreview.ErrorException
            ' instead of being shown, and are reported below through the connection's handler.
            If _typConnection.chlHandler.SuppressMessages Then
                PrintPreview.SuppressErrors = True
            End If


            If bPreview Then

                ' Super users get the preview in editing mode.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then preview.EditingMode = True
                If bPreview And pstPrinterSettings Is Nothing Then
                    ' Printing options for the preview are looked up by this receipt's ID.
                    Dim options As PrintingOptions = clsPrintingOption.GetDebtorCashReceiptPrintingOption(_typCashReceipt.ID, _typConnection)
                    preview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, options)
                End If
            Else
                If sPDFPath <> "" Then
                    preview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                ElseIf Not pstPrinterSettings Is Nothing Then
                    preview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)

                End If
            End If

            If _typConnection.chlHandler.SuppressMessages And PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An empty result tells callers such as PrintCashReceiptToPDF that rendering failed.
            ReDim _sPages(-1)

        End Try
        Return _sPages
    End Function
    ''' <summary>
    ''' When the CASHRECEIPT_COPIES setting equals the Yes ID, produces one full set of pages per
    ''' row of CASH_RECEIPT_PRINT_COPIES, each with %CopyType% replaced by that row's Description.
    ''' The original pages become the copy for the last row and clones hold the others; all sets are
    ''' then laid one after another in _sPages. When the setting is not Yes the pages are left as
    ''' they are.
    ''' </summary>
    Private Sub MakeMultipleCopies()
        Try
            Dim iCriteriaCtr As Integer
            Dim iPreviousPageNo As Integer
            Dim iPagesCount As Integer
            Dim iRow As Integer
            Dim iCurrentPageNo As Integer
            Dim sCopyType As String

            Dim sPages As String()() = New String(-1)() {}

            sCopyType = ""

            If Val(_typDefaultValueVar_CR.GetValue("CASHRECEIPT_COPIES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                Dim ds As DataSet

                'Get the criterias for printing multiple copies
                ds = _typConnection.prmParameters.GetParamDataset("CASH_RECEIPT_PRINT_COPIES", True, True)
                'Load the dataset
                If _typConnection.dbcConnector.DatasetIsEmpty(ds) = -1 Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                End If

                ' With no rows iPagesCount becomes 1 and the description loop does nothing, so
                ' %CopyType% stays in the text.
                iPagesCount = ds.Tables(0).Rows.Count

                If iPagesCount = 0 Then iPagesCount = 1

                If iPagesCount > 1 Then
                    ' One clone set per row except the last, because the last row reuses _sPages
                    ' itself. Example: 3 rows and 2 pages give two clone arrays of 2 pages each.
                    ReDim sPages(iPagesCount - 2)

                    For iRow = 0 To iPagesCount - 2
                        ReDim sPages(iRow)(_sPages.Length - 1)

                        ' Array.Copy copies the string references; the clones are only changed by
                        ' storing new strings, so the originals keep their text.
                        Array.Copy(_sPages, 0, sPages(iRow), 0, _sPages.Length)
                    Next
                End If

                For iCriteriaCtr = 0 To ds.Tables(0).Rows.Count - 1
                    iCurrentPageNo += 1
                    sCopyType = ds.Tables(0).Rows(iCriteriaCtr).Item("Description").ToString

                    For iRow = 0 To _sPages.Length - 1
                        ' iCurrentPageNo counts criteria rows, not pages: rows 1 to n-1 write into
                        ' clone sets 0 to n-2 and row n writes into _sPages.
                        If iCurrentPageNo = iPagesCount Then 'If this page is the last page
                            _stbCurrentPage = New StringBuilder(_sPages(iRow))
                            _stbCurrentPage.Replace("%CopyType%", sCopyType)
                            _sPages(iRow) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New StringBuilder(sPages(iCurrentPageNo - 1)(iRow))
                            _stbCurrentPage.Replace("%CopyType%", sCopyType)
                            sPages(iCurrentPageNo - 1)(iRow) = _stbCurrentPage.ToString
                        End If
                    Next
                Next

                If iPagesCount > 1 Then
                    'The copy printing resides in the table below so we need to resize _sPages 
                    iPreviousPageNo = _sPages.Length
                    ' After the loop iCurrentPageNo equals the row count, so the new length is
                    ' pages times copies: 2 pages and 3 rows give 6.
                    iCurrentPageNo = iPreviousPageNo * iCurrentPageNo

                    ReDim Preserve _sPages(iCurrentPageNo - 1)

                    For iCriteriaCtr = 0 To sPages.Length - 1
                        For iRow = 0 To iPreviousPageNo - 1
                            ' Clone set k goes after the original block: with 2 pages, set 0 fills
                            ' indexes 2 and 3 and set 1 fills 4 and 5, so the last row's copy
                            ' comes first.
                            _sPages((iCriteriaCtr + 1) * iPreviousPageNo + iRow) = sPages(iCriteriaCtr)(iRow)
                        Next
                    Next
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the header text from the DocumentHeader template and reports its height through
    ''' iSectionHeight. Each value is HTML-encoded so characters such as &amp; or &lt; cannot break
    ''' the XML markup. It also has side effects later steps rely on: the page height, the derived
    ''' settlement discount amount stored on the receipt, and switching off withholding-tax
    ''' printing.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        'dont need an arrow because not printed on every page.
        Dim sReturnText As String = ""

        Try

            Dim stbReportXML As New StringBuilder
            Dim sDebtorAddress As String = ""
            Dim sCompanyAddress As String = ""
            Dim sPercentageText As String = ""
            Dim sPaymentMethod As String = ""


            Dim iPageHeight As Integer

            stbReportXML.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
            ' Zero means the template gives no page height, so the current value stays.
            If iPageHeight > 0 Then
                _decPageHeight = iPageHeight
            End If

            sCompanyAddress = clsAddress.GetAddressPrintFormat(_typCompanyInfo.PostalAddress, _typConnection)
            sDebtorAddress = clsAddress.GetAddressPrintFormat(_typDebtorAddress, _typConnection)

            sPaymentMethod = _typConnection.prmParameters.GetParamClass("PAYMENT_TYPE", _typCashReceipt.PaymentMethodID).Description

            stbReportXML.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbReportXML.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbReportXML.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
            stbReportXML.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbReportXML.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            stbReportXML.Replace("%CompanyCompBranch%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
            stbReportXML.Replace("%WebAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            stbReportXML.Replace("%EmailAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))


            stbReportXML.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtor.DebtorNo))
            stbReportXML.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtor.DebtorName))
            stbReportXML.Replace("%DebtorAddress%", System.Web.HttpUtility.HtmlEncode(sDebtorAddress))
            stbReportXML.Replace("%Contact%", System.Web.HttpUtility.HtmlEncode(_typDebtor.PostalContactPerson))
            stbReportXML.Replace("%DebtorABN%", System.Web.HttpUtility.HtmlEncode(_typDebtor.ABN))
            stbReportXML.Replace("%DebtorCompBranch%", System.Web.HttpUtility.HtmlEncode(_typDebtor.CompBranch))

            With _typCashReceipt
                stbReportXML.Replace("%CashReceiptNo%", System.Web.HttpUtility.HtmlEncode(.ReceiptNo))
                stbReportXML.Replace("%ReceiptDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.ReceiptDate, "DATE_Short")))
                stbReportXML.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.PaymentReference))
                stbReportXML.Replace("%PaymentMethod%", System.Web.HttpUtility.HtmlEncode(sPaymentMethod))

                'here if cheque show cheque no
                Dim eMethodType As ePaymentType = clsPaymentTypeVar.GetEnumValue(.PaymentMethodID, _typConnection)

                ' Only manual cheques show the cheque label and reference; other payment methods
                ' blank both placeholders.
                If eMethodType = ePaymentType.Cheque_Manual Then

                    stbReportXML.Replace("%ChequeDesc%", System.Web.HttpUtility.HtmlEncode(_sChequeNo))
                    stbReportXML.Replace("%ChequeRef%", System.Web.HttpUtility.HtmlEncode(.DDChequeReferenceNo))
                Else
                    stbReportXML.Replace("%ChequeDesc%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%ChequeRef%", System.Web.HttpUtility.HtmlEncode(""))
                End If

                stbReportXML.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.TotalAmount, Double), clsFormat.FormatNumericValue("CASHRECEIPT_TOTAL_AMT", _typConnection, "Currency"))))
                ' The discount is blanked when HIDE_SETTLEMENT_DISCOUNT is 1 or the receipt has
                ' none; otherwise a percentage discount is shown with its derived amount and a
                ' flat one as a currency amount.
                If Val(_typDefaultValueVar_CR.GetValue("HIDE_SETTLEMENT_DISCOUNT", clsDefaultValueVar.EnumReturnValue.Hide)) = 1 Or .SettlementDiscount = 0 Then
                    stbReportXML.Replace("%SettDiscount%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%SettDiscountAmt%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%Percent%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%Currency%", System.Web.HttpUtility.HtmlEncode(""))

                ElseIf _typCashReceipt.IsPercentageDiscount = DBConnector.YesNoType.Yes Then
                    'calc settlement amount
                    ._SettlementDiscountAmount = gcmlFunction.RoundNumber(CType(.TotalAmount, Double) / (1 - (.SettlementDiscount / 100)) - CType(.TotalAmount, Double), -1)

                    ' The amount is worked back from the net total: a total of 95 with a 5 percent
                    ' discount gives 95 / 0.95 - 95 = 5, shown beside the text (5%) in the
                    ' configured decimal format.
                    sPercentageText = "(" & _typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC", _typConnection, "Decimal")) & "%) "
                    stbReportXML.Replace("%SettDiscount%", System.Web.HttpUtility.HtmlEncode(sPercentageText))
                    stbReportXML.Replace("%SettDiscountAmt%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt._SettlementDiscountAmount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                Else
                    stbReportXML.Replace("%SettDiscount%", System.Web.HttpUtility.HtmlEncode(""))
                    ' A flat discount is the stored SettlementDiscount itself, shown as currency
                    ' with no percentage text.
                    stbReportXML.Replace("%SettDiscountAmt%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                End If

                ' Receipts without withholding tax blank the form number and switch off
                ' withholding-tax printing for the rest of the render.
                If ._IsWithholdingTax Then

                    stbReportXML.Replace("%WTFormNo%", System.Web.HttpUtility.HtmlEncode(.WithholdingTaxForm.WTFormNumber))

                Else
                    stbReportXML.Replace("%WTFormNo%", System.Web.HttpUtility.HtmlEncode(""))
                    _bPrintWithholdingTax = False
                End If
            End With


            sReturnText = stbReportXML.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnText
    End Function
    ''' <summary>
    ''' Returns the footer for the current page: PageFooter while more pages follow, otherwise
    ''' DocumentFooter_WT or DocumentFooter depending on withholding-tax printing, with the total,
    ''' the amount in words and the settlement discount filled in by the same rules as GetHeader.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        'dont need an arrow because not printed on every page.
        Dim sReturnText As String = ""


        Try

            Dim stbReportXML As New StringBuilder
            Dim sPercentageText As String = ""
            Dim sWordAmount As String = ""


            If _bMoreToCome Then
                stbReportXML.Append(GetReportXML("PageFooter", iSectionHeight))
            Else
                If _bPrintWithholdingTax Then
                    stbReportXML.Append(GetReportXML("DocumentFooter_WT", iSectionHeight))
                Else
                    stbReportXML.Append(GetReportXML("DocumentFooter", iSectionHeight))
                End If
            End If

            With _typCashReceipt
                stbReportXML.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.TotalAmount, Double), clsFormat.FormatNumericValue("CASHRECEIPT_TOTAL_AMT", _typConnection, "Currency"))))

                sWordAmount = clsNumberInWords.Words_Money(.TotalAmount, _typConnection, False)
                stbReportXML.Replace("%TotalAmountWords%", System.Web.HttpUtility.HtmlEncode(sWordAmount))

                If Val(_typDefaultValueVar_CR.GetValue("HIDE_SETTLEMENT_DISCOUNT", clsDefaultValueVar.EnumReturnValue.Hide)) = 1 Or .SettlementDiscount = 0 Then
                    stbReportXML.Replace("%SettDiscount%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%SettDiscountAmt%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%Percent%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%Currency%", System.Web.HttpUtility.HtmlEncode(""))

                ElseIf _typCashReceipt.IsPercentageDiscount = DBConnector.YesNoType.Yes Then
                    'calc settlement amount
                    ._SettlementDiscountAmount = gcmlFunction.RoundNumber(CType(.TotalAmount, Double) / (1 - (.SettlementDiscount / 100)) - CType(.TotalAmount, Double), -1)
                    sPercentageText = "(" & _typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC", _typConnection, "Decimal")) & "%) "
                    stbReportXML.Replace("%SettDiscount%", System.Web.HttpUtility.HtmlEncode(sPercentageText))
                    stbReportXML.Replace("%SettDiscountAmt%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt._SettlementDiscountAmount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                Else
                    stbReportXML.Replace("%SettDiscount%", System.Web.HttpUtility.HtmlEncode(""))
                    stbReportXML.Replace("%SettDiscountAmt%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_typCashReceipt.SettlementDiscount, clsFormat.FormatNumericValue("CASHRECEIPT_SETT_DISC_AMT", _typConnection, "Currency"))))
                End If

                If _bPrintWithholdingTax Then
                    ' _dWTAmount is the sum built up by GetWTLines, so on the final page it covers
                    ' each withholding-tax row; without withholding tax the placeholder is not
                    ' replaced.
                    stbReportXML.Replace("%WTaxAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_dWTAmount, clsFormat.FormatNumericValue("CASHRECEIPT_WT_AMT", _typConnection, "Currency"))))
                End If


            End With

            sReturnText = stbReportXML.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnText
    End Function
    ''' <summary>
    ''' Emits the receipt-line section for one page: a header, then as many rows as fit in
    ''' iAvailable, adding their heights to iSectionHeight. It resumes at _iLineCounter, so a
    ''' section split over pages repeats its header and continues with the next row. Example: 50 mm
    ''' available, an 8 mm header and 6 mm rows leave 42 mm, which takes 7 rows; the 8th sets
    ''' _bMoreToCome and the next page starts at that row.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        'Arrow always on last line of last page
        'iTotalHeight on last page total height is taken from the last footer height
        Dim sReturnText As String = ""
        Try

            Dim stbReportXML As New StringBuilder
            Dim sHeader As String = ""
            Dim sRow As String = ""
            Dim iHeaderHt As Integer
            Dim iRowHt As Integer

            Dim iStartPageHeight As Integer

            ' No detail lines marks the section done with no text and no height.
            If _typCashReceipt.Details.Length = 0 Then
                _bLinesComplete = True
                Exit Function
            End If

            ' Y positions start at the current page height and advance by each header and row
            ' height, so rows stack below what is already on the page.
            iStartPageHeight = _iCurrPageHeight

            ' With withholding tax printed the _WT templates are used, which have a column for the
            ' tax amount.
            If _bPrintWithholdingTax Then
                sHeader = GetReportXML("LineHeader_WT", iHeaderHt)
                sRow = GetReportXML("LineDetail_WT", iRowHt)

            Else
                sHeader = GetReportXML("LineHeader", iHeaderHt)
                sRow = GetReportXML("LineDetail", iRowHt)

            End If

            'Check if there is enough space for just the header, if not get anout
            If iAvailable < iHeaderHt Then
                ' When not even the header fits, no text is returned and the whole section moves
                ' to the next page.
                _bMoreToCome = True
                Exit Function
            Else

                stbReportXML.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                iSectionHeight += iHeaderHt
                iStartPageHeight += iHeaderHt
                iAvailable -= iHeaderHt

            End If

            With _typCashReceipt
                ' The field itself is the loop variable, so after an early Exit For it still
                ' points at the row that did not fit, and after a full run it equals the row
                ' count.
                For _iLineCounter = _iLineCounter To .Details.Length - 1
                    'Check if there is enough space for the row

                    If iAvailable < iRowHt Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    Dim line As cls_FMS_CashReceiptsLines = _typCashReceipt.Details(_iLineCounter)
                    stbReportXML.Append(sRow)

                    ' SetXMLPosition with LineYPlus and the %LineY1% replacement both receive the
                    ' current Y, so the new row is placed below the previous one.
                    clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                    stbReportXML.Replace("%LineY1%", iStartPageHeight)

                    With line
                        stbReportXML.Replace("%DocumentType%", System.Web.HttpUtility.HtmlEncode(._DocType))
                        stbReportXML.Replace("%DocumentDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(._DocumentDate, "DATE_Short")))
                        stbReportXML.Replace("%DocumentNo%", System.Web.HttpUtility.HtmlEncode(._DocumentNo))
                        stbReportXML.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(._Reference))

                        stbReportXML.Replace("%Amount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.AmountPaid, Double), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                        ' HIDE_SETTLEMENT_DISCOUNT set to 1 blanks each line's discount, matching
                        ' the header and footer.
                        If Val(_typDefaultValueVar_CR.GetValue("HIDE_SETTLEMENT_DISCOUNT", clsDefaultValueVar.EnumReturnValue.Hide)) = 1 Then
                            stbReportXML.Replace("%Discount%", System.Web.HttpUtility.HtmlEncode(""))
                        Else
                            stbReportXML.Replace("%Discount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.DiscountAllowed, Double), clsFormat.FormatNumericValue("CASHRECEIPT_DISC_AMT", _typConnection, "Currency"))))
                        End If

                        stbReportXML.Replace("%Adjustments%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.Adjustments, Double), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))

                        If _bPrintWithholdingTax Then
                            stbReportXML.Replace("%WTax%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.WithholdingTaxAmount, Double), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))

                        Else
                            stbReportXML.Replace("%WTax%", System.Web.HttpUtility.HtmlEncode(""))
                        End If

                    End With


                    iSectionHeight += iRowHt
                    iStartPageHeight += iRowHt
                    iAvailable -= iRowHt


                    If _bMoreToCome Then
                        Exit For
                    End If

                Next
            End With

            If Not _bMoreToCome Then
                ' Marking the section finished lets PrintDocument go on to the sub-lines; the
                ' fixed extra 4 is added only on the page where the section ends.
                _bLinesComplete = True
                'Add the arrow + 2*linespace 
                iSectionHeight += 4
            End If


            sReturnText = stbReportXML.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnText
    End Function

    ''' <summary>
    ''' Same paging as GetLines for the receipt's sub-lines, using the SubLineHeader and
    ''' SubLineDetail templates and resuming from _iSubLineCounter.
    ''' </summary>
    Private Function GetSubLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        'Arrow always on last line of last page
        'iTotalHeight on last page total height is taken from the last footer height
        Dim sReturnText As String = ""
        Try

            Dim stbReportXML As New StringBuilder
            Dim sHeader As String = ""
            Dim sRow As String = ""
            Dim iHeaderHt As Integer
            Dim iRowHt As Integer

            Dim iStartPageHeight As Integer

            ' No sub-lines marks the section done with no text and no height.
            If _typCashReceipt.SubLines.Count = 0 Then
                _bSubLinesComplete = True
                Exit Function
            End If

            iStartPageHeight = _iCurrPageHeight


            sHeader = GetReportXML("SubLineHeader", iHeaderHt)
            sRow = GetReportXML("SubLineDetail", iRowHt)


            'Check if there is enough space for just the header, if not get anout
            If iAvailable < iHeaderHt Then
                _bMoreToCome = True
                Exit Function
            Else

                stbReportXML.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                iSectionHeight += iHeaderHt
                iStartPageHeight += iHeaderHt
                iAvailable -= iHeaderHt

            End If
            With _typCashReceipt
                For Me._iSubLineCounter = _iSubLineCounter To .SubLines.Count - 1
                    'Check if there is enough space for the row
                    If iAvailable < iRowHt Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    Dim line As cls_FMS_CashReceiptSubLine = _typCashReceipt.SubLines(_iSubLineCounter)
                    stbReportXML.Append(sRow)

                    clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                    stbReportXML.Replace("%LineY1%", iStartPageHeight)

                    With line
                        stbReportXML.Replace("%InvoiceNo%", System.Web.HttpUtility.HtmlEncode(._InvoiceNo))
                        stbReportXML.Replace("%InvoiceDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(._InvoiceDate, "DATE_Short")))
                        stbReportXML.Replace("%DocTypeCode%", System.Web.HttpUtility.HtmlEncode(._DocTypeCode))
                        stbReportXML.Replace("%DocReference%", System.Web.HttpUtility.HtmlEncode(._DocReference))
                        stbReportXML.Replace("%DocumentDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(._DocumentDate, "DATE_Short")))

                        stbReportXML.Replace("%Amount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.Amount, Double), clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                        stbReportXML.Replace("%Discount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CType(.DiscountAmount, Double), clsFormat.FormatNumericValue("CASHRECEIPT_DISC_AMT", _typConnection, "Currency"))))
                        stbReportXML.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(.Notes))

                    End With


                    iSectionHeight += iRowHt
                    iStartPageHeight += iRowHt
                    iAvailable -= iRowHt


                    If _bMoreToCome Then
                        Exit For
                    End If

                Next
            End With

            If Not _bMoreToCome Then
                ' Completion lets the withholding-tax section start on this page if space remains.
                _bSubLinesComplete = True
                'Add the arrow + 2*linespace 
                iSectionHeight += 4
            End If


            sReturnText = stbReportXML.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnText
    End Function

    ''' <summary>
    ''' Pages the receipt's adjustments with the Adjustments templates, resuming from
    ''' _iAdjLineCounter and adding each emitted amount to _dAdjAmount. There is no empty-list check
    ''' here, so with no adjustments it still emits the header.
    ''' </summary>
    Private Function GetAdjLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        'Arrow always on last line of last page
        'iTotalHeight on last page total height is taken from the last footer height
        Dim sReturnText As String = ""
        Try

            Dim stbReportXML As New StringBuilder
            Dim sHeader As String = ""
            Dim sRow As String = ""
            Dim iHeaderHt As Integer
            Dim iRowHt As Integer
            Dim iStartPageHeight As Integer

            iStartPageHeight = _iCurrPageHeight


            sHeader = GetReportXML("AdjustmentsHeader", iHeaderHt)
            sRow = GetReportXML("AdjustmentsDetail", iRowHt)


            'Check if there is enough space for just the header, if not get anout
            If iAvailable < iHeaderHt Then
                _bMoreToCome = True
                Exit Function
            Else

                stbReportXML.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                iSectionHeight += iHeaderHt
                iStartPageHeight += iHeaderHt
                iAvailable -= iHeaderHt

            End If

            With _typCashReceipt
                For Me._iAdjLineCounter = _iAdjLineCounter To .Adjustments.Count - 1
                    'Check if there is enough space for the row
                    If iAvailable < iRowHt Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    Dim line As cls_PaymentAdjustments = _typCashReceipt.Adjustments(_iAdjLineCounter)
                    stbReportXML.Append(sRow)

                    clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                    stbReportXML.Replace("%LineY1%", iRowHt)

                    With line
                        stbReportXML.Replace("%AdjCode%", System.Web.HttpUtility.HtmlEncode(._AdjustmentTypeCode))
                        stbReportXML.Replace("%AdjDesc%", System.Web.HttpUtility.HtmlEncode(._AdjustmentTypeDesc))
                        stbReportXML.Replace("%Amount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(line.Amount, clsFormat.FormatNumericValue("CASHRECEIPT_ADJ_AMT", _typConnection, "Currency"))))
                        ' Each row is added once, on the page that shows it, so the total is not
                        ' counted twice across pages.
                        _dAdjAmount += line.Amount
                    End With


                    iSectionHeight += iRowHt
                    iStartPageHeight += iRowHt
                    iAvailable -= iRowHt


                    If _bMoreToCome Then
                        Exit For
                    End If

                Next
            End With

            If Not _bMoreToCome Then
                _bAdjComplete = True
                'Add the arrow + 2*linespace 
                iSectionHeight += 4
            End If


            sReturnText = stbReportXML.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnText
    End Function

    ''' <summary>
    ''' Pages the withholding-tax rows, filling the header with the form number and adding each
    ''' emitted row's amount to _dWTAmount, which the final footer prints as the total. Each row is
    ''' added once, on the page that shows it, so the sum is not doubled across pages.
    ''' </summary>
    Private Function GetWTLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        'Arrow always on last line of last page
        'iTotalHeight on last page total height is taken from the last footer height
        Dim sReturnText As String = ""
        Try

            Dim stbReportXML As New StringBuilder
            Dim sHeader As String = ""
            Dim sRow As String = ""
            Dim iHeaderHt As Integer
            Dim iRowHt As Integer
            Dim iStartPageHeight As Integer

            iStartPageHeight = _iCurrPageHeight


            sHeader = GetReportXML("WithholdingTaxHeader", iHeaderHt)
            sRow = GetReportXML("WithholdingTaxDetail", iRowHt)


            'Check if there is enough space for just the header, if not get anout
            If iAvailable < iHeaderHt Then
                _bMoreToCome = True
                Exit Function
            Else

                stbReportXML.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                ' The header repeats the form number on every page where this section continues.
                stbReportXML.Replace("%WTFormNo%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.WithholdingTaxForm.WTFormNumber))
                iSectionHeight += iHeaderHt
                iStartPageHeight += iHeaderHt
                iAvailable -= iHeaderHt

            End If

            With _typCashReceipt
                For Me._iWTLineCounter = _iWTLineCounter To .WithholdingTax.Count - 1
                    'Check if there is enough space for the row
                    If iAvailable < iRowHt Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    Dim line As cls_FMS_WithholdingTax = _typCashReceipt.WithholdingTax(_iWTLineCounter)
                    stbReportXML.Append(sRow)

                    clsCommonFunctions.SetXMLPosition(stbReportXML, "LineYPlus", iStartPageHeight, _typConnection)
                    stbReportXML.Replace("%LineY1%", iStartPageHeight)

                    With line
                        stbReportXML.Replace("%TaxCode%", System.Web.HttpUtility.HtmlEncode(._TaxCode))
                        stbReportXML.Replace("%TaxDesc%", System.Web.HttpUtility.HtmlEncode(._TaxDesc))
                        stbReportXML.Replace("%TaxRate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(line.TaxRate, clsFormat.FormatNumericValue("CASHRECEIPT_WT_PERC", _typConnection, "Currency"))))
                        stbReportXML.Replace("%PayAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(line.PaymentAmount, clsFormat.FormatNumericValue("CASHRECEIPT_LINE_AMT", _typConnection, "Currency"))))
                        stbReportXML.Replace("%WTAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(line.WTAmount, clsFormat.FormatNumericValue("CASHRECEIPT_WT_AMT", _typConnection, "Currency"))))
                        _dWTAmount += line.WTAmount

                    End With


                    iSectionHeight += iRowHt
                    iStartPageHeight += iRowHt
                    iAvailable -= iRowHt


                    If _bMoreToCome Then
                        Exit For
                    End If

                Next
            End With

            If Not _bMoreToCome Then
                _bWTComplete = True
                'Add the arrow + 2*linespace 
                iSectionHeight += 4
            End If


            sReturnText = stbReportXML.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnText
    End Function
    
    ''' <summary>
    ''' Looks up a template by name and returns its XML from TextField4, with the section height
    ''' from NumField1 and the page height from NumField2. An unknown name returns an empty string
    ''' and leaves both ByRef values as the caller had them.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String

        Dim sXML As String = ""

        Try
            Dim paramReport As cls_Param = _hstPrintFormats(sReportName)

            If paramReport IsNot Nothing Then
                sXML = paramReport.TextField4
                iSectionHeight = paramReport.NumField1
                iPageHeight = paramReport.NumField2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sXML

    End Function

    ''' <summary>
    ''' Set after the first Dispose so a second call does nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls


    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only references are dropped; the connection passed to the constructor is not touched.
        If Not Me.disposedValue Then
            Me._hstPrintFormats = Nothing
            Me._stbCurrentPage = Nothing
            Me._sPages = Nothing
            Me._typCashReceipt = Nothing
            Me._typDebtorAddress = Nothing
            Me._hstImages = Nothing
            Me._typCompanyInfo = Nothing
            Me._typDebtor = Nothing
        End If
        Me.disposedValue = True
    End Sub
 

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared in this class; the call follows the standard disposable
        ' pattern.
        GC.SuppressFinalize(Me)
    End Sub

End Class
