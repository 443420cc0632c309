' Builds printable invoice and credit-note pages by filling named XML layout templates with
' invoice, consignment, company and debtor data, then sends the pages to preview, PDF or printer.
' Each public entry point loads the invoice, creates a private instance through the parameterised
' constructor and calls PrintDocument. PrintDocument runs a page loop: GetHeader and GetFooter
' measure the fixed sections, then GetLines, GetLines_Sender or GetCreditLines fill the body until
' space runs out and set _bMoreToCome to ask for another page. Instance counters such as
' _iLineCounter and _iSubLineCounter carry the position across pages, so each invoice needs its
' own instance. The consignment fields are Shared, so a consignment loaded by an entry point is
' seen by the instance it then creates.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports ManageParameters
Imports PrintPreview
Imports System.Drawing.Printing
Imports System.Text
Imports System.Web.HttpUtility

Friend Class clsTMSInvoicePrint
    Implements IDisposable

    ''' <summary>
    ''' Shared across all instances. PrintInvoice and PrintInvoiceToPDF load a single-line invoice's
    ''' consignment into it through the calling instance, and the new printing instance's GetHeader
    ''' then reads that same object to choose the customer address. The entry points replace it with
    ''' a fresh object first, so a previous invoice's consignment is not reused.
    ''' </summary>
    Private Shared _typConsignment As cls_TMS_Consignment = New cls_TMS_Consignment()
    ''' <summary>
    ''' Shared like _typConsignment. GetConsignment fills it when a line's ID has no consignment,
    ''' and copies its manual customer address onto the consignment.
    ''' </summary>
    Private Shared _typCNCredit As cls_TMS_CNCredit = New cls_TMS_CNCredit()

    ''' <summary>
    ''' Page height in layout units. GetHeader replaces it with the header format's page height when
    ''' that value is positive. Every available-space calculation subtracts the current Y and the
    ''' footer height from it.
    ''' </summary>
    Private _dPageHeight As Double = 297

    ''' <summary>
    ''' Page being assembled; the loop moves it into _sPages and replaces it with an empty builder
    ''' when a page is closed.
    ''' </summary>
    Private _stbCurrentPage As StringBuilder = New StringBuilder
    ''' <summary>
    ''' Finished pages; grows by one element each time the page loop closes a page, and once more
    ''' for the last page after the loop.
    ''' </summary>
    Private _sPages As String()
    ''' <summary>
    ''' Pages started so far. While it is 0 no page has been begun, so the loop has nothing to
    ''' close.
    ''' </summary>
    Private _iPageNumber As Integer
    Private _iFooterHeight As Integer
    Private _lCurrentID As Long
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index of the next sub-line to print within the current invoice line. It persists between
    ''' pages, so a line split by a page break resumes at the first sub-line that did not fit. It is
    ''' reset to 0 whenever a new invoice line starts.
    ''' </summary>
    Private _iSubLineCounter As Integer = -1
    ''' <summary>
    ''' Resume index into the current consignment's lines for sender summaries. It is set when a
    ''' page runs out partway through a consignment and reset to 0 when moving to the next invoice
    ''' line.
    ''' </summary>
    Private _iConsLineCounter As Integer
    ''' <summary>
    ''' Page-break signal. The page loop clears it at the start of each page, and any section
    ''' builder that cannot fit its block sets it, which makes the loop close the page and start
    ''' another. GetFooter also reads it to choose between the page footer and the document footer.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Y position reached on the current page; it starts at the header height and grows by each
    ''' body section's height.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typConnection As clsConnectionVars
    Private _typInvoice As cls_FMS_InvoiceHeader
    Private _typCompanyInfo As cls_CompanyInfo
    Private _typDebtor As cls_Debtor
    Private _typDebtorInvoiceDefaults As clsDefaultValueVar
    Private _typConsignmentInvoicePrinting As clsDefaultValueVar
    Private _typConsignmentInvoicing As clsDefaultValueVar
    ''' <summary>
    ''' Invoice and tax totals summed from the consignment or credit footers as lines complete; the
    ''' summary and remittance blocks print them.
    ''' </summary>
    Private _decCurTotal As Decimal
    Private _decGSTTotal As Decimal
    Private _decOverDue As Decimal
    Private _decExistDue As Decimal
    ''' <summary>
    ''' ID of the invoice line whose header was last printed. Comparing it with the current line
    ''' tells the builders whether a line is new or continues from the previous page, so headers and
    ''' the sub-line counter are reset only for new lines.
    ''' </summary>
    Private _lLastLineID As Long
    Private _bUseFinMess As Boolean
    Private _bUseRemitDetails As Boolean
    Private _bUseTradingName As Boolean
    Private _bFinanced As Boolean
    Private _bIsCreditNote As Boolean
    ''' <summary>
    ''' Set by GetFooter when the document footer does not fit. From then on pages carry only a
    ''' header and a footer, so the extra page exists to hold the final footer.
    ''' </summary>
    Private _bFinalFooter As Boolean
    Private _bHideFuelLevyLines As Boolean
    Private _sFuelLevyText As String = ""
    Private _bGetReceiverZone As Boolean
    Private _bPrintSeparateConsLine As Boolean
    Private _bPrintConsDetailsOnLine As Boolean
    Private _bUseCommodityDesc As Boolean
    Private _bHideZeroValueExtraChg As Boolean
    Private _sCustomerName As String
    Private _bSummariseBySender As Boolean = False
    Private _iLineNumber As Integer
    Private _typTerms As cls_Param
    ''' <summary>
    ''' Friday that ends the invoice date's week. GetHeader sets it, and it is used as the period
    ''' end and to date the due-amount windows in the summary.
    ''' </summary>
    Private _dteWeekEnd As Date
    Private _hstImages As Hashtable = New Hashtable
    Private _bHasPrintedSummary As Boolean
    ''' <summary>
    ''' Fuel-levy total for the whole invoice, summed from charge sub-lines in GetConsignmentLines.
    ''' For credit notes GetFooter recomputes it from the sub-lines.
    ''' </summary>
    Private _decTotalFuelLevy As Decimal
    ''' <summary>
    ''' Fuel levy of the consignment being printed. It is zeroed when the consignment's header is
    ''' printed, and GetConsignmentFooter reads it for the nett amount and the levy percentage.
    ''' </summary>
    Private _decConsignmentFuelLevy As Decimal
    ''' <summary>
    ''' Layout templates keyed by format code. Each entry is a parameter whose TextField4 holds the
    ''' XML, NumField1 the section height and NumField2 a page height.
    ''' </summary>
    Private _hstFormats As Hashtable
    ''' <summary>
    ''' Language and newest update time of the loaded formats, kept so the constructor can tell
    ''' whether the cached formats are stale.
    ''' </summary>
    Private _lLastLanguageID As Long
    Private _dteLastUpdated As Date
    Private _sReprint As String
    Private _lDetailedInvoiceID As Long
    Private _dtsMessages As DataSet
    Private _typCommodity As cls_Param
    Private _typSender As cls_SenderReceiver
    ''' <summary>
    ''' Accumulators for the current sender and commodity group in the sender summary. They keep
    ''' their values across page breaks, so a group split over two pages is totalled as one row.
    ''' </summary>
    Private _decDeliverQty As Decimal
    Private _decChargeQty As Decimal
    Private _decTotalAmount As Decimal

    Public ReadOnly Property Images As Hashtable
        Get
            ' Images gathered from the rendered pages in PrintDocument; PrintBatchInvoices merges
            ' them into its own image table.
            Return _hstImages
        End Get
    End Property

#Region " Main Functions "

    ''' <summary>
    ''' Prints one invoice interactively. When the INVOICE_FORCE_PRINT default equals the Yes value,
    ''' the preview is skipped and PrintDocument shows the printer dialog instead; otherwise the
    ''' pages open in preview. Errors go to the connection's error handler rather than being thrown
    ''' to the caller.
    ''' </summary>
    Public Sub PrintInvoice(ByVal lInvoiceID As Long, typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing)
        Try
            Dim clsInvoicePrint As clsTMSInvoicePrint
            Dim bPreview = True
            Me._typConnection = typConnection
            ' Fresh shared objects, so GetHeader does not see a consignment left over from an
            ' earlier invoice when this one has several lines.
            _typConsignment = New cls_TMS_Consignment()
            _typCNCredit = New cls_TMS_CNCredit()
            If (Me._typDebtorInvoiceDefaults Is Nothing) Then
                Me._typDebtorInvoiceDefaults = New clsDefaultValueVar(typConnection, "INVOICE")
            End If
            Dim bforce As Boolean = Me._typDebtorInvoiceDefaults.GetValue_DefaultValue("INVOICE_FORCE_PRINT") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes)
            If bforce = True Then
                bPreview = False
            End If

            If (typInvoice Is Nothing) Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If
            ' True only when the invoice has exactly one line. That line's NumField1 is the
            ' consignment ID, which is loaded into the shared consignment so GetHeader can take a
            ' manually entered customer name and address from it. With zero or several lines the
            ' cleared consignment is left empty.
            If (Not (typInvoice.InvoiceLines.Length <> 1)) Then
                GetConsignment(typInvoice.InvoiceLines(0).NumField1, typConnection)
            End If
            ' A separate instance holds the page state. Counters such as _iLineCounter and flags
            ' such as _bHasPrintedSummary are never reset once used, so they must start fresh for
            ' each invoice.
            clsInvoicePrint = New clsTMSInvoicePrint(typInvoice, typConnection)
            If bforce = True Then
                ' Preview is off and the printer flag is on, so PrintDocument takes its
                ' print-dialog branch.
                clsInvoicePrint.PrintDocument(bPreview, , True)
            Else
                clsInvoicePrint.PrintDocument(bPreview)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one invoice to a PDF and returns True when at least one page was produced. The folder
    ''' and the file name are joined with no separator between them, so the folder must already end
    ''' with one. Returns False if loading or rendering raised an error.
    ''' </summary>
    Public Function PrintInvoiceToPDF(ByVal lInvoiceID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As clsConnectionVars, Optional typInvoice As cls_FMS_InvoiceHeader = Nothing) As Boolean
        Dim bMadePDF As Boolean = False

        Try

            _typConsignment = New cls_TMS_Consignment()
            _typCNCredit = New cls_TMS_CNCredit()
            If (typInvoice Is Nothing) Then
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)
            End If
            If (Not (typInvoice.InvoiceLines.Length <> 1)) Then
                GetConsignment(typInvoice.InvoiceLines(0).NumField1, typConnection)
            End If

            Dim clsInvoicePrint As clsTMSInvoicePrint = New clsTMSInvoicePrint(typInvoice, typConnection)

            ' PrintDocument takes the PDF branch because preview is False and the path is not
            ' empty.
            If clsInvoicePrint.PrintDocument(False, sPdfOutputFolder & sFilename).Length > 0 Then
                bMadePDF = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return bMadePDF

    End Function


    ''' <summary>
    ''' Prints many invoices after a single print dialog, grouping their pages into print jobs.
    ''' Invoices whose NumField3 matches the detailed invoice type are rendered by
    ''' clsTMSInvoicePrint_Detail. All others are rendered by a new instance of this class with no
    ''' output target, which only returns the pages. Pages and images are accumulated and sent
    ''' whenever the job reaches the configured size, and the remainder goes out after the loop. A
    ''' progress bar and label are updated, and DoEvents keeps the form responsive.
    ''' </summary>
    Public Sub PrintBatchInvoices(dicInvoiceIDs As Dictionary(Of Long, String), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars)

        Try

            Dim hstImages As New Hashtable

            Dim ps_Printing As PrinterSettings = New PrinterSettings()
            Dim ppPrinting = New Print_Preview.PrintPreview(False)
            Dim clsDefaultPrintingDefault As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "PRINTING")
            ' Cancelling the dialog ends the batch before anything is rendered.
            Dim psDialog As DialogResult = ppPrinting.ShowPrintDialog(ps_Printing)
            If psDialog <> DialogResult.OK Then
                Exit Sub
            End If
            _typConsignment = New cls_TMS_Consignment()
            _typCNCredit = New cls_TMS_CNCredit()
            ' The detailed invoice type ID is looked up once, from the INVOICE_TYPE parameter with
            ' code 1, and cached in the field.
            If _lDetailedInvoiceID = 0 Then
                _lDetailedInvoiceID = Val(typConnection.prmParameters.GetParamID("INVOICE_TYPE", SearchParam_Types.Code, 1, SearchParam_SortByTypes.Code))
            End If

            ' Page count that triggers a print job; a missing or zero setting gives 10.
            Dim iMaxPerJob As Integer = Val(clsDefaultPrintingDefault.GetValue("MaxPagePerPrintJob", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If iMaxPerJob = 0 Then
                iMaxPerJob = 10
            End If
            Dim sArrPrint() As String = {}
            Dim lCounter As Integer = 0
            Dim iArrCounter As Integer
            Dim iProgressed As Integer
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim sNaPages As String()

            ' Loop through invoice ids. Open one copy of the print class to use. (use the detailapproval to check id required)
            prgProgress.Value = 0
            prgProgress.Maximum = dicInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dicInvoiceIDs.Count


            For Each lInvoiceID As Long In dicInvoiceIDs.Keys

                lCounter += 1
                typInvoice = clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection)

                If (typInvoice.NumField3 = _lDetailedInvoiceID) Then
                    sNaPages = clsTMSInvoicePrint_Detail.GetInvoiceDetail_PrintPages(typInvoice.ID, typConnection, typInvoice)
                    For Each sPage As String In sNaPages
                        clsPrinting.GetPrintingImages(sPage, hstImages, typConnection)
                    Next
                Else
                    ' Cleared for each invoice so its instance starts with no consignment loaded;
                    ' GetLines then loads each line's consignment.
                    _typConsignment = New cls_TMS_Consignment()
                    Dim clsInvoicePrint As clsTMSInvoicePrint = New clsTMSInvoicePrint(typInvoice, typConnection)
                    sNaPages = clsInvoicePrint.PrintDocument(False)
                    For Each oKey As Object In clsInvoicePrint.Images.Keys
                        hstImages(oKey) = clsInvoicePrint.Images(oKey)
                    Next
                End If
                ' Appends this invoice's pages. The array grows by exactly sNaPages.Length: 10
                ' existing pages plus 3 new ones give an upper bound of 12, and copying starts at
                ' the old length of 10. An empty page array leaves the size unchanged.
                iArrCounter = sArrPrint.Length
                ReDim Preserve sArrPrint(sArrPrint.Length + (sNaPages.Length - 1))
                For iCurrPage As Integer = 0 To sNaPages.Length - 1
                    sArrPrint(iArrCounter + iCurrPage) = sNaPages(iCurrPage)
                Next

                ' A job closes at the first invoice that brings the count to the limit, so a job
                ' can exceed it. With a limit of 10 and four-page invoices, the third invoice
                ' makes 12 pages and all 12 print together. ReDim to -1 leaves an empty array for
                ' the next job.
                If sArrPrint.Length >= iMaxPerJob Then
                    ppPrinting.PrintToPrinter(sArrPrint, Nothing, ps_Printing, hstImages)
                    ReDim sArrPrint(-1)
                End If


                prgProgress.Increment(1)
                iProgressed += 1
                lblProgress.Text = iProgressed & " / " & dicInvoiceIDs.Count
                System.Windows.Forms.Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum
            If sArrPrint.Length > 0 Then
                ' The leftover pages form the last job; unlike the jobs sent inside the loop, this
                ' call passes the application object.
                ppPrinting.PrintToPrinter(sArrPrint, typConnection.chlHandler.ApplicationObject, ps_Printing, hstImages)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fills _hstFormats from the INVOICE_PRINTING_FORMAT parameters, keyed by Code, and records
    ''' the newest LastUpdated value and the current language so the constructor can tell when the
    ''' cache is stale. On an empty result nothing is assigned. On a query error the handler is
    ''' called and nothing changes.
    ''' </summary>
    Private Sub LoadFormats()
        Dim dtsData As DataSet

        Try
            dtsData = _typConnection.prmParameters.GetParamDataset("INVOICE_PRINTING_FORMAT", True, False)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException())
                    Exit Sub

                Case TrueFalseErrorType.False

                    Dim typTemp As cls_Param
                    _hstFormats = New Hashtable
                    For iCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                        typTemp = _typConnection.prmParameters.PopulateParam(dtsData, iCount)
                        _hstFormats(dtsData.Tables(0).Rows(iCount).Item("Code")) = typTemp
                    Next

                    ' Sorting the view by LastUpdated descending puts the most recent change
                    ' first. Row 0 exists because this branch runs only for a non-empty dataset.
                    Dim dvToSort As DataView = New DataView(dtsData.Tables(0))
                    dvToSort.Sort = "LastUpdated DESC"
                    _dteLastUpdated = dvToSort(0).Item("LastUpdated")
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

    End Sub

#End Region

#Region " Declarations "

#Region " Contructors "
    ''' <summary>
    ''' Parameterless constructor; it loads nothing. The entry points build their own fully loaded
    ''' instance through the private constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads everything the page builders need for one invoice: the three default-value groups,
    ''' company info, debtor, the reprint label, invoice messages, trading terms and the layout
    ''' formats. It then turns the consignment-printing defaults into Boolean flags. Most flags are
    ''' set only when the stored value equals the Yes value from clsYesNoVar, so a missing setting
    ''' leaves them False; NO_REMITTANCE_DETAILS works the other way round.
    ''' </summary>
    Private Sub New(typInvoice As cls_FMS_InvoiceHeader, typConnection As clsConnectionVars)

        Try
            Me._typConnection = typConnection

            If (Me._typDebtorInvoiceDefaults Is Nothing) Then
                Me._typDebtorInvoiceDefaults = New clsDefaultValueVar(typConnection, "INVOICE")
            End If
            If (Me._typConsignmentInvoicePrinting Is Nothing) Then
                Me._typConsignmentInvoicePrinting = New clsDefaultValueVar(typConnection, "CONSIGN_INVOICE_PRINTING")
            End If
            If (Me._typConsignmentInvoicing Is Nothing) Then
                Me._typConsignmentInvoicing = New clsDefaultValueVar(typConnection, "CONSIGNMENT_INVOICING")
            End If
            Me._typInvoice = typInvoice
            Me._typCompanyInfo = clsCompanyInfo.GetCompanyInfo(Me._typConnection)
            Me._typDebtor = clsDebtor.GetDebtor(Me._typInvoice.CustID, Me._typConnection, True)
            Me._sReprint = Me._typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Description, "Reprint", SearchParam_SortByTypes.Description)
            Me._dtsMessages = Me._typConnection.prmParameters.GetParamDataset("INVOICE_MESSAGE", True, True)
            If (Me._typConnection.dbcConnector.DatasetIsEmpty(Me._dtsMessages) = TrueFalseErrorType.Error) Then
                Me._typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException())
            End If

            ' A payment-detail parameter whose looked-up value is 1 marks the debtor as financed.
            ' GetFooter then uses the FinancedMessage footer when financial messages are enabled.
            Dim PaymentDetailDefault As Integer = Val(Me._typConnection.prmParameters.GetParamID("PAYMENT_DETAIL", SearchParam_Types.ID, Me._typDebtor.PaymentDetailID))
            If PaymentDetailDefault = 1 Then
                Me._bFinanced = True
            End If

            Me._typTerms = Me._typConnection.prmParameters.GetParamClass("TRADING_TERMS", Me._typDebtor.TermsID)

            ' For a freshly constructed instance _hstFormats is always Nothing, so the formats are
            ' loaded. The language and IsUpdatedSince checks matter only if the table is already
            ' filled.
            If Me._hstFormats Is Nothing Or Not (Me._lLastLanguageID = Me._typConnection.chlHandler.Language.CurrentLanguageID) Then
                Me.LoadFormats()
            ElseIf clsCommonFunctions.IsUpdatedSince(Me._dteLastUpdated, "INVOICE_PRINTING_FORMAT", Me._typConnection) Then
                Me.LoadFormats()
            End If


            Dim lUseFinMess As Long = Val(_typConsignmentInvoicePrinting.GetValue("USE_FINANCIAL_MESSAGE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lUseFinMess = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bUseFinMess = True
            End If
            ' Inverted setting: a Yes for NO_REMITTANCE_DETAILS turns the remittance block off,
            ' and any other value turns it on.
            Dim lRemitDetails As Long = Val(_typConsignmentInvoicePrinting.GetValue("NO_REMITTANCE_DETAILS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lRemitDetails = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bUseRemitDetails = False
            Else
                _bUseRemitDetails = True
            End If
            Dim lUseTradeName As Long = Val(_typConsignmentInvoicePrinting.GetValue("USE_TRADING_NAME", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lUseTradeName = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bUseTradingName = True
            End If
            Dim lHideFuelLevyLines As Long = Val(_typConsignmentInvoicePrinting.GetValue("HIDE_FUEL_LEVY_LINES", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lHideFuelLevyLines = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bHideFuelLevyLines = True
            End If
            ' The description of the configured extra charge becomes a second name, besides the
            ' literal "Fuel Levy", by which charge sub-lines are recognised as fuel levy.
            Dim lFuelLevyID As Long = Val(_typConsignmentInvoicePrinting.GetValue("INVPRINT_DEFAULT_FUELLEVY", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            _sFuelLevyText = clsExtraCharge.GetExtraCharge(lFuelLevyID, typConnection).Description


            Dim lGetReceiverZone As Long = Val(_typConsignmentInvoicePrinting.GetValue("GET_RECEIVER_ZONE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lGetReceiverZone = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bGetReceiverZone = True
            End If

            Dim lSeparateLine As Long = Val(_typConsignmentInvoicePrinting.GetValue("SEPARATE_CONSIGNMENTLINE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lSeparateLine = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bPrintSeparateConsLine = True
                ' When separate lines are enabled, a Hide value of 1 on the same setting also puts
                ' a consignment header on each extra line.
                If Val(_typConsignmentInvoicePrinting.GetValue("SEPARATE_CONSIGNMENTLINE", clsDefaultValueVar.EnumReturnValue.Hide)) = 1 Then
                    _bPrintConsDetailsOnLine = True
                End If
            End If

            Dim lUseCommodityDesc As Long = Val(_typConsignmentInvoicePrinting.GetValue("USE_COMMODITY_DESCRIPTION", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lUseCommodityDesc = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bUseCommodityDesc = True
            End If

            Dim lHideZeroValueExtraChg As Long = Val(_typConsignmentInvoicePrinting.GetValue("HIDE_ZEROVALUE_EXTRACHARGE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lHideZeroValueExtraChg = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bHideZeroValueExtraChg = True
            End If

            ' Switches the body from per-consignment lines to rows summarised by sender and
            ' commodity, built by GetLines_Sender.
            If Val(Me._typConsignmentInvoicing.GetValue("CN_INV_SUMMARISEBYSENDER", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                _bSummariseBySender = True
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub


#End Region


#End Region


#Region " Print Subs "


    ''' <summary>
    ''' Builds the header once per document, and PrintDocument repeats the returned string on every
    ''' page. iSectionHeight receives the header height from the format, and the format's page
    ''' height, if positive, replaces _dPageHeight. It also sets _dteWeekEnd and _sCustomerName,
    ''' which the summary, remittance and consignment-header builders read, so it must run before
    ''' them.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sHeader As String = ""

        Try
            Dim sbHeader As StringBuilder = New StringBuilder()
            Dim sCustName As String = ""
            Dim sCustAddress As String = ""
            Dim sCompanyDets As String = ""
            Dim sCompanyName As String = ""
            Dim sCompanyABN As String = ""
            Dim sCompanyPostAddr As String = ""
            Dim sCompanyPhone As String = ""
            Dim sCompanyFax As String = ""
            Dim sCompanyEmail As String = ""
            Dim sCompanyABNOnly As String = ""
            Dim sCompanyOperAddr As String = ""
            Dim sCompanyPostAddrOneLine As String = ""
            Dim sCompanyOperAddrOneLine As String = ""
            Dim typCustAddress As cls_Address = New cls_Address()
            Dim iPageHeight As Integer = 0

            ' Calculating the week number
            Dim iWeek As Integer = Me._typInvoice.DateField1.DayOfYear \ 7
            ' Rounds the week number up: day of year 15 gives 15 \ 7 = 2, plus 1 for the
            ' remainder, so week 3; day 14 stays at week 2.
            If ((Me._typInvoice.DateField1.DayOfYear Mod 7) > 0) Then
                iWeek = iWeek + 1
            End If

            ' Days forward to the next Friday (DayOfWeek 5). Wednesday (3) gives 2 and Friday
            ' gives 0. Saturday (6) gives -1, which is corrected to (7 - 6) + 5 = 6.
            Dim iDiff As Integer = (5 - (CType(Me._typInvoice.DateField1.DayOfWeek, Integer)))
            If (iDiff < 0) Then
                iDiff = (7 - CType(Me._typInvoice.DateField1.DayOfWeek, Integer)) + 5
            End If

            ' Getting the end of the week
            Me._dteWeekEnd = Me._typInvoice.DateField1.AddDays(iDiff)


            clsAddress.GetAddress(_typConnection, Me._typInvoice.CustAddrID, typCustAddress)
            ' A manual address on the consignment (flag 1) overrides the invoice's customer name
            ' and address. At this point the shared consignment holds data only if the entry point
            ' loaded it for a single-line invoice; otherwise it is empty and the invoice values
            ' are used.
            If (Me._typConsignment.CustomerManAddress = 1) Then
                sCustName = Me._typConsignment.CustomerName.ToUpper()
                sCustAddress = Me._typConsignment.CustomerAddress.ToUpper()
            Else
                sCustName = Me._typInvoice.CustName.ToUpper()

                sCustAddress = typCustAddress.Address & vbNewLine & typCustAddress.Suburb.ToUpper() & " "

                ' With the company-link module installed, state descriptions replace state codes,
                ' both here and in the company addresses below, and the tax label becomes "Tax ID"
                ' instead of "ABN".
                If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.intModule_Company_Link, _typConnection, False) Then
                    sCustAddress &= typCustAddress._StateDescription.ToUpper() & " " & typCustAddress.Postcode
                Else
                    sCustAddress &= typCustAddress._StateCode.ToUpper() & " " & typCustAddress.Postcode
                End If

            End If
            Me._sCustomerName = sCustName

            Dim typCompanyInfo As cls_CompanyInfo
            Dim sTaxIDLabel As String = ""
            Dim sCompStateDesc As String = ""
            Dim sCompStateDescOP As String = ""

            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.intModule_Company_Link, _typConnection, False) Then
                sTaxIDLabel = "Tax ID"

                sCompStateDesc = _typCompanyInfo.PostalAddress._StateDescription.ToUpper()

                sCompStateDescOP = _typCompanyInfo.OperationAddress._StateDescription.ToUpper()

            Else
                sTaxIDLabel = "ABN"

                sCompStateDesc = _typCompanyInfo.PostalAddress._StateCode.ToUpper()

                sCompStateDescOP = _typCompanyInfo.OperationAddress._StateCode.ToUpper()
            End If


            ' Trading-name mode fills only the name, tax number, one-line postal address and
            ' contact details. The multi-line company details, the ABN-only value and the
            ' operation addresses stay empty, so their placeholders print blank.
            If (Me._bUseTradingName = True) Then
                typCompanyInfo = Me._typCompanyInfo
                sCompanyName = typCompanyInfo.TradingName
                sCompanyABN = sTaxIDLabel & " " & typCompanyInfo.ABN
                With typCompanyInfo.PostalAddress
                    sCompanyPostAddr = (.Address & ", " & .Suburb.ToUpper() & " " & sCompStateDesc & " " & .Postcode)
                End With
                sCompanyPhone = typCompanyInfo.TelephoneNo
                sCompanyFax = typCompanyInfo.FaxNo
                sCompanyEmail = typCompanyInfo.EmailAddress
            Else
                With Me._typCompanyInfo
                    sCompanyName = .Name
                    sCompanyABN = (.Name & "  " & sTaxIDLabel & ":- " & .ABN & vbNewLine)
                    sCompanyABNOnly = .ABN
                    sCompanyPhone = .TelephoneNo

                    sCompanyFax = .FaxNo

                    sCompanyEmail = .EmailAddress

                    sCompanyDets = .Name & vbNewLine & sTaxIDLabel & " " & .ABN & vbNewLine

                    With .PostalAddress
                        sCompanyDets = sCompanyDets & .Address & vbNewLine & .Suburb.ToUpper() & " " & sCompStateDesc & " " & .Postcode
                    End With

                    sCompanyDets = sCompanyDets & vbNewLine & "Phone No. " & .TelephoneNo
                    sCompanyDets = sCompanyDets & vbNewLine & "Fax No. " & .FaxNo

                    With .PostalAddress
                        sCompanyPostAddr = .Address & vbNewLine & .Suburb.ToUpper() & ", " & sCompStateDesc & " " & .Postcode

                        sCompanyPostAddrOneLine &= .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper() & " " & sCompStateDesc & " " & .Postcode
                    End With
                    With .OperationAddress
                        sCompanyOperAddr = .Address & vbNewLine & .Suburb.ToUpper() & ", " & sCompStateDescOP & " " & .Postcode
                        sCompanyOperAddrOneLine = .Address.Replace(vbCrLf, ", ") & " " & .Suburb.ToUpper() & ", " & sCompStateDescOP & " " & .Postcode
                    End With
                End With
            End If
            ' Check for invoice no. and date being invoiced on
            Dim sCreditInvoiceNo As String = ""
            Dim dteDueDate As Date

            ' When the document refers to another invoice, that invoice's number is looked up for
            ' %CreditInvoiceNo%; otherwise it stays empty.
            If (Me._typInvoice.CreditNotesInvoiceID > 0) Then
                Dim clsTempInvoice As clsInvoice = New clsInvoice()

                clsTempInvoice.GetDetails(Me._typInvoice.CreditNotesInvoiceID, sCreditInvoiceNo, "", "", "", AdvancedTextBox.eSearchField.ID, Me._typConnection.chlHandler)
            End If
            dteDueDate = clsDocumentAgeing.GetDueDate(Me._typInvoice.CustID, Me._typInvoice.DateField1, Me._typConnection, 1)

            ' Credit notes use their own header format; PrintDocument sets _bIsCreditNote before
            ' calling this.
            If (Me._bIsCreditNote = True) Then
                sbHeader.Append(GetReportXML("CreditDocumentHeader", iSectionHeight, iPageHeight))
            Else
                sbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
            End If

            If iPageHeight > 0 Then
                Me._dPageHeight = iPageHeight
            End If


            ' Every value is HTML-encoded before insertion because the templates are XML. A
            ' placeholder that is not in the chosen template is simply ignored by Replace.
            sbHeader.Replace("%CompanyDets%", HtmlEncode(sCompanyDets))
            sbHeader.Replace("%CompanyName%", HtmlEncode(sCompanyName))
            sbHeader.Replace("%CompanyABN%", HtmlEncode(sCompanyABN))
            sbHeader.Replace("%CompanyABNOnly%", HtmlEncode(sCompanyABNOnly))
            sbHeader.Replace("%CompanyBranch%", HtmlEncode(Me._typCompanyInfo.CompBranch))
            sbHeader.Replace("%CompanyAddress%", HtmlEncode(sCompanyPostAddr))
            sbHeader.Replace("%PostAddressOneLine%", HtmlEncode(sCompanyPostAddrOneLine))
            sbHeader.Replace("%CompanyOperAddress%", HtmlEncode(sCompanyOperAddr))
            sbHeader.Replace("%OperAddressOneLine%", HtmlEncode(sCompanyOperAddrOneLine))

            sbHeader.Replace("%CompanyEmail%", HtmlEncode(sCompanyEmail))
            sbHeader.Replace("%CompanyPhone%", HtmlEncode(sCompanyPhone))
            sbHeader.Replace("%CompanyFax%", HtmlEncode(sCompanyFax))


            sbHeader.Replace("%CustName%", HtmlEncode(sCustName & vbNewLine & sCustAddress))
            sbHeader.Replace("%DebtorABN%", HtmlEncode(_typDebtor.ABN))
            sbHeader.Replace("%DebtorBranch%", HtmlEncode(_typDebtor.CompBranch))
            sbHeader.Replace("%PeriodEnd%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(Me._dteWeekEnd, "DATE_Short")))
            sbHeader.Replace("%Week%", HtmlEncode(iWeek & "/" & Me._typInvoice.DateField1.Year))


            sbHeader.Replace("%AccountNo%", HtmlEncode(Me._typInvoice.CustCode))
            sbHeader.Replace("%InvoiceNo%", HtmlEncode(Me._typInvoice.InvoiceNo))
            sbHeader.Replace("%InvoiceDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(Me._typInvoice.DateField1, "DATE_DDMMYY")))
            sbHeader.Replace("%CreditInvoiceNo%", HtmlEncode(sCreditInvoiceNo))
            sbHeader.Replace("%DueDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))

            sbHeader.Replace("%Terms%", HtmlEncode(_typTerms.Code))
            sbHeader.Replace("%TermsDesc%", HtmlEncode(_typTerms.Description))
            sbHeader.Replace("%InvoiceMessage%", HtmlEncode(Me._typInvoice.TextField9))

            ' An invoice already marked printed shows the translated Reprint label. PrintDocument
            ' sets the printed flag after output, so the second print of an invoice shows the
            ' label.
            If Me._typInvoice.InvoicePrintedFlag = YesNoType.Yes Then
                sbHeader.Replace("%Reprint%", HtmlEncode(Me._sReprint))
            Else
                sbHeader.Replace("%Reprint%", "")
            End If


            sHeader = sbHeader.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Chooses and fills the page or document footer. While _bMoreToCome is True the PageFooter is
    ''' used. At the end of the document it is DocumentFooter, or FinancedMessage when financial
    ''' messages are on and the debtor is financed. iSectionHeight returns the chosen footer's
    ''' height; PrintDocument keeps it in _iFooterHeight and subtracts it from the space for the
    ''' body sections that follow.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sFooter As String = ""
        Try
            Dim sbFooter As StringBuilder = New StringBuilder()
            Dim sFooterName As String = ""
            Dim typCompanyBank As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(Me._typCompanyInfo.BankAccountID, Me._typConnection)
            Dim sCompName As String = ""
            Dim sCompAddress As String = ""
            Dim sTotalAmountWords As String = ""
            Dim sCompStateDesc As String = ""

            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.intModule_Company_Link, _typConnection, False) Then
                sCompStateDesc = _typCompanyInfo.PostalAddress._StateDescription.ToUpper()
            Else
                sCompStateDesc = _typCompanyInfo.PostalAddress._StateCode.ToUpper()
            End If

            If (Me._bUseFinMess = True) Then
                If (Me._bMoreToCome = True) Then
                    sFooterName = "PageFooter"
                ElseIf Me._bFinanced Then
                    sFooterName = "FinancedMessage"
                Else
                    sFooterName = "DocumentFooter"
                End If
            ElseIf (Me._bMoreToCome = True) Then
                sFooterName = "PageFooter"
            Else
                sFooterName = "DocumentFooter"
            End If

            sbFooter.Append(GetReportXML(sFooterName, iSectionHeight))

            ' If the final footer does not fit below the current Y, the page gets a PageFooter
            ' instead and another page is forced; _bFinalFooter makes that page hold only a header
            ' and the footer. Example: page height 297, Y 250 and a document footer of 60 leave
            ' 47, which is less than 60, so the switch happens.
            If (Me._bMoreToCome = False And (Me._dPageHeight - Me._iCurrPageHeight) < iSectionHeight) Then
                Me._bMoreToCome = True
                Me._bFinalFooter = True
                sbFooter = New StringBuilder()
                sbFooter.Append(GetReportXML("PageFooter", iSectionHeight))
            End If

            If (Me._bUseTradingName = True) Then
                With Me._typCompanyInfo
                    sCompName = .TradingName
                    With .PostalAddress
                        sCompAddress = (.Address & ", " & .Suburb.ToUpper() & " " & sCompStateDesc & " " & .Postcode)
                    End With
                End With
            Else
                With Me._typCompanyInfo
                    sCompName = .Name

                    With .PostalAddress
                        sCompAddress = (.Address & vbNewLine & .Suburb.ToUpper() & ", " & sCompStateDesc & " " & .Postcode)
                    End With
                End With
            End If

            sTotalAmountWords = clsNumberInWords.Words_Money(Me._typInvoice.TotalAmount, Me._typConnection)


            ' Anchors the LineYP elements so the footer sits at the bottom of the page (page
            ' height minus its own height), while %LineY1% marks where the body ended.
            clsCommonFunctions.SetXMLPosition(sbFooter, "LineYP", _dPageHeight - iSectionHeight, _typConnection)

            sbFooter.Replace("%LineY1%", Me._iCurrPageHeight)

            sbFooter.Replace("%Terms%", HtmlEncode(_typTerms.Code))
            sbFooter.Replace("%TermsDesc%", HtmlEncode(_typTerms.Description))
            sbFooter.Replace("%TotalGST%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._typInvoice.TotalTax), "Currency")))
            sbFooter.Replace("%TotalAmt%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._typInvoice.TotalAmount), "Currency")))
            sbFooter.Replace("%InvoiceMinimum%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._typInvoice.InvoiceMinimum), "Currency")))
            sbFooter.Replace("%TotalAmountWords%", HtmlEncode(sTotalAmountWords))

            ' For credit notes the fuel-levy total is rebuilt from sub-lines whose TextField5 is a
            ' fuel-levy name, because GetConsignmentLines, which sums it for invoices, does not
            ' run for credit notes.
            If (_bIsCreditNote = True) Then
                _decTotalFuelLevy = 0
                For Each invline In _typInvoice.InvoiceLines
                    For Each AddChg In invline.InvoiceSublines
                        If AddChg.TextField5 = "Fuel Levy" Or AddChg.TextField5 = _sFuelLevyText Then
                            _decTotalFuelLevy += AddChg.NumField1
                        End If
                    Next
                Next
            End If
            sbFooter.Replace("%TotalFuelLevy%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_decTotalFuelLevy), "Currency")))
            ' The pre-tax and levy-free totals come from the invoice header: a total of 110, tax
            ' of 10 and fuel levy of 5 give 100 before GST and 95 without tax and levy.
            sbFooter.Replace("%TotalAmountBeforeGST%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._typInvoice.TotalAmount - Me._typInvoice.TotalTax), "Currency")))

            sbFooter.Replace("%TotalLessTaxAndLevy%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._typInvoice.TotalAmount - Me._typInvoice.TotalTax - _decTotalFuelLevy), "Currency")))

            sbFooter.Replace("%AccountName%", HtmlEncode(typCompanyBank.AccountName).Trim)
            sbFooter.Replace("%CompBSB%", HtmlEncode(typCompanyBank.BSBNo).Trim)
            sbFooter.Replace("%CompBankAccount%", HtmlEncode(typCompanyBank.AccountNo).Trim)


            sbFooter.Replace("%CompanyName%", HtmlEncode(sCompName))
            sbFooter.Replace("%CompanyAddress%", HtmlEncode(sCompAddress))

            ' Only the first INVOICE_MESSAGE row's TextField4 is printed; with no rows the
            ' placeholder is blanked.
            If Me._typConnection.dbcConnector.DatasetIsEmpty(Me._dtsMessages) = TrueFalseErrorType.False Then
                sbFooter.Replace("%InvMessage%", HtmlEncode(Me._dtsMessages.Tables(0).Rows(0)("TextField4").ToString()))
            Else
                sbFooter.Replace("%InvMessage%", "")
            End If
            sFooter = sbFooter.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sFooter
    End Function

    ''' <summary>
    ''' Renders the whole document into page strings and then previews it, writes a PDF or prints
    ''' it, depending on the arguments; with none of these it only returns the pages. The loop adds
    ''' the header, as much body as fits, the summary and remittance once the body is finished, and
    ''' a footer, and repeats while a builder sets _bMoreToCome. Afterwards page numbers are
    ''' substituted, images are collected and the invoice is marked printed. If the printer dialog
    ''' is cancelled, the function exits before marking the invoice and returns Nothing.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean, Optional sPDFPath As String = "", Optional bPrintToPrinter As Boolean = False) As String()

        Try
            Dim iAvailableHeight As Integer
            Dim sHeader As String = ""
            Dim hstImages As Hashtable = New Hashtable

            Me._sPages = New String() {}
            Me._bIsCreditNote = False
            ' A credit note is recognised by NumField7 = 2 on the first invoice line; this
            ' switches the header, body and summary formats.
            If Me._typInvoice.InvoiceLines IsNot Nothing AndAlso Me._typInvoice.InvoiceLines(0).NumField7 = 2 Then
                Me._bIsCreditNote = True
            End If

            ' Set before the first GetFooter call so that call measures the PageFooter and cannot
            ' trigger the final-footer overflow check.
            Me._bMoreToCome = True

            sHeader = GetHeader(iAvailableHeight)

            ' Called only for its height; the footer text is discarded and rebuilt for each page
            ' inside the loop.
            Call GetFooter(Me._iFooterHeight)

            Dim iSectionHeight As Integer

            While (Me._bMoreToCome)
                Me._bMoreToCome = False

                ' From the second page on, the previous page is moved into _sPages and the Y
                ' position restarts at 0.
                If (Me._iPageNumber > 0) Then
                    ReDim Preserve Me._sPages(Me._sPages.Length)
                    Me._sPages(Me._sPages.Length - 1) = Me._stbCurrentPage.ToString()
                    Me._stbCurrentPage = New StringBuilder()
                    Me._iCurrPageHeight = 0
                End If

                Me._iPageNumber += 1

                Me._stbCurrentPage.Append(sHeader)
                Me._iCurrPageHeight += iAvailableHeight
                iSectionHeight = 0

                ' Once the final footer has been pushed onto its own page, the body, summary and
                ' remittance are skipped, leaving room for the document footer that did not fit on
                ' the previous page.
                If (Me._bFinalFooter = False) Then
                    If (Me._bIsCreditNote = True) Then
                        ' The height given to each builder is the page height minus the current Y
                        ' minus the footer height, for example 297 - 60 - 25 = 212.
                        Me._stbCurrentPage.Append(Me.GetCreditLines(Me._dPageHeight - Me._iCurrPageHeight - Me._iFooterHeight, iSectionHeight))
                        Me._iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    Else
                        If Me._bSummariseBySender = True Then
                            Me._stbCurrentPage.Append(Me.GetLines_Sender(Me._dPageHeight - Me._iCurrPageHeight - Me._iFooterHeight, iSectionHeight))
                        Else
                            Me._stbCurrentPage.Append(Me.GetLines(Me._dPageHeight - Me._iCurrPageHeight - Me._iFooterHeight, iSectionHeight))
                        End If

                        Me._iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    End If

                    ' The summary and remittance follow only when the body has finished on this
                    ' page. If either does not fit, it sets _bMoreToCome and is retried on the
                    ' next page, where GetLines and GetCreditLines return empty at once because
                    ' their line counter is already past the end.
                    If (Me._bMoreToCome = False) Then
                        Me._stbCurrentPage.Append(Me.GetSummaryDetails(Me._dPageHeight - Me._iCurrPageHeight - Me._iFooterHeight, iSectionHeight))
                        Me._iCurrPageHeight += iSectionHeight
                        iSectionHeight = 0
                    End If

                    ' Remittance is printed for invoices only, and it needs the due amounts that
                    ' GetSummaryDetails computes just before it.
                    If (Me._bUseRemitDetails = True And Me._bIsCreditNote = False And Me._bMoreToCome = False) Then
                        If (Me._bMoreToCome = False) Then
                            Me._stbCurrentPage.Append(Me.GetRemittanceDetails(Me._dPageHeight - Me._iCurrPageHeight - Me._iFooterHeight, iSectionHeight))
                            Me._iCurrPageHeight += iSectionHeight
                            iSectionHeight = 0
                        End If
                    End If
                End If

                Me._stbCurrentPage.Append(Me.GetFooter(Me._iFooterHeight))
            End While

            ' The last page, still held in the builder, is added after the loop.
            ReDim Preserve Me._sPages(Me._sPages.Length)
            Me._sPages(Me._sPages.Length - 1) = Me._stbCurrentPage.ToString()
            ' Page placeholders are filled only now, when the page count is known: with three
            ' pages, the second page gets %PageNo% 2 and %NumPages% 3.
            For iCounter As Integer = 0 To Me._sPages.Length - 1
                Me._stbCurrentPage = New StringBuilder(Me._sPages(iCounter))
                Me._stbCurrentPage.Replace("%PageNo%", (iCounter + 1))
                Me._stbCurrentPage.Replace("%NumPages%", Me._sPages.Length)
                Me._sPages(iCounter) = Me._stbCurrentPage.ToString()
            Next

            For Each sPage As String In Me._sPages
                clsPrinting.GetPrintingImages(sPage, Me._hstImages, Me._typConnection)
            Next

            Dim ppPrinting = New Print_Preview.PrintPreview(False)

            ' Error suppression is a shared setting of the preview class; it is switched on when
            ' the handler suppresses messages.
            If _typConnection.chlHandler.SuppressMessages = True Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            ' Editing checks
            If bPreview Then
                ' Super users get editing mode in the preview.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    ppPrinting.EditingMode = True
                End If

                Dim typPrintingOption As Print_Preview.PrintingOptions
                ' The printing option passed to the preview depends on whether the invoice type is
                ' an invoice, a credit note or neither.
                Select Case clsInvoice.GetInvoiceRecordType_ByTypeID(_typInvoice.Type_InvCred, _typConnection)
                    Case eInvoiceRecordType.Invoice
                        typPrintingOption = clsPrintingOption.GetDebtorInvoicePrintingOption(_typInvoice.ID, _typConnection)
                    Case eInvoiceRecordType.CreditNotes
                        typPrintingOption = clsPrintingOption.GetDebtorCreditNotesPrintingOption(_typInvoice.ID, _typConnection)
                    Case Else
                        typPrintingOption = clsPrintingOption.GetInvoicePrintingOption(_typInvoice.ID, _typConnection)
                End Select

                ppPrinting.PrintPreview(Me._sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintingOption)
            ElseIf sPDFPath <> "" Then
                ppPrinting.PrintToPDF(sPDFPath, Me._sPages, _typConnection.chlHandler.ApplicationObject, _hstImages)
            ElseIf bPrintToPrinter Then
                Dim ps_Printing As System.Drawing.Printing.PrinterSettings = New System.Drawing.Printing.PrinterSettings()
                Dim DialogResult As DialogResult = ppPrinting.ShowPrintDialog(ps_Printing)
                If DialogResult = System.Windows.Forms.DialogResult.OK Then
                    ' Each print produces one copy: a higher copy count shows a warning message
                    ' and is then reset to 1.
                    If ps_Printing.Copies > 1 Then
                        _typConnection.chlHandler.MLMsg_Handler("clsTMSInvoicePrint_1", MsgBoxStyle.Exclamation)
                    End If
                    ps_Printing.Copies = 1 ' only one copy can be printed
                    ppPrinting.PrintToPrinter(Me._sPages, _typConnection.chlHandler.ApplicationObject, ps_Printing, _hstImages)
                Else
                    Exit Function
                End If
            End If
            ' The preview class reports failures through a shared ErrorException. It is forwarded
            ' to the handler and then cleared, so a later print does not report it again.
            If (Print_Preview.PrintPreview.ErrorException Is Nothing = False) Then
                Me._typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException)
            End If
            Print_Preview.PrintPreview.ErrorException = Nothing

            ' Marks the invoice printed after every output path, including the pages-only path
            ' used by batch printing. GetHeader uses this flag to show the Reprint label next
            ' time.
            clsInvoice.UpdatePrintedFlag(_typInvoice.ID, YesNoType.Yes, _typConnection)
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return Me._sPages

    End Function

    ''' <summary>
    ''' Fills the body with invoice lines from _iLineCounter onward. Each line becomes a consignment
    ''' header (or a minimum-invoice block), its detail sub-lines and a consignment footer.
    ''' iAvailable is the free height and shrinks as blocks are added; iSectionHeight returns the
    ''' height used. A line counts as done only after its footer fits; otherwise _bMoreToCome is set
    ''' and the same line resumes on the next page, continuing its sub-lines without repeating the
    ''' header.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""

        Try
            Dim sbLines As StringBuilder = New StringBuilder()
            Dim sConsignHeader As String = ""
            Dim sMinimumInvoice As String = ""
            Dim iConsignHeaderHeight As Integer
            Dim iConsignPageHeight As Integer
            Dim iMinimumInvoiceHeight As Integer
            Dim iLineDetailHeight As Integer
            Dim iFooterHeight As Integer
            ' Current Y for placing blocks; it starts at the page's running height and moves down
            ' after each detail section and footer.
            Dim dPageHeight As Integer = Me._iCurrPageHeight
            Dim bConsignHeaderAdded As Boolean
            Dim bExtraConsLine As Boolean

            ' Loaded once per call. The header's second value is extra height that must also be
            ' free before a line is started.
            sConsignHeader = GetReportXML("ConsignmentHeader", iConsignHeaderHeight, iConsignPageHeight)
            sMinimumInvoice = GetReportXML("MinimumInvoice", iMinimumInvoiceHeight)

            Do While (Me._iLineCounter < Me._typInvoice.InvoiceLines.Length)
                bConsignHeaderAdded = False
                bExtraConsLine = False
                ' A line is started only when a consignment header plus that extra height fits,
                ' even for a line resumed from the previous page.
                If (iAvailable < (iConsignHeaderHeight + iConsignPageHeight)) Then
                    Me._bMoreToCome = True
                    Exit Do
                End If

                ' The consignment is loaded only when the line refers to a different one, so
                ' consecutive lines of one consignment reuse it.
                If Me._typConsignment.ID <> Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField1 Then GetConsignment(Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField1, Me._typConnection)

                If (Me._lLastLineID <> Me._typInvoice.InvoiceLines(Me._iLineCounter).ID) Then
                    ' NumField7 = 3 marks a minimum-invoice line, which prints the MinimumInvoice
                    ' block instead of a consignment header and details.
                    If (Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField7 = 3) Then
                        sbLines.Append(Me.GetMinimumInvoice(sMinimumInvoice, dPageHeight))
                        bExtraConsLine = True
                    Else
                        ' When invoices are raised against a parent, a line whose debtor NumField8
                        ' is set and differs from the invoice customer first gets a debtor header.
                        ' Its height is taken from how far GetDebtorHeader moved dPageHeight: Y
                        ' moving from 80 to 86 adds 6 to both the used and the consumed height.
                        If _typConsignmentInvoicing.GetValue_DefaultValue("CN_INV_RAISE_AGAINST_PARENT") = clsYesNoVar.Yes(Me._typConnection) AndAlso
                            (Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField8 > 0 And
                            Not Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField8 = Me._typInvoice.CustID) Then
                            Dim iDebtorTop As Integer = dPageHeight
                            sbLines.AppendLine(Me.GetDebtorHeader(dPageHeight))
                            iSectionHeight += dPageHeight - iDebtorTop
                            iAvailable -= dPageHeight - iDebtorTop
                        End If
                        sbLines.Append(Me.GetConsignmentHeader(sConsignHeader, dPageHeight))
                        bConsignHeaderAdded = True
                        _decConsignmentFuelLevy = 0
                    End If
                    ' Recording the line ID makes a resumed line skip this block on the next page,
                    ' and the sub-line counter restarts only here.
                    Me._lLastLineID = Me._typInvoice.InvoiceLines(Me._iLineCounter).ID
                    Me._iSubLineCounter = 0
                End If

                If bExtraConsLine Then
                    iLineDetailHeight = iMinimumInvoiceHeight
                    iSectionHeight += iMinimumInvoiceHeight
                    iAvailable -= iMinimumInvoiceHeight
                Else
                    iLineDetailHeight = 0
                    sbLines.Append(Me.GetConsignmentLines(iAvailable, dPageHeight, iLineDetailHeight))
                    ' The header and the first detail line start at the same Y, so only the larger
                    ' of the two heights is counted when a header was added. A detail height of 12
                    ' under a header of 8 counts 12; a detail height of 6, or none, counts 8.
                    If iLineDetailHeight > iConsignHeaderHeight Or bConsignHeaderAdded = False Then
                        iSectionHeight += iLineDetailHeight
                        iAvailable -= iLineDetailHeight
                    Else
                        ' need to minus the header height as it hasn't printed a detail line yet
                        iSectionHeight += iConsignHeaderHeight
                        iAvailable -= iConsignHeaderHeight
                    End If
                End If

                dPageHeight += iLineDetailHeight

                ' Adding footer to consignment
                If Not Me._bMoreToCome Then
                    ' The footer's bottom edge is computed from the page's running height plus the
                    ' height used so far, so it lines up with the section even when dPageHeight
                    ' trails behind.
                    sbLines.Append(Me.GetConsignmentFooter(iAvailable, dPageHeight, iFooterHeight, Me._iCurrPageHeight + iSectionHeight))
                End If

                If Me._bMoreToCome Then
                    Exit Do
                Else
                    iSectionHeight += iFooterHeight
                    ' Y is recomputed from the used height after each footer, so the next line
                    ' starts directly below it.
                    dPageHeight = Me._iCurrPageHeight + iSectionHeight
                    iAvailable -= iFooterHeight
                End If

                ' The line counter advances only after the footer has been added.
                Me._iLineCounter += 1
            Loop
            sLines = sbLines.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Credit-note version of the body. For each invoice line it adds a CreditNoteHeader, the
    ''' credit detail sub-lines and a CreditNoteFooter, tracking Y in iOldSectionHeight. Unlike
    ''' GetLines, the header is added again when a line resumes on a new page, while the sub-line
    ''' counter continues from where it stopped. A line is finished only when its footer fits.
    ''' </summary>
    Private Function GetCreditLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""

        Try
            Dim sbLines As StringBuilder = New StringBuilder()
            Dim sConsignHeader As String = ""
            Dim iConsignHeaderHeight As Integer
            Dim iOldSectionHeight As Integer = Me._iCurrPageHeight

            sConsignHeader = GetReportXML("CreditNoteHeader", iConsignHeaderHeight)

            Do While (Me._iLineCounter < Me._typInvoice.InvoiceLines.Length)
                If (iAvailable < iConsignHeaderHeight) Then
                    Me._bMoreToCome = True
                    Exit Do
                End If

                sbLines.Append(sConsignHeader)
                If Me._lLastLineID <> Me._typInvoice.InvoiceLines(Me._iLineCounter).ID Then Me._iSubLineCounter = 0
                Me._lLastLineID = Me._typInvoice.InvoiceLines(Me._iLineCounter).ID

                With Me._typInvoice.InvoiceLines(Me._iLineCounter)

                    ' Replace works on the whole builder, but earlier blocks already have their
                    ' placeholders filled, so only the header just appended is affected. Each
                    ' appended block must therefore be fully filled before the next one is added.
                    sbLines.Replace("%LineY1%", iOldSectionHeight - 1)
                    sbLines.Replace("%LineY2%", iOldSectionHeight)
                    sbLines.Replace("%LineY3%", iOldSectionHeight + iConsignHeaderHeight)

                    sbLines.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_DDMMYY")))
                    sbLines.Replace("%ConReference%", HtmlEncode(.TextField1))
                    sbLines.Replace("%ConNumber%", HtmlEncode(.TextField8))

                    sbLines.Replace("%CustReference%", HtmlEncode(.TextField9))
                    sbLines.Replace("%ConCreditHeaderNote%", HtmlEncode(.Notes))

                    iSectionHeight += iConsignHeaderHeight
                    iAvailable -= iConsignHeaderHeight
                    iOldSectionHeight = iOldSectionHeight + iConsignHeaderHeight
                End With

                Dim iLineHeight As Integer = 0

                sbLines.Append(Me.GetCreditDetails(iAvailable, iOldSectionHeight, iLineHeight))
                iSectionHeight += iLineHeight
                iOldSectionHeight = iOldSectionHeight + iLineHeight
                iAvailable -= iLineHeight

                If Me._bMoreToCome Then
                    Exit Do
                End If

                iLineHeight = 0
                sbLines.Append(Me.GetCreditFooter(iAvailable, iOldSectionHeight, iLineHeight))
                iSectionHeight += iLineHeight
                iOldSectionHeight = iOldSectionHeight + iLineHeight
                iAvailable -= iLineHeight

                If Me._bMoreToCome Then
                    Exit Do
                End If

                Me._iLineCounter += 1
            Loop
            sLines = sbLines.ToString()
        Catch ex As Exception

            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sLines
    End Function

#Region " Credit Details "
    ''' <summary>
    ''' Adds one CreditLineDetail block for each remaining sub-line of the current line, starting at
    ''' _iSubLineCounter and at Y iHeight, until the next block would not fit. It then sets
    ''' _bMoreToCome and leaves the counter on the first sub-line not printed.
    ''' </summary>
    Private Function GetCreditDetails(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""
        Try
            Dim sbLines As StringBuilder = New StringBuilder()
            Dim sLineDetail As String = ""
            Dim iLineDetailHeight As Integer

            sLineDetail = GetReportXML("CreditLineDetail", iLineDetailHeight)

            Do While (Me._iSubLineCounter < Me._typInvoice.InvoiceLines(Me._iLineCounter).InvoiceSublines.Length)
                If (iAvailable < (iLineDetailHeight)) Then
                    Me._bMoreToCome = True
                    Exit Do
                End If

                sbLines.Append(sLineDetail)

                With Me._typInvoice.InvoiceLines(Me._iLineCounter).InvoiceSublines(Me._iSubLineCounter)
                    sbLines.Replace("%LineY1%", iHeight)
                    sbLines.Replace("%LineY11%", iHeight + iLineDetailHeight - 3)
                    sbLines.Replace("%LineY2%", iHeight + iLineDetailHeight)
                    sbLines.Replace("%LineY3%", iHeight)

                    sbLines.Replace("%ConsignmentNo%", HtmlEncode(.TextField1))
                    sbLines.Replace("%ConsignmentRef%", HtmlEncode(.TextField2))
                    sbLines.Replace("%CustomerRef%", HtmlEncode(.TextField3))
                    sbLines.Replace("%ConsignmentCreditLineNote%", HtmlEncode(.TextField4))
                    sbLines.Replace("%ChargeDetails%", HtmlEncode(.TextField5))
                    sbLines.Replace("%ChargeAmount%", Me._typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency"))

                    iHeight = iHeight + iLineDetailHeight
                    iSectionHeight += iLineDetailHeight
                    iAvailable -= iLineDetailHeight
                End With
                Me._iSubLineCounter += 1
            Loop

            sLines = sbLines.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sLines


    End Function

    ''' <summary>
    ''' Adds the CreditNoteFooter for the current line and adds the line's NumField3 and Amount to
    ''' the running GST and current totals used by the summary. If the footer does not fit,
    ''' _bMoreToCome is set, an empty string is returned and the totals are left unchanged, so the
    ''' footer and its totals come on the next page.
    ''' </summary>
    Private Function GetCreditFooter(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String

        Try
            Dim sbLines As StringBuilder = New StringBuilder()
            Dim sLineDetail As String = ""
            Dim iLineDetailHeight As Integer

            sLineDetail = GetReportXML("CreditNoteFooter", iLineDetailHeight)
            If (iAvailable < iLineDetailHeight) Then
                Me._bMoreToCome = True
                Return ""
            End If

            sbLines.Append(sLineDetail)

            With Me._typInvoice.InvoiceLines(Me._iLineCounter)
                sbLines.Replace("%LineY1%", iHeight)
                sbLines.Replace("%LineY2%", iHeight + iLineDetailHeight)
                sbLines.Replace("%LineY3%", iHeight)
                sbLines.Replace("%LineY31%", iHeight + 4)
                sbLines.Replace("%ChargeAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                sbLines.Replace("%TotalAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.Amount, "Currency")))
                sbLines.Replace("%TotalGST%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._typInvoice.TotalTax), "Currency")))
                sbLines.Replace("%TotalAmountBeforeGST%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.Amount - Convert.ToDouble(Me._typInvoice.TotalTax), "Currency")))

                Me._decGSTTotal += .NumField3
                Me._decCurTotal += .Amount
            End With

            iSectionHeight += iLineDetailHeight
            Return sbLines.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return ""
    End Function

#End Region


#Region " Consignment Details "

    ''' <summary>
    ''' Fills the MinimumInvoice template for the current line at Y iPageHeight, showing the line's
    ''' Notes and NumField2 as the charge. GetLines counts its height from the template's section
    ''' height.
    ''' </summary>
    Private Function GetMinimumInvoice(sMinimumInvoice As String, iPageHeight As Integer) As String
        Try
            Dim sbLines As StringBuilder = New StringBuilder(sMinimumInvoice)

            With Me._typInvoice.InvoiceLines(Me._iLineCounter)

                'Changing values not length of text lines
                sbLines.Replace("%LineY1%", iPageHeight - 1)
                sbLines.Replace("%LineY2%", iPageHeight)
                sbLines.Replace("%LineY3%", iPageHeight + 4)
                sbLines.Replace("%LineY4%", iPageHeight + 6)
                sbLines.Replace("%LineY5%", iPageHeight + 9)

                sbLines.Replace("%Description%", HtmlEncode(.Notes))
                sbLines.Replace("%ChargeAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.NumField2, "Currency")))

            End With

            sMinimumInvoice = sbLines.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sMinimumInvoice
    End Function

    ''' <summary>
    ''' Fills a consignment header template for the current invoice line at Y iPageHeight. It uses
    ''' the line's sender and receiver addresses (NumField5, NumField6), their names (TextField6,
    ''' TextField7) and the loaded shared consignment. iPageHeight is passed by value, so the caller
    ''' must advance its own Y. On error the unfilled template is returned.
    ''' </summary>
    Private Function GetConsignmentHeader(sConsignmentHeader As String, iPageHeight As Integer) As String

        Try
            Dim sbLines As StringBuilder = New StringBuilder(sConsignmentHeader)

            Dim sSender As String = ""
            Dim sSenderName As String = ""
            Dim sSenderSuburb As String = ""
            Dim sSenderPostcode As String = ""
            Dim sSenderBanner As String = ""
            Dim clsSenderAddr As cls_Address = New cls_Address()

            Dim sReceiver As String = ""
            Dim sReceiverName As String = ""
            Dim sReceiverSuburb As String = ""
            Dim sReceiverPostcode As String = ""
            Dim sReceiverBanner As String = ""
            Dim clsReceiverAddr As cls_Address = New cls_Address()
            Dim sDeliveryZone As String = ""
            Dim sFreightType As String = ""

            With Me._typInvoice.InvoiceLines(Me._iLineCounter)

                'Changing values not length of text lines 
                clsCommonFunctions.SetXMLPosition(sbLines, "%LineY@%", iPageHeight, _typConnection)
                sbLines.Replace("%LineY1%", iPageHeight - 1)
                sbLines.Replace("%LineY2%", iPageHeight)
                sbLines.Replace("%LineY3%", iPageHeight + 4)
                sbLines.Replace("%LineY4%", iPageHeight + 6)
                sbLines.Replace("%LineY5%", iPageHeight + 9)
                sbLines.Replace("%LineY55%", iPageHeight + 8)


                clsAddress.GetAddress(_typConnection, .NumField5, clsSenderAddr)
                clsAddress.GetAddress(_typConnection, .NumField6, clsReceiverAddr)

                sSenderName = .TextField6
                With clsSenderAddr
                    sSender = (sSenderName & vbNewLine)
                    sSender = (sSender & .Suburb & vbNewLine & ._StateCode & " " & .Postcode)
                    sSenderBanner = .Suburb & " " & ._StateCode & " " & .Postcode
                    sSenderSuburb = .Suburb
                    sSenderPostcode = .Postcode
                End With

                sReceiverName = .TextField7
                With clsReceiverAddr
                    sReceiver = (sReceiverName & vbNewLine)
                    sReceiver = (sReceiver & .Suburb & vbNewLine & ._StateCode & " " & .Postcode)
                    sReceiverBanner = .Suburb & " " & ._StateCode & " " & .Postcode
                    sReceiverSuburb = .Suburb
                    sReceiverPostcode = .Postcode
                End With

                ' The zone code is looked up only when GET_RECEIVER_ZONE is on; otherwise the
                ' placeholder prints blank.
                If Me._bGetReceiverZone Then
                    sDeliveryZone = GetDeliveryZone(_typConsignment.ReceiverAreaID, _typConsignment.ChargeZoneID)
                End If

                sbLines.Replace("%ConDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(.DateField1, "DATE_DDMMYY")))
                sbLines.Replace("%ConNumber%", HtmlEncode(.TextField1))
                sbLines.Replace("%CustReference%", HtmlEncode(.TextField5))

                sbLines.Replace("%ConsignNumber%", HtmlEncode(.TextField8))
                sbLines.Replace("%ConsignCustRef%", HtmlEncode(.TextField9))

                sbLines.Replace("%ConRefNumber%", HtmlEncode(.TextField8))
                sbLines.Replace("%JobReference%", HtmlEncode(_typConsignment.Job_Reference))

                sFreightType = _typConnection.prmParameters.GetParamClass("FREIGHT_TYPE", SearchParam_SortByTypes.ID, _typConsignment.FreightTypeID).Description
                sbLines.Replace("%FreightType%", HtmlEncode(sFreightType))

                sbLines.Replace("%SenderReceiver%", HtmlEncode(sSender & vbNewLine & sReceiver))

                sbLines.Replace("%SenderName%", HtmlEncode(sSenderName))
                sbLines.Replace("%SenderSuburb%", HtmlEncode(sSenderSuburb))
                sbLines.Replace("%SenderPostCode%", HtmlEncode(sSenderPostcode))
                sbLines.Replace("%SenderAddr%", HtmlEncode(sSenderBanner))

                sbLines.Replace("%SenderDetail%", HtmlEncode(sSender))
                sbLines.Replace("%ReceiverName%", HtmlEncode(sReceiverName))
                sbLines.Replace("%ReceiverSuburb%", HtmlEncode(sReceiverSuburb))
                sbLines.Replace("%ReceiverPostCode%", HtmlEncode(sReceiverPostcode))
                sbLines.Replace("%ReceiverAddr%", HtmlEncode(sReceiverBanner))

                sbLines.Replace("%ReceiverDetail%", HtmlEncode(sReceiver))
                sbLines.Replace("%AreaFrom%", HtmlEncode(_typConsignment._SenderAreaCode))
                sbLines.Replace("%AreaTo%", HtmlEncode(_typConsignment._ReceiverAreaCode))
                ' The customer columns show the other party. If the invoiced customer's name
                ' (upper-cased in GetHeader) equals the receiver's name, the sender is shown,
                ' otherwise the receiver. For example, a customer and receiver both named X show
                ' the sender's details.
                If Me._sCustomerName = sReceiverName.ToUpper Then
                    sbLines.Replace("%CustomerName%", HtmlEncode(sSenderName))
                    sbLines.Replace("%CustomerSuburb%", HtmlEncode(sSenderSuburb))
                    sbLines.Replace("%CustomerPostCode%", HtmlEncode(sSenderPostcode))
                Else
                    sbLines.Replace("%CustomerName%", HtmlEncode(sReceiverName))
                    sbLines.Replace("%CustomerSuburb%", HtmlEncode(sReceiverSuburb))
                    sbLines.Replace("%CustomerPostCode%", HtmlEncode(sReceiverPostcode))
                End If


                sbLines.Replace("%ReceiverZone%", HtmlEncode(sDeliveryZone))

            End With

            ' An overridden subtotal on the consignment is shown in this placeholder; otherwise it
            ' is blank.
            If _typConsignment.OverrideSubTotal = YesNoType.Yes Then
                sbLines.Replace("%OverrideSubtotal%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_typConsignment.SubTotal), "Currency")))
            Else
                sbLines.Replace("%OverrideSubtotal%", HtmlEncode(""))
            End If


            Return sbLines.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)

        End Try
        Return sConsignmentHeader
    End Function

    ''' <summary>
    ''' Adds the ConsignmentFooter for the current line if its height fits in iAvailable; otherwise
    ''' it sets _bMoreToCome and returns an empty string without touching the totals.
    ''' iBottomPosition is the Y the caller has reached and sets the footer's bottom line. On
    ''' success the line's NumField3 and Amount join the GST and current totals, and the item count
    ''' and weight come from the consignment's lines.
    ''' </summary>
    Private Function GetConsignmentFooter(iAvailable As Integer, iPageHeight As Integer, ByRef iSectionHeight As Integer, iBottomPosition As Integer) As String
        Dim sLines As String = ""

        Try
            Dim sbLines As StringBuilder = New StringBuilder
            Dim iNewPageHeight As Integer
            Dim dtePreviousFinYear As Date
            Dim sFuelLevyPercent As String = ""
            sbLines.Append(GetReportXML("ConsignmentFooter", iSectionHeight))

            If iAvailable < iSectionHeight Then
                Me._bMoreToCome = True
                Return ""
            End If

            sbLines.Replace("%LineY1%", iPageHeight - 1)
            iNewPageHeight = iBottomPosition + iSectionHeight
            sbLines.Replace("%LineY2%", iNewPageHeight)
            sbLines.Replace("%LineY3%", iPageHeight)
            sbLines.Replace("%LineY4%", iPageHeight + 4)
            With Me._typInvoice.InvoiceLines(Me._iLineCounter)
                If _decConsignmentFuelLevy > 0 Then
                    dtePreviousFinYear = .DateField1
                    ' The fuel-levy percentage is shown only when the consignment carried a levy.
                    ' NumField1 is the consignment ID passed to the rate lookup.
                    sFuelLevyPercent = " (" & GetFuelLevyPercent(_typInvoice.CustID, dtePreviousFinYear, .NumField1) & "%)"
                    sbLines.Replace("%FuelLevyPerc%", HtmlEncode(sFuelLevyPercent))
                Else
                    sbLines.Replace("%FuelLevyPerc%", HtmlEncode(""))
                End If

                ' The nett amount removes tax and this consignment's levy: an Amount of 110,
                ' NumField3 of 10 and a levy of 5 give 95.
                Dim decNettAmount As Decimal = .Amount - .NumField3 - _decConsignmentFuelLevy

                sbLines.Replace("%NettAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(decNettAmount), "Currency")))
                sbLines.Replace("%FuelLevy%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_decConsignmentFuelLevy), "Currency")))
                sbLines.Replace("%ChargeAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.NumField3, "Currency")))
                sbLines.Replace("%TotalAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.Amount, "Currency")))
                sbLines.Replace("%ConNumber%", HtmlEncode(.TextField1))

                Me._decGSTTotal += .NumField3
                Me._decCurTotal += .Amount
            End With
            If _typConsignment.OverrideSubTotal = YesNoType.Yes Then
                sbLines.Replace("%OverrideSubtotal%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(_typConsignment.SubTotal), "Currency")))
            Else
                sbLines.Replace("%OverrideSubtotal%", HtmlEncode(""))
            End If
            Dim iTotalItems As Integer = clsConsignmentLine.GetTotalItems(Me._typConsignment.ID, Me._typConnection)
            sbLines.Replace("%TotalItems%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(iTotalItems, "Decimal")))

            Dim decTotalItems As Decimal = clsConsignmentLine.GetTotalWeight(Me._typConsignment.ID, _typConnection)
            sbLines.Replace("%TotalWeight%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(decTotalItems), "Decimal")))

            sLines = sbLines.ToString()

            iAvailable -= iSectionHeight
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Adds a DebtorHeader for the debtor in the current line's NumField8, looking up its number
    ''' and name. The header is placed at iHeight, and iHeight is then moved down by the section
    ''' height so the caller can measure it.
    ''' </summary>
    Private Function GetDebtorHeader(ByRef iHeight As Integer) As String
        Dim sbDebtorHead As New StringBuilder
        Try
            Dim sDebtorCode As String = ""
            Dim sDebtorDesc As String = ""
            Dim iSectionHeight As Integer

            sbDebtorHead.AppendLine(GetReportXML("DebtorHeader", iSectionHeight))

            clsCommonFunctions.GetDetail(Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField8, sDebtorCode, sDebtorDesc, AdvancedTextBox.eSearchField.ID, "Debtor", "DebtorNo", "DebtorName", True, "DebtorID", _typConnection.chlHandler)
            clsCommonFunctions.SetXMLPosition(sbDebtorHead, "LineYPlus", iHeight, _typConnection)
            sbDebtorHead.Replace("%DebtorCode%", HtmlEncode(sDebtorCode))
            sbDebtorHead.Replace("%DebtorDesc%", HtmlEncode(sDebtorDesc))
            iHeight += iSectionHeight

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sbDebtorHead.ToString

    End Function

    ''' <summary>
    ''' Adds the current line's sub-lines from _iSubLineCounter using three kinds of block:
    ''' LineDetail for the main sub-line (index 0), ExtraConsLine for other consignment sub-lines,
    ''' and ExtraChargeLineDetail for charges. Unless separate lines are on, these stack in separate
    ''' columns with their own Y trackers, and the returned height is stretched to cover the tallest
    ''' column. The field counter is the loop variable, so when a block does not fit the loop exits
    ''' with it on that sub-line, ready for the next page.
    ''' </summary>
    Private Function GetConsignmentLines(iAvailable As Integer, iPageHeight As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""
        Try
            Dim sbLines As StringBuilder = New StringBuilder()

            Dim sLineDetail As String = ""
            Dim iLineDetailHeight As Integer
            Dim sExtraLineDetail As String = ""
            Dim iExtraLineDetailHeight As Integer
            Dim sExtraConsignLine As String = ""
            Dim iExtraConsignLine As Integer
            Dim bExtraChgLine As Boolean
            Dim iTmpPageHeight As Integer
            Dim decVolEquiv As Decimal
            Dim lZoneID As Long
            Dim lCustID As Long
            Dim dChargeDate As Date
            Dim iPageHeightExtraLine As Integer
            Dim bConsignmentAvailable As Boolean
            Dim sDescription As String = ""
            Dim iTmpExtraLineDetailHeight As Integer
            Dim iTmpLineDetailHeight As Integer
            Dim iPageHeightExtraCharge As Integer
            Dim sFuelLevyPercent As String = ""
            Dim iConsignHeaderHeight As Integer
            Dim lConsignNumID As Long = 0

            lConsignNumID = Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField1
            lCustID = Me._typInvoice.CustID
            dChargeDate = Me._typInvoice.InvoiceLines(Me._iLineCounter).DateField1

            sLineDetail = GetReportXML("LineDetail", iLineDetailHeight)
            sExtraLineDetail = GetReportXML("ExtraChargeLineDetail", iExtraLineDetailHeight)
            sExtraConsignLine = GetReportXML("ExtraConsLine", iExtraConsignLine)


            iTmpPageHeight = iPageHeight
            iPageHeightExtraLine = iTmpPageHeight
            iPageHeightExtraCharge = iTmpPageHeight

            For Me._iSubLineCounter = Me._iSubLineCounter To Me._typInvoice.InvoiceLines(Me._iLineCounter).InvoiceSublines.Length - 1

                With Me._typInvoice.InvoiceLines(Me._iLineCounter).InvoiceSublines(Me._iSubLineCounter)
                    decVolEquiv = 0
                    bConsignmentAvailable = False
                    bExtraChgLine = False
                    ' Charge sub-lines have no item count and no item description. When
                    ' HIDE_ZEROVALUE_EXTRACHARGE is on, a zero-value charge is dropped before any
                    ' space check.
                    If .NumField3 = 0 And .TextField2.Trim = "" Then
                        If _bHideZeroValueExtraChg = True And .NumField1 = 0 Then
                            Continue For
                        End If

                        If (iAvailable < (iExtraLineDetailHeight)) Then
                            Me._bMoreToCome = True
                            Exit For
                        End If
                        ' Fuel levy is added to both totals before the hide check, so hidden levy
                        ' lines still count in the footer and the summary.
                        If .TextField1 = "Fuel Levy" Or .TextField1 = _sFuelLevyText Then
                            _decTotalFuelLevy += .NumField1
                            _decConsignmentFuelLevy += .NumField1
                            If _bHideFuelLevyLines Then
                                Continue For
                            End If
                            sFuelLevyPercent = " (" & GetFuelLevyPercent(_typInvoice.CustID, dChargeDate, lConsignNumID) & "%)"
                        Else
                            sFuelLevyPercent = ""
                        End If
                        sbLines.Append(sExtraLineDetail)
                        bExtraChgLine = True
                    Else
                        ' Index 0 is the main consignment line. Only it gets the cubic-conversion
                        ' volume equivalent from pricing; other sub-lines show 0.
                        If Me._iSubLineCounter = 0 Then
                            If (iAvailable < (iLineDetailHeight)) Then
                                Me._bMoreToCome = True
                                Exit For
                            End If
                            lZoneID = Me._typConsignment.ChargeZoneID
                            decVolEquiv = clsPricing.Consignment(Me._typConnection).GetCubicConversion(lCustID, dChargeDate, .NumField4, lZoneID, False)
                            sbLines.Append(sLineDetail)
                        Else
                            If (iAvailable < (iExtraConsignLine)) Then
                                Me._bMoreToCome = True
                                Exit For
                            End If
                            sbLines.Append(sExtraConsignLine)
                            bConsignmentAvailable = True
                        End If
                    End If
                    ' Each block's Y placeholders are filled from the tracker of its own column;
                    ' in separate-line mode every block uses the single main tracker.
                    If Me._bPrintSeparateConsLine Then
                        sbLines.Replace("%LineY1%", iTmpPageHeight - 1)
                        sbLines.Replace("%LineY2%", iTmpPageHeight + iLineDetailHeight + 1)
                        sbLines.Replace("%LineY3%", iTmpPageHeight)
                        sbLines.Replace("%LineY4%", iTmpPageHeight + 4)
                        sbLines.Replace("%LineY5%", iTmpPageHeight + 8)
                    ElseIf bConsignmentAvailable Then
                        sbLines.Replace("%LineY1%", iPageHeightExtraLine - 1)
                        sbLines.Replace("%LineY2%", iPageHeightExtraLine + iExtraConsignLine)
                        sbLines.Replace("%LineY3%", iPageHeightExtraLine + 1)
                    ElseIf bExtraChgLine Then
                        sbLines.Replace("%LineY1%", iPageHeightExtraCharge - 1)
                        sbLines.Replace("%LineY2%", iPageHeightExtraCharge + iExtraLineDetailHeight)
                        sbLines.Replace("%LineY3%", iPageHeightExtraCharge)
                    Else
                        sbLines.Replace("%LineY1%", iTmpPageHeight - 1)
                        sbLines.Replace("%LineY2%", iTmpPageHeight + iLineDetailHeight + 1)
                        sbLines.Replace("%LineY3%", iTmpPageHeight)
                        sbLines.Replace("%LineY4%", iTmpPageHeight + 4)
                        sbLines.Replace("%LineY5%", iTmpPageHeight + 8)
                    End If


                    If .NumField3 = 0 Then
                        sbLines.Replace("%ItemDesc%", HtmlEncode(.TextField2))
                    Else
                        sbLines.Replace("%ItemDesc%", HtmlEncode(.NumField3 & " " & .TextField2))
                    End If

                    sbLines.Replace("%Items%", HtmlEncode(.NumField3))
                    If .TextField2 = "" Then
                        sDescription = .TextField1
                    ElseIf _bUseCommodityDesc = True Then
                        sDescription = GetCommodityDesc(.TextField2)
                    Else
                        sDescription = .TextField2
                    End If
                    sbLines.Replace("%Description%", HtmlEncode(sDescription))
                    sbLines.Replace("%ItemWeight%", HtmlEncode(.NumField5))
                    sbLines.Replace("%ItemCubic%", HtmlEncode(.NumField4))
                    sbLines.Replace("%ItemEqu%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(decVolEquiv), "Decimal")))
                    sbLines.Replace("%ChargeQuantity%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.NumField6, "Decimal")))
                    sbLines.Replace("%ChargeRate%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.NumField7, "DecimalTwo")))

                    sbLines.Replace("%ChargeDetails%", HtmlEncode(.TextField1 & sFuelLevyPercent))

                    sbLines.Replace("%ConRefNumber%", HtmlEncode(GetConsignmentLineDetail("Reference", .LineID)))
                    sbLines.Replace("%LineItems%", HtmlEncode(GetConsignmentLineDetail("Items", .LineID)))
                    sbLines.Replace("%LineWeight%", HtmlEncode(GetConsignmentLineDetail("Weight", .LineID)))
                    ' With an overridden consignment subtotal and SUBTOTAL_BLANK_PRINT on, amounts
                    ' on non-charge lines are blanked, so only the override shows.
                    If _typConsignment.OverrideSubTotal = YesNoType.Yes _
                        And bExtraChgLine = False And
                        _typConsignmentInvoicePrinting.GetValue_DefaultValue("SUBTOTAL_BLANK_PRINT") = clsYesNoVar.Yes(_typConnection) Then
                        sbLines.Replace("%ChargeAmount%", HtmlEncode(""))
                        sbLines.Replace("%LineChargeAmount%", HtmlEncode(""))
                        sbLines.Replace("%LineUnitPrice%", HtmlEncode(""))
                    Else
                        sbLines.Replace("%ChargeAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(.NumField1, "Currency")))
                        sbLines.Replace("%LineChargeAmount%", HtmlEncode(GetConsignmentLineDetail("LineTotal", .LineID)))
                        sbLines.Replace("%LineUnitPrice%", HtmlEncode(GetConsignmentLineDetail("LineUnitPrice", .LineID)))
                    End If


                    ' Height bookkeeping per column: a charge or extra line adds to the section
                    ' height only once its column's running total exceeds the height already used.
                    ' At Y 100, with a main line height of 5 and a charge height of 4, the main
                    ' line uses 5 and moves the charge column to 104. A first charge brings that
                    ' column's total to 4, not above 5, so nothing is added; a second makes 8,
                    ' which adds 4 for a section of 9.
                    If Me._bPrintSeparateConsLine Then
                        If (Me._bPrintConsDetailsOnLine = True And (bExtraChgLine = True Or bConsignmentAvailable = True)) Then
                            sbLines.Append(Me.GetConsignmentHeader(GetReportXML("ConsignmentHeader", iConsignHeaderHeight), iTmpPageHeight))
                        End If
                        iTmpPageHeight += iLineDetailHeight
                        iSectionHeight += iLineDetailHeight
                        iAvailable -= iLineDetailHeight
                    ElseIf bExtraChgLine = True Then
                        iTmpLineDetailHeight += iExtraLineDetailHeight
                        iPageHeightExtraCharge += iExtraLineDetailHeight
                        If (iTmpLineDetailHeight > iSectionHeight) Then
                            iSectionHeight += iExtraLineDetailHeight
                            iAvailable -= iExtraLineDetailHeight
                        End If
                    ElseIf bConsignmentAvailable = True Then
                        iTmpExtraLineDetailHeight = iTmpExtraLineDetailHeight + iExtraConsignLine
                        iPageHeightExtraLine = iPageHeightExtraLine + iExtraConsignLine
                        If (iTmpExtraLineDetailHeight > iSectionHeight) Then
                            iSectionHeight += iExtraConsignLine
                            iAvailable -= iExtraConsignLine
                        End If
                    Else
                        iTmpPageHeight += iLineDetailHeight
                        iSectionHeight += iLineDetailHeight
                        iAvailable -= iLineDetailHeight
                        ' A main line moves the extra-line column down by 3 and the charge column
                        ' down by one charge height, so those columns start below the main line's
                        ' top.
                        iPageHeightExtraLine = iPageHeightExtraLine + 3
                        iPageHeightExtraCharge += iExtraLineDetailHeight
                    End If
                End With

            Next
            ' Stretches the returned height so the next block clears the extra-line column, or
            ' failing that the charge column. In the example above the charge column ends at 112,
            ' so a height of 9 becomes 12.
            If iPageHeight + iSectionHeight < iPageHeightExtraLine Then
                iSectionHeight = iPageHeightExtraLine - iPageHeight
            ElseIf iPageHeight + iSectionHeight < iPageHeightExtraCharge Then
                iSectionHeight = iPageHeightExtraCharge - iPageHeight
            End If

            sLines = sbLines.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Adds the summary block once per document, guarded by _bHasPrintedSummary. It computes the
    ''' now-due and overdue amounts from unpaid debtor transactions, stores them in fields for
    ''' GetRemittanceDetails, and fills in the totals built up by the line footers. If the block
    ''' does not fit, it returns empty with zero height and sets _bMoreToCome, so it is retried on
    ''' the next page.
    ''' </summary>
    Private Function GetSummaryDetails(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sSummaryDetails As String = ""
        Try
            Dim sbSummaryDetails As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim typCompBank As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(Me._typCompanyInfo.BankAccountID, Me._typConnection)
            Dim iPageHeight As Integer
            Dim dteStartWeek As Date
            Dim dteEndWeek As Date
            Dim dteDueDate As Date
            Dim iWeek As Integer


            If (Me._bHasPrintedSummary = True) Then
                Return ""
            End If

            If (Me._bIsCreditNote = True) Then
                sbSummaryDetails.Append(GetReportXML("CreditSummaryDetails", iSectionHeight))
            Else
                sbSummaryDetails.Append(GetReportXML("SummaryDetails", iSectionHeight))
            End If

            If (iAvailable < iSectionHeight) Then
                iSectionHeight = 0
                Me._bMoreToCome = True
                Return ""
            End If

            iPageHeight = Me._iCurrPageHeight

            ' Now-due covers the two weeks ending on the period end. With the period ending on the
            ' 20th, the window runs from the 7th at 00:00:00 to the 20th at 23:59:59, excluding
            ' this invoice's own transactions.
            dteStartWeek = Me._dteWeekEnd.AddDays(-13)
            dteStartWeek = New Date(dteStartWeek.Year, dteStartWeek.Month, dteStartWeek.Day, 0, 0, 0)

            dteEndWeek = New Date(Me._dteWeekEnd.Year, Me._dteWeekEnd.Month, Me._dteWeekEnd.Day, 23, 59, 59)
            Me._decExistDue = Me.GetDebtorTransactionAmount(dteStartWeek, dteEndWeek, Me._typInvoice.ID)
            ' Overdue is everything unpaid up to the day before that window, the 6th at 23:59:59
            ' in the example. New Date has year 1, which GetDebtorTransactionAmount treats as
            ' having no lower bound.
            dteEndWeek = dteStartWeek.AddDays(-1)
            dteEndWeek = New Date(dteEndWeek.Year, dteEndWeek.Month, dteEndWeek.Day, 23, 59, 59)
            Me._decOverDue = Me.GetDebtorTransactionAmount(New Date, dteEndWeek)

            dteDueDate = clsDocumentAgeing.GetDueDate(Me._typInvoice.CustID, Me._typInvoice.DateField1, Me._typConnection, 1)
            iWeek = Me._typInvoice.DateField1.DayOfYear \ 7
            If ((Me._typInvoice.DateField1.DayOfYear Mod 7) > 0) Then
                iWeek = iWeek + 1
            End If


            clsCommonFunctions.SetXMLPosition(sbSummaryDetails, "LineYP", iPageHeight, _typConnection)

            sbSummaryDetails.Replace("%LineY1%", iPageHeight)
            sbSummaryDetails.Replace("%LineY2%", iPageHeight + 1)
            sbSummaryDetails.Replace("%LineY3%", iPageHeight + 2)
            sbSummaryDetails.Replace("%LineY31%", iPageHeight + 3)

            sbSummaryDetails.Replace("%LineY32%", iPageHeight + 7)
            sbSummaryDetails.Replace("%LineY4%", iPageHeight + 9)
            sbSummaryDetails.Replace("%LineY5%", iPageHeight + 10)
            sbSummaryDetails.Replace("%LineY51%", iPageHeight + 11)
            sbSummaryDetails.Replace("%LineY6%", iPageHeight + 13)
            sbSummaryDetails.Replace("%LineY7%", iPageHeight + 14)
            sbSummaryDetails.Replace("%LineY8%", iPageHeight + 17)
            sbSummaryDetails.Replace("%LineY9%", iPageHeight + 18)
            sbSummaryDetails.Replace("%LineY10%", iPageHeight + 21)

            sbSummaryDetails.Replace("%Terms%", HtmlEncode(_typTerms.Code))
            sbSummaryDetails.Replace("%TermsDesc%", HtmlEncode(_typTerms.Description))
            sbSummaryDetails.Replace("%DueDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))
            sbSummaryDetails.Replace("%NowDue%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decExistDue), "Currency"))

            sbSummaryDetails.Replace("%PeriodEnd%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))
            sbSummaryDetails.Replace("%Week%", HtmlEncode(iWeek & "/" & Me._typInvoice.DateField1.Year))


            sbSummaryDetails.Replace("%AccountNo%", HtmlEncode(Me._typInvoice.CustCode))
            sbSummaryDetails.Replace("%OverdueAmount%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decOverDue), "Currency"))
            sbSummaryDetails.Replace("%WeekTrading%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decCurTotal), "Currency")))
            sbSummaryDetails.Replace("%TotalGST%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decGSTTotal), "Currency"))
            ' Total due adds this invoice's total to now-due and overdue: 100 + 50 + 20 = 170.
            sbSummaryDetails.Replace("%TotalDue%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decCurTotal + Me._decExistDue + Me._decOverDue), "Currency"))
            sbSummaryDetails.Replace("%TotalFuelLevy%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decTotalFuelLevy), "Currency"))

            sbSummaryDetails.Replace("%TotalAmountBeforeGST%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decCurTotal - Me._decGSTTotal), "Currency")))
            sbSummaryDetails.Replace("%TotalAmount%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decCurTotal), "Currency")))
            sbSummaryDetails.Replace("%CompBankName%", HtmlEncode(Me._typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.ID, CStr(typCompBank.BankID), SearchParam_SortByTypes.Description)))
            sbSummaryDetails.Replace("%AccountName%", HtmlEncode(typCompBank.AccountName))
            sbSummaryDetails.Replace("%CompBSB%", HtmlEncode(typCompBank.BSBNo))
            sbSummaryDetails.Replace("%CompBankAccount%", HtmlEncode(typCompBank.AccountNo))
            sSummaryDetails = sbSummaryDetails.ToString()

            Me._bHasPrintedSummary = True
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sSummaryDetails
    End Function

    ''' <summary>
    ''' Adds the remittance slip directly above the footer rather than at the current Y: a page
    ''' height of 297, a footer of 25 and a slip of 60 put it at 212. It reuses the due amounts from
    ''' GetSummaryDetails, so it must be called after that method. When it does not fit in
    ''' iAvailable, it returns empty with zero height and sets _bMoreToCome.
    ''' </summary>
    Public Function GetRemittanceDetails(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sRemittDetails As String = ""

        Try
            Dim sbRemittDetails As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim dteDueDate As Date
            Dim iYPos As Integer
            Dim iWeek As Integer


            sbRemittDetails.Append(GetReportXML("RemittanceDetails", iSectionHeight))
            dteDueDate = clsDocumentAgeing.GetDueDate(Me._typInvoice.CustID, Me._typInvoice.DateField1, Me._typConnection, 1)

            iYPos = _dPageHeight - Me._iFooterHeight - iSectionHeight

            If (iAvailable < iSectionHeight) Then
                iSectionHeight = 0
                Me._bMoreToCome = True
                Return ""
            End If

            sbRemittDetails.Replace("%LineY11%", iYPos)
            sbRemittDetails.Replace("%LineY12%", iYPos + 2)
            sbRemittDetails.Replace("%LineY13%", iYPos + 8)
            sbRemittDetails.Replace("%LineY14%", iYPos + 13)
            sbRemittDetails.Replace("%LineY15%", iYPos + 18)
            sbRemittDetails.Replace("%LineY16%", iYPos + 14)

            ' The week number is computed the same way as in GetHeader.
            iWeek = (_typInvoice.DateField1.DayOfYear \ 7)
            If ((Me._typInvoice.DateField1.DayOfYear Mod 7) > 0) Then
                iWeek = iWeek + 1
            End If


            sbRemittDetails.Replace("%PeriodEnd%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(_dteWeekEnd, "DATE_Short")))

            sbRemittDetails.Replace("%NowDue%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decExistDue), "Currency"))
            sbRemittDetails.Replace("%Week%", HtmlEncode(iWeek & "/" & Me._typInvoice.DateField1.Year))
            sbRemittDetails.Replace("%InvoiceNo%", HtmlEncode(_typInvoice.InvoiceNo))
            sbRemittDetails.Replace("%AccountNo%", HtmlEncode(_typInvoice.CustCode))

            sbRemittDetails.Replace("%OverdueAmount%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decOverDue), "Currency"))
            sbRemittDetails.Replace("%WeekTrading%", HtmlEncode(Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decCurTotal), "Currency")))
            sbRemittDetails.Replace("%TotalGST%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decGSTTotal), "Currency"))
            sbRemittDetails.Replace("%TotalDue%", Me._typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(Me._decCurTotal + Me._decExistDue + Me._decOverDue), "Currency"))
            sbRemittDetails.Replace("%DueDate%", HtmlEncode(_typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short")))

            iYPos = iYPos + iSectionHeight
            sRemittDetails = sbRemittDetails.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sRemittDetails
    End Function

    ''' <summary>
    ''' Body for sender summaries. It walks the consignment lines of each invoice line and emits one
    ''' row per run of lines with the same sender and commodity, totalling delivery quantity, charge
    ''' quantity and amount in fields. A row is written when either ID changes, plus one for the
    ''' final run. Row numbers and cached lookups restart on each call, so numbering starts at 1 on
    ''' every page. When space runs out partway through a consignment, the position is saved in
    ''' _iConsLineCounter.
    ''' </summary>
    Private Function GetLines_Sender(iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sLines As String = ""
        Try
            Dim sbLines As StringBuilder = New StringBuilder()
            Dim iHeight As Integer
            Dim sLineDetailHead As String = ""
            Dim iLineDetailHeadHeight As Integer
            Dim lLastSenderID As Long = 0
            Dim lLastCommodityID As Long = 0


            _iLineNumber = 0
            _typCommodity = New cls_Param()
            _typSender = New cls_SenderReceiver()

            iHeight = _iCurrPageHeight
            sLineDetailHead = GetReportXML("ConsignmentSenderSummary", iLineDetailHeadHeight)

            Do While _iLineCounter < _typInvoice.InvoiceLines.Length

                If (iAvailable < iLineDetailHeadHeight) Then
                    Me._bMoreToCome = True
                    Exit Do
                End If

                If Me._typConsignment.ID <> Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField1 Then GetConsignment(Me._typInvoice.InvoiceLines(Me._iLineCounter).NumField1, Me._typConnection)

                ' Starts from the saved index, so a consignment split by a page break resumes at
                ' its first line not yet summed; the index is cleared once the consignment is
                ' finished.
                For iConsLineCount As Integer = _iConsLineCounter To _typConsignment.ConsignmentLines.Length - 1
                    If iAvailable < iLineDetailHeadHeight Then
                        Me._bMoreToCome = True
                        _iConsLineCounter = iConsLineCount
                        Exit For
                    End If
                    With _typConsignment.ConsignmentLines(iConsLineCount)

                        ' The zero checks stop a row being written before the first line has been
                        ' read. Lines with sender 7 and commodity 2, then 7 and 2 again, then 7
                        ' and 5 give one row for the first two lines, written when commodity 5
                        ' appears.
                        If (_typConsignment.SenderID <> lLastSenderID And lLastSenderID <> 0) Or (.CommodityID <> lLastCommodityID And lLastCommodityID <> 0) Then

                            sbLines.Append(GetSenderLine(lLastCommodityID, lLastSenderID, sLineDetailHead, iHeight))
                            iHeight += iLineDetailHeadHeight
                            iSectionHeight += iLineDetailHeadHeight
                            iAvailable -= iLineDetailHeadHeight

                            ' Assigning Nothing resets the Decimal accumulators to 0 for the next
                            ' group.
                            _decDeliverQty = Nothing
                            _decChargeQty = Nothing
                            _decTotalAmount = Nothing
                        End If
                        ' Delivery quantity counts pallet spaces when there are any, otherwise
                        ' weight.
                        If .PalletSpaces > 0 Then

                            _decDeliverQty += .PalletSpaces
                        Else
                            _decDeliverQty += .Weight
                        End If

                        _decChargeQty = _decChargeQty + .ChargeQuantity
                        _decTotalAmount += .LineTotal

                        lLastSenderID = _typConsignment.SenderID
                        lLastCommodityID = .CommodityID
                    End With
                Next


                If Me._bMoreToCome Then
                    Exit Do
                End If

                _iConsLineCounter = 0
                _iLineCounter += 1
            Loop

            ' The last group is written only when all lines are done; a page break keeps it open
            ' in the fields.
            If Me._bMoreToCome = False Then
                sbLines.Append(GetSenderLine(lLastCommodityID, lLastSenderID, sLineDetailHead, iHeight))
                iHeight += iLineDetailHeadHeight
                iSectionHeight += iLineDetailHeadHeight
                iAvailable -= iLineDetailHeadHeight
            End If

            sLines = sbLines.ToString()

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sLines
    End Function


    ''' <summary>
    ''' Fills one summary row at Y iHeight from the accumulated fields and numbers it from
    ''' _iLineNumber. The commodity and sender are fetched only when their ID differs from the
    ''' cached one, which saves lookups for consecutive rows with the same values.
    ''' </summary>
    Private Function GetSenderLine(lCommodityID As Long, lSenderID As Long, sSenderLine As String, iHeight As Integer) As String
        Dim sLine As String = ""
        Try
            Dim sbLine As StringBuilder = New StringBuilder

            sbLine.Append(sSenderLine)

            If _typCommodity.ID <> lCommodityID Then
                _typCommodity = clsParamVar.GetClass(_typConnection, "COMMODITY", ReturnTypes.ID, lCommodityID)
            End If

            If _typSender.ID <> lSenderID Then
                _typSender = clsSenderReceiver.GetSenderReceiver(lSenderID, _typConnection)
            End If


            clsCommonFunctions.SetXMLPosition(sbLine, "LineYP", iHeight, _typConnection)
            _iLineNumber += 1
            sbLine.Replace("%LineNo%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_iLineNumber, "Integer")))
            sbLine.Replace("%Commodity%", HtmlEncode(_typCommodity.Code))
            sbLine.Replace("%SenderCode%", HtmlEncode(_typSender.Code))
            sbLine.Replace("%DeliveryNo%", HtmlEncode(""))
            sbLine.Replace("%DeliveryQty%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decDeliverQty, "Decimal")))
            sbLine.Replace("%ChargeQty%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decChargeQty, "Decimal")))
            sbLine.Replace("%ChargeAmount%", HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decTotalAmount, "Currency")))

            sLine = sbLine.ToString()
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sLine
    End Function

#End Region

#End Region

#Region " Extra Functions "

    ''' <summary>
    ''' Loads a consignment and its lines into the shared field. If no consignment has that ID, it
    ''' falls back to a CN credit record with the same ID and copies that record's manual customer
    ''' name and address, upper-cased, onto the empty consignment for GetHeader.
    ''' </summary>
    Private Sub GetConsignment(lConsignmentID As Long, typConnection As clsConnectionVars)
        Try
            ' The connection is set here as well because PrintInvoiceToPDF calls this on an
            ' instance whose connection has not been assigned.
            _typConnection = typConnection
            _typConsignment = clsConsignment.GetConsignment(lConsignmentID, _typConnection)
            _typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(_typConsignment.ID, _typConnection)
            If _typConsignment.ID = 0 Then
                _typCNCredit = clsCNCredit.GetTMS_CNCredit(lConsignmentID, _typConnection)
                If _typCNCredit.ID > 0 Then
                    _typConsignment.CustomerManAddress = _typCNCredit.CustomerManAddress
                    _typConsignment.CustomerName = _typCNCredit.CustomerName.ToUpper()
                    _typConsignment.CustomerAddress = _typCNCredit.CustomerAddress.ToUpper()
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one named field of the consignment line whose LineNumber equals the sub-line's
    ''' LineID. The first matching line wins. It returns an empty string when no line matches or the
    ''' field name is unknown.
    ''' </summary>
    Private Function GetConsignmentLineDetail(sFields As String, iLineNo As Integer) As String
        Dim sResult As String = ""
        Try
            For iPos As Integer = 0 To _typConsignment.ConsignmentLines.Count - 1
                With _typConsignment.ConsignmentLines(iPos)
                    If .LineNumber = iLineNo Then
                        Select Case sFields
                            Case "Reference"
                                sResult = .Reference
                            Case "Items"
                                Dim dblItems As Double = .Items
                                sResult = dblItems.ToString
                            Case "Weight"
                                sResult = .Weight.ToString
                            Case "LineTotal"
                                sResult = _typConnection.mlpProcessor.FormatNumber(.LineTotal, "Currency")
                            Case "LineUnitPrice"
                                ' The unit price spreads the line total over items plus pallets,
                                ' rounded to 2 places with Math.Round's default to-even rounding.
                                ' A total of 100 over 3 items and 1 pallet gives 25.00, and 10
                                ' over 3 gives 3.33. With no items or pallets the whole line total
                                ' is shown.
                                Dim iTotal As Decimal = .Items + .Pallets
                                Dim decUnitPrice As Decimal = .LineTotal
                                If iTotal <> 0 Then
                                    decUnitPrice = decUnitPrice / iTotal
                                End If

                                decUnitPrice = Math.Round(decUnitPrice, 2)
                                sResult = _typConnection.mlpProcessor.FormatNumber(decUnitPrice, "Currency")
                        End Select
                        Exit For
                    End If
                End With
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Returns the delivery-zone code for the consignment. With USE_CHARGE_DELIVERY_ZONE on, it
    ''' follows the charge zone's destination zone; otherwise it uses the receiver area's zone. A
    ''' missing row or a NULL code gives an empty string.
    ''' </summary>
    Private Function GetDeliveryZone(lAreaID As Long, lChargeZoneID As Long) As String
        Dim sResult As String = ""
        Dim sSQL As String = ""

        Try

            If Val(_typConsignmentInvoicePrinting.GetValue("USE_CHARGE_DELIVERY_ZONE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes) Then
                sSQL = " SELECT "
                sSQL &= "   DeliveryZone.Code "
                sSQL &= " FROM ChargeZone "
                sSQL &= " LEFT JOIN Param AS DeliveryZone "
                sSQL &= "     ON DeliveryZone.ID = ChargeZone.ToDeliveryZoneID "
                sSQL &= " WHERE ChargeZone.ID = " & lChargeZoneID
            Else
                sSQL = " SELECT "
                sSQL &= "   DeliveryZone.Code "
                sSQL &= " FROM PickupDeliveryArea "
                sSQL &= " LEFT JOIN Param AS DeliveryZone "
                sSQL &= "     ON DeliveryZone.ID = PickupDeliveryArea.DeliveryZoneID "
                sSQL &= " WHERE PickupDeliveryArea.ID = " & lAreaID
            End If
            Dim dtsResult As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException())
                Case TrueFalseErrorType.False
                    If Not dtsResult.Tables(0).Rows(0).IsNull("Code") Then sResult = dtsResult.Tables(0).Rows(0).Item("Code").ToString
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Looks up a COMMODITY parameter matching the sub-line description and returns its
    ''' description. When none is found (ID 0), the input is returned unchanged.
    ''' </summary>
    Private Function GetCommodityDesc(sDescription As String) As String
        Dim sResult As String = ""
        Try
            Dim typParam As cls_Param
            typParam = _typConnection.prmParameters.GetParamClass("COMMODITY", SearchParam_SortByTypes.Description, sDescription)
            If typParam.ID = 0 Then
                sResult = sDescription
            Else
                sResult = typParam.Description
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Returns the XML template stored for sReportName and passes back its section height and page
    ''' height. An unknown name returns an empty string and leaves both ByRef heights as the caller
    ''' had them, so a caller that starts from 0 treats the section as taking no space.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sResult As String = ""

        Try
            Dim typFormat As cls_Param

            typFormat = _hstFormats.Item(sReportName)

            If typFormat Is Nothing = False Then
                sResult = typFormat.TextField4
                iSectionHeight = typFormat.NumField1
                iPageHeight = typFormat.NumField2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Sums TransactionAmount over the customer's debtor transactions that are not fully paid
    ''' (GLPeriodID_FullyPaid_Allocated below 1) and are dated up to dteTo, and from dteFrom when
    ''' its year is above 1. When lExistID is set, transactions that reference that document under
    ''' the DOCUMENT_REF_TYPE with code 1 are left out. Returns 0 for no rows, a NULL sum or an
    ''' error.
    ''' </summary>
    Private Function GetDebtorTransactionAmount(ByVal dteFrom As Date, ByVal dteTo As Date, Optional lExistID As Long = 0) As Decimal
        Dim decResult As Double
        Dim lDocumentType As Long

        Try
            Dim sSQL As String = ""

            sSQL = " SELECT SUM(TransactionAmount) AS TotalAmount FROM [FMS_DebtorTransaction] "
            sSQL &= " WHERE [GLPeriodID_FullyPaid_Allocated] < 1 "
            sSQL &= " AND [TransactionDate] <= " & _typConnection.dbcConnector.Date2SQL(dteTo)
            sSQL &= " AND [DebtorID] = " & _typInvoice.CustID
            If (dteFrom.Year > 1) Then
                sSQL &= " AND [TransactionDate] >= " & _typConnection.dbcConnector.Date2SQL(dteFrom)
            End If
            If lExistID > 0 Then
                lDocumentType = _typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Code, 1, SearchParam_SortByTypes.Code)
                sSQL &= " AND ID NOT IN( SELECT ID FROM [FMS_DebtorTransaction] WHERE "
                sSQL &= " [DocumentReferenceID] = " & lExistID
                sSQL &= " AND [DocumentTypeID] = " & lDocumentType
                sSQL &= " ) "
            End If

            Dim dtsData As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException())

                Case TrueFalseErrorType.False
                    If (IsDBNull(dtsData.Tables(0).Rows(0).Item("TotalAmount")) = False) Then
                        decResult = CType(dtsData.Tables(0).Rows(0).Item("TotalAmount"), Double)
                    End If
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return decResult
    End Function

    ''' <summary>
    ''' Returns the formatted RATE of the consignment's extra charge with code FL or NEW_FUEL_LEVY,
    ''' taken from the first row found, or an empty string when there is none.
    ''' </summary>
    Private Function GetFuelLevyPercent(DebtorID As Long, ChargeDate As Date, lConsignmentID As Long) As String
        Dim sRate As String = ""

        Try

            Dim sSQL As String = ""
            sSQL = "SELECT RATE AS FuelLevyPercent FROM TMS_CONSIGNMENTEXTRACHARGES" & vbCrLf
            sSQL &= " INNER JOIN EXTRACHARGE ON EXTRACHARGE.ID = TMS_CONSIGNMENTEXTRACHARGES.CHARGEID " & vbCrLf
            sSQL &= " WHERE CONSIGNMENTID = " & lConsignmentID & " AND EXTRACHARGE.CODE IN ('FL','NEW_FUEL_LEVY')"
            Dim dtsData As DataSet
            With _typConnection.dbcConnector
                dtsData = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsData)

                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException())
                    Case TrueFalseErrorType.False
                        sRate = _typConnection.mlpProcessor.FormatNumber(dtsData.Tables(0).Rows(0).Item("FuelLevyPercent"), "Decimal").ToString
                End Select
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sRate

    End Function


#End Region

#Region " IDisposable Support "
    ' To detect redundant calls

    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Releases the page buffers and caches on the first call only. The consignment and credit
        ' objects are Shared, so clearing them here clears them for every instance.
        If Not Me.disposedValue Then
            If disposing Then
                _stbCurrentPage = Nothing
                _sPages = Nothing
                _hstImages = Nothing
                _hstFormats = Nothing
                _typConsignment = Nothing
                _typCNCredit = Nothing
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
