' Builds a paginated print preview of the general-ledger distribution lines of one journal, either
' grouped by source document (invoice distribution) or grouped by GL account and location (journal
' distribution). A shared entry point loads the lines and the journal header, creates an instance
' and calls PrintDocument. PrintDocument fills one page per pass: a header template, as many
' detail lines as the remaining height allows, then a page or document footer, repeating until no
' rows are left. Templates and their heights come from parameter rows kept in shared hashtables,
' one per print type, which are reloaded when the language changes or the parameters have a newer
' LastUpdated. Placeholders such as %LineY1% receive running vertical positions, and %CurPage% and
' %NumPages% are filled only after every page exists.
Option Strict Off
Option Explicit On
Imports System.Web
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports Print_Preview
Imports ManageParameters
Imports DBConnector

Public Class clsDistributionPrinting

    ''' <summary>
    ''' Total height budget of one page, in the same units as the template heights (NumField1) and
    ''' the %LineY..% positions; the space left for detail lines is this minus the header height and
    ''' the reserved footer height.
    ''' </summary>
    Const dPageHeight As Double = 297
    ''' <summary>
    ''' Text of the page being built; PrintDocument moves it into _sPages and starts a fresh builder
    ''' at the start of each following page.
    ''' </summary>
    Dim _stbCurrentPage As New System.Text.StringBuilder
    ''' <summary>
    ''' Finished pages, grown one element at a time with ReDim Preserve; its final length is the
    ''' page count written into %NumPages%.
    ''' </summary>
    Dim _sPages() As String
    ''' <summary>
    ''' 1-based number of the page being built, 0 before the first page; PrintDocument uses 0 to
    ''' know there is no earlier page to close, and GetHeader uses 1 to choose DocumentHeader over
    ''' PageHeader.
    ''' </summary>
    Dim _iPageNumber As Integer

    ''' <summary>
    ''' Key of the group now open: the DocumentRefID in invoice print, the GL_AccountID in journal
    ''' print; a row with a different value starts a new group.
    ''' </summary>
    Dim _lCurrentID As Long
    ''' <summary>
    ''' Location half of the journal-print group key; the account ID and the location ID together
    ''' identify one account group.
    ''' </summary>
    Dim _lCurrentLocationID As Long
    ''' <summary>
    ''' Index of the next row of _dtsLines to print, kept across pages so each page resumes where
    ''' the last one stopped; -1 means nothing printed yet and the detail methods turn it into 0.
    ''' When a For loop runs to the end it leaves Rows.Count here, which makes later detail calls
    ''' return empty text.
    ''' </summary>
    Dim _iLineCounter As Integer = -1
    ''' <summary>
    ''' Set by the detail methods whenever rows remain that did not fit; PrintDocument keeps adding
    ''' pages while it is True, and GetFooter picks PageFooter rather than DocumentFooter from it.
    ''' </summary>
    Dim _bMoreToCome As Boolean
    ''' <summary>
    ''' Height already used on the current page; it is also the base that section offsets are added
    ''' to when absolute %LineY..% positions are computed.
    ''' </summary>
    Dim _iCurrPageHeight As Integer
    ''' <summary>
    ''' True when a page ended right after the account changed, so the previous account's total is
    ''' still owed; the next page's first account header then repeats the saved label, and
    ''' GetAccountFooter clears the flag once that total is written.
    ''' </summary>
    Dim _bIsTotalContinued As Boolean
    ''' <summary>
    ''' Label and name written by the last GetAccountHeader call, reused when _bIsTotalContinued
    ''' asks for the previous account to be repeated.
    ''' </summary>
    Dim _sPrevGLAcc As String
    Dim _sPrevGLAccName As String


    'Printing Information
    Dim _dtsLines As DataSet
    ''' <summary>
    ''' Connection bundle giving access to parameters, the database, formatting and the error
    ''' handler; every catch block in the class reports through its chlHandler instead of
    ''' rethrowing.
    ''' </summary>
    Dim _typConnection As clsConnectionVars
    Dim _typJournalHeader As cls_FMS_JournalHeader
    ''' <summary>
    ''' Journal type taken from the JOURNAL_TYPE parameter's NumField1 in the constructor;
    ''' GetDocumentDetails chooses its query from it.
    ''' </summary>
    Dim _eJornalType As eJournalType
    ''' <summary>
    ''' Running total of the open account group in journal print; reset when a new account opens,
    ''' carried over page breaks, and written by GetAccountFooter.
    ''' </summary>
    Dim _decCurTotal As Decimal
    ''' <summary>
    ''' Text placed between the location code and the account number in GL account labels, read from
    ''' the GL_FORMATS parameters.
    ''' </summary>
    Dim _sSeparator As String
    ''' <summary>
    ''' Chooses grouping by document (True) or by account (False), and with it which shared format
    ''' cache, detail method and document query shape are used.
    ''' </summary>
    Dim _bIsInvoiceDistrib As Boolean
    ''' <summary>
    ''' True when the Currency module is installed; together with a CurrencyID column in the lines,
    ''' it makes each detail line show the currency code.
    ''' </summary>
    Dim _bCurrencyInstalled As Boolean = False

    ''' <summary>
    ''' Shared format caches keyed by the parameter row's Code, each value a cls_Param whose
    ''' TextField4 is the template text and NumField1 its height; being Shared they outlive one
    ''' print run and serve every later instance.
    ''' </summary>
    Shared _hstInvoiceFormats As Hashtable
    Shared _hstJournalFormats As Hashtable
    ''' <summary>
    ''' Language each cache was built for; a different current language makes the constructor reload
    ''' that cache.
    ''' </summary>
    Shared _lInvLastLanguageID As Long
    Shared _lJnlLastLanguageID As Long
    ''' <summary>
    ''' Newest LastUpdated among the cached format rows, passed to IsUpdatedSince to detect edited
    ''' templates without reloading them every time.
    ''' </summary>
    Shared _dteInvoiceLastUpdated As Date
    Shared _dteJournalLastUpdated As Date

    ''' <summary>
    ''' Prints a journal's distribution grouped by document. The lines are loaded ordered by
    ''' DocumentRefID and then account number, which GetDistribDetailLines needs so that each
    ''' document's rows sit together. Errors are reported through the connection's handler, not
    ''' thrown to the caller.
    ''' </summary>
    Friend Shared Sub PrintInvoiceDistribution(lJournalID As Long, typConnection As clsConnectionVars)
        Dim dtsLines As DataSet
        Try
            Dim typJournalHeader As New cls_FMS_JournalHeader

            dtsLines = GetDistributionDetails(lJournalID, typJournalHeader, True, typConnection)
            ' Only a missing dataset stops here; a dataset with zero rows still prints, giving
            ' pages with headers and footers only, because the detail methods return empty text
            ' for zero rows.
            If dtsLines Is Nothing = True Then
                Exit Sub
            End If

            ' The constructor must run before PrintDocument, since it fills the format cache and
            ' the journal type that every later step reads.
            Dim typPrint As New clsDistributionPrinting(typJournalHeader, dtsLines, True, typConnection)
            typPrint.PrintDocument()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a journal's distribution grouped by GL account; the lines are ordered by account
    ''' number, location code and then document, so each account-and-location group is contiguous
    ''' for the break logic in GetJournalDetailLines.
    ''' </summary>
    Friend Shared Sub PrintJournalDistribution(lJournalID As Long, typConnection As clsConnectionVars)
        Dim dtsLines As DataSet
        Try
            Dim typJournalHeader As New cls_FMS_JournalHeader

            dtsLines = GetDistributionDetails(lJournalID, typJournalHeader, False, typConnection)
            If dtsLines Is Nothing = True Then
                Exit Sub
            End If

            Dim typPrint As New clsDistributionPrinting(typJournalHeader, dtsLines, False, typConnection)
            typPrint.PrintDocument()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the shared format cache of the current print type from its parameter group. Each
    ''' row becomes a cls_Param through PopulateParam and is stored under its Code column, so a
    ''' repeated Code keeps the last row read. The current language and the newest LastUpdated are
    ''' recorded so the constructor can tell when the cache is stale.
    ''' </summary>
    Private Sub LoadFormats()
        Try
            Dim dtsFormats As DataSet
            Dim typParam As cls_Param
            If _bIsInvoiceDistrib = True Then
                dtsFormats = _typConnection.prmParameters.GetParamDataset("INVOICE_DIST_PRINTINGFORMAT", True, False)
                ' On an empty or failed load the error is reported and the old cache and language
                ' ID stay as they were, so the next instance tries again; if there was no cache,
                ' PrintDocument stops before printing.
                If _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats) = True Then
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                End If
                ' A new table replaces the old one instead of clearing it, so templates removed
                ' from the parameters no longer appear.
                _hstInvoiceFormats = New Hashtable
                For iCount As Integer = 0 To dtsFormats.Tables(0).Rows.Count - 1
                    typParam = _typConnection.prmParameters.PopulateParam(dtsFormats, iCount)
                    _hstInvoiceFormats(dtsFormats.Tables(0).Rows(iCount)("Code")) = typParam
                Next
                _lInvLastLanguageID = sysInfo.CurrentLanguageID
            Else
                dtsFormats = _typConnection.prmParameters.GetParamDataset("JOURNAL_DIST_PRINTINGFORMAT", True, False)
                If _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats) = True Then
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                End If
                _hstJournalFormats = New Hashtable
                For iCount As Integer = 0 To dtsFormats.Tables(0).Rows.Count - 1
                    typParam = _typConnection.prmParameters.PopulateParam(dtsFormats, iCount)
                    _hstJournalFormats(dtsFormats.Tables(0).Rows(iCount)("Code")) = typParam
                Next
                _lJnlLastLanguageID = sysInfo.CurrentLanguageID
            End If
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats) = False Then
                Dim dvParam As New DataView(dtsFormats.Tables(0))

                ' Sorting LastUpdated descending puts the most recent change in row 0; that date
                ' becomes the watermark later compared by IsUpdatedSince.
                dvParam.Sort = "LastUpdated DESC"
                If _bIsInvoiceDistrib = True Then
                    _dteInvoiceLastUpdated = dvParam.Item(0)("LastUpdated")
                Else
                    _dteJournalLastUpdated = dvParam.Item(0)("LastUpdated")
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the inputs, reads the separator and journal type, and makes sure the shared format
    ''' cache for this print type is current. _typConnection must be assigned first because
    ''' GetLocationSeparator reads it, and _bIsInvoiceDistrib must be set before LoadFormats, which
    ''' branches on it.
    ''' </summary>
    Private Sub New(typJournalHeader As cls_FMS_JournalHeader, dtsLines As DataSet, bIsInvoiceDistrib As Boolean, typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _typJournalHeader = typJournalHeader

            _dtsLines = dtsLines
            _sSeparator = GetLocationSeparator()
            _bIsInvoiceDistrib = bIsInvoiceDistrib
            ' NumField1 of the journal type parameter holds the enum value; Option Strict Off lets
            ' the numeric value convert implicitly to eJournalType.
            Dim typJournalParam As cls_Param = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", _typJournalHeader.JournalTypeID)
            _eJornalType = typJournalParam.NumField1

            If _bIsInvoiceDistrib = True Then
                ' A reload happens when there is no cache yet or the language has changed;
                ' otherwise the cache is kept unless IsUpdatedSince reports a change to the
                ' parameter group after the cached watermark, which avoids a full reload on every
                ' print.
                If _hstInvoiceFormats Is Nothing = True Or _lInvLastLanguageID <> sysInfo.CurrentLanguageID Then
                    LoadFormats()
                Else
                    If clsCommonFunctions.IsUpdatedSince(_dteInvoiceLastUpdated, "INVOICE_DIST_PRINTINGFORMAT", _typConnection) = True Then
                        LoadFormats()
                    End If
                End If
            Else
                If _hstJournalFormats Is Nothing = True Or _lJnlLastLanguageID <> sysInfo.CurrentLanguageID Then
                    LoadFormats()
                Else
                    If clsCommonFunctions.IsUpdatedSince(_dteJournalLastUpdated, "JOURNAL_DIST_PRINTINGFORMAT", _typConnection) = True Then
                        LoadFormats()
                    End If
                End If
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the page-top section: DocumentHeader on page 1 and PageHeader on later pages,
    ''' returning its height through iSectionHeight. It fills the print date and time, the user, the
    ''' journal number (FolioNo when JournalNo is empty), the journal type description, the journal
    ''' date and the GL period.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""
        Try
            Dim strHeader As New System.Text.StringBuilder
            Dim typParam As cls_Param
            Dim iOffLine As Integer
            Dim sGLPeriod As String = ""

            typParam = _typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", _typJournalHeader.JournalTypeID)
            If _iPageNumber = 1 Then
                strHeader.Append(GetReportXML("DocumentHeader", iSectionHeight))
            Else
                strHeader.Append(GetReportXML("PageHeader", iSectionHeight))
            End If

            strHeader.Replace("%DatePrinted%", _typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))
            strHeader.Replace("%User%", _typConnection.chlHandler.UserName)

            If _typJournalHeader.JournalNo <> "" Then
                strHeader.Replace("%JournalNumber%", HttpUtility.HtmlEncode(_typJournalHeader.JournalNo))
            Else
                strHeader.Replace("%JournalNumber%", HttpUtility.HtmlEncode(_typJournalHeader.FolioNo))

            End If

            strHeader.Replace("%JournalType%", HttpUtility.HtmlEncode(typParam.Description))
            strHeader.Replace("%JournalDate%", _typConnection.mlpProcessor.FormatDate(_typJournalHeader.JournalDate, "DATE_Medium"))

            ' The GL period is read from the row this page starts on, which is row 0 on the first
            ' page while the counter is still -1; a journal whose lines span periods therefore
            ' shows on each page the period of that page's first line.
            If _iLineCounter = -1 Then
                iOffLine = 0
            Else
                iOffLine = _iLineCounter
            End If

            ' With zero rows the period stays empty instead of indexing a row that does not exist.
            If _dtsLines.Tables(0).Rows.Count > 0 Then
                sGLPeriod = _dtsLines.Tables(0).Rows(iOffLine)("GLPeriod").ToString
            End If
            strHeader.Replace("%GLPeriod%", HttpUtility.HtmlEncode(sGLPeriod))

            sReturn = strHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Chooses PageFooter while more pages follow and DocumentFooter for the last one, returning
    ''' its height; the detail method for the page must already have set _bMoreToCome.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""

        Try
            If _bMoreToCome Then
                sReturn = GetReportXML("PageFooter", iSectionHeight)
            Else
                sReturn = GetReportXML("DocumentFooter", iSectionHeight)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Drives pagination. Each pass closes the previous page, adds a header, asks the detail method
    ''' to fill the height left after the header and the reserved footer, then adds the footer. The
    ''' pass ends when the detail method no longer sets _bMoreToCome. The finished pages get their
    ''' page numbers and are handed to PrintPreview.
    ''' </summary>
    Private Sub PrintDocument()
        Try
            Dim iSectionHeight As Integer
            Dim iFooter As Integer
            Dim iCount As Integer
            Dim sMerge As String

            _bCurrencyInstalled = False
            If clsModulesInstalled.IsModuleInst(enumICSModules.Currency, _typConnection, False) = True Then
                _bCurrencyInstalled = True
            End If


            ' This stops when the shared format cache for the current print type holds no templates.
            If (_bIsInvoiceDistrib = True And _hstInvoiceFormats Is Nothing) Or (_bIsInvoiceDistrib = False And _hstJournalFormats Is Nothing) Then
                Exit Sub
            End If
            ' ReDim to -1 gives an empty array, so Length is 0 and the first ReDim Preserve below
            ' creates index 0.
            ReDim _sPages(-1)
            ' Called while _bMoreToCome still holds its default False, so iFooter receives the
            ' DocumentFooter height; that same height is reserved on every page, including pages
            ' that end up with PageFooter.
            GetFooter(iFooter)
            ' Forces the loop to run at least once, even when there are no lines.
            _bMoreToCome = True

            'Do While More to come
            Do While _bMoreToCome = True

                ' Cleared at the start of every page; only a detail method sets it again when rows
                ' remain, so a page that takes all remaining rows ends the loop.
                _bMoreToCome = False
                'Set pages array, close off the last page if one exists
                If _iPageNumber > 0 Then
                    ' From the second pass on, the finished page is appended and the builder and
                    ' height counter are reset; on the first pass _iPageNumber is still 0 and
                    ' nothing is stored.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()
                    _stbCurrentPage = New Text.StringBuilder
                    _iCurrPageHeight = 0
                End If

                'Add 1 to the pagecounter
                _iPageNumber += 1

                'Write headerinfo
                _stbCurrentPage.Append(GetHeader(iSectionHeight))

                'Add the header height to the currentpageheight counter
                _iCurrPageHeight += iSectionHeight

                ' The detail methods add to iSectionHeight with +=, so it must start at 0; the
                ' header height has already been added to _iCurrPageHeight above.
                iSectionHeight = 0
                If _bIsInvoiceDistrib = True Then
                    ' Space for lines is the page height minus what is used so far minus the
                    ' reserved footer; for example a 40 high header and a 15 high footer leave 297
                    ' - 40 - 15 = 242. The Double result converts implicitly to the Integer
                    ' parameter.
                    _stbCurrentPage.Append(GetDistribDetailLines(dPageHeight - _iCurrPageHeight - iFooter, iSectionHeight))
                Else
                    _stbCurrentPage.Append(GetJournalDetailLines(dPageHeight - _iCurrPageHeight - iFooter, iSectionHeight))
                End If

                'Write FooterInfo

                _iCurrPageHeight += iSectionHeight
                ' GetFooter overwrites iSectionHeight through ByRef; the footer height is not
                ' added to _iCurrPageHeight, which the next pass resets anyway.
                iSectionHeight = 0

                _stbCurrentPage.Append(GetFooter(iSectionHeight))
            Loop

            ' The last page is still in the builder when the loop ends, so it is appended here.
            ReDim Preserve _sPages(_sPages.Length)

            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Page numbers can be filled only now, when the total is known; with three pages, the
            ' second gets %CurPage% 2 and %NumPages% 3. The Integer arguments convert to String
            ' implicitly.
            For iCount = 0 To _sPages.Length - 1
                sMerge = _sPages(iCount)
                sMerge = sMerge.Replace("%CurPage%", iCount + 1)
                sMerge = sMerge.Replace("%NumPages%", _sPages.Length)
                _sPages(iCount) = sMerge
            Next

            ' The preview receives all pages at once; editing in the preview is allowed only for a
            ' super user.
            Dim ppvPreview As New PrintPreview(False)
            ppvPreview.EditingMode = _typConnection.chlHandler.SecurityObject.IsSuperUser
            ppvPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, Nothing, Nothing)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the given height with invoice-distribution lines starting at _iLineCounter: a lines
    ''' header, a document header for the first document, then one detail line per row, with another
    ''' document header whenever DocumentRefID changes. For example, with 242 available, a 10 high
    ''' lines header, a 15 high document header and 5 high lines, 217 remains after the two headers,
    ''' room for 43 lines of one document.
    ''' </summary>
    Private Function GetDistribDetailLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""

        Try
            Dim sInvoiceHeader As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim sReportName As String = ""
            Dim lInvoiceID As Long = 0
            Dim iInvoiceHdrHeight, iLineDetailHeight, iLinesHeaderHeight As Integer
            Dim iPageHeight As Integer
            Dim sGLAccount As String = ""
            Dim sInvoiceHdr As String = ""
            Dim sLinesHeader As String = ""
            Dim sCurrency As String = ""

            ' No rows, or every row already printed: the page gets only its header and footer.
            If _iLineCounter > _dtsLines.Tables(0).Rows.Count - 1 OrElse _dtsLines.Tables(0).Rows.Count = 0 Then
                Return ""
            Else
                If _iLineCounter = -1 Then
                    _iLineCounter = 0
                End If

                ' iPageHeight tracks the absolute position of the next section, that is the height
                ' used before this method plus the section height built so far.
                iPageHeight = _iCurrPageHeight

                'Get the LinesHeader and get the height
                sLinesHeader = GetLinesHeader(iLinesHeaderHeight)

                'Get the invoicedetails and get the invoice height
                sInvoiceHdr = GetReportXML("InvoiceHeader", iInvoiceHdrHeight)

                'Get the Line detail and get the line height
                sLineDetail = GetReportXML("LineDetail", iLineDetailHeight)

                'Check if the invoice details fit on the page
                If iAvailable - iLinesHeaderHeight - iInvoiceHdrHeight - iLineDetailHeight < 0 Then
                    ' The page cannot hold even the lines header, one document header and one
                    ' line; nothing is emitted and _iLineCounter is untouched, so the next page
                    ' starts with the same row.
                    _bMoreToCome = True
                    Return ""
                End If

                'Add the lines header
                sInvoiceHeader.Append(sLinesHeader)

                'place the constants for the lines
                sInvoiceHeader.Replace("%LineY1%", _iCurrPageHeight)
                ' The lines header's position placeholders are filled at offsets 0, 3 and 6 from
                ' where the section starts.
                sInvoiceHeader.Replace("%LineY2%", _iCurrPageHeight + 3)
                sInvoiceHeader.Replace("%LineY3%", _iCurrPageHeight + 6)

                'Add the lines header height to the pageheight
                iSectionHeight += iLinesHeaderHeight
                ' iAvailable is ByVal, so these subtractions only track space inside this call;
                ' iSectionHeight is the ByRef total that PrintDocument adds to the page height.
                iAvailable -= iLinesHeaderHeight

                iPageHeight = _iCurrPageHeight + iSectionHeight

                ' The document open at the page start is taken from the row the page begins with,
                ' so the loop below does not print a second header for it.
                _lCurrentID = _dtsLines.Tables(0).Rows(_iLineCounter).Item("DocumentRefID")

                'Add the invoice info
                sInvoiceHeader.Append(GetDocumentHeader(sInvoiceHdr, iPageHeight))

                iSectionHeight += iInvoiceHdrHeight
                iAvailable -= iInvoiceHdrHeight
                iPageHeight = _iCurrPageHeight + iSectionHeight

                ' The field itself is the loop variable, so after Exit For it points at the first
                ' row not printed and after a full run at Rows.Count; both values carry to the
                ' next page.
                For _iLineCounter = _iLineCounter To _dtsLines.Tables(0).Rows.Count - 1

                    'See if there is room to add a line
                    If iAvailable < iLineDetailHeight Then
                        _bMoreToCome = True
                        Exit For
                    Else
                        With _dtsLines.Tables(0).Rows(_iLineCounter)
                            If _lCurrentID <> .Item("DocumentRefID") Then
                                ' A new document needs room for its header plus two lines, so a
                                ' header is never left at the bottom with no lines under it; with
                                ' a 15 high header and 5 high lines, 30 available continues but 20
                                ' moves the document to the next page.
                                If iAvailable < iInvoiceHdrHeight + (2 * iLineDetailHeight) Then
                                    _bMoreToCome = True
                                    Exit For

                                End If
                                _lCurrentID = .Item("DocumentRefID")
                                ' Once the position is past 20, a gap of 2 is inserted before the
                                ' new document header and counted in the section height and the
                                ' remaining space alike.
                                If iPageHeight > 20 Then
                                    iPageHeight += 2
                                    iSectionHeight += 2
                                    iAvailable -= 2
                                End If
                                ' GetDocumentHeader reads DocumentRefID from the row at
                                ' _iLineCounter, which here is the first row of the new document.
                                sInvoiceHeader.Append(GetDocumentHeader(sInvoiceHdr, iPageHeight))
                                iSectionHeight += iInvoiceHdrHeight
                                iAvailable -= iInvoiceHdrHeight
                                iPageHeight = _iCurrPageHeight + iSectionHeight

                            End If

                            ' The currency code is looked up per line; sCurrency stays empty when
                            ' the module is not installed or the lines have no CurrencyID column.
                            If _bCurrencyInstalled = True _
                                        And _dtsLines.Tables(0).Columns.Contains("CurrencyID") = True Then

                                sCurrency = clsParam.GetParam(.Item("CurrencyID"), _
                                                         "CURRENCY_TYPE", _typConnection.chlHandler).Code
                            End If

                            'Ok add the line
                            sInvoiceHeader.Append(sLineDetail)

                            'Get the Location
                            sGLAccount = .Item("GL_Location").ToString & _sSeparator & .Item("GL_AccountNo").ToString

                            'Replace the line info
                            sInvoiceHeader.Replace("%GLAccount%", HttpUtility.HtmlEncode(sGLAccount))
                            ' Replace runs over the whole builder, which works because every
                            ' earlier line's placeholders were already replaced, so only the
                            ' template just appended still carries them.
                            sInvoiceHeader.Replace("%AccountName%", HttpUtility.HtmlEncode(.Item("AccountName").ToString))
                            sInvoiceHeader.Replace("%LineAmount%", _typConnection.mlpProcessor.FormatNumber(.Item("Amount"), "Currency"))
                            sInvoiceHeader.Replace("%Currency%", HttpUtility.HtmlEncode(sCurrency))
                            ' %LineY1% gets the absolute position where this line starts; the
                            ' position then moves down by one line height.
                            sInvoiceHeader.Replace("%LineY1%", iPageHeight)
                            iSectionHeight += iLineDetailHeight
                            iAvailable -= iLineDetailHeight
                            iPageHeight = _iCurrPageHeight + iSectionHeight
                        End With
                    End If
                Next

                sReturn = sInvoiceHeader.ToString
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Chooses the column header template from the journal type: creditor types, debtor types,
    ''' reconciliation, prompt payment or general types. Any other type, such as DebtorsJournal,
    ''' CreditorsJournal or AssetDepreciation, returns empty text and leaves iSectionHeight as the
    ''' caller passed it, which is 0 from both callers.
    ''' </summary>
    Private Function GetLinesHeader(ByRef iSectionHeight As Integer) As String
        'Description:   This header will print out a different header depending on the type of journal being printed.

        Dim sReturn As String = ""

        Try
            Dim dblType As Double
            ' The type is read again from the parameters as a Double; the enum members in the
            ' comparisons widen to Double.
            dblType = _typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", _typJournalHeader.JournalTypeID).NumField1
            If dblType = eJournalType.CreditorInvoices _
                    OrElse dblType = eJournalType.CreditorPayments _
                    OrElse dblType = eJournalType.CreditorsInvoiceReverse _
                    OrElse dblType = eJournalType.CreditorsPaymentReverse Then

                sReturn = GetReportXML("CreditorLinesHeader", iSectionHeight)
            ElseIf dblType = eJournalType.CashReceipt _
                    OrElse dblType = eJournalType.CashReceiptReverse _
                    OrElse dblType = eJournalType.CreditNotes _
                    OrElse dblType = eJournalType.DebtorsInvoices Then

                sReturn = GetReportXML("DebtorLinesHeader", iSectionHeight)
            ElseIf dblType = eJournalType.ReconciliationExtra Then
                sReturn = GetReportXML("ReconciliationLinesHeader", iSectionHeight)
            ElseIf dblType = eJournalType.PromptPayment Then
                sReturn = GetReportXML("PromptPayLinesHeader", iSectionHeight)

            ElseIf dblType = eJournalType.GeneralJournal _
                    OrElse dblType = eJournalType.GeneralJournalReverse _
                    OrElse dblType = eJournalType.YearEnd _
                    OrElse dblType = eJournalType.TaxJournal _
                    OrElse dblType = eJournalType.PayrollJournal Then

                sReturn = GetReportXML("GeneralLinesHeader", iSectionHeight)

                ' For journal print only, the general header's positions are filled at offsets 0,
                ' 6, 9 and 12, with the journal reference and description. The later %LineY1..3%
                ' replacements in GetJournalDetailLines then find nothing in this header; for the
                ' other header types they supply offsets 0, 3 and 6.
                If _bIsInvoiceDistrib = False Then
                    sReturn = sReturn.Replace("%LineY1%", _iCurrPageHeight)
                    sReturn = sReturn.Replace("%LineY2%", _iCurrPageHeight + 6)
                    sReturn = sReturn.Replace("%LineY3%", _iCurrPageHeight + 9)
                    sReturn = sReturn.Replace("%LineY4%", _iCurrPageHeight + 12)
                    sReturn = sReturn.Replace("%JournalReference%", HttpUtility.HtmlEncode(_typJournalHeader.JournalReference))
                    sReturn = sReturn.Replace("%JournalDescription%", HttpUtility.HtmlEncode(_typJournalHeader.JournalDescription))

                End If

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Fills a document-header template for the current row's DocumentRefID from the one-row result
    ''' of GetDocumentDetails: number, customer code and name, date (empty when null) and total.
    ''' sInvoiceHeader is ByVal, so the caller's template string stays unfilled for the next
    ''' document; on an error the text replaced so far is returned.
    ''' </summary>
    Private Function GetDocumentHeader(ByVal sInvoiceHeader As String, ByVal iPageHeight As Integer) As String
        Try
            Dim lInvoiceID As Long
            Dim dtsInvoiceDetails As DataSet
            Dim drInvoiceDetails As DataRow
            Dim sCustCode As String = ""
            Dim sCustName As String = ""

            lInvoiceID = _dtsLines.Tables(0).Rows(_iLineCounter).Item("DocumentRefID")

            'Set the Linearray
            'Get the invoice details
            sInvoiceHeader = sInvoiceHeader.Replace("%LineY1%", iPageHeight)

            dtsInvoiceDetails = GetDocumentDetails(lInvoiceID)
            ' Row 0 exists after any successful detail query because each one adds a blank row
            ' when nothing matched. For a journal type with no case in GetDocumentDetails the
            ' DataSet has no table, this line raises, and the catch reports it.
            drInvoiceDetails = dtsInvoiceDetails.Tables(0).Rows(0)
            sInvoiceHeader = sInvoiceHeader.Replace("%Invoice%", HttpUtility.HtmlEncode(drInvoiceDetails.Item("DocumentNo").ToString))
            sInvoiceHeader = sInvoiceHeader.Replace("%Customer%", HttpUtility.HtmlEncode(drInvoiceDetails.Item("CustCode").ToString))
            sInvoiceHeader = sInvoiceHeader.Replace("%CustomerName%", HttpUtility.HtmlEncode(drInvoiceDetails.Item("CustName").ToString))
            If Not IsDBNull(drInvoiceDetails.Item("DocDate")) Then
                sInvoiceHeader = sInvoiceHeader.Replace("%Date%", _typConnection.mlpProcessor.FormatDate(CDate(drInvoiceDetails.Item("DocDate")), "DATE_Medium"))
            Else
                sInvoiceHeader = sInvoiceHeader.Replace("%Date%", "")
            End If

            sInvoiceHeader = sInvoiceHeader.Replace("%LinesTotal%", _typConnection.mlpProcessor.FormatNumber(drInvoiceDetails.Item("TotalAmount"), "Currency"))

            drInvoiceDetails = Nothing
            dtsInvoiceDetails = Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sInvoiceHeader


    End Function

    ''' <summary>
    ''' Fills the given height with journal-distribution lines grouped by account and location: a
    ''' lines header, the open account's header, a detail line per row, and at each account change a
    ''' footer with the running total followed by the next account's header. Groups can span pages,
    ''' and _decCurTotal, _lCurrentID and _bIsTotalContinued carry the open account's state from one
    ''' page to the next.
    ''' </summary>
    Private Function GetJournalDetailLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        'Description:   This procedure will add as many postings as it can to the page.
        '               if it goes across the page, the multipageflag will be set.

        'ByRef iSectionHeight:  passes back a the height of the section
        'ByVal iAvailable:      passes the available height on the page
        Dim sReturn As String = ""

        Try
            Dim sInvoiceHeader As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim sReportName As String = ""
            Dim iInvoiceHdrHeight, iLineDetailHeight, iLinesHeaderHeight As Integer
            Dim iPageHeight, iAccountFooterHeight As Integer
            Dim sGLLocation As String = ""
            Dim sAccHeader As String = ""
            Dim sLinesHeader As String = ""
            Dim sCurrency As String = ""
            Dim sGLSeparator As String = ""

            If clsModulesInstalled.IsModuleInst(enumICSModules.Currency, _typConnection, False) = True Then
                _bCurrencyInstalled = True
            End If

            If _iLineCounter > _dtsLines.Tables(0).Rows.Count - 1 OrElse _dtsLines.Tables(0).Rows.Count = 0 Then
                Return ""
            End If

            If _iLineCounter = -1 Then
                _iLineCounter = 0
            End If

            iPageHeight = _iCurrPageHeight

            'Get the LinesHeader and get the height
            sLinesHeader = GetLinesHeader(iLinesHeaderHeight)

            'Get the Account Header and get the Account height
            sAccHeader = GetReportXML("AccountHeader", iInvoiceHdrHeight)

            'Get the Line detail and get the line height
            sLineDetail = GetReportXML("LineDetail", iLineDetailHeight)

            sGLSeparator = GetLocationSeparator()

            'Check if the invoice details fit on the page
            If iAvailable - iLinesHeaderHeight - iInvoiceHdrHeight - iLineDetailHeight < 0 Then
                ' Nothing fits; _iLineCounter is untouched, so the next page starts with the same
                ' row and the same open account.
                _bMoreToCome = True
                Return ""
            End If

            'Add the lines header
            sInvoiceHeader.Append(sLinesHeader)

            'Replace the constant positions for the lines
            sInvoiceHeader.Replace("%LineY1%", _iCurrPageHeight)
            sInvoiceHeader.Replace("%LineY2%", _iCurrPageHeight + 3)
            ' Position placeholders still present in the lines header get offsets 0, 3 and 6 from
            ' the section start.
            sInvoiceHeader.Replace("%LineY3%", _iCurrPageHeight + 6)

            'Add the lines header height to the pageheight
            iSectionHeight += iLinesHeaderHeight
            iAvailable -= iLinesHeaderHeight

            iPageHeight = _iCurrPageHeight + iSectionHeight

            'If this is the first record, set the current record id
            If _iPageNumber = 1 Then
                With _dtsLines.Tables(0).Rows(_iLineCounter)
                    ' On the first page the open account comes from the first row. On later pages
                    ' _lCurrentID keeps the account that was open when the previous page ended.
                    ' The key is the account ID together with the location ID.
                    _lCurrentID = CLng(.Item("GL_AccountID"))
                    _lCurrentLocationID = CLng(.Item("GL_LocationID"))
                End With
            End If

            'Add the account header
            sInvoiceHeader.Append(GetAccountHeader(sAccHeader, iPageHeight))

            ' The page-start header repeats the account still open. If the last page stopped at an
            ' account change, _bIsTotalContinued makes it show the previous account's saved label;
            ' the first row then differs from _lCurrentID, so that account's footer with its
            ' carried total is written before the new account opens.
            iSectionHeight += iInvoiceHdrHeight
            iAvailable -= iInvoiceHdrHeight
            iPageHeight = _iCurrPageHeight + iSectionHeight
            ' Cleared after the page-start header so every later header on this page shows its own
            ' row's account.
            _bIsTotalContinued = False

            For _iLineCounter = _iLineCounter To _dtsLines.Tables(0).Rows.Count - 1
                With _dtsLines.Tables(0).Rows(_iLineCounter)

                    'See if there is room to add a line
                    If iAvailable < iLineDetailHeight Then
                        _bMoreToCome = True

                        'Is the current Account ID different from the previous (account change)
                        If _lCurrentID <> .Item("GL_AccountID") OrElse _lCurrentLocationID <> .Item("GL_LocationID") Then
                            'The previous account still needs its total, so carry its header over
                            _bIsTotalContinued = True
                        End If
                        Exit For
                    End If


                    'Check if the next number being printed is different
                    If _lCurrentID <> .Item("GL_AccountID") OrElse _lCurrentLocationID <> .Item("GL_LocationID") Then
                        'Ok Accounts are different so, close off the previous total line
                        If _lCurrentID <> 0 Then
                            ' A _lCurrentID of 0 means no account has been opened yet, so no
                            ' footer is written; otherwise the previous account is closed with its
                            ' total and GetAccountFooter returns its height through
                            ' iAccountFooterHeight.
                            sInvoiceHeader.Append(GetAccountFooter(iPageHeight, iAccountFooterHeight))
                            iSectionHeight += iAccountFooterHeight
                            iAvailable -= iAccountFooterHeight
                            iPageHeight = _iCurrPageHeight + iSectionHeight

                            If _bMoreToCome = True Then
                                'When the next line won't fit, don't open the new Acc.
                                Exit For
                            End If
                        End If

                        'Reinitialise var
                        _decCurTotal = 0
                        ' The new key and a zero total are set before the room check, so if the
                        ' account does not fit, the next page begins with this account as current,
                        ' its header from this row, and no stale total.
                        _lCurrentID = CLng(.Item("GL_AccountID"))
                        _lCurrentLocationID = CLng(.Item("GL_LocationID"))

                        'See if there is room to add an Acc header and 2 lines
                        If iAvailable < iInvoiceHdrHeight + (2 * iLineDetailHeight) Then
                            ' The new account needs its header and two lines; with a 15 high
                            ' header and 5 high lines, 25 must remain, otherwise the account moves
                            ' to the next page.
                            _bMoreToCome = True
                            Exit For
                        End If

                        'Add Account Header
                        'Ok add the header
                        sInvoiceHeader.Append(GetAccountHeader(sAccHeader, iPageHeight))
                        iSectionHeight += iInvoiceHdrHeight
                        iAvailable -= iInvoiceHdrHeight
                        iPageHeight = _iCurrPageHeight + iSectionHeight
                    End If

                    'Ok add the line
                    sInvoiceHeader.Append(GetLineDetail(sLineDetail, iPageHeight))
                    iSectionHeight += iLineDetailHeight
                    iAvailable -= iLineDetailHeight
                    iPageHeight = _iCurrPageHeight + iSectionHeight

                    ' Each amount is passed through RoundNumber before it is added; the total
                    ' keeps growing across page breaks until the account changes.
                    _decCurTotal += gcmlFunction.RoundNumber(_dtsLines.Tables(0).Rows(_iLineCounter).Item("Amount"))
                End With
            Next

            ' When all rows fit, the last account is closed here; when rows remain, its footer
            ' waits for the page on which the account ends.
            If _bMoreToCome = False Then
                'The page isn't full, so put a footer
                sInvoiceHeader.Append(GetAccountFooter(iPageHeight, iAccountFooterHeight))
                iSectionHeight += iAccountFooterHeight
            End If
            sReturn = sInvoiceHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Fills a line template for the row at _iLineCounter: document number, date and customer come
    ''' from GetDocumentDetails (one query per line), then the amount, the currency code and the
    ''' position. sLineDetail is ByVal, so the cached template is not changed; on an error the
    ''' unfilled template is returned.
    ''' </summary>
    Private Function GetLineDetail(ByVal sLineDetail As String, ByVal iHeight As Integer) As String
        'Description:   This procedure will replace NOT only the constants in the document but also add the line details.

        'Variables
        'sLineDetail:   passes the Accountheader as a string
        'iHeight:       passes the height that the sLineDetail has on the page
        Try
            'Build text to add
            Dim sText As New System.Text.StringBuilder(sLineDetail)
            Dim lDocID As Long
            Dim dtsInvoices As DataSet
            Dim drInvoice As DataRow
            Dim sInvoiceDate As String = ""
            Dim sCurrency As String = ""


            'Get the invoiceID from the line
            lDocID = _dtsLines.Tables(0).Rows(_iLineCounter).Item("DocumentRefID")

            'Get the invoice Details
            dtsInvoices = GetDocumentDetails(lDocID)
            ' Row 0 is present because the detail queries add a blank row when nothing matched.
            drInvoice = dtsInvoices.Tables(0).Rows(0)

            'Replace Invoice Text
            sText.Replace("%InvoiceNo%", HttpUtility.HtmlEncode(drInvoice.Item("DocumentNo").ToString))
            If Not IsDBNull(drInvoice.Item("DocDate")) Then
                sInvoiceDate = _typConnection.mlpProcessor.FormatDate(CDate(drInvoice.Item("DocDate")), "DATE_Medium")
            Else
                sInvoiceDate = ""
            End If
            sText.Replace("%InvoiceDate%", HttpUtility.HtmlEncode(sInvoiceDate))
            sText.Replace("%CustomerNo%", HttpUtility.HtmlEncode(drInvoice.Item("CustCode").ToString))
            sText.Replace("%CustomerName%", HttpUtility.HtmlEncode(drInvoice.Item("CustName").ToString))

            'dispose of the dataset
            drInvoice = Nothing
            dtsInvoices = Nothing


            With _dtsLines.Tables(0).Rows(_iLineCounter)
                'Replace Line Text
                sInvoiceDate = _typConnection.mlpProcessor.FormatNumber(.Item("Amount"), "Currency")
                sText.Replace("%LineAmount%", HttpUtility.HtmlEncode(sInvoiceDate))

                If _bCurrencyInstalled = True _
                        And _dtsLines.Tables(0).Columns.Contains("CurrencyID") = True Then

                    sCurrency = clsParam.GetParam(.Item("CurrencyID"), "CURRENCY_TYPE", _typConnection.chlHandler).Code
                End If

                sText.Replace("%Currency%", HttpUtility.HtmlEncode(sCurrency))
                sText.Replace("%LineY1%", iHeight)

                'Pass the new detailline with the replaced constants
                sLineDetail = sText.ToString
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sLineDetail
    End Function

    ''' <summary>
    ''' Fills an account-header template with the label location + separator + account number and
    ''' the account name, then saves both for reuse; if the separator were "-", location HO and
    ''' account 4000 would give HO-4000. When _bIsTotalContinued is set, the saved label of the
    ''' previous account is written instead of the current row's.
    ''' </summary>
    Private Function GetAccountHeader(ByVal sInvoiceHeader As String, ByVal iPageHeight As Integer) As String
        'Description:   This Function takes the invoice header and fills the relevant fields
        '               for the invoice and return the new invoice header

        'Variables:
        'sInvoiceHeader: passes the Accountheader as a string
        'iPageHeight:    passes the height that the InvoiceHeader has on the page
        Try
            Dim sText As New System.Text.StringBuilder(sInvoiceHeader)
            Dim sGLLocation As String = ""

            sText.Replace("%LineY1%", iPageHeight)

            With _dtsLines.Tables(0).Rows(_iLineCounter)
                If _bIsTotalContinued Then
                    sText.Replace("%GLAccount%", HttpUtility.HtmlEncode(_sPrevGLAcc))
                    sText.Replace("%GLName%", HttpUtility.HtmlEncode(_sPrevGLAccName))
                Else
                    sGLLocation = .Item("GL_Location").ToString & _sSeparator & .Item("GL_AccountNo").ToString
                    sText.Replace("%GLAccount%", HttpUtility.HtmlEncode(sGLLocation))
                    sText.Replace("%GLName%", HttpUtility.HtmlEncode(.Item("AccountName").ToString))
                    _sPrevGLAcc = sGLLocation
                    _sPrevGLAccName = .Item("AccountName").ToString
                End If
            End With

            sInvoiceHeader = sText.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sInvoiceHeader

    End Function

    ''' <summary>
    ''' Fills the AccountFooter template with positions iPageHeight and iPageHeight + 1 and the
    ''' formatted _decCurTotal, returning its height through iSectionHeight. Clearing
    ''' _bIsTotalContinued marks that the account carried over a page break now has its total.
    ''' </summary>
    Private Function GetAccountFooter(ByVal iPageHeight As Integer, ByRef iSectionHeight As Integer) As String
        'Description:   this procedure will add the total for the previous invoice

        'Variables
        'PageHeight:    passes the current pageheight, in case the previous line ends up at The bottom
        'iSectionHeight:      passes back the height that the whole line section has upto now on the page
        Dim sReturn As String = ""
        Try
            Dim sText As New System.Text.StringBuilder

            'Get the footer
            sText.Append(GetReportXML("AccountFooter", iSectionHeight))

            'Replace the constant line positions
            sText.Replace("%LineY1%", iPageHeight)
            sText.Replace("%LineY2%", iPageHeight + 1)
            sText.Replace("%LinesTotal%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(_decCurTotal, "Currency")))

            sReturn = sText.ToString
            _bIsTotalContinued = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Looks up a template by name in the cache for the current print type, returning TextField4 as
    ''' the text and putting NumField1 into iSectionHeight. For a name not in the cache the
    ''' Hashtable returns Nothing, the member access raises, the error is reported, empty text comes
    ''' back and iSectionHeight keeps the caller's value.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""

        Try
            Dim typParam As cls_Param
            If _bIsInvoiceDistrib = True Then
                typParam = _hstInvoiceFormats(sReportName)
            Else
                typParam = _hstJournalFormats(sReportName)
            End If
            sReturn = typParam.TextField4
            iSectionHeight = typParam.NumField1
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Loads the lines in the order each print type needs and fills typJournalHeader through ByRef
    ''' from the journal row with the given ID. The lines are returned even if the header load
    ''' fails, so the caller only checks the dataset.
    ''' </summary>
    Friend Shared Function GetDistributionDetails(lJournalID As Long, ByRef typJournalHeader As cls_FMS_JournalHeader, bIsInvoiceDistrib As Boolean, typConnection As clsConnectionVars) As DataSet
        Dim _dtsLines As New DataSet
        Try
            Dim dtsJournal As DataSet
            Dim sSQL As String = ""
            Dim sOrder As String = ""

            If bIsInvoiceDistrib = True Then
                ' Invoice print orders by document so each document's rows are contiguous; journal
                ' print orders by account number, then location code, then document, so each
                ' account-and-location group is contiguous.
                sOrder = " ORDER BY [FMS_DistributionDetail].[DocumentRefID],[FMS_GL_Account].[GL_AccountNo] "
            Else
                sOrder = " ORDER BY [FMS_GL_Account].[GL_AccountNo], [FMS_GL_Location].[Code], [FMS_DistributionDetail].[DocumentRefID] "
            End If
            _dtsLines = GetLines(lJournalID, sOrder, typConnection)

            sSQL = clsJournalHeader.GetSQL_FMS_JournalHeader(typConnection, " WHERE ID = " & lJournalID)


            dtsJournal = typConnection.dbcConnector.GetDataSet(sSQL)
            typJournalHeader = clsJournalHeader.Populate_FMS_JournalHeader(dtsJournal, typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _dtsLines
    End Function

    ''' <summary>
    ''' Reads the distribution lines of one journal with account number, account name and location
    ''' code in the current language, GL period and amount. The inner join keeps only lines of this
    ''' journal; the left joins keep lines whose account, location or period rows are missing, with
    ''' those columns null. A database error is reported and the dataset is still returned.
    ''' </summary>
    Private Shared Function GetLines(lJournalID As Long, sOrder As String, typConnection As clsConnectionVars) As DataSet
        Dim dtsDistribution As New DataSet
        Try
            Dim sSQL As String = ""
            Dim tfetTrueFalseCode As TrueFalseErrorType
            sSQL = " SELECT "
            sSQL &= " [FMS_GL_Account].[GL_AccountNo], "
            sSQL &= " [FMS_DistributionDetail].[GL_AccountID], "
            sSQL &= " [FMS_DistributionDetail].[DocumentRefID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("AccountName", "FMS_Account", "FMS_Account_ML", "")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location")
            sSQL &= " [FMS_DistributionDetail].[GL_LocationID], "
            sSQL &= " [FMS_GL_Calendar].[GLPeriod], "
            sSQL &= " [FMS_DistributionDetail].[Amount] "
            sSQL &= " FROM FMS_JournalHeader "
            sSQL &= " INNER JOIN FMS_DistributionDetail ON "
            sSQL &= " [FMS_DistributionDetail].[JournalHeaderID] = [FMS_JournalHeader].[ID] "
            sSQL &= " LEFT JOIN [FMS_GL_Account] ON "
            sSQL &= " [FMS_GL_Account].[ID] = [FMS_DistributionDetail].[GL_AccountID] "
            sSQL &= " LEFT JOIN [FMS_GL_Location] ON "
            sSQL &= " [FMS_GL_Location].[ID] = [FMS_DistributionDetail].[GL_LocationID] "
            sSQL &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] "
            sSQL &= " AND [FMS_GL_Location_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] "
            sSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            sSQL &= " AND [FMS_Account_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN [FMS_GL_Calendar] ON [FMS_GL_Calendar].[ID] = [FMS_DistributionDetail].[GL_PeriodID] "
            sSQL &= " WHERE  [FMS_JournalHeader].[ID] = " & lJournalID
            sSQL &= sOrder

            dtsDistribution = typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = typConnection.dbcConnector.DatasetIsEmpty(dtsDistribution)
            ' Only the Error outcome is reported; an empty result is returned as it is, and the
            ' detail methods print nothing for zero rows.
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDistribution
    End Function

    ''' <summary>
    ''' Dispatches on the journal type to a query that returns the columns DocumentNo, CustCode,
    ''' CustName, DocDate and TotalAmount, so callers read every type the same way. A type with no
    ''' case here returns an empty DataSet with no tables.
    ''' </summary>
    Private Function GetDocumentDetails(ByVal lDocumentID As Long) As DataSet
        Dim dtsDocuments As New DataSet
        Try

            Select Case _eJornalType
                Case eJournalType.DebtorsInvoices
                    dtsDocuments = GetInvoiceDetails(lDocumentID)
                Case eJournalType.DebtorsJournal
                    dtsDocuments = GetDebtorJournalDetails(lDocumentID)
                Case eJournalType.CashReceipt
                    dtsDocuments = GetCashReceiptDetails(lDocumentID)

                Case eJournalType.ReverseJournal _
                        , eJournalType.GeneralJournal _
                        , eJournalType.YearEnd _
                        , eJournalType.GeneralJournalReverse _
                        , eJournalType.PayrollJournal _
                        , eJournalType.TaxJournal
                    dtsDocuments = GetJournalDetails(lDocumentID)

                Case eJournalType.CreditorInvoices
                    dtsDocuments = GetCreditorInvoiceDetails(lDocumentID)
                Case eJournalType.CreditorPayments
                    dtsDocuments = GetCreditorPaymentDetails(lDocumentID)
                Case eJournalType.CreditorsJournal
                    dtsDocuments = GetCreditorJournalDetails(lDocumentID)
                Case eJournalType.ReconciliationExtra
                    dtsDocuments = GetReconciliationExtraDetail(lDocumentID)
                Case eJournalType.PromptPayment
                    dtsDocuments = GetPromptPaymentDetails(lDocumentID)
                Case eJournalType.AssetDepreciation
                    dtsDocuments = GetAssetDeprDetails(lDocumentID)
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDocuments
    End Function


    ''' <summary>
    ''' Reads one debtor invoice header, with InvoiceNo as the number and DateField1 as the date.
    ''' </summary>
    Private Function GetInvoiceDetails(ByVal lInvoiceID As Long) As DataSet
        Dim dtsInvoiceDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [InvoiceNo] AS [DocumentNo], "
            sSQL &= " [CustCode], "
            sSQL &= " [CustName], "
            sSQL &= " [DateField1] AS [DocDate], "
            sSQL &= " [TotalAmount] "
            sSQL &= " FROM [FMS_InvoiceHeader] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lInvoiceID

            dtsInvoiceDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsInvoiceDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' On success, SetDefault is applied and a blank row is added when nothing matched,
                ' so callers can always read Rows(0); on an error the unmodified dataset is
                ' returned.
                gcmlFunction.SetDefault(dtsInvoiceDetails, "")
                With dtsInvoiceDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsInvoiceDetails
    End Function

    ''' <summary>
    ''' Reads one cash receipt with the debtor's number and name in the current language; the left
    ''' joins give null names when the debtor or its translation is missing.
    ''' </summary>
    Private Function GetCashReceiptDetails(ByVal lCashReceiptID As Long) As DataSet
        Dim dtsDebDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [FMS_CashReceiptsHeader].[ReceiptNo] as [DocumentNo], "
            sSQL &= _typConnection.chlHandler.GenerateMLFieldStatement("DebtorNo", "Debtor", "Debtor_ML", "CustCode")
            sSQL &= _typConnection.chlHandler.GenerateMLFieldStatement("DebtorName", "Debtor", "Debtor_ML", "CustName")
            sSQL &= " [FMS_CashReceiptsHeader].[ReceiptDate] AS [DocDate], "
            sSQL &= " [FMS_CashReceiptsHeader].[TotalAmount] "
            sSQL &= " FROM [FMS_CashReceiptsHeader] "
            sSQL &= " LEFT JOIN [Debtor] ON [Debtor].[ID] = [FMS_CashReceiptsHeader].[CustomerID] "
            sSQL &= " LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] "
            sSQL &= " AND [Debtor_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " WHERE "
            sSQL &= " [FMS_CashReceiptsHeader].[ID] = " & lCashReceiptID
            dtsDebDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsDebDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsDebDetails, "")
                With dtsDebDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDebDetails
    End Function

    ''' <summary>
    ''' Gives two result shapes. For invoice print the journal itself is the document, with its
    ''' reference and description in the customer columns. For journal print the matching journal
    ''' detail line supplies the line number and description, found by account, location and amount
    ''' of the current distribution row.
    ''' </summary>
    Private Function GetJournalDetails(ByVal lJournalID As Long) As DataSet
        Dim dtsJournalDtl As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            If _bIsInvoiceDistrib = True Then
                sSQL = " SELECT "
                sSQL &= " [JournalNo] + [FolioNo] AS [DocumentNo] "
                sSQL &= ", [Amount] AS [TotalAmount] "
                sSQL &= ", [JournalReference] AS [CustCode] "
                sSQL &= ", [JournalDescription] AS [CustName]"
                sSQL &= ", [JournalDate] AS [DocDate] "
                sSQL &= " FROM [FMS_JournalHeader] "
                sSQL &= " WHERE ID = " & lJournalID
            Else
                sSQL = " SELECT "
                sSQL &= " [JournalNo] + [FolioNo] AS [DocumentNo] "
                sSQL &= ", FMS_JournalHeader.[Amount] AS [TotalAmount] "
                sSQL &= ", FMS_JournalDetail.[JournalLineNo] AS [CustCode] "
                sSQL &= ", FMS_JournalDetail.[Description] AS [CustName]"
                sSQL &= ", FMS_JournalHeader.[JournalDate] AS [DocDate] "
                sSQL &= " FROM [FMS_JournalHeader] "
                sSQL &= " LEFT JOIN FMS_JournalDetail ON "
                ' The join reads the row at _iLineCounter, so this query is only valid while the
                ' counter points at the line being printed.
                sSQL &= "(FMS_JournalDetail.GL_AccountID = " & _dtsLines.Tables(0).Rows(_iLineCounter).Item("GL_AccountID")
                sSQL &= " AND FMS_JournalDetail.GL_LocationID = " & _dtsLines.Tables(0).Rows(_iLineCounter).Item("GL_LocationID")
                ' The amount is written with the invariant culture, so the decimal separator in
                ' the SQL text is a period whatever the user's culture; if no detail line matches,
                ' the left join still returns the header row with null detail columns.
                sSQL &= " AND FMS_JournalDetail.Amount = " & Convert.ToString(_dtsLines.Tables(0).Rows(_iLineCounter).Item("Amount"), System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " AND FMS_JournalDetail.JournalHeaderID = " & lJournalID & " )"
                sSQL &= " WHERE FMS_JournalHeader.ID = " & lJournalID
            End If
            dtsJournalDtl = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsJournalDtl)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsJournalDtl, "")
                With dtsJournalDtl.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsJournalDtl
    End Function

    ''' <summary>
    ''' Reads one creditor invoice with the creditor's code and name in the current language;
    ''' NettAmount is reported as the total.
    ''' </summary>
    Private Function GetCreditorInvoiceDetails(ByVal lInvoiceID As Long) As DataSet

        Dim dtsCredInvDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [InvoiceNo] AS [DocumentNo], "
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "Creditor", "Creditor_ML", "CustCode") & ","
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "Name", "Creditor", "Creditor_ML", "CustName") & ","
            sSQL &= " [InvoiceDate] AS [DocDate], "
            sSQL &= " [NettAmount] AS [TotalAmount] "
            sSQL &= " FROM [FMS_CreditorInvoice] "
            sSQL &= " LEFT JOIN [Creditor] ON [Creditor].[ID] = [FMS_CreditorInvoice].[CreditorID] "
            sSQL &= " LEFT JOIN [Creditor_ML] ON ([Creditor_ML].[CreditorID] = [Creditor].[ID] "
            sSQL &= " AND [Creditor_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " WHERE "
            sSQL &= " [FMS_CreditorInvoice].[ID] = " & lInvoiceID

            dtsCredInvDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsCredInvDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsCredInvDetails, "")
                With dtsCredInvDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsCredInvDetails

    End Function

    ''' <summary>
    ''' Reads one creditor payment with the creditor's code and name in the current language and the
    ''' payment date as the document date.
    ''' </summary>
    Private Function GetCreditorPaymentDetails(ByVal lPaymentHeaderID As Long) As DataSet
        Dim dtsCredPayDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [PaymentNo] AS [DocumentNo], "
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "Creditor", "Creditor_ML", "CustCode") & ","
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "Name", "Creditor", "Creditor_ML", "CustName") & ","
            sSQL &= " [PaymentDate] AS [DocDate], "
            sSQL &= " [TotalAmount] "
            sSQL &= " FROM [FMS_CreditorPaymentsHeader] "
            sSQL &= " LEFT JOIN [Creditor] ON [Creditor].[ID] = [FMS_CreditorPaymentsHeader].[CreditorID] "
            sSQL &= " LEFT JOIN [Creditor_ML] ON ([Creditor_ML].[CreditorID] = [Creditor].[ID] "
            sSQL &= " AND [Creditor_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " WHERE "
            sSQL &= " [FMS_CreditorPaymentsHeader].[ID] = " & lPaymentHeaderID

            dtsCredPayDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsCredPayDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsCredPayDetails, "")
                With dtsCredPayDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsCredPayDetails
    End Function

    ''' <summary>
    ''' Reads one creditor journal with the creditor's code and name in the current language and the
    ''' journal amount as the total.
    ''' </summary>
    Private Function GetCreditorJournalDetails(ByVal lJournalID As Long) As DataSet
        Dim dtsCredJournalDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [JournalNo] AS [DocumentNo], "
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "Creditor", "Creditor_ML", "CustCode") & ","
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "Name", "Creditor", "Creditor_ML", "CustName") & ","
            sSQL &= " [JournalDate] AS [DocDate], "
            sSQL &= " [Amount] AS [TotalAmount] "
            sSQL &= " FROM [FMS_CreditorJournal] "
            sSQL &= " LEFT JOIN [Creditor] ON [Creditor].[ID] = [FMS_CreditorJournal].[CreditorID] "
            sSQL &= " LEFT JOIN [Creditor_ML] ON ([Creditor_ML].[CreditorID] = [Creditor].[ID] "
            sSQL &= " AND [Creditor_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " WHERE "
            sSQL &= " [FMS_CreditorJournal].[ID] = " & lJournalID

            dtsCredJournalDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsCredJournalDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsCredJournalDetails, "")
                With dtsCredJournalDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsCredJournalDetails

    End Function

    ''' <summary>
    ''' Reads one debtor journal with the debtor's number and name in the current language and the
    ''' journal amount as the total.
    ''' </summary>
    Private Function GetDebtorJournalDetails(ByVal lJournalID As Long) As DataSet
        Dim dtsDebJournalDetails As New DataSet

        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [JournalNo] AS [DocumentNo], "
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "DebtorNo", "Debtor", "Debtor_ML", "CustCode") & ","
            sSQL &= clsCommonFunctions.GetSQL_MLField(_typConnection, "DebtorName", "Debtor", "Debtor_ML", "CustName") & ","
            sSQL &= " [JournalDate] AS [DocDate], "
            sSQL &= " [Amount] AS [TotalAmount] "
            sSQL &= " FROM [FMS_DebtorJournal] "
            sSQL &= " LEFT JOIN [Debtor] ON [Debtor].[ID] = [FMS_DebtorJournal].[DebtorID] "
            sSQL &= " LEFT JOIN [Debtor_ML] ON ([Debtor_ML].[DebtorID] = [Debtor].[ID] "
            sSQL &= " AND [Debtor_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " WHERE "
            sSQL &= " [FMS_DebtorJournal].[ID] = " & lJournalID

            dtsDebJournalDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsDebJournalDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsDebJournalDetails, "")
                With dtsDebJournalDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDebJournalDetails
    End Function

    ''' <summary>
    ''' Reads one reconciliation extra; it has no document number or code, so those columns are
    ''' empty literals and the description fills the name column.
    ''' </summary>
    Private Function GetReconciliationExtraDetail(ByVal lReconciliationExtraID As Long) As DataSet
        Dim dtsReconDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " '' AS [DocumentNo], "
            sSQL &= " '' AS [CustCode],"
            sSQL &= " [Description] AS CustName, "
            sSQL &= " [TranDate] AS [DocDate], "
            sSQL &= " [Amount] AS [TotalAmount] "
            sSQL &= " FROM [FMS_ReconciliationExtra] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lReconciliationExtraID
            dtsReconDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsReconDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsReconDetails, "")
                With dtsReconDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If


                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsReconDetails
    End Function

    ''' <summary>
    ''' Reads one prompt payment; the payee name fills the name column and the code column is an
    ''' empty literal.
    ''' </summary>
    Private Function GetPromptPaymentDetails(ByVal lPromptPaymentID As Long) As DataSet
        Dim dtsPromptPayDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " PaymentNo AS [DocumentNo], "
            sSQL &= " '' AS [CustCode],"
            sSQL &= " [PayeeName] AS CustName, "
            sSQL &= " [PaymentDate] AS [DocDate], "
            sSQL &= " [Amount] AS [TotalAmount] "
            sSQL &= " FROM [FMS_PromptPayment] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lPromptPaymentID
            dtsPromptPayDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsPromptPayDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsPromptPayDetails, "")
                With dtsPromptPayDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsPromptPayDetails
    End Function

    ''' <summary>
    ''' Reads one depreciation entry; the asset number is the document number and the book
    ''' depreciation the total, with the customer columns as empty literals.
    ''' </summary>
    Private Function GetAssetDeprDetails(ByVal lAssetDeprID As Long) As DataSet
        Dim dtsAssetDeprDetails As New DataSet
        Try
            Dim tfetTrueFalseCode As TrueFalseErrorType
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL &= " [AssetNo] AS [DocumentNo], "
            sSQL &= " '' AS [CustCode],"
            sSQL &= " '' AS [CustName], "
            sSQL &= " [DeprDate] AS [DocDate], "
            sSQL &= " [BookDepr] AS [TotalAmount] "
            sSQL &= " FROM [AMS_Depreciation] as [AMS_Depr] "
            sSQL &= " LEFT JOIN [AMS_Asset] ON [AMS_Asset].[ID] = [AMS_Depr].[AssetID]"
            sSQL &= " LEFT JOIN [AMS_Product] ON [AMS_Product].[ID] = [AMS_Asset].[ProductID] "
            sSQL &= " LEFT JOIN [AMS_Product_ML] ON ([AMS_Product_ML].[AMS_ProductID] = [AMS_Product].[ID] "
            sSQL &= " AND [AMS_Product_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & ") "
            sSQL &= " WHERE "
            sSQL &= " [AMS_Depr].[ID] = " & lAssetDeprID
            dtsAssetDeprDetails = _typConnection.dbcConnector.GetDataSet(sSQL)
            tfetTrueFalseCode = _typConnection.dbcConnector.DatasetIsEmpty(dtsAssetDeprDetails)
            If tfetTrueFalseCode = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsAssetDeprDetails, "")
                With dtsAssetDeprDetails.Tables(0)
                    If .Rows.Count = 0 Then
                        .Rows.Add(.NewRow)
                    End If
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsAssetDeprDetails
    End Function

    ''' <summary>
    ''' Reads the separator from TextField1 of the GL_FORMAT code in the GL_FORMATS parameters; on
    ''' an error it reports the failure and returns an empty string.
    ''' </summary>
    Private Function GetLocationSeparator() As String
        Dim sReturn As String = ""
        Try
            sReturn = _typConnection.prmParameters.GetParamClass_Code("GL_FORMATS", "GL_FORMAT").TextField1
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

End Class
