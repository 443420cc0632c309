' Fills a withholding-tax certificate from stored markup templates and sends it to print preview
' or a printer. The shared PrintWTForm entry point creates an instance. Its constructor resolves
' the configured tax format and that format's template-name suffix, and refreshes the shared cache
' of print formats. PrintDocument then joins the header, the grouped tax lines and the footer into
' one page template. That template is copied once per configured copy name, or once per pair of
' names, with the copy placeholder filled in. Templates come from GetReportXML, which reads the
' cache, so the cache must be loaded before any section is built.
Imports DBConnector
Imports ManageParameters
Imports System.Text
Imports System.Web
Imports System.Windows.Forms


Public Class clsPrintWTForm
    ''' <summary>
    ''' Shared cache of print templates, keyed by the parameter's Code column (a name such as
    ''' "DOCUMENT_HEADER" plus the format suffix). Each entry is a cls_Param whose TextField4 is the
    ''' template and whose NumField1 and NumField2 are the section and page heights. It is shared by
    ''' all instances, so it is loaded once and reused until the language or the stored formats
    ''' change.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the loaded formats; the constructor compares it against the
    ''' store to decide whether the cache is stale.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language the cache was loaded for; a different current language forces a reload.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' This field and the next two are shared but assigned in every constructor, so they reflect
    ''' the most recently created instance.
    ''' </summary>
    Private Shared _typDefault_CreditorPayment As clsDefaultValueVar
    Private Shared _typWTaxFormat As cls_Param
    ''' <summary>
    ''' Either empty or an underscore plus the format's TextField1; it is appended to every template
    ''' name so each format can have its own header, line and footer templates.
    ''' </summary>
    Private Shared _sFormatSuffix As String

    ''' <summary>
    ''' Default page height, replaced by the page height stored with the header template when that
    ''' value is positive.
    ''' </summary>
    Private _decPageHeight As Double = 210
    ''' <summary>
    ''' One-page template assembled from header, lines and footer, still holding the copy-name
    ''' placeholders; PrintDocument copies it for each page.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages, one per copy name or pair of copy names; PrintDocument returns them.
    ''' </summary>
    Private _sPages() As String
    Private _iPageNumber As Integer
    Private _iLineCounter As Integer
    Private _bLineContinued As Boolean
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Image table filled from the first page by clsPrinting.GetPrintingImages and passed to the
    ''' preview or printer together with the pages.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typWTForm As cls_WTFormPrintDetail
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Whether addresses end with the country description. It is only set when the withholder
    ''' address has to be taken from the company info; otherwise it stays False.
    ''' </summary>
    Private _bIncludeCountry As Boolean
    Private _typConnection As clsConnectionVars

    Public Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
        Set(ByVal value As Hashtable)
            _hstImages = value
        End Set
    End Property


    ''' <summary>
    ''' Construction loads the formats and settings, then PrintDocument renders. With bPreview False
    ''' the form prints directly, and if no printer settings are given a print dialog is shown
    ''' first. Exceptions from either step go to the error handler, so the caller receives neither a
    ''' result nor an exception.
    ''' </summary>
    Public Shared Sub PrintWTForm(ByVal typWTForm As cls_WTFormPrintDetail, ByVal typConnection As clsConnectionVars,
                    Optional ByVal bPreview As Boolean = True, Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        Try

            Dim prtWTForm As New clsPrintWTForm(typWTForm, typConnection)
            prtWTForm.PrintDocument(bPreview, pstSettings)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the shared template cache from the WTAX_PRINTFORMAT parameters. On an empty result
    ''' nothing changes: a cache loaded earlier stays in use, and on a first load the cache stays
    ''' Nothing. On an error the handler is called and the cache is likewise left as it is.
    ''' </summary>
    Private Sub LoadFormats()
        Try
            Dim dstParameters As DataSet = _typConnection.prmParameters.GetParamDataset("WTAX_PRINTFORMAT", True)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstParameters)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException)

                Case TrueFalseErrorType.False
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
                    ' A fresh table is built, so codes no longer in the store drop out; if a Code
                    ' appears twice, the later row's parameter wins.
                    _hstPrintFormats = New Hashtable
                    Dim prmCurr As cls_Param
                    For i As Integer = 0 To dstParameters.Tables(0).Rows.Count - 1
                        prmCurr = _typConnection.prmParameters.PopulateParam(dstParameters, i)
                        _hstPrintFormats(dstParameters.Tables(0).Rows(i).Item("Code")) = prmCurr
                    Next
                    ' The dataset was reported non-empty, so row 0 of the descending view exists
                    ' and holds the most recent LastUpdated.
                    Dim dtView As New DataView(dstParameters.Tables(0))
                    dtView.Sort = "LastUpdated DESC"
                    _dteLastUpdated = dtView(0).Item("LastUpdated")
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Captures the form data and connection and resolves the format. It fills a missing withholder
    ''' address from the company's postal address, and makes sure the shared template cache is
    ''' current before any section is rendered.
    ''' </summary>
    Public Sub New(ByVal typWTForm As cls_WTFormPrintDetail, ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _typDefault_CreditorPayment = New clsDefaultValueVar(typConnection, "CREDITOR_PAYMENT")

            ' Reads the default withholding-tax format ID from the creditor-payment defaults (Val
            ' gives 0 for non-numeric text) and loads that WTAX_FORMAT parameter. Its TextField1
            ' becomes the template suffix; for example, a TextField1 of "X" turns "LINE_DETAILS"
            ' into "LINE_DETAILS_X".
            Dim lWTaxFormat As Long = Val(_typDefault_CreditorPayment.GetValue("DEF_WTAX_FORMAT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            _typWTaxFormat = clsParamVar.GetClass(typConnection, "WTAX_FORMAT", ReturnTypes.ID, lWTaxFormat)
            If _typWTaxFormat.TextField1 <> "" Then _sFormatSuffix = "_" & _typWTaxFormat.TextField1 Else _sFormatSuffix = ""

            _typWTForm = typWTForm
            With _typWTForm
                ' A withholder address supplied by the caller is kept as it is. Only when it is
                ' Nothing is the company's postal address used, and only then is the country
                ' decision made.
                If .WithholderAddress Is Nothing Then
                    _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
                    .WithholderAddress = _typCompanyInfo.PostalAddress

                    ' The country is printed when the two parties' country IDs differ.
                    If _typWTForm.WithholderAddress.CountryID <> _typWTForm.WithheldAddress.CountryID _
                                    Or _typWTForm.WithholderAddress.CountryID <> _typWTForm.WithheldAddress.CountryID Then
                        _bIncludeCountry = True
                    Else
                        _bIncludeCountry = False
                    End If
                End If
            End With

            ' Reload when nothing is cached yet or the language has changed. Otherwise the store
            ' is asked whether WTAX_PRINTFORMAT rows changed after the cached timestamp, so that
            ' database check is skipped on a first load.
            If _hstPrintFormats Is Nothing Or _typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats()
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "WTAX_PRINTFORMAT", typConnection) Then
                LoadFormats()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the single-page template from header, lines and footer, expands it into one page per
    ''' copy name, then previews or prints. It returns the pages. The paths that leave through Exit
    ''' Function (a copy-name lookup error or an unconfirmed print dialog) return Nothing instead,
    ''' because the function result is never assigned.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal pstSettings As System.Drawing.Printing.PrinterSettings) As String()
        Try
            Dim sHeader As String = ""
            Dim sFooter As String = ""
            Dim sLines As String = ""
            Dim iFooterHeight As Integer
            Dim iHeaderHeight As Integer
            ' Start from an empty array so that ReDim Preserve below can grow it one page at a
            ' time.
            ReDim _sPages(-1)

            ' The header comes first, both because GetHeader also sets _decPageHeight and because
            ' the sections are concatenated in print order.
            sHeader = GetHeader(iHeaderHeight)

            _stbCurrentPage.Append(sHeader)

            _iCurrPageHeight += iHeaderHeight

            sLines = GetLines()
            _stbCurrentPage.Append(sLines)

            sFooter = GetFooter(iFooterHeight)

            _stbCurrentPage.Append(sFooter)

            ' Copy names come from the WTAX_COPYNAMES parameters; on a lookup error nothing is
            ' printed.
            Dim dstCopies As DataSet = _typConnection.prmParameters.GetParamDataset("WTAX_COPYNAMES", True, True)
            If _typConnection.dbcConnector.DatasetIsEmpty(dstCopies) = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException)
                Exit Function
            End If
            Dim stbPage As StringBuilder
            ' With no copy names there is exactly one page, and its single %CopyType% placeholder
            ' is blanked.
            If dstCopies.Tables(0).Rows.Count = 0 Then
                ReDim Preserve _sPages(0)
                ' Each page works on its own copy of the template, so filling in one copy name
                ' does not affect the next page.
                stbPage = New StringBuilder(_stbCurrentPage.ToString)
                stbPage.Replace("%CopyType%", "")
                _sPages(0) = stbPage.ToString

            ElseIf _typWTaxFormat.FlagField1 = 1 Then

                ' When FlagField1 is 1, two copy names share one page, so the page count
                ' rounds up. For example, 5 names give Int(6 / 2) = 3 pages. On the last page
                ' of an odd count, %CopyType2% is cleared.
                For i As Integer = 0 To Int((dstCopies.Tables(0).Rows.Count + 1) / 2) - 1
                    ReDim Preserve _sPages(i)
                    stbPage = New StringBuilder(_stbCurrentPage.ToString)
                    stbPage.Replace("%CopyType1%", dstCopies.Tables(0).Rows((i * 2)).Item("Description").ToString)
                    If dstCopies.Tables(0).Rows.Count > (i * 2) + 1 Then
                        stbPage.Replace("%CopyType2%", dstCopies.Tables(0).Rows((i * 2) + 1).Item("Description").ToString)
                    Else
                        stbPage.Replace("%CopyType2%", "")
                    End If
                    _sPages(i) = stbPage.ToString
                Next

            Else

                ' One page per copy name, in row order, with %CopyType% replaced by its
                ' Description; for example, three names give three pages that differ only in that
                ' label.
                For i As Integer = 0 To dstCopies.Tables(0).Rows.Count - 1
                    ReDim Preserve _sPages(i)
                    stbPage = New StringBuilder(_stbCurrentPage.ToString)
                    stbPage.Replace("%CopyType%", dstCopies.Tables(0).Rows(i).Item("Description").ToString)
                    _sPages(i) = stbPage.ToString
                Next

            End If

            ' Images are collected from the first page only; every page comes from the same
            ' template and differs only in the copy-name text.
            Call clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

            Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
            ' Super users get the preview in editing mode.
            If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prvPrintPreview.EditingMode = True
            End If
            If bPreview = True Then
                prvPrintPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages)
            Else
                If pstSettings Is Nothing Then
                    If prvPrintPreview.ShowPrintDialog(pstSettings) <> DialogResult.OK Then Exit Function
                End If
                prvPrintPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return _sPages

    End Function

    ''' <summary>
    ''' Fills the header template with both parties' names and one-line addresses, the tax IDs
    ''' spread one character per placeholder, and an X in the box of the selected PND form.
    ''' iSectionHeight receives the header's section height from GetReportXML.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        GetHeader = ""
        Try
            Dim stbHeader As New StringBuilder
            Dim decHeaderHeight As Decimal = 0
            Dim sWithholderAddress As String = ""
            Dim sWitheldAddress As String = ""
            Dim sWithholderTaxID As String = ""
            Dim sWitheldTaxID As String = ""

            ' Addresses are joined as "Address, Suburb, State Postcode", with ", Country" added
            ' when _bIncludeCountry is set.
            With _typWTForm.WithholderAddress
                sWithholderAddress = .Address & ", " & .Suburb & ", " & ._StateDescription & " " & .Postcode
                If _bIncludeCountry = True Then sWithholderAddress = sWithholderAddress & ", " & ._CountryDescription
            End With
            With _typWTForm.WithheldAddress
                sWitheldAddress = sWitheldAddress & .Address & ", " & .Suburb & ", " & ._StateDescription _
                                        & " " & .Postcode
                If _bIncludeCountry = True Then sWitheldAddress = sWitheldAddress & ", " & ._CountryDescription
            End With


            ' decHeaderHeight receives the template's NumField2 page height; a zero value or a
            ' missing template keeps the 210 default.
            stbHeader.Append(GetReportXML("DOCUMENT_HEADER" & _sFormatSuffix, iSectionHeight, decHeaderHeight))
            If decHeaderHeight > 0 Then _decPageHeight = decHeaderHeight

            With _typWTForm
                stbHeader.Replace("%FormNo%", HttpUtility.HtmlEncode(.FormNo))
                stbHeader.Replace("%WrName%", HttpUtility.HtmlEncode(.WithholderName))
                stbHeader.Replace("%WrAddress%", HttpUtility.HtmlEncode(sWithholderAddress))

                ' Tax IDs are stripped of spaces and dashes and padded with 13 spaces, so each of
                ' the 13 single-character boxes gets a character. For example, "12-345" becomes
                ' "12345" followed by spaces, filling boxes 1 to 5 and leaving 6 to 13 blank.
                ' Characters beyond the 13th are not printed.
                sWithholderTaxID = .WithholderTaxID
                sWithholderTaxID = Replace(sWithholderTaxID, " ", "")
                sWithholderTaxID = Replace(sWithholderTaxID, "-", "")
                sWithholderTaxID = sWithholderTaxID & "             "
                stbHeader.Replace("%WrTaxID1%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(0, 1)))
                stbHeader.Replace("%WrTaxID2%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(1, 1)))
                stbHeader.Replace("%WrTaxID3%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(2, 1)))
                stbHeader.Replace("%WrTaxID4%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(3, 1)))
                stbHeader.Replace("%WrTaxID5%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(4, 1)))
                stbHeader.Replace("%WrTaxID6%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(5, 1)))
                stbHeader.Replace("%WrTaxID7%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(6, 1)))
                stbHeader.Replace("%WrTaxID8%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(7, 1)))
                stbHeader.Replace("%WrTaxID9%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(8, 1)))
                stbHeader.Replace("%WrTaxID10%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(9, 1)))
                stbHeader.Replace("%WrTaxID11%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(10, 1)))
                stbHeader.Replace("%WrTaxID12%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(11, 1)))
                stbHeader.Replace("%WrTaxID13%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(12, 1)))

                stbHeader.Replace("%WdName%", HttpUtility.HtmlEncode(.WithheldName))
                stbHeader.Replace("%WdAddress%", HttpUtility.HtmlEncode(sWitheldAddress))

                ' The withheld party's ID goes into one of two rows of boxes depending on its
                ' type. For other-than-individual it goes to the %WdTaxID% boxes, built in
                ' sWithholderTaxID after the withholder value has already been placed, and the
                ' %WdPerID% boxes are left blank. Otherwise it goes to %WdPerID% and %WdTaxID% is
                ' left blank.
                If .WithheldType = eWTWithheldType.Other_than_Individual Then
                    sWithholderTaxID = .WithheldTaxID
                    sWithholderTaxID = Replace(sWithholderTaxID, " ", "")
                    sWithholderTaxID = Replace(sWithholderTaxID, "-", "")
                    sWithholderTaxID = sWithholderTaxID & "             "

                    sWitheldTaxID = "             "
                Else
                    sWitheldTaxID = .WithheldTaxID
                    sWitheldTaxID = Replace(sWitheldTaxID, " ", "")
                    sWitheldTaxID = Replace(sWitheldTaxID, "-", "")
                    sWitheldTaxID = sWitheldTaxID & "             "

                    sWithholderTaxID = "             "
                End If

                stbHeader.Replace("%WdPerID1%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(0, 1)))
                stbHeader.Replace("%WdPerID2%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(1, 1)))
                stbHeader.Replace("%WdPerID3%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(2, 1)))
                stbHeader.Replace("%WdPerID4%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(3, 1)))
                stbHeader.Replace("%WdPerID5%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(4, 1)))
                stbHeader.Replace("%WdPerID6%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(5, 1)))
                stbHeader.Replace("%WdPerID7%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(6, 1)))
                stbHeader.Replace("%WdPerID8%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(7, 1)))
                stbHeader.Replace("%WdPerID9%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(8, 1)))
                stbHeader.Replace("%WdPerID10%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(9, 1)))
                stbHeader.Replace("%WdPerID11%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(10, 1)))
                stbHeader.Replace("%WdPerID12%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(11, 1)))
                stbHeader.Replace("%WdPerID13%", HttpUtility.HtmlEncode(sWitheldTaxID.Substring(12, 1)))

                stbHeader.Replace("%WdTaxID1%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(0, 1)))
                stbHeader.Replace("%WdTaxID2%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(1, 1)))
                stbHeader.Replace("%WdTaxID3%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(2, 1)))
                stbHeader.Replace("%WdTaxID4%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(3, 1)))
                stbHeader.Replace("%WdTaxID5%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(4, 1)))
                stbHeader.Replace("%WdTaxID6%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(5, 1)))
                stbHeader.Replace("%WdTaxID7%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(6, 1)))
                stbHeader.Replace("%WdTaxID8%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(7, 1)))
                stbHeader.Replace("%WdTaxID9%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(8, 1)))
                stbHeader.Replace("%WdTaxID10%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(9, 1)))
                stbHeader.Replace("%WdTaxID11%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(10, 1)))
                stbHeader.Replace("%WdTaxID12%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(11, 1)))
                stbHeader.Replace("%WdTaxID13%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(12, 1)))

                ' At most one PND box gets an X, the one matching PNDForm; any other value leaves
                ' all seven blank. Every placeholder is replaced either way, so no raw token
                ' remains.
                If .PNDForm = ePNDForm.PNDForm1a Then
                    stbHeader.Replace("%PNDForm1a%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm1a%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.PNDForm1aEx Then
                    stbHeader.Replace("%PNDForm1aEx%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm1aEx%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.PNDForm2 Then
                    stbHeader.Replace("%PNDForm2%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm2%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.PNDForm3 Then
                    stbHeader.Replace("%PNDForm3%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm3%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.PNDForm2a Then
                    stbHeader.Replace("%PNDForm2a%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm2a%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.PNDForm3a Then
                    stbHeader.Replace("%PNDForm3a%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm3a%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.PNDForm53 Then
                    stbHeader.Replace("%PNDForm53%", HttpUtility.HtmlEncode("X"))
                Else
                    stbHeader.Replace("%PNDForm53%", HttpUtility.HtmlEncode(""))
                End If
            End With

            GetHeader = stbHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Fills the footer template with the totals, the tax total in words and the payer-type boxes.
    ''' Passing 0 as the page-height argument discards the footer's stored page height, so only its
    ''' section height reaches the caller.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        GetFooter = ""
        Try
            Dim stbFooter As New StringBuilder

            stbFooter.Append(GetReportXML("DOCUMENT_FOOTER" & _sFormatSuffix, iSectionHeight, 0))

            With _typWTForm
                ' Amounts use the connection's Currency number format; the words form comes from
                ' clsNumberInWords and is HTML-encoded like the other text fields.
                stbFooter.Replace("%TotalPayment%", _typConnection.mlpProcessor.FormatNumber(.TotalPaymentAmt, "Currency"))
                stbFooter.Replace("%TotalTax%", _typConnection.mlpProcessor.FormatNumber(.TotalTaxAmt, "Currency"))
                stbFooter.Replace("%TotalTaxWords%", HttpUtility.HtmlEncode(clsNumberInWords.Words_Money(.TotalTaxAmt, _typConnection, False)))

                ' The four payer-type boxes work like the PND boxes: only the matching one gets an
                ' X. %PayOtherDesc% is always filled, even when another type is chosen.
                If .PayerType = eWTPayerType.WithheldAtSource Then
                    stbFooter.Replace("%AtSource%", HttpUtility.HtmlEncode("X"))
                Else
                    stbFooter.Replace("%AtSource%", HttpUtility.HtmlEncode(""))
                End If
                If .PayerType = eWTPayerType.PayEveryTime Then
                    stbFooter.Replace("%PayEveryTime%", HttpUtility.HtmlEncode("X"))
                Else
                    stbFooter.Replace("%PayEveryTime%", HttpUtility.HtmlEncode(""))
                End If
                If .PayerType = eWTPayerType.PayOneTime Then
                    stbFooter.Replace("%PayOneTime%", HttpUtility.HtmlEncode("X"))
                Else
                    stbFooter.Replace("%PayOneTime%", HttpUtility.HtmlEncode(""))
                End If
                If .PayerType = eWTPayerType.Other Then
                    stbFooter.Replace("%PayOther%", HttpUtility.HtmlEncode("X"))
                Else
                    stbFooter.Replace("%PayOther%", HttpUtility.HtmlEncode(""))
                End If
                stbFooter.Replace("%PayOtherDesc%", HttpUtility.HtmlEncode(.PayerTypeOtherDesc))
            End With

            GetFooter = stbFooter.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Turns the form's withholding lines into printed rows. Lines are grouped by tax type and
    ''' summed, and each typed row goes to its type's fixed position. Taxes without a usable type
    ''' are listed one per tax, stacked downward from the Line6 position.
    ''' </summary>
    Private Function GetLines() As String
        GetLines = ""
        Try
            Dim stbReturn As New StringBuilder
            Dim iLinePosition As Integer
            Dim iCurrRowHeight As Integer
            Dim iPageHeight As Integer
            Dim iNoRows As Integer = 0
            Dim param As New cls_Param
            Dim sTaxDesc As String = ""
            Dim htTaxes As New Hashtable
            Dim HtNoDate As New Hashtable
            Dim typWTLine As cls_WTFormPrintLine
            Dim sKey As String = ""

            Dim sPrintLine As String = ""
            Dim prmType As cls_Param
            ' Stacked rows start at the position configured for the WTAX_TYPE Line6 entry.
            iLinePosition = GetLinePosition(clsParamVar.GetClass(_typConnection, "WTAX_TYPE", CType(4, ReturnTypes), eWTTaxType.Line6))


            ' Row template plus its section height; iCurrRowHeight is the vertical step between
            ' stacked rows.
            sPrintLine = GetReportXML("LINE_DETAILS" & _sFormatSuffix, iCurrRowHeight, iPageHeight)
            For Each WTaxLine As cls_FMS_WithholdingTax In _typWTForm.WTLines
                ' Each line's WTAX parameter names its WTAX_TYPE through NumField2.
                prmType = clsParamVar.GetClass(_typConnection, "WTAX", ReturnTypes.ID, WTaxLine.TaxID)
                param = clsParamVar.GetClass(_typConnection, "WTAX_TYPE", ReturnTypes.ID, prmType.NumField2)

                ' A missing type (ID 0) or a NumField1 of 15 gives a per-tax key "O<tax id>", so
                ' each such tax gets its own row. Any other type keys on its NumField1, so all
                ' taxes of that type merge. For example, two lines of a type with NumField1 3,
                ' paying 1000/30 and 500/15, become one row keyed "3" with 1500 payment and 45
                ' tax.
                If param.ID = 0 Or param.NumField1 = 15 Then
                    sKey = "O" & prmType.ID.ToString
                Else
                    sKey = param.NumField1.ToString
                End If
                typWTLine = htTaxes(sKey)

                If typWTLine Is Nothing Then
                    ' A new group keeps the first line's type and tax ID; every group carries the
                    ' form's single DatePaid.
                    typWTLine = New cls_WTFormPrintLine
                    typWTLine.WTLineType = param
                    typWTLine.TaxID = WTaxLine.TaxID
                    typWTLine.PaymentAmount = WTaxLine.PaymentAmount
                    typWTLine.TaxAmount = WTaxLine.WTAmount
                    typWTLine.DatePaid = _typWTForm.DatePaid

                Else
                    typWTLine.PaymentAmount += WTaxLine.PaymentAmount
                    typWTLine.TaxAmount += WTaxLine.WTAmount
                End If
                htTaxes(sKey) = typWTLine
            Next

            If Not IsNothing(htTaxes) Then
                ' Rows follow the Hashtable's enumeration order, not the order of WTLines.
                For Each sKey In htTaxes.Keys
                    If iNoRows > 5 AndAlso sKey.StartsWith("O") Then Continue For
                    ' Appending and then calling Replace on the whole builder only affects the new
                    ' row, because earlier rows already had their placeholders replaced.
                    stbReturn.Append(sPrintLine)

                    typWTLine = htTaxes(sKey)
                    With typWTLine
                        stbReturn.Replace("%DatePaid%", _typConnection.mlpProcessor.FormatDate(.DatePaid, "DATE_Short"))
                        stbReturn.Replace("%PaymentAmt%", _typConnection.mlpProcessor.FormatNumber(.PaymentAmount, "Currency"))
                        stbReturn.Replace("%TaxAmt%", _typConnection.mlpProcessor.FormatNumber(.TaxAmount, "Currency"))
                        If .WTLineType.ID = 0 Or .WTLineType.NumField1 = 15 Then
                            sTaxDesc = _typConnection.prmParameters.GetParamClass("WTAX", .TaxID).Description
                            stbReturn.Replace("%TaxDesc%", HttpUtility.HtmlEncode(sTaxDesc))
                            ' Stacked rows advance by the row height; for example, a start of 120
                            ' and a height of 5 place them at 120, 125 and 130.
                            stbReturn.Replace("%LineY1%", iLinePosition)
                            iLinePosition = iLinePosition + iCurrRowHeight
                            iNoRows = iNoRows + 1
                            ' After the sixth stacked row, further stacked rows are skipped at
                            ' the top of the loop, while typed lines still print.
                        Else
                            stbReturn.Replace("%TaxDesc%", HttpUtility.HtmlEncode(""))
                            ' Typed rows print at their type's own position with an empty
                            ' description.
                            stbReturn.Replace("%LineY1%", GetLinePosition(.WTLineType))
                        End If

                    End With
                Next
            End If

            GetLines = stbReturn.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Picks the vertical position of a tax type's row from the field that matches the active
    ''' format's layout (NumField1 of the WTAX_FORMAT parameter). The four known layouts use
    ''' NumField3 to NumField6, and any other value uses NumField2. Returns 0 if reading the
    ''' parameter fails.
    ''' </summary>
    Private Function GetLinePosition(ByVal typWTLineType As cls_Param) As Decimal
        GetLinePosition = 0
        Try
            With typWTLineType
                Select Case _typWTaxFormat.NumField1
                    Case eWTFormType.Portrait
                        GetLinePosition = .NumField3
                    Case eWTFormType.Portrait_WBreaks
                        GetLinePosition = .NumField4
                    Case eWTFormType.Landscape
                        GetLinePosition = .NumField5
                    Case eWTFormType.Landscape_WBreaks
                        GetLinePosition = .NumField6
                    Case Else
                        GetLinePosition = .NumField2
                End Select
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Looks up a template in the shared cache by name. It returns the template's TextField4 and
    ''' sets the section height (NumField1) and page height (NumField2). An unknown name returns an
    ''' empty string and leaves both ByRef values untouched.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, _
                        Optional ByRef iPageHeight As Integer = 0) As String
        GetReportXML = ""
        Try
            Dim prmReturn As cls_Param = _hstPrintFormats(sReportName)
            If Not prmReturn Is Nothing Then
                GetReportXML = prmReturn.TextField4
                iSectionHeight = prmReturn.NumField1
                iPageHeight = prmReturn.NumField2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Counts how many lines sStr takes when broken at each sStrChar or at iMaxLength characters,
    ''' whichever comes first. For example, "aaa bbb ccc" with " " and 5 breaks at 4, then at 4
    ''' again, leaving "ccc", which is shorter than 5, so the count is 3. An empty string gives 0.
    ''' </summary>
    Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer) As Integer
        Dim iStrCount As Integer = 0

        Try
            Dim iLastPos As Integer = 0
            Do While Len(sStr) > 0
                iLastPos = InStr(sStr, sStrChar)
                If iLastPos = 0 Then iLastPos = iMaxLength
                If iLastPos > iMaxLength Then iLastPos = iMaxLength
                If iLastPos > Len(sStr) Then iLastPos = Len(sStr) + 1
                iStrCount = iStrCount + 1
                ' A remainder shorter than the limit is counted as the last line, and counting
                ' stops.
                If Len(sStr) < iMaxLength Then Exit Do
                sStr = Mid(sStr, iLastPos + 1)
            Loop
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return iStrCount
        End Try

        Return iStrCount
    End Function


    ''' <summary>
    ''' Finds where the first line of sStr ends. If the first sStrChar lies within iMaxLength, it
    ''' returns that position with iIncPos 1 so a caller can step past the separator; otherwise it
    ''' returns the last space inside the first iMaxLength characters with iIncPos 0. For example,
    ''' "ab|cd" with "|" and 10 returns 3 with iIncPos 1, while "aaaa bbbbbb" with "|" and 8 returns
    ''' 5 with iIncPos 0. A long run with no space returns 0.
    ''' </summary>
    Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByRef iIncPos As Integer) As Integer
        Dim iLastPos As Integer

        Try
            iLastPos = InStr(sStr, sStrChar)
            If iLastPos > Len(sStr) Or iLastPos = 0 Then iLastPos = Len(sStr)
            If iLastPos > iMaxLength Then
                iLastPos = iMaxLength
                iIncPos = 0
                iLastPos = InStrRev(Left(sStr, iMaxLength), " ")
            Else
                iIncPos = 1
            End If

            If iLastPos < 0 Then iLastPos = 0
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return iLastPos
        End Try

        Return iLastPos
    End Function

End Class
