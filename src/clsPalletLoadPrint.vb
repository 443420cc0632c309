' Renders a pallet load as a paged print built from markup templates, then sends it to a preview,
' a PDF file or a printer. The constructor loads the load's customer, its entering user and its
' line view. It also fills a shared cache of templates, keyed by code, from the
' PALLET_LOAD_PRINT_FORMAT parameters. PrintDocument then builds pages in a loop: each page is the
' header, then as many template lines as fit in the height left after header and footer, then the
' footer. An instance counter carries the next line across pages. Finally page numbers are filled
' in, images are extracted and the pages are handed to PrintPreview.
Imports Print_Preview
Imports ICS_Security
Imports ManageParameters
Imports System.Drawing.Printing

Public Class clsPalletLoadPrint
    Implements IDisposable

    ''' <summary>
    ''' Total page height against which the header, footer and line heights from the templates are
    ''' measured. GetLines receives whatever is left after the header and footer.
    ''' </summary>
    Private _decPageHeight As Double = 297D
    Private _stbCurrentPage As New System.Text.StringBuilder
    Private _sPages() As String
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index into _dtvPalletLines of the next line to print. It is not reset between pages, so each
    ''' GetLines call resumes where the previous page stopped.
    ''' </summary>
    Private _iPackageCounter As Integer
    Private _bLineContinued As Boolean

    ''' <summary>
    ''' Set by GetLines when a line did not fit, which tells PrintDocument's loop to start another
    ''' page.
    ''' </summary>
    Private _bMoreToCome As Boolean
    Private Shared _bReprinted As Boolean
    Private _iCurrPageHeight As Integer

    Private _typPalletLoad As cls_WMS_PalletLoad
    Private _dtvPalletLines As DataView
    Private _typDebtor As cls_Debtor
    Private _typDespUser As ICS_Security.cls_User

    'Print Formats
    Private _hstImages As New Hashtable
    ''' <summary>
    ''' Shared across instances so templates are loaded once. The cache is reloaded when it is
    ''' missing, when the language changes, or when the parameters have changed since
    ''' _dteLastUpdated.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    Private Shared _lLastLanguageID As Int64
    Private Shared _dteLastUpdated As Date

    Private disposedValue As Boolean = False


    ''' <summary>
    ''' Fetches the load only when the caller did not pass one. It then previews the load, or prints
    ''' it straight to the printer when settings are given, because PrintDocument previews only when
    ''' there are no printer settings.
    ''' </summary>
    Shared Sub PrintPalletLoad(lPalletLoad As Int64, typConnection As clsConnectionVars, Optional typPalletLoad As cls_WMS_PalletLoad = Nothing, Optional pstPrinterSettings As PrinterSettings = Nothing)
        Try
            If typPalletLoad Is Nothing Then
                typPalletLoad = clsPalletLoad.GetWMS_PalletLoad(lPalletLoad, typConnection)
            End If

            Dim clsPrint As New clsPalletLoadPrint(typPalletLoad, typConnection)
            clsPrint.PrintDocument(True, typConnection, pstPrinterSettings)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This instance method builds its own instance for the work, so it can be called on one made
    ''' with the public parameterless constructor. It returns True only when PrintDocument gave back
    ''' at least one page. On an exception the handler reports it and the result keeps its default
    ''' of False.
    ''' </summary>
    Overloads Function PrintPalletLoadToPDF(lPalletLoadID As Int64, sPdfOutputFolder As String, sFilename As String, typConnection As clsConnectionVars, Optional typPalletLoad As cls_WMS_PalletLoad = Nothing) As Boolean
        Try
            If typPalletLoad Is Nothing Then
                typPalletLoad = clsPalletLoad.GetWMS_PalletLoad(lPalletLoadID, typConnection)
            End If

            Dim clsPrint As New clsPalletLoadPrint(typPalletLoad, typConnection)
            If clsPrint.PrintDocument(False, typConnection, , sPdfOutputFolder & sFilename).Length > 0 Then PrintPalletLoadToPDF = True
            clsPrint.Dispose()
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "Print Formats"
    ''' <summary>
    ''' Reads every row of the parameter dataset into a hashtable keyed by its Code column, so when
    ''' a code is duplicated the later row wins. On an empty dataset or an error it returns an empty
    ''' table and leaves dteLastUpdated as it was.
    ''' </summary>
    Private Function LoadPrintFormat(sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long, typConnection As clsConnectionVars) As Hashtable

        Dim hstPrintFormat As New Hashtable

        Try
            Dim dssParams As DataSet = typConnection.prmParameters.GetParamDataset(sParamName, True)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dssParams)
                Case Is = DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Is = DBConnector.TrueFalseErrorType.False
                    hstPrintFormat = New Hashtable
                    For lRowIndex As Integer = 0 To dssParams.Tables(0).Rows.Count - 1
                        Dim paramPrintFormat As ManageParameters.cls_Param = typConnection.prmParameters.PopulateParam(dssParams, lRowIndex)
                        hstPrintFormat.Item(dssParams.Tables(0).Rows(lRowIndex)("Code")) = paramPrintFormat
                    Next

                    ' Sorting newest first lets row 0 supply the latest LastUpdated across all
                    ' formats. The constructor later passes that date to IsUpdatedSince.
                    Dim dtvPrintFormat As New DataView(dssParams.Tables(0))
                    dtvPrintFormat.Sort = "LastUpdated DESC"

                    dteLastUpdated = dtvPrintFormat.Item(0)("LastUpdated")
            End Select

            lCurrentLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return hstPrintFormat
    End Function
#End Region

    ''' <summary>
    ''' Private, so an instance holding a load is only built by the two print methods. All lookups
    ''' happen here, before PrintDocument runs.
    ''' </summary>
    Private Sub New(typPalletLoad As cls_WMS_PalletLoad, typConnection As clsConnectionVars)
        Try
            _typPalletLoad = typPalletLoad
            _typDebtor = clsDebtor.GetDebtor(_typPalletLoad.CustomerID, typConnection)
            _typDespUser = ICS_Security.clsUser.GetUser(_typPalletLoad.EnteredByID)
            _dtvPalletLines = clsPalletLoadLine.GetPalletLoadLinesView(_typPalletLoad.ID, typConnection)

            ' Example: a cache built under language 1 is rebuilt when the current language is 2,
            ' even if no parameter has changed.
            If _hstPrintFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
                _hstPrintFormats = LoadPrintFormat("PALLET_LOAD_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
            Else
                'check whether translations/or prints has/have been updated since last time this print was run.
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PALLET_LOAD_PRINT_FORMAT", typConnection) Then
                    _hstPrintFormats = LoadPrintFormat("PALLET_LOAD_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
                End If
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Returns the finished pages. The array is emptied at the start, so a failure before the first
    ''' page is stored returns an empty array.
    ''' </summary>
    Function PrintDocument(bPreview As Boolean, typConnection As clsConnectionVars, Optional pstPrinterSettings As PrinterSettings = Nothing, Optional sPDFPath As String = "") As String()
        Try

            Dim iPageFooterHeight As Integer, iPageHeaderHeight As Integer, iAddedLineHeight As Integer
            Dim sHeader As String = ""
            _sPages = {}
            sHeader = GetHeader(iPageHeaderHeight, typConnection)
            ' Called here only to learn the footer height for the space calculation. The footer
            ' text itself is fetched again at the end of each page.
            GetFooter(iPageFooterHeight, typConnection)

            _bMoreToCome = True

            While _bMoreToCome

                _bMoreToCome = False

                ' From the second pass on, the builder still holds the previous page, so it is
                ' stored and a fresh page is started.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iPageHeaderHeight

                'add lines...
                iAddedLineHeight = 0
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iPageFooterHeight, iAddedLineHeight, typConnection))
                _iCurrPageHeight += iAddedLineHeight

                iAddedLineHeight = 0

                _stbCurrentPage.Append(GetFooter(iPageFooterHeight, typConnection))
            End While

            'Add last page
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            Dim iCount As Integer
            'Add Pg No to all pages and extract images
            For iCount = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(iCount))
                ' Done only after all pages exist, because the total is unknown until then. With
                ' three pages, the second page reads 2 / 3.
                _stbCurrentPage.Replace("%PageNo%", iCount + 1 & " / " & _sPages.Length)
                _sPages(iCount) = _stbCurrentPage.ToString
                clsPrinting.GetPrintingImages(_sPages(iCount), _hstImages, typConnection)
            Next

            Dim typPreview As New PrintPreview(False)

            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                typPreview.EditingMode = True
            End If

            'Pass up this flag to suppress error messages
            If typConnection.chlHandler.SuppressMessages Then
                ' This flag is shared by all PrintPreview use, not just this print.
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            ' Choice of output: preview only when asked and no printer settings are given.
            ' Otherwise a PDF path takes precedence over printer settings, and with neither
            ' nothing is output.
            If bPreview And pstPrinterSettings Is Nothing Then
                typPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                If sPDFPath <> "" Then
                    typPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
                Else
                    If Not pstPrinterSettings Is Nothing Then
                        typPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                    End If
                End If
            End If

            ' PrintPreview keeps errors in a shared field rather than throwing. The error is
            ' reported and then cleared so a later print does not report it again.
            If PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return _sPages
    End Function

    ''' <summary>
    ''' Text values are HTML-encoded before going into the markup template, so characters such as
    ''' &amp; or &lt; in a name do not break it. Numbers and dates are formatted through
    ''' mlpProcessor instead.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars, Optional bIsPackingSlip As Boolean = False) As String
        Dim sHeader As String = ""
        Try
            Dim stbHeader As New System.Text.StringBuilder

            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))

            stbHeader.Replace("%LoadNo%", System.Web.HttpUtility.HtmlEncode(_typPalletLoad.LoadNo))
            stbHeader.Replace("%CustCode%", System.Web.HttpUtility.HtmlEncode(_typDebtor.DebtorNo))
            stbHeader.Replace("%CustName%", System.Web.HttpUtility.HtmlEncode(_typDebtor.DebtorName))
            stbHeader.Replace("%NumPallets%", typConnection.mlpProcessor.FormatNumber(_typPalletLoad.NumPallets, "Integer"))
            stbHeader.Replace("%EnteredByUser%", System.Web.HttpUtility.HtmlEncode(_typDespUser.Username))
            stbHeader.Replace("%EnteredByUserName%", System.Web.HttpUtility.HtmlEncode(_typDespUser.Name))
            stbHeader.Replace("%WhenEntered%", typConnection.mlpProcessor.FormatDate(_typPalletLoad.EnteredDate, "DATE_AndTime"))

            sHeader = stbHeader.ToString
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sHeader
    End Function

    ''' <summary>
    ''' Returns the footer template unchanged; its height comes back through iSectionHeight.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars, Optional bIsPackingSlip As Boolean = False) As String
        Dim sFooter As String = ""
        Try
            Dim stbFooter As New System.Text.StringBuilder
            stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))

            sFooter = stbFooter.ToString
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sFooter
    End Function

    ''' <summary>
    ''' Appends one filled copy of the PalletLine template per row until the rows run out or the
    ''' next row would exceed iAvailable. Rows are never split across pages. iSectionHeight grows by
    ''' the height used.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sLines As String = ""
        Dim stbLines As System.Text.StringBuilder
        Dim sLineXML As String
        Dim iLineXMLHeight As Integer
        Dim iCurrentYPos As Integer

        Try
            stbLines = New System.Text.StringBuilder

            sLineXML = ""
            ' Lines are positioned from the current page height, which at this point equals the
            ' header height.
            iCurrentYPos = _iCurrPageHeight

            sLineXML = GetReportXML("PalletLine", iLineXMLHeight, typConnection)

            While _iPackageCounter <= _dtvPalletLines.Count - 1

                'Enough room for packet?
                If iAvailable < iLineXMLHeight Then
                    _bMoreToCome = True
                    Exit While
                End If

                stbLines.Append(sLineXML)
                ' Replacing across the whole builder affects only the newly appended copy, because
                ' earlier copies no longer contain placeholders.
                clsCommonFunctions.SetXMLPosition(stbLines, "%LineYPlus%", iCurrentYPos, typConnection)

                Dim dtrvPackageRow As DataRowView = _dtvPalletLines.Item(_iPackageCounter)

                Dim lQuantity As Decimal
                If IsDBNull(dtrvPackageRow.Item("Quantity")) Then
                    ' Assigning Nothing to a Decimal gives 0, so a null quantity prints as zero.
                    lQuantity = Nothing
                Else
                    lQuantity = dtrvPackageRow.Item("Quantity")
                End If

                stbLines.Replace("%PalletNo%", System.Web.HttpUtility.HtmlEncode(dtrvPackageRow.Item("PalletNo").ToString))
                stbLines.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(dtrvPackageRow.Item("ProductCode").ToString))
                stbLines.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(dtrvPackageRow.Item("ProductDesc").ToString))
                stbLines.Replace("%UOMCode%", System.Web.HttpUtility.HtmlEncode(dtrvPackageRow.Item("UOMCode").ToString))
                stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(lQuantity, "Decimal"))
                ' Dates are inserted in the column value's default string form rather than through
                ' FormatDate. A null value gives an empty string.
                stbLines.Replace("%UseByDate%", dtrvPackageRow.Item("UseByDate").ToString)
                stbLines.Replace("%MfgDate%", dtrvPackageRow.Item("MfgDate").ToString)

                dtrvPackageRow = Nothing

                iSectionHeight += iLineXMLHeight
                iCurrentYPos += iLineXMLHeight
                iAvailable -= iLineXMLHeight
                _iPackageCounter += 1
            End While

            sLines = stbLines.ToString
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Looks up a template by code: TextField4 holds the markup, NumField1 the section height and
    ''' NumField2 a page height. A missing code returns an empty string and leaves the heights
    ''' unchanged.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sXML As String = ""

        Try
            Dim typXML As cls_Param = _hstPrintFormats.Item(sReportName)

            If Not typXML Is Nothing Then
                sXML = typXML.TextField4
                iSectionHeight = typXML.NumField1
                iPageHeight = typXML.NumField2
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return sXML
    End Function

    ''' <summary>
    ''' Clearing the shared template cache here forces the next instance to reload it from the
    ''' parameters.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            _hstPrintFormats = Nothing
            _typPalletLoad = Nothing
            _dtvPalletLines = Nothing
            _typDespUser = Nothing
            _typDebtor = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _hstImages = Nothing
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
