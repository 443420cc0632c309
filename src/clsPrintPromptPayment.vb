' Builds a prompt payment document as paged markup from template sections stored as parameters,
' then previews it, prints it or writes it to PDF. The constructor loads the templates and
' settings. PrintDocument then fills pages in a loop: the header first, then invoice lines,
' distribution lines, withholding tax lines and adjustment lines, and a footer last. Each section
' method places as many rows as fit and raises _bMoreToCome when the rest must go on the next
' page. Row counters and completion flags are kept in fields, so each new page resumes where the
' last one stopped. The shared methods wrap this for PDF output, single print or preview, and
' batch printing in chunks.
Option Explicit On

Imports System.Reflection
Imports System.Text
Imports Print_Preview
Imports ICS_Enums
Imports ManageParameters
Imports DBConnector

''' <summary>
''' Holds the layout state of one render, and PrintDocument reads and advances that state. For this
''' reason every shared method below creates a new instance for each payment.
''' </summary>
Public Class clsPrintPromptPayment
    Implements IDisposable

    ''' <summary>
    ''' Usable page height, in the same units as the section heights. 297 is only the starting
    ''' value: GetHeader replaces it when the DocumentHeader format gives a positive page height.
    ''' </summary>
    Private _decPageHeight As Decimal = 297
    ''' <summary>
    ''' Template sections keyed by the parameter Code, such as DocumentHeader or InvoiceLineDetail.
    ''' Each value is a cls_Param that GetReportXML reads.
    ''' </summary>
    Private _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Images gathered by clsPrinting.GetPrintingImages in PrintDocument and passed to the preview,
    ''' printer or PDF output.
    ''' </summary>
    Private _hstImages As New Hashtable

    ''' <summary>
    ''' Newest LastUpdated value among the format rows, kept so the constructor can test whether the
    ''' formats changed after they were loaded.
    ''' </summary>
    Private _dteLastUpdated As Date
    ''' <summary>
    ''' Language ID the formats were loaded under. The constructor reloads the formats when the
    ''' current language differs.
    ''' </summary>
    Private _lCurrentLanguageID As Object
    Private _typPaymentDefaults As clsDefaultValueVar
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Text of the page being built. It is replaced with a new builder at each page break, and
    ''' reused afterwards while page numbers are substituted.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    ''' <summary>
    ''' Finished pages in order. PrintDocument returns this array and empties it when an exception
    ''' occurs.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Count of pages started. Above zero, it tells the page loop that a page is already open and
    ''' must be stored before the next one begins.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Set by a section method when its rows do not fit. It keeps the page loop running, stops
    ''' later sections on the same page, and makes GetFooter pick the PageFooter template.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page. Each section method also uses it as the y origin
    ''' for its first fragment.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Next index into Lines. GetLines uses this field as its For variable, so the position
    ''' survives across pages and reaches Lines.Length once every row is placed.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Resume index into DistLines, used the same way by GetDistributionLines.
    ''' </summary>
    Private _iDistLineCounter As Integer
    ''' <summary>
    ''' Resume index into WithholdingTax, used the same way by GetWTLines.
    ''' </summary>
    Private _iWTLineCounter As Integer
    ''' <summary>
    ''' Resume index into Adjustments, used the same way by GetAdjLines.
    ''' </summary>
    Private _iAdjLineCounter As Integer
    ''' <summary>
    ''' Set when the withholding tax module is installed. GetHeader clears it for payments without
    ''' withholding tax, which drops the WT section and selects the plain DocumentFooter.
    ''' </summary>
    Private _bPrintWithholdingTax As Boolean
    ''' <summary>
    ''' Taken from the CRPAY_ADJUSTMENTS default. When true, the adjustments section and
    ''' %TotalAdjAmount% are printed.
    ''' </summary>
    Private _bPrintAdjustments As Boolean
    ''' <summary>
    ''' Completion flags, set only when a section's footer has been placed. PrintDocument then skips
    ''' that section on every later page.
    ''' </summary>
    Private _bLinesComplete As Boolean
    Private _bDistLinesComplete As Boolean
    Private _bWTComplete As Boolean
    Private _bAdjComplete As Boolean
    Private _typPromptPayment As New cls_FMS_PromptPayment
    Private _typCompanyInfo As New cls_CompanyInfo
    Private _typAddress As New cls_Address
    ''' <summary>
    ''' Running sums, added to as withholding tax and adjustment rows are placed. A footer shows the
    ''' sum reached when it is built, so the closing document footer carries the full total once all
    ''' rows are placed.
    ''' </summary>
    Private _dWTAmount As Double = 0
    Private _dAdjAmount As Double = 0


    Private _sReprint As String
    ''' <summary>
    ''' Translated label printed beside the cheque number in the header and footer. It is looked up
    ''' in the constructor.
    ''' </summary>
    Private _sChequeNo As String

    ''' <summary>
    ''' Lets PrintBatchPromptPayments reuse the images collected during PrintDocument when it sends
    ''' buffered pages itself.
    ''' </summary>
    Public ReadOnly Property Images As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Drops the references to formats, page text, payment, address, images and company info.
        ' The disposing argument is not consulted, and disposedValue makes any later call do
        ' nothing.
        If Not Me.disposedValue Then
            _hstPrintFormats = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _typPromptPayment = Nothing
            _typAddress = Nothing
            _hstImages = Nothing
            _typCompanyInfo = Nothing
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

#Region "Shared functions"

    ''' <Date>11/08/2021</Date>
    Public Shared Function PrintPromptPaymentToPDF(lPromptPaymentID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As clsConnectionVars, Optional typPromptPayment As cls_FMS_PromptPayment = Nothing) As Boolean
        ' Returns True only when PrintDocument produced at least one page. Any exception goes to
        ' the error handler and the result stays False.
        Dim bReturn As Boolean = False
        Try
            ' When the caller supplies no payment, it is loaded with its lines from the ID.
            If typPromptPayment Is Nothing Then
                typPromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection, True)
            End If
            Dim prnPrintPromptPayment As New clsPrintPromptPayment(typPromptPayment, typConnection)
            ' bPreview False with no printer settings and a non-empty path sends the pages to
            ' PrintToPDF. Folder and file name are joined exactly as given, so the folder must
            ' already end with a path separator.
            Dim sPages() As String = prnPrintPromptPayment.PrintDocument(False, Nothing, sPdfOutputFolder & sFilename)
            If sPages.Length > 0 Then
                bReturn = True
            End If
            prnPrintPromptPayment.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <param name="typPromptPayment">Optional Param when IDs are provided. Assumes lines are populated also.</param>
    ''' -----------------------------------------------------------------------------
    ''' <Date>12/07/2021</Date>
    Public Shared Sub PrintPromptPayment(lPromptPaymentID As Long, typConnection As clsConnectionVars, Optional typPromptPayment As cls_FMS_PromptPayment = Nothing, Optional pstPrinterSettings As Printing.PrinterSettings = Nothing)
        ' Errors in loading, building or printing are reported through the connection's handler,
        ' not thrown to the caller.
        Try
            If typPromptPayment Is Nothing Then
                typPromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection, True)
            End If
            Dim prnPrintPromptPayment As New clsPrintPromptPayment(typPromptPayment, typConnection)
            ' With printer settings, the pages go straight to that printer. Without them, the
            ' document opens in preview mode instead.
            If pstPrinterSettings IsNot Nothing Then
                prnPrintPromptPayment.PrintDocument(False, pstPrinterSettings, "")
            Else
                prnPrintPromptPayment.PrintDocument(True, Nothing, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <Date>12/07/2021</Date>
    ''' <Date>12/08/2021</Date>
    Public Shared Sub PrintBatchPromptPayments(dicPromptPaymentIDs As Dictionary(Of Long, String), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars)

        ' Renders each payment on its own, then sends the pages to the printer in jobs of roughly
        ' MaxPagePerPrintJob pages, updating the progress bar and label after each payment.
        Try
            Dim hstImages As New Hashtable
            ' One set of printer settings, filled by the print dialog, is shared by every job in
            ' the batch.
            Dim pstPrinterSettings As New Printing.PrinterSettings

            ' This preview object is used only to show the dialog and to send the jobs. Each
            ' payment's own PrintDocument call creates its own.
            Dim prnPreview As New Print_Preview.PrintPreview(False)
            Dim iPageCount As Integer = 0
            Dim iCount As Integer
            Dim iIndex As Integer
            Dim sReturnPages() As String
            Dim typDefaults As New clsDefaultValueVar(typConnection, "PRINTING")
            ' Nothing is rendered or printed unless the user confirms the dialog.
            If prnPreview.ShowPrintDialog(pstPrinterSettings) = Windows.Forms.DialogResult.OK Then
                Dim typInvoice As cls_FMS_PromptPayment
                Dim sPages() As String
                Dim iNumPagesPerPrintJob As Integer
                ' Val turns a missing or non-numeric value into 0, and the next line turns 0 into
                ' 10 pages per job.
                iNumPagesPerPrintJob = CInt(Val(typDefaults.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                If iNumPagesPerPrintJob = 0 Then iNumPagesPerPrintJob = 10

                ' Empty buffer (upper bound -1) that collects pages across payments until a job is
                ' sent.
                ReDim sReturnPages(-1)
                Dim iNumPageCount As Integer = 0

                prgProgress.Value = 0
                prgProgress.Maximum = dicPromptPaymentIDs.Count
                prgProgress.Visible = True
                lblProgress.Visible = True
                lblProgress.Text = "0 / " & dicPromptPaymentIDs.Count

                ' Only the dictionary keys are read. Each key is a payment ID, and its payment is
                ' loaded fresh with lines on every pass.
                For Each lPromptPaymentID As Long In dicPromptPaymentIDs.Keys
                    'Can this list get long? We go PI by PI and print each page, adding to a collection of pages. When the number of pages = number specified in the param or is reached, we print the current page collection and clear the collection.

                    typInvoice = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection, True)

                    Dim prnPrintPI As New clsPrintPromptPayment(typInvoice, typConnection)
                    ' No preview flag, printer settings or PDF path is given, so PrintDocument
                    ' here only builds and returns the pages.
                    sPages = prnPrintPI.PrintDocument(False, Nothing, "")
                    ' Each payment's image table replaces the previous one, so a job is sent with
                    ' the images of the last payment added to the buffer.
                    hstImages = prnPrintPI.Images
                    iNumPageCount += 1

                    'need to add lines to sReturn from sPages. (this way one page per PWK. If multiple pages on a PO then an extra page wont matter.)
                    iCount = sReturnPages.Length
                    ' Grows the buffer by this payment's page count and copies the new pages after
                    ' the existing ones. With 3 pages buffered and 2 new, the array grows to 5 and
                    ' the new pages land at indexes 3 and 4.
                    ReDim Preserve sReturnPages(sReturnPages.Length + sPages.Length - 1)
                    For iIndex = 0 To sPages.Length - 1
                        sReturnPages(iCount + iIndex) = sPages(iIndex)
                    Next

                    ' A payment's pages are never split across jobs, so a job can exceed the
                    ' limit. With a limit of 10 and 3 pages per payment, the fourth payment brings
                    ' the buffer to 12, and all 12 go out as one job.
                    If sReturnPages.Length >= iNumPagesPerPrintJob Then
                        'Print the pages. wait for it to be done, then increase page count and clear pages
                        prnPreview.PrintToPrinter(sReturnPages, Nothing, pstPrinterSettings, hstImages)
                        ReDim sReturnPages(-1)
                    End If
                    prgProgress.Increment(1)
                    ' Counts payments processed, matching the dictionary count shown in the label.
                    iPageCount += 1
                    lblProgress.Text = iPageCount & " / " & dicPromptPaymentIDs.Count
                    ' Lets the progress bar and label repaint during the loop.
                    System.Windows.Forms.Application.DoEvents()

                Next
                prgProgress.Value = prgProgress.Maximum

                ' Sends whatever remains below the limit once all payments are done. This last job
                ' passes the application object, which the in-loop jobs do not.
                If sReturnPages.Length > 0 Then
                    'Print the Remaning pages
                    prnPreview.PrintToPrinter(sReturnPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, hstImages)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populate hashtable with xml and last updated date from parameters
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <Date>11/08/2021</Date>
    Private Function LoadFormats(sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long) As Hashtable
        ' Returns an empty table when no rows are found or an error occurs. GetReportXML then
        ' finds no sections and every template comes back empty.
        Dim hsFormats As New Hashtable
        Try
            ' Get the list of parameters
            Dim setParams As DataSet = _typConnection.prmParameters.GetParamDataset(sParamName, True, False)

            ' Three outcomes: Error reports the connector's exception, and False means rows exist.
            ' True (empty) leaves the table empty and the date unchanged.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(setParams)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    hsFormats = New Hashtable

                    Dim iLoop As Integer
                    Dim typParam As cls_Param

                    For iLoop = 0 To setParams.Tables(0).Rows.Count - 1
                        typParam = _typConnection.prmParameters.PopulateParam(setParams, iLoop)
                        ' Keyed by the row's Code, so a later row with the same Code overwrites an
                        ' earlier one.
                        hsFormats(setParams.Tables(0).Rows(iLoop).Item("Code")) = typParam
                    Next

                    ' Sorting descending puts the newest LastUpdated first. That value is what the
                    ' constructor later compares against to detect changed formats.
                    Dim dvwLastUpdated As DataView = New DataView(setParams.Tables(0))
                    dvwLastUpdated.Sort = "LastUpdated DESC"

                    dteLastUpdated = CDate(dvwLastUpdated(0)("LastUpdated"))
            End Select
            ' Recorded even when no rows were found, so the constructor's language check compares
            ' against the language this load ran under.
            lCurrentLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return hsFormats
    End Function

#Region " Printing Functions "

#Region " Constructor / Properties / Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <Date>11/08/2021</Date>
    Public Sub New(typPromptPayment As cls_FMS_PromptPayment, typConnection As clsConnectionVars)

        Try
            _typConnection = typConnection
            _typPromptPayment = typPromptPayment

            ' Company details are read once here, and GetHeader reuses them for the header text
            ' that goes on every page.
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' Loads the formats when none are held or the language has changed. Otherwise the
            ' formats are reloaded only if their parameters changed after _dteLastUpdated.
            If _hstPrintFormats Is Nothing Or (_lCurrentLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID) Then
                'Not printed anything so far or just language has changed
                _hstPrintFormats = LoadFormats("PROMPT_PAYMENT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                ' The Reprint and Cheque No translations are fetched only in this branch,
                ' alongside the first load of the formats.
                _sReprint = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Reprint", SearchParam_SortByTypes.Description)
                _sChequeNo = _typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Cheque No", SearchParam_SortByTypes.Description)

            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PROMPT_PAYMENT_PRINT_FORMAT", typConnection) Then
                    'Params changed, better reload
                    _hstPrintFormats = LoadFormats("PROMPT_PAYMENT_PRINT_FORMAT", _dteLastUpdated, _lCurrentLanguageID)
                End If
            End If

            ' Withholding tax printing starts enabled whenever the module is installed. GetHeader
            ' may switch it off for the current payment.
            If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, typConnection, False) Then
                _bPrintWithholdingTax = True
            End If

            'get the default
            If _typPaymentDefaults Is Nothing Then _typPaymentDefaults = New clsDefaultValueVar(typConnection, "CREDITOR_PAYMENT")

            ' Compares the CRPAY_ADJUSTMENTS default with the system's Yes value. Any other value
            ' leaves adjustments off.
            _bPrintAdjustments = _typPaymentDefaults.GetValue_DefaultValue("CRPAY_ADJUSTMENTS") = clsYesNoVar.Yes(typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the variables and returns a printable document
    ''' </summary>
    Public Function PrintDocument(bPreview As Boolean, Optional pstPrinterSettings As Printing.PrinterSettings = Nothing, Optional sPDFPath As String = "") As String()
        ' Lays out all pages, substitutes page numbers, collects images, and sends the result to
        ' preview, printer or PDF as chosen. The page array is returned in every case, and it is
        ' empty after an exception.
        Try
            Dim sDocumentHeader As String = ""
            Dim iReturnHeight As Integer
            Dim iFooterHeight As Integer

            _bLinesComplete = False
            _bDistLinesComplete = False
            _bWTComplete = False

            'Start the first page
            ReDim _sPages(-1)
            ' GetHeader must run before GetFooter and before the loop. It can change
            ' _decPageHeight, and it can clear _bPrintWithholdingTax, which decides whether
            ' DocumentFooter_WT or DocumentFooter is measured next.
            sDocumentHeader = GetHeader(iReturnHeight)
            ' Called here only for its height. _bMoreToCome is false at this point, so a document
            ' footer's height is the reserve kept free on every page.
            GetFooter(iFooterHeight)

            _bMoreToCome = True

            ' Each pass builds one page. A pass leaves _bMoreToCome true only when some section
            ' ran out of space. Once the sections are done, the footer appended at the end of the
            ' pass is chosen by _bMoreToCome: PageFooter on continuing pages, a document footer on
            ' the last.
            While _bMoreToCome
                _bMoreToCome = False 'Assume no more to come. set true if section will not fit on page

                ' From the second pass on, the page built in the previous pass is stored, and a
                ' fresh page starts at height zero.
                If _iPageNumber > 0 Then
                    'End the current page
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

                    'Start new page
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                'Add header to page
                _iPageNumber += 1
                ' The same header text, built once before the loop, is repeated on every page.
                _stbCurrentPage.Append(sDocumentHeader)
                _iCurrPageHeight += iReturnHeight

                'Add lines if possible
                Dim iLinesHeight As Integer = 0
                If Not _bLinesComplete Then
                    ' The space offered is the page height, less the height already used, less the
                    ' footer reserve. With a page height of 297, a header of 60 and a footer of
                    ' 40, GetLines is offered 197.
                    _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLinesHeight))
                    _iCurrPageHeight += iLinesHeight
                    iLinesHeight = 0
                End If

                ' A section is tried only when no earlier section overflowed on this page. This
                ' keeps sections in order and pushes everything after an overflowing section to
                ' the next page.
                If Not _bMoreToCome And Not _bDistLinesComplete Then
                    _stbCurrentPage.Append(GetDistributionLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLinesHeight))
                    _iCurrPageHeight += iLinesHeight
                    iLinesHeight = 0
                End If

                ' The WT section depends on both the installed module and the payment itself,
                ' since GetHeader clears the flag for payments without withholding tax.
                If _bPrintWithholdingTax And Not _bMoreToCome And Not _bWTComplete Then
                    _stbCurrentPage.Append(GetWTLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLinesHeight))
                    _iCurrPageHeight += iLinesHeight
                    iLinesHeight = 0
                End If

                ' Adjustments come last. They are skipped entirely when CRPAY_ADJUSTMENTS is not
                ' Yes.
                If _bPrintAdjustments And Not _bMoreToCome And Not _bAdjComplete Then
                    _stbCurrentPage.Append(GetAdjLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iLinesHeight))
                    _iCurrPageHeight += iLinesHeight
                    iLinesHeight = 0
                End If

                'End page with footer
                _stbCurrentPage.Append(GetFooter(iFooterHeight))
            End While

            'Add the last page
            ReDim Preserve _sPages(_sPages.Length)
            ' The final page is stored here. Inside the loop a page is stored only at the top of
            ' the next pass, and no further pass runs once _bMoreToCome stays false.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'Replace the page numbers for all the pages
            Dim iLoop As Integer
            ' Page numbers are filled in only now because the total is unknown until layout ends.
            ' With three pages, page 2 gets 2 for %PageNo% and 3 for %NumPages%.
            For iLoop = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iLoop))
                _stbCurrentPage.Replace("%PageNo%", CStr(iLoop + 1))
                _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
                _sPages(iLoop) = _stbCurrentPage.ToString
            Next

            ' After the loop above, _stbCurrentPage holds the text of the last page, and that is
            ' the text passed here for image collection.
            clsPrinting.GetPrintingImages(_stbCurrentPage.ToString, _hstImages, _typConnection)

            Dim prnPreview As New Print_Preview.PrintPreview(False)
            ' SuppressErrors is set on the PrintPreview type rather than on this instance, and
            ' nothing here sets it back.
            If _typConnection.chlHandler.SuppressMessages Then
                'suppress errors if we are running a batch process
                PrintPreview.SuppressErrors = True
            End If

            If bPreview Then
                ' Super users get the preview in editing mode.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then prnPreview.EditingMode = True
                prnPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else

                ' A PDF path takes precedence over printer settings. With neither, nothing is
                ' output and the pages are only returned, which the batch printer relies on.
                If sPDFPath <> "" Then
                    prnPreview.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                ElseIf pstPrinterSettings IsNot Nothing Then
                    prnPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                End If

            End If

            ' When messages are suppressed, an exception recorded by PrintPreview is passed to the
            ' application's handler here.
            If _typConnection.chlHandler.SuppressMessages And PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An empty array tells callers such as PrintPromptPaymentToPDF that nothing was
            ' produced.
            ReDim _sPages(-1)
        End Try

        Return _sPages

    End Function

#End Region

#Region " Section Print Functions "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Header Section. Return page header xml and populate variables relating to the
    ''' main document.
    ''' </summary>
    ''' <param name="iSectionHeight">Return value for the height of the returned xml.</param>
    ''' <returns>A string containing all the XML</returns>
    ''' -----------------------------------------------------------------------------
    ''' <Date>11/08/2021</Date>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        ' Returns the filled DocumentHeader markup, with its height given back through
        ' iSectionHeight. After an exception it returns an empty string.
        Dim sReturn As String = ""
        Try

            Dim sbHeader As New StringBuilder
            Dim sAddress As String = ""
            Dim sPayeeAddress As String = ""
            Dim sPaymentType As String = ""
            Dim iPageHeight As Integer = 0
            ' iPageHeight stays 0 when the format has no page height, and the current page height
            ' is then kept.
            sbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
            If iPageHeight > 0 Then _decPageHeight = iPageHeight

            sAddress = clsAddress.GetAddressPrintFormat(_typCompanyInfo.PostalAddress, _typConnection)
            With _typPromptPayment
                ' The payee address is looked up by AddressID, then formatted the same way as the
                ' company's postal address.
                clsAddress.GetAddress(_typConnection, .AddressID, .Address)
                sPayeeAddress = clsAddress.GetAddressPrintFormat(.Address, _typConnection)
                sPaymentType = _typConnection.prmParameters.GetParamClass("PAYMENT_TYPE", .PaymentMethodID).Description
            End With

            'Company Details
            sbHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            ' Every value is HTML-encoded before insertion, so characters such as & or < in names,
            ' addresses or notes cannot break the template markup.
            sbHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sAddress))
            sbHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            sbHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            sbHeader.Replace("%WebAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            sbHeader.Replace("%EmailAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            sbHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            sbHeader.Replace("%CompanyBranch%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))

            With _typPromptPayment

                'Header Details
                sbHeader.Replace("%PayeeName%", System.Web.HttpUtility.HtmlEncode(.PayeeName))
                sbHeader.Replace("%PaymentAddress%", System.Web.HttpUtility.HtmlEncode(sPayeeAddress))
                sbHeader.Replace("%PromptPaymentNo%", System.Web.HttpUtility.HtmlEncode(.PaymentNo))
                sbHeader.Replace("%PaymentDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.PaymentDate, "DATE_Short")))
                sbHeader.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.PaymentRef))
                sbHeader.Replace("%PaymentMethod%", System.Web.HttpUtility.HtmlEncode(sPaymentType))


                'Replace chequeno. Only displayed if payment type is 'cheque (manual)
                Dim ePaymentTypeID As ePaymentType = clsPaymentTypeVar.GetEnumValue(.PaymentMethodID, _typConnection)
                ' The cheque label and number appear only for manual cheque payments. Other
                ' payment types replace the tokens with empty text so the raw placeholders do not
                ' print.
                If ePaymentTypeID = ePaymentType.Cheque_Manual Then
                    Dim typCheque As cls_ChequeRegister = clsCheque.GetCheque(.ChequeID, _typConnection)
                    sbHeader.Replace("%ChequeDesc%", System.Web.HttpUtility.HtmlEncode(_sChequeNo))
                    sbHeader.Replace("%ChequeNo%", System.Web.HttpUtility.HtmlEncode(typCheque.ChequeNo))
                Else
                    sbHeader.Replace("%ChequeDesc%", System.Web.HttpUtility.HtmlEncode(""))
                    sbHeader.Replace("%ChequeNo%", System.Web.HttpUtility.HtmlEncode(""))
                End If

                'Totals box
                sbHeader.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_TOTAL_AMOUNT", _typConnection, "Currency"))))

                'Payee Details
                If ._IsWithholdingTax Then
                    sbHeader.Replace("%WTFormNo%", System.Web.HttpUtility.HtmlEncode(.WithholdingTaxForm.WTFormNumber))
                    sbHeader.Replace("%PayeeTaxID%", System.Web.HttpUtility.HtmlEncode(.WithholdingTaxForm.TaxID))
                    sbHeader.Replace("%PayeeCompBranch%", System.Web.HttpUtility.HtmlEncode(.WithholdingTaxForm.CompBranch))
                Else  '	Payee Details
                    ' For a payment without withholding tax, the payee tax fields are blanked.
                    ' _bPrintWithholdingTax is also cleared for the whole document, which removes
                    ' the WT section and selects DocumentFooter.
                    sbHeader.Replace("%WTFormNo%", System.Web.HttpUtility.HtmlEncode(""))
                    sbHeader.Replace("%PayeeTaxID%", System.Web.HttpUtility.HtmlEncode(""))
                    sbHeader.Replace("%PayeeCompBranch%", System.Web.HttpUtility.HtmlEncode(""))
                    _bPrintWithholdingTax = False
                End If

            End With
            sReturn = sbHeader.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Footer Section. Return page footer xml and populate variables relating to the
    ''' main document.
    ''' </summary>
    ''' <param name="iSectionHeight">Return value for the height of the returned xml.</param>
    ''' <returns>A string containing all the XML</returns>
    ''' -----------------------------------------------------------------------------
    ''' <Date>11/08/2021</Date>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        ' Builds the footer for the current page. PrintDocument calls it once before layout, just
        ' to measure the height, and again at the end of every page.
        Dim sReturn As String = ""
        Try


            Dim sbFooter As New StringBuilder

            ' Template choice: PageFooter while more pages follow. Otherwise it is
            ' DocumentFooter_WT when withholding tax is printed, else DocumentFooter.
            If _bMoreToCome Then
                sbFooter.Append(GetReportXML("PageFooter", iSectionHeight))
            ElseIf _bPrintWithholdingTax Then
                sbFooter.Append(GetReportXML("DocumentFooter_WT", iSectionHeight))
            Else
                sbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            'Replace values
            Dim sAmount As String = ""

            With _typPromptPayment
                ' The payment type, bank account, bank and cheque are looked up on every call, so
                ' each page's footer queries them again.
                Dim typPayType As cls_Param = clsParamVar.GetClass(_typConnection, "PAYMENT_TYPE", ReturnTypes.ID, .PaymentMethodID, False)

                ' The bank name comes from the FMS_BANK parameter matching the account's BankID.
                Dim typBankAccount As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(.BankAccountID, _typConnection)
                Dim typBank As cls_Param = clsParamVar.GetClass(_typConnection, "FMS_BANK", ReturnTypes.ID, typBankAccount.BankID, False)
                Dim typCheque As cls_ChequeRegister = clsCheque.GetCheque(.ChequeID, _typConnection)

                sbFooter.Replace("%PaymentRef%", System.Web.HttpUtility.HtmlEncode(.PaymentRef))
                sbFooter.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(.Notes))

                If _bPrintWithholdingTax Then

                    ' Shows the withholding tax total reached so far. On the final page every WT
                    ' row has already been added by GetWTLines.
                    sbFooter.Replace("%TotalWTAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_dWTAmount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_WT_AMT", _typConnection, "Currency"))))
                End If

                If _bPrintAdjustments Then
                    sbFooter.Replace("%TotalAdjAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_dAdjAmount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_ADJ_AMT", _typConnection, "Currency"))))
                End If

                sbFooter.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("PROMPT_PAYMENT_TOTAL_AMOUNT", _typConnection, "Currency"))))
                ' The amount is converted to Decimal before being written out in words for
                ' %TotalAmountWords%.
                sAmount = clsNumberInWords.Words_Money(CDec(.Amount), _typConnection, False)
                sbFooter.Replace("%TotalAmountWords%", System.Web.HttpUtility.HtmlEncode(sAmount))

                'Bank details - these are printed as shown
                sbFooter.Replace("%PaymentMethod%", System.Web.HttpUtility.HtmlEncode(typPayType.Description))
                sbFooter.Replace("%BankName%", System.Web.HttpUtility.HtmlEncode(typBank.Description))
                ' Compared with the credit card type ID from clsPayment.PaymentTypeVar. Any other
                ' payment type prints the account's BSB number as the branch.
                If typPayType.ID = clsPayment.PaymentTypeVar(_typConnection).lPaymentTypeID_CreditCard Then
                    'If credit card payment, leave the branch blank
                    sbFooter.Replace("%Branch%", System.Web.HttpUtility.HtmlEncode(""))
                Else
                    sbFooter.Replace("%Branch%", System.Web.HttpUtility.HtmlEncode(typBankAccount.BSBNo))
                End If

                sbFooter.Replace("%AccountNo%", System.Web.HttpUtility.HtmlEncode(typBankAccount.AccountNo))
                sbFooter.Replace("%AccountName%", System.Web.HttpUtility.HtmlEncode(typBankAccount.AccountName))

                ' A ChequeID of 0 means no cheque, so the label and number are blanked. Otherwise
                ' the translated label and the register's cheque number are shown.
                If .ChequeID = 0 Then
                    sbFooter.Replace("%ChequeLabel%", System.Web.HttpUtility.HtmlEncode(""))
                    sbFooter.Replace("%ChequeNo%", System.Web.HttpUtility.HtmlEncode(""))
                Else
                    sbFooter.Replace("%ChequeLabel%", System.Web.HttpUtility.HtmlEncode(_sChequeNo))
                    sbFooter.Replace("%ChequeNo%", System.Web.HttpUtility.HtmlEncode(typCheque.ChequeNo))
                End If

            End With

            sReturn = sbFooter.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create the lines section in a return string and populate variables related to 
    ''' the lines. 
    ''' </summary>
    ''' <param name="iAvailable">Space available to print these lines</param>
    ''' <param name="iSectionHeight">How much space the returned lines will take</param>
    ''' <returns>A string containing the xml of how many lines will fit in the space
    ''' passed in.</returns>
    ''' <remarks>
    ''' Will add a header and footer for 1+ lines
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    ''' <Date>11/08/2021</Date>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        ' Appends as many invoice lines as fit in iAvailable, starting at _iLineCounter, and adds
        ' the height used to iSectionHeight. PrintDocument calls it again on the next page with
        ' whatever rows remain.
        Dim sReturn As String = ""
        Try
            Dim sbReturn As New StringBuilder
            Dim iHeaderHeight As Integer
            Dim iDetailHeight As Integer
            Dim iFooterHeight As Integer

            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""

            Dim iY As Integer
            Dim typCurrentLine As New cls_Param

            ' With no lines, the section is marked done and adds no markup or height.
            If _typPromptPayment.Lines.Length = 0 Then
                _bLinesComplete = True
                Return sReturn
            End If

            ' Rows are placed at absolute page positions, starting just below the height already
            ' used.
            iY = _iCurrPageHeight

            sLineHeader = GetReportXML("InvoiceLineHeader", iHeaderHeight)
            sLineDetail = GetReportXML("InvoiceLineDetail", iDetailHeight)
            sLineFooter = GetReportXML("InvoiceLineFooter", iFooterHeight)

            'Check if header and footer will fit
            If iAvailable < iHeaderHeight Then
                ' Only the header height is compared. If even that does not fit, nothing is added
                ' and the section begins again on the next page.
                _bMoreToCome = True
                Return sReturn
            End If

            'Add Header
            sbReturn.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
            iSectionHeight += iHeaderHeight
            iY += iHeaderHeight
            iAvailable -= iHeaderHeight

            ' Starting from the field's current value makes a continued section resume at the
            ' first unplaced row. An early Exit For leaves the counter on the row that did not
            ' fit.
            For _iLineCounter = _iLineCounter To _typPromptPayment.Lines.Length - 1
                'Check if line detail and footer will fit

                If iAvailable < iDetailHeight Then
                    ' Example: 197 available, a header of 10 and rows 8 high. After the header 187
                    ' remain, so 23 rows fit (184) and 3 are left; the 24th row then sets
                    ' _bMoreToCome.
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.Lines(_iLineCounter)
                    ' The tax parameter is fetched only when the category differs from the
                    ' previous row's, so consecutive lines in one category share one lookup.
                    If .BASCategoryID <> typCurrentLine.ID Then
                        ' With withholding tax installed, the code comes from the TAX parameter
                        ' list, otherwise from BAS_CATEGORY.
                        If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, _typConnection, False) Then
                            typCurrentLine = _typConnection.prmParameters.GetParamClass("TAX", .BASCategoryID)
                        Else
                            typCurrentLine = _typConnection.prmParameters.GetParamClass("BAS_CATEGORY", .BASCategoryID)
                        End If
                    End If

                    sbReturn.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                    ' Replace runs over the whole builder, but earlier rows already had their
                    ' tokens replaced, so only the row just appended changes.
                    sbReturn.Replace("%LineY1%", CStr(iY))

                    sbReturn.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Reference))
                    sbReturn.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(.Description))
                    sbReturn.Replace("%InvoiceDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(.InvoiceDate, "DATE_Short")))
                    sbReturn.Replace("%TaxCode%", System.Web.HttpUtility.HtmlEncode(typCurrentLine.Code))
                    ' Net is the line amount less GST. An amount of 110 with GST of 10 prints 100,
                    ' 10 and 110 in the configured currency format.
                    sbReturn.Replace("%NetAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount - CDbl(.GSTAmount), clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))
                    sbReturn.Replace("%TaxAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(.GSTAmount), clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))
                    sbReturn.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))

                End With

                iSectionHeight += iDetailHeight
                iY += iDetailHeight
                iAvailable -= iDetailHeight
                'Line fits

                If _bMoreToCome Then
                    Exit For
                End If

            Next

            'If there are more lines to come, then we need to break to the next page.
            'Otherwise, get the footer to close off the lines section

            If Not _bMoreToCome Then
                ' The footer and completion flag follow only the last row. A split section shows
                ' its header again on the next page but gets no footer until it ends.
                sbReturn.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                iSectionHeight += iFooterHeight
                iY += iFooterHeight
                iAvailable -= iFooterHeight
                _bLinesComplete = True
                ' Four extra units are added after a finished section as spacing before the next
                ' one.
                iSectionHeight += 4
            End If

            sReturn = sbReturn.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


    ''' <Date>4/06/2022</Date>
    Private Function GetDistributionLines(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        ' Follows the same paging pattern as GetLines, for the payment's distribution lines,
        ' resuming at _iDistLineCounter.
        Dim sReturn As String = ""
        Try
            Dim sbReturn As New StringBuilder
            Dim iHeaderHeight As Integer
            Dim iDetailHeight As Integer
            Dim iFooterHeight As Integer

            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""

            Dim iY As Integer
            Dim typCurrentLocation As New cls_FMS_GL_Location
            Dim typCurrentAccount As New cls_FMS_GL_Account
            Dim typCurrentGLAccount As New cls_FMS_Account

            ' With no distribution lines, the section is marked complete and the jump skips all
            ' markup.
            If _typPromptPayment.DistLines.Count = 0 Then
                _bDistLinesComplete = True
                GoTo GetReturn
            End If

            iY = _iCurrPageHeight

            sLineHeader = GetReportXML("DistLineHeader", iHeaderHeight)
            sLineDetail = GetReportXML("DistLineDetail", iDetailHeight)
            sLineFooter = GetReportXML("DistLineFooter", iFooterHeight)

            'Check if header and footer will fit
            If iAvailable < iHeaderHeight Then
                _bMoreToCome = True
                GoTo GetReturn
            End If

            'Add Header
            sbReturn.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
            iSectionHeight += iHeaderHeight
            iY += iHeaderHeight
            iAvailable -= iHeaderHeight

            For _iDistLineCounter = _iDistLineCounter To _typPromptPayment.DistLines.Count - 1
                'Check if line detail and footer will fit

                If iAvailable < iDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.DistLines(_iDistLineCounter)
                    'Populate current line variables
                    If typCurrentLocation.ID <> .GL_LocationID Then
                        ' The location and account records are reloaded only when the ID changes
                        ' from the previous row, so runs of the same ID reuse the loaded record.
                        typCurrentLocation = clsGL_Location.GetFMS_GL_Location(.GL_LocationID, _typConnection)
                    End If

                    If typCurrentAccount.ID <> .GL_AccountID Then
                        typCurrentAccount = clsGL_AccountFunction.GetFMS_GL_Account(.GL_AccountID, _typConnection)
                        ' The account name comes from a query filtered on the AccountID held in
                        ' the GL account record just loaded.
                        typCurrentGLAccount = clsAccount.GetFMS_Account(" WHERE ID = " & CStr(typCurrentAccount.AccountID), _typConnection)
                    End If

                    'Extract current line
                    sbReturn.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                    sbReturn.Replace("%LineY1%", CStr(iY))

                    'Fill in cells
                    sbReturn.Replace("%GLLocation%", System.Web.HttpUtility.HtmlEncode(typCurrentLocation.Code))
                    sbReturn.Replace("%AccountNo%", System.Web.HttpUtility.HtmlEncode(typCurrentAccount.GL_AccountNo))
                    sbReturn.Replace("%AccountName%", System.Web.HttpUtility.HtmlEncode(typCurrentGLAccount.AccountName))
                    sbReturn.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(.Description))
                    sbReturn.Replace("%Amount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("CREDITOR_PAYMENT_LINE_AMT", _typConnection, "Currency"))))

                End With

                iSectionHeight += iDetailHeight
                iY += iDetailHeight
                iAvailable -= iDetailHeight
                'Line fits

                If _bMoreToCome Then
                    Exit For
                End If

            Next

            'If there are more lines to come, then we need to break to the next page.
            'Otherwise, get the footer to close off the lines section

            If Not _bMoreToCome Then
                sbReturn.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                iSectionHeight += iFooterHeight
                iY += iFooterHeight
                iAvailable -= iFooterHeight
                _bDistLinesComplete = True
                iSectionHeight += 4
            End If

            sReturn = sbReturn.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
' Jumps to this label land after Return sReturn, so the function ends with its implicit return
' value, Nothing. StringBuilder.Append adds that as no text.
GetReturn:
    End Function

    ''' <Date>09/09/2021</Date>
    Private Function GetAdjLines(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        ' Places adjustment rows from _iAdjLineCounter onward and adds each amount to _dAdjAmount
        ' for the footer total.
        Dim sReturn As String = ""
        Try
            Dim sbReturn As New StringBuilder
            Dim iHeaderHeight As Integer
            Dim iDetailHeight As Integer
            Dim iFooterHeight As Integer

            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""

            ' There is no empty-list check, so with no adjustments the header and footer are still
            ' printed with no rows between them.
            Dim iY As Integer = _iCurrPageHeight

            sLineHeader = GetReportXML("AdjustmentsHeader", iHeaderHeight)
            sLineDetail = GetReportXML("AdjustmentsDetail", iDetailHeight)
            sLineFooter = GetReportXML("AdjustmentsFooter", iFooterHeight)

            'Check if header and footer will fit
            If iAvailable < iHeaderHeight Then
                ' When the header does not fit, the jump to GetReturn returns the empty string and
                ' the whole section waits for the next page.
                _bMoreToCome = True
                GoTo GetReturn
            End If

            'Add Header
            sbReturn.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
            iSectionHeight += iHeaderHeight
            iY += iHeaderHeight
            iAvailable -= iHeaderHeight

            For _iAdjLineCounter = _iAdjLineCounter To _typPromptPayment.Adjustments.Count - 1
                'Check if line detail and footer will fit

                If iAvailable < iDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.Adjustments.Item(_iAdjLineCounter)
                    'Extract current line
                    sbReturn.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                    sbReturn.Replace("%LineY1%", CStr(iY))

                    sbReturn.Replace("%AdjCode%", System.Web.HttpUtility.HtmlEncode(._AdjustmentTypeCode))
                    sbReturn.Replace("%AdjDesc%", System.Web.HttpUtility.HtmlEncode(._AdjustmentTypeDesc))
                    sbReturn.Replace("%Amount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.Amount, clsFormat.FormatNumericValue("PromptPayment_ADJ_AMT", _typConnection, "Currency"))))

                    ' Summed only as rows are placed. Because the counter moves past each placed
                    ' row, each adjustment is counted once even when the section spans pages.
                    _dAdjAmount += .Amount

                End With

                iSectionHeight += iDetailHeight
                iY += iDetailHeight
                iAvailable -= iDetailHeight
                'Line fits

                If _bMoreToCome Then
                    Exit For
                End If

            Next

            'If there are more lines to come, then we need to break to the next page.
            'Otherwise, get the footer to close off the lines section

            If Not _bMoreToCome Then
                sbReturn.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                iSectionHeight += iFooterHeight
                iY += iFooterHeight
                iAvailable -= iFooterHeight
                _bAdjComplete = True
                iSectionHeight += 4
            End If

            sReturn = sbReturn.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GetReturn:
        Return sReturn
    End Function

    ''' <Date>09/09/2021</Date>
    Private Function GetWTLines(iAvailable As Integer, ByRef iSectionHeight As Integer) As String

        ' Places withholding tax rows, adds their WTAmount to _dWTAmount, and fills the WT form
        ' number into the section header.
        Dim sReturn As String = ""
        Try
            Dim sbReturn As New StringBuilder
            Dim iHeaderHeight As Integer
            Dim iDetailHeight As Integer
            Dim iFooterHeight As Integer

            Dim sLineHeader As String = ""
            Dim sLineDetail As String = ""
            Dim sLineFooter As String = ""

            Dim iY As Integer = _iCurrPageHeight

            sLineHeader = GetReportXML("WithholdingTaxHeader", iHeaderHeight)
            sLineDetail = GetReportXML("WithholdingTaxDetail", iDetailHeight)
            sLineFooter = GetReportXML("WithholdingTaxFooter", iFooterHeight)

            'Check if header and footer will fit
            If iAvailable < iHeaderHeight Then
                _bMoreToCome = True
                GoTo GetReturn
            End If

            'Add Header
            sbReturn.Append(sLineHeader)
            clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
            ' Done straight after the header is appended, while it is the only fragment in the
            ' builder holding %WTFormNo%.
            sbReturn.Replace("%WTFormNo%", System.Web.HttpUtility.HtmlEncode(_typPromptPayment.WithholdingTaxForm.WTFormNumber))


            iSectionHeight += iHeaderHeight
            iY += iHeaderHeight
            iAvailable -= iHeaderHeight

            For _iWTLineCounter = _iWTLineCounter To _typPromptPayment.WithholdingTax.Count - 1
                'Check if line detail and footer will fit

                If iAvailable < iDetailHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                With _typPromptPayment.WithholdingTax.Item(_iWTLineCounter)
                    'Extract current line
                    sbReturn.Append(sLineDetail)
                    clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                    sbReturn.Replace("%LineY1%", CStr(iY))

                    sbReturn.Replace("%TaxCode%", System.Web.HttpUtility.HtmlEncode(._TaxCode))
                    sbReturn.Replace("%TaxDesc%", System.Web.HttpUtility.HtmlEncode(._TaxDesc))
                    ' The tax rate, payment amount and WT amount each use their own format key.
                    sbReturn.Replace("%TaxRate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.TaxRate, clsFormat.FormatNumericValue("PromptPayment_WT_PERC", _typConnection, "Currency"))))
                    sbReturn.Replace("%PayAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.PaymentAmount, clsFormat.FormatNumericValue("PromptPayment_LINE_AMT", _typConnection, "Currency"))))
                    sbReturn.Replace("%WTAmount%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(.WTAmount, clsFormat.FormatNumericValue("PromptPayment_WT_AMT", _typConnection, "Currency"))))
                    _dWTAmount += .WTAmount

                End With

                iSectionHeight += iDetailHeight
                iY += iDetailHeight
                iAvailable -= iDetailHeight
                'Line fits

                If _bMoreToCome Then
                    Exit For
                End If

            Next

            'If there are more lines to come, then we need to break to the next page.
            'Otherwise, get the footer to close off the lines section

            If Not _bMoreToCome Then
                sbReturn.Append(sLineFooter)
                clsCommonFunctions.SetXMLPosition(sbReturn, "LineYPlus", iY, _typConnection)
                iSectionHeight += iFooterHeight
                iY += iFooterHeight
                iAvailable -= iFooterHeight
                _bWTComplete = True
                iSectionHeight += 4
            End If

            sReturn = sbReturn.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
GetReturn:
        Return sReturn
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Letter xml and the page height and section height values
    ''' Called for the header, footer, signoff and cc sections or other sections
    ''' where there could be more than one entry.
    ''' </summary>
    ''' <param name="sReportName">Name of the section to be extracted</param>
    ''' <param name="iSectionHeight">section height corresponds to the height of 
    ''' the contact details section</param>
    ''' <param name="iPageHeight">page height corresponds to the height of the page</param>
    ''' <returns>A string containing all the XML</returns>
    ''' -----------------------------------------------------------------------------
    ''' <Date>11/08/2021</Date>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String
        ' Looks up a template section by name. TextField4 is its markup, NumField1 its height, and
        ' NumField2 a page height (only the header caller reads it). A name not in the table
        ' returns an empty string and leaves both ByRef heights as the caller had them.
        Dim sReturn As String = ""
        Try
            Dim typParam As cls_Param = CType(_hstPrintFormats(sReportName), cls_Param)


            If Not typParam Is Nothing Then
                sReturn = typParam.TextField4
                iSectionHeight = CType(typParam.NumField1, Integer)
                iPageHeight = CType(typParam.NumField2, Integer)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


#End Region


#End Region


End Class
