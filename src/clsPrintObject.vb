' Prints a grid by turning its column layout into an XML page description and giving that
' description, with the grid's data, to Print_Preview.PrintPreview for preview, export and email.
' The three print methods clean the form caption into a title, fill in the printing options and
' call GetReportXML. GetReportXML measures the grid with GetReportWidth to get a shrink factor. It
' then places header labels from GetColumnHeaderTextFromGrid and body data cells from
' GetColumnMappingNameFromGrid. Both walk the same columns with the same width rule and the same
' running X position, so each header lines up over its data column.
Imports CentralHandlerLibrary
Imports ManageParameters
Imports ICSGrid

''' <summary>
''' Handles both grid kinds: a StdGrid, whose column widths and captions come from its first table
''' style, and an XtraDBGrid, whose columns come from its XtraDBGridView main view. All sizes are in
''' the report's layout units, where an A4 page is 297 by 210 in landscape.
''' </summary>
Public Class clsPrintObject
    Implements AdvancedSearch.iPrintInterface


    ''' <summary>
    ''' Divides a StdGrid column width in pixels to get layout units, so a 100 pixel column becomes
    ''' 100 / 3.93708 = 25.4 units. XtraDBGrid widths are divided by 6 instead.
    ''' </summary>
    Private Const _dPixelInMillimetre As Double = 3.93708

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Previews a StdGrid whose DataSource is either a DataView or a DataSet. Returns True once the
    ''' preview call returns, and False after any exception has been reported through chlHandler.
    ''' </summary>
    Public Function Print(ByVal frmParentForm As System.Windows.Forms.Form, ByVal dgrDataGrid As StdGrid, ByVal paperLayout As ICS_Enums.enumPaperLayoutType, ByVal chlHandler As CentralHandlerLibrary.Handler, Optional ByVal sHeaderText As String = "") As Boolean Implements AdvancedSearch.iPrintInterface.Print
        Try

            Dim objPreview As New Print_Preview.PrintPreview(False)
            Dim sReportXML As String = ""
            Dim sTitle As String = ""
            ' The two patterns remove one or two digits in brackets from the caption, so "Orders
            ' (5) (12)" becomes "Orders  ". Three or more digits in brackets are left in place.
            Dim rePercent As New System.Text.RegularExpressions.Regex("(\(\d\))", Text.RegularExpressions.RegexOptions.ExplicitCapture)
            Dim rePercent2 As New System.Text.RegularExpressions.Regex("(\(\d\d\))", Text.RegularExpressions.RegexOptions.ExplicitCapture)
            Dim printOptions As New Print_Preview.PrintingOptions
            Dim typConnection As clsConnectionVars
            Dim mgrManager As clsManageParameters

            sTitle = frmParentForm.Text
            sTitle = rePercent.Replace(sTitle, "")
            sTitle = rePercent2.Replace(sTitle, "")
            ' Encoding happens before the text is placed inside the report XML, so a caption such
            ' as "A & B" cannot break the markup.
            sHeaderText = System.Web.HttpUtility.HtmlEncode(sHeaderText)
            sTitle = System.Web.HttpUtility.HtmlEncode(sTitle)


            ' The connection settings are built from the handler's database and multilingual
            ' objects. GetReportXML and the filename helper both need them.
            mgrManager = New clsManageParameters
            mgrManager.CentralHandler = chlHandler
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, mgrManager)

            ' The report is laid out for landscape paper, whatever value paperLayout has.
            sReportXML = Me.GetReportXML(frmParentForm, dgrDataGrid, Nothing, ICS_Enums.enumPaperLayoutType.PL_Landscape, sTitle, sHeaderText, typConnection)
            ' This fills the options from the connection first, so the email and export values set
            ' on the next lines are the ones that remain.
            clsPrintingOption.SetCloudEmailPrintingOptions(printOptions, typConnection)
            printOptions.Email.ShowSaveAsDialogBeforeMailing = False
            printOptions.Email.Subject = sTitle
            printOptions.ExportOptions.ShowSaveAsDialogBeforeExport = True
            printOptions.ExportOptions.FilePath = System.IO.Path.GetTempPath()
            ' The export file name is the cleaned title followed by the current day in dd-MM-yyyy
            ' form. GetValidFilename is given that name to make it usable as a file name.
            printOptions.ExportOptions.Filename = clsCommonFunctions.GetValidFilename(sTitle & " " & Now.ToString("dd-MM-yyyy"), typConnection)

            ' The DataSource type is matched by its name. Any source that is not a DataView goes
            ' through DirectCast to DataSet. A source of another type, or a null source, throws
            ' here, and the Catch below reports it.
            If dgrDataGrid.DataSource.[GetType]().Name = "DataView" Then
                objPreview.PrintPreview(sReportXML, DirectCast(dgrDataGrid.DataSource, DataView), frmParentForm, printOptions)
            Else
                objPreview.PrintPreview(sReportXML, DirectCast(dgrDataGrid.DataSource, DataSet), frmParentForm, New Hashtable, printOptions)
            End If


            objPreview = Nothing

            Return True

        Catch ex As Exception
            ' The error is reported under this method's name with a critical style, then execution
            ' drops to the Return False below.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Prints an XtraDBGrid by one of two routes. With bUseDevExpress, clsXtraGridToReport builds
    ''' and shows the report, and its result is returned. Otherwise the same XML layout used for
    ''' StdGrid is built and previewed with the grid's DataView.
    ''' </summary>
    Public Function PrintXtraGrid(ByVal frmParentForm As System.Windows.Forms.Form, ByVal grdGrid As XtraDBGrid, ByVal paperLayout As ICS_Enums.enumPaperLayoutType, ByVal typConnection As clsConnectionVars, Optional ByVal sHeaderText As String = "", Optional ByVal bUseDevExpress As Boolean = False) As Boolean
        Try

            ' Unlike the StdGrid version, this pattern removes bracketed numbers of any length:
            ' "Stock (1234)" becomes "Stock ".
            Dim reFilter As New System.Text.RegularExpressions.Regex("(\(\d+\))", Text.RegularExpressions.RegexOptions.ExplicitCapture)

            If bUseDevExpress Then
                Dim typDistributionInfo As cls_CompanyInfo

                Dim ctlXtraGridToReport As New clsXtraGridToReport(typConnection)
                ctlXtraGridToReport.XtraGrid = grdGrid
                ' The company name shown on the report comes from the connection's company
                ' information.
                typDistributionInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
                ctlXtraGridToReport.CompanyName = typDistributionInfo.Name
                ctlXtraGridToReport.Title = sHeaderText
                ctlXtraGridToReport.PrintTitle = True
                ' Fitting to page width follows the same shared PrintPreview.SizeToFitPage switch
                ' that controls shrinking in GetReportXML.
                ctlXtraGridToReport.FitToPageWidth = Print_Preview.PrintPreview.SizeToFitPage
                ctlXtraGridToReport.GridTitle = reFilter.Replace(frmParentForm.Text, "")
                ' Margins of 70 on every side are passed as a System.Drawing.Printing.Margins
                ' value.
                ctlXtraGridToReport.PageMargins = New Drawing.Printing.Margins(70, 70, 70, 70)
                ' Only PL_Landscape gives landscape output. Every other layout value prints in
                ' portrait.
                Select Case paperLayout
                    Case ICS_Enums.enumPaperLayoutType.PL_Landscape
                        ctlXtraGridToReport.Landscape = True
                    Case Else
                        ctlXtraGridToReport.Landscape = False
                End Select
                Return ctlXtraGridToReport.PrintXtraGrid(True)

            Else


                Dim objPreview As New Print_Preview.PrintPreview(False)
                Dim sReportXML As String = ""
                Dim sTitle As String = ""
                Dim printOptions As New Print_Preview.PrintingOptions
                Dim sSort As String = ""
                Dim dvwData As DataView
                Dim grdMainView As XtraDBGridView

                ' DirectCast throws if the main view is not an XtraDBGridView, and the Catch below
                ' then reports the error.
                grdMainView = DirectCast(grdGrid.MainView, XtraDBGridView)

                ' Builds a DataView sort expression from the columns the user has sorted by, in
                ' sort priority order. For example, Name ascending then Date descending gives
                ' "Name, Date DESC ".
                For intCount As Integer = 0 To grdMainView.SortedColumns.Count - 1
                    If sSort <> "" Then
                        sSort = sSort & ", "
                    End If
                    sSort = sSort & grdMainView.SortedColumns(intCount).FieldName
                    If grdMainView.SortedColumns(intCount).SortOrder = DevExpress.Data.ColumnSortOrder.Descending Then sSort = sSort & " DESC "
                Next

                ' The grid's DataSource must be a DataView. Any other type makes CType throw.
                dvwData = CType(grdGrid.DataSource, DataView)
                ' When a sort exists, a new view over the whole underlying table is created with
                ' only that sort. The grid's own view object is left unchanged.
                If Not sSort = "" Then
                    dvwData = New DataView(dvwData.Table)
                    dvwData.Sort = sSort

                End If
                sTitle = frmParentForm.Text
                sTitle = reFilter.Replace(sTitle, "")
                sHeaderText = System.Web.HttpUtility.HtmlEncode(sHeaderText)
                sTitle = System.Web.HttpUtility.HtmlEncode(sTitle)

                ' GetReportXML is given the XtraDBGrid and Nothing for the StdGrid, and always
                ' uses landscape. Its header and body use the same visible columns that were used
                ' to build the sort.
                sReportXML = Me.GetReportXML(frmParentForm, Nothing, grdGrid, ICS_Enums.enumPaperLayoutType.PL_Landscape, sTitle, sHeaderText, typConnection)
                ' None of these options come from the connection, because this route does not call
                ' SetCloudEmailPrintingOptions.
                printOptions.Email.ShowSaveAsDialogBeforeMailing = False
                printOptions.Email.Subject = sTitle
                printOptions.ExportOptions.ShowSaveAsDialogBeforeExport = True
                printOptions.ExportOptions.FilePath = System.IO.Path.GetTempPath()
                printOptions.ExportOptions.Filename = clsCommonFunctions.GetValidFilename(sTitle & " " & Now.ToString("dd-MM-yyyy"), typConnection)
                objPreview.PrintPreview(sReportXML, dvwData, frmParentForm, printOptions)

                objPreview = Nothing
                Return True
            End If


        Catch ex As Exception
            ' There is no handler argument here, so errors go through the handler held by the
            ' connection settings.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same steps as the non-DevExpress branch of PrintXtraGrid. The difference is that the caption
    ''' filter only removes one or two bracketed digits.
    ''' </summary>
    Public Function PrintXtraGridDevExpress(ByVal frmParentForm As System.Windows.Forms.Form, ByVal grdGrid As XtraDBGrid, ByVal paperLayout As ICS_Enums.enumPaperLayoutType, ByVal typConnection As clsConnectionVars, Optional ByVal sHeaderText As String = "") As Boolean
        Try

            Dim objPreview As New Print_Preview.PrintPreview(False)
            Dim sReportXML As String = ""
            Dim sTitle As String = ""
            ' The pattern \d{1,2} covers both the single-digit and the two-digit patterns used in
            ' Print in one pass.
            Dim rePercent As New System.Text.RegularExpressions.Regex("(\(\d{1,2}\))", Text.RegularExpressions.RegexOptions.ExplicitCapture)
            Dim printOptions As New Print_Preview.PrintingOptions
            Dim sSort As String = ""
            Dim dvwData As DataView
            Dim grdMainView As XtraDBGridView

            grdMainView = DirectCast(grdGrid.MainView, XtraDBGridView)

            ' Builds the same comma-separated sort expression as PrintXtraGrid, adding " DESC "
            ' after each descending column.
            For intCount As Integer = 0 To grdMainView.SortedColumns.Count - 1
                If sSort <> "" Then
                    sSort = sSort & ", "
                End If
                sSort = sSort & grdMainView.SortedColumns(intCount).FieldName
                If grdMainView.SortedColumns(intCount).SortOrder = DevExpress.Data.ColumnSortOrder.Descending Then sSort = sSort & " DESC "
            Next

            ' The view given to the preview is either the grid's own DataView or, when a sort
            ' exists, a new sorted view over its table.
            dvwData = CType(grdGrid.DataSource, DataView)
            If Not sSort = "" Then
                dvwData = New DataView(dvwData.Table)
                dvwData.Sort = sSort

            End If
            sTitle = frmParentForm.Text
            sTitle = rePercent.Replace(sTitle, "")
            sHeaderText = System.Web.HttpUtility.HtmlEncode(sHeaderText)
            sTitle = System.Web.HttpUtility.HtmlEncode(sTitle)

            sReportXML = Me.GetReportXML(frmParentForm, Nothing, grdGrid, ICS_Enums.enumPaperLayoutType.PL_Landscape, sTitle, sHeaderText, typConnection)
            printOptions.Email.ShowSaveAsDialogBeforeMailing = False
            printOptions.Email.Subject = sTitle
            printOptions.ExportOptions.ShowSaveAsDialogBeforeExport = True
            printOptions.ExportOptions.FilePath = System.IO.Path.GetTempPath()
            printOptions.ExportOptions.Filename = clsCommonFunctions.GetValidFilename(sTitle & " " & Now.ToString("dd-MM-yyyy"), typConnection)
            objPreview.PrintPreview(sReportXML, dvwData, frmParentForm, printOptions)

            objPreview = Nothing

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Exactly one of grdStdGrid and grdXtraGrid is expected to be set. A non-null StdGrid takes
    ''' priority at every branch. The result is a REPORT element containing a HEADER with title,
    ''' page number and column captions, a repeating BODY row of DATA cells, and a FOOTER line. It
    ''' returns an empty string on error.
    ''' </summary>
    Public Function GetReportXML(ByVal oFrm As Form, ByVal grdStdGrid As StdGrid, ByVal grdXtraGrid As XtraDBGrid, ByVal printingLayout As ICS_Enums.enumPaperLayoutType, ByVal sTitle As String, ByVal sHeaderText As String, ByVal typConnection As clsConnectionVars) As String
        Dim strReportXML As String
        Try
            Dim decReportWidth As Decimal
            Dim decPageWidth As Decimal, decScale As Decimal = 1
            Dim typDistributionInfo As New cls_CompanyInfo
            Dim strPrintedAtText As String = ""

            strReportXML = ""
            typDistributionInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' The total column width decides below whether the columns must shrink to fit the
            ' page.
            If Not grdStdGrid Is Nothing Then
                decReportWidth = Me.GetReportWidth(grdStdGrid, typConnection)
            Else
                decReportWidth = Me.GetReportWidth(grdXtraGrid, typConnection)
            End If

            ' The usable width is the paper width minus the left and right print margins. For
            ' example, margins of 10 each leave 296 - 20 = 276 in landscape.
            If printingLayout = ICS_Enums.enumPaperLayoutType.PL_Landscape Then
                decPageWidth = 296
            Else
                decPageWidth = 210
            End If
            decPageWidth = CDec(decPageWidth - (Print_Preview.PrintingMargin.Left + Print_Preview.PrintingMargin.Right))
            ' The scale only ever shrinks, and only while SizeToFitPage is on. With 276 usable and
            ' a report 345 wide, 4 more units of slack give 272 / 345 = 0.788, which rounds to
            ' 0.79. Otherwise the scale stays 1.
            If decReportWidth >= decPageWidth AndAlso Print_Preview.PrintPreview.SizeToFitPage Then
                decPageWidth -= 4
                decScale = gcmlFunction.RoundNumber(decPageWidth / decReportWidth, 2)
            End If

            Select Case printingLayout
                Case ICS_Enums.enumPaperLayoutType.PL_Landscape
                    ' The date, time and user name are joined here and encoded below like the
                    ' other label text.
                    strPrintedAtText = "Printed at :" & Now.ToString("dd/MM/yyyy h:mm:ss tt") & " by " & typConnection.chlHandler.UserName

                    ' Landscape header, top to bottom: company name, centred title, printed-at
                    ' text on the right, optional header text, page number, then a rule at Top +
                    ' 26. Header height 32 leaves room for the column captions at Y = 28.
                    strReportXML += "<REPORT ORIENTATION=""HORIZONTAL"" WIDTH=""297"" HEIGHT=""210"" FONT-NAME=""Verdana"" FONT-SIZE=""12"" FONT-BOLD=""FALSE"" FONT-UNDERLINE=""FALSE"">" & vbCrLf
                    strReportXML += vbTab & "<HEADER HEIGHT=""32"" WIDTH=""297"">" & vbCrLf
                    strReportXML += vbTab & vbTab & "<LABEL X=""7"" Y=""7"" WIDTH=""85"""
                    strReportXML = strReportXML & " HEIGHT=""5"" ALIGN=""LEFT""  font-name=""Arial"" FONT-UNDERLINE=""FALSE"" COLOR=""BLACK"" FONT-SIZE=""10"">" & System.Web.HttpUtility.HtmlEncode(typDistributionInfo.Name) & "</LABEL>" & vbCrLf
                    ' The title label starts at the left margin and spans 295 minus both margins,
                    ' so the centring is across the printable width.
                    strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""" & Print_Preview.PrintingMargin.Left & """ Y=""" & Print_Preview.PrintingMargin.Top
                    strReportXML = strReportXML & """ WIDTH=""" & (295 - (Print_Preview.PrintingMargin.Left + Print_Preview.PrintingMargin.Right))
                    strReportXML = strReportXML & """ HEIGHT=""15"" ALIGN=""CENTER""  font-name=""Arial"" FONT-UNDERLINE=""TRUE"" COLOR=""BLACK"" FONT-SIZE=""15"">" & sTitle & "</LABEL>" & vbCrLf
                    strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""210"" Y=""" & Print_Preview.PrintingMargin.Top & """ WIDTH=""75"" HEIGHT=""4"" ALIGN=""right"" COLOR=""Black"" FONT-BOLD=""FALSE"" FONT-SIZE=""8"">" & System.Web.HttpUtility.HtmlEncode(strPrintedAtText.Trim) & "</LABEL>" & vbCrLf
                    If Not sHeaderText = "" Then
                        ' The header text may wrap over a 20 unit tall area that starts 9 below
                        ' the top margin, beside the page number.
                        strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""" & Print_Preview.PrintingMargin.Left & """ Y=""" & Print_Preview.PrintingMargin.Top + 9 & """ WIDTH=""245"" HEIGHT=""20"" ALIGN=""left"" COLOR=""Black"" FONT-BOLD=""FALSE"" FONT-SIZE=""10"" WRAP-TEXT=""TRUE"">" & sHeaderText & "</LABEL>" & vbCrLf
                    End If
                    strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""258"" Y=""" & Print_Preview.PrintingMargin.Top + 10 & """ WIDTH=""14"" HEIGHT=""5"" ALIGN=""left"" COLOR=""Black"" FONT-BOLD=""TRUE"" FONT-SIZE=""10"">Page : </LABEL>" & vbCrLf
                    ' PAGENO is the element the previewer fills with the current page number. The
                    ' preceding label supplies the "Page : " caption.
                    strReportXML = strReportXML & vbTab & vbTab & "<PAGENO X=""272"" Y=""" & Print_Preview.PrintingMargin.Top + 10 & """ WIDTH=""15"" HEIGHT=""5"" ALIGN=""right"" COLOR=""black"" FONT-BOLD=""TRUE"" FONT-SIZE=""10""/>" & vbCrLf
                    strReportXML = strReportXML & vbTab & vbTab & "<LINE X1=""" & Print_Preview.PrintingMargin.Left & """ Y1=""" & Print_Preview.PrintingMargin.Top + 26 & """  X2=""" & (296 - Print_Preview.PrintingMargin.Right) & """ Y2=""" & Print_Preview.PrintingMargin.Top + 26 & """ COLOR=""Black"" />" & vbCrLf
                    If Not grdStdGrid Is Nothing Then
                        ' Column captions are built with the same scale as the data cells, so each
                        ' caption stays over its column when the report shrinks.
                        strReportXML = strReportXML & Me.GetColumnHeaderTextFromGrid(grdStdGrid, decScale, typConnection)
                    Else
                        strReportXML = strReportXML & Me.GetColumnHeaderTextFromGrid(grdXtraGrid, decScale, typConnection)
                    End If
                    strReportXML = strReportXML & vbTab & "</HEADER>" & vbCrLf
                    ' Each body row repeats for every data row with a height of 4 times the scale.
                    ' At scale 0.79 that is 3.16, which RoundToNearestHalf turns into 3.15.
                    strReportXML = strReportXML & vbTab & "<BODY HEIGHT=""" & CStr(180 - (Print_Preview.PrintingMargin.Top + Print_Preview.PrintingMargin.Bottom)) & """ WIDTH=""297"" REPEAT=""TRUE"" REPEAT-ROW-HEIGHT=""" & RoundToNearestHalf(4 * decScale, typConnection) & """ >" & vbTab & vbTab & vbCrLf
                    If Not grdStdGrid Is Nothing Then
                        ' The data cells carry column names, not values. The previewer is expected
                        ' to fill them from the view or dataset passed to PrintPreview.
                        strReportXML = strReportXML & Me.GetColumnMappingNameFromGrid(grdStdGrid, decScale, typConnection)
                    Else
                        strReportXML = strReportXML & Me.GetColumnMappingNameFromGrid(grdXtraGrid, decScale, typConnection)
                    End If

                    strReportXML = strReportXML & vbTab & "</BODY>" & vbCrLf
                    ' The footer is only a thin grey rule spanning the same width as the header's
                    ' rule.
                    strReportXML = strReportXML & vbTab & "<FOOTER HEIGHT=""2"" WIDTH=""" & (295 - Print_Preview.PrintingMargin.Left - Print_Preview.PrintingMargin.Right) & """>" & vbCrLf
                    strReportXML = strReportXML & vbTab & vbTab & "<LINE X1=""" & Print_Preview.PrintingMargin.Left & """ Y=""2""  X2=""" & (296 - Print_Preview.PrintingMargin.Right) & """ Y2=""2"" COLOR=""Gray"" />" & vbCrLf
                    strReportXML = strReportXML & vbTab & "</FOOTER>" & vbCrLf
                    strReportXML = strReportXML & "</REPORT>" & vbCrLf

                ' Every layout other than landscape uses the portrait page. Its header is 28 high,
                ' with the rule at Top + 22, and its body repeats rows of 5 times the scale.
                Case Else
                    strReportXML += "<REPORT WIDTH=""210"" HEIGHT=""297"" FONT-NAME=""Verdana"" FONT-SIZE=""12"" FONT-BOLD=""FALSE"" FONT-UNDERLINE=""FALSE"">" & vbCrLf
                    strReportXML += vbTab & "<HEADER HEIGHT=""28"" WIDTH=""210"">" & vbCrLf
                    strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""" & Print_Preview.PrintingMargin.Left & """ Y=""" & Print_Preview.PrintingMargin.Top & """ WIDTH=""197"" HEIGHT=""15"" ALIGN=""CENTER""  font-name=""Arial"" FONT-UNDERLINE=""TRUE"" COLOR=""BLACK"" FONT-SIZE=""15"">" & System.Web.HttpUtility.HtmlEncode(sTitle) & "</LABEL>" & vbCrLf
                    If Not sHeaderText = "" Then
                        strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""" & Print_Preview.PrintingMargin.Left & """ Y=""" & Print_Preview.PrintingMargin.Top + 12 & """ WIDTH=""160"" HEIGHT=""20"" ALIGN=""left"" COLOR=""Black"" FONT-BOLD=""FALSE"" FONT-SIZE=""10"" WRAP-TEXT=""TRUE"">" & System.Web.HttpUtility.HtmlEncode(sHeaderText) & "</LABEL>" & vbCrLf
                    End If
                    strReportXML = strReportXML & vbTab & vbTab & "<LABEL X=""170"" Y=""" & Print_Preview.PrintingMargin.Top + 10 & """ WIDTH=""30"" HEIGHT=""22"" ALIGN=""left"" COLOR=""Black"" FONT-BOLD=""TRUE"" FONT-SIZE=""10"">Page : </LABEL>" & vbCrLf
                    ' This PAGENO starts at the left margin and is 192 wide with right alignment,
                    ' so the number ends near the right edge, after the "Page : " label at X =
                    ' 170.
                    strReportXML = strReportXML & vbTab & vbTab & "<PAGENO X=""" & Print_Preview.PrintingMargin.Left & """ Y=""" & Print_Preview.PrintingMargin.Top + 10 & """ WIDTH=""192"" HEIGHT=""22"" ALIGN=""right"" COLOR=""black"" FONT-BOLD=""TRUE"" FONT-SIZE=""10""/>" & vbCrLf
                    strReportXML = strReportXML & vbTab & vbTab & "<LINE X1=""" & Print_Preview.PrintingMargin.Left & """ Y1=""" & Print_Preview.PrintingMargin.Top + 22 & """  X2=""" & (209 - Print_Preview.PrintingMargin.Right) & """ Y2=""" & Print_Preview.PrintingMargin.Top + 22 & """ COLOR=""Black"" />" & vbCrLf
                    If Not grdStdGrid Is Nothing Then
                        strReportXML = strReportXML & Me.GetColumnHeaderTextFromGrid(grdStdGrid, decScale, typConnection)
                    Else
                        strReportXML = strReportXML & Me.GetColumnHeaderTextFromGrid(grdXtraGrid, decScale, typConnection)
                    End If
                    strReportXML = strReportXML & vbTab & "</HEADER>" & vbCrLf
                    ' The portrait body height is 260 minus the top and bottom margins. This is
                    ' larger than landscape's 180 because the page is taller.
                    strReportXML = strReportXML & vbTab & "<BODY HEIGHT=""" & CStr(260 - (Print_Preview.PrintingMargin.Top + Print_Preview.PrintingMargin.Bottom)) & """ WIDTH=""210"" REPEAT=""TRUE"" REPEAT-ROW-HEIGHT=""" & RoundToNearestHalf(5 * decScale, typConnection) & """ >" & vbTab & vbTab & vbCrLf
                    If Not grdStdGrid Is Nothing Then
                        strReportXML = strReportXML & Me.GetColumnMappingNameFromGrid(grdStdGrid, decScale, typConnection)
                    Else
                        strReportXML = strReportXML & Me.GetColumnMappingNameFromGrid(grdXtraGrid, decScale, typConnection)
                    End If

                    strReportXML = strReportXML & vbTab & "</BODY>" & vbCrLf
                    strReportXML = strReportXML & vbTab & "<FOOTER HEIGHT=""2"" WIDTH=""210"">" & vbCrLf
                    strReportXML = strReportXML & vbTab & vbTab & "<LINE X1=""" & Print_Preview.PrintingMargin.Left & """ Y=""2""  X2=""" & (209 - Print_Preview.PrintingMargin.Right) & """ Y2=""2"" COLOR=""Gray"" />" & vbCrLf
                    strReportXML = strReportXML & vbTab & "</FOOTER>" & vbCrLf
                    strReportXML = strReportXML & "</REPORT>" & vbCrLf
            End Select
            Return strReportXML
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Estimates the printed width of a StdGrid from its first table style. Each column wider than
    ''' 5 pixels adds its width in layout units plus 2 for the gap. A 100 pixel column adds 25.4 + 2
    ''' = 27.4. Narrower columns are treated as hidden and skipped.
    ''' </summary>
    Private Function GetReportWidth(ByVal grdGrid As StdGrid, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim dblWidth As Double

            With grdGrid
                ' With no table style there is nothing to measure, and the width stays 0.
                If .TableStyles.Count > 0 Then

                    For intCount As Integer = 0 To .Columns_Count - 1
                        dblWidth = .TableStyles(0).GridColumnStyles(intCount).Width
                        If dblWidth > 5 Then
                            dblWidth = dblWidth / _dPixelInMillimetre
                            dblWidth = dblWidth + 2
                            ' The function name serves as the running total, which starts at 0.
                            ' After an exception, the total reached so far is returned.
                            GetReportWidth = GetReportWidth + dblWidth
                        End If
                    Next
                End If
            End With

            Return GetReportWidth

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' XtraDBGrid version of the width estimate. It uses each visible column's VisibleWidth divided
    ''' by 6, plus 2 for the gap, so a 120 pixel column adds 22.
    ''' </summary>
    Public Function GetReportWidth(ByVal grdGrid As XtraDBGrid, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim dblWidth As Double

            ' A missing main view, or one that is not an XtraDBGridView, gives a width of 0, so no
            ' scaling happens.
            If Not grdGrid.MainView Is Nothing Then
                If Not TypeOf grdGrid.MainView Is XtraDBGridView Then
                    Return GetReportWidth
                End If
                With CType(grdGrid.MainView, XtraDBGridView)
                    For intCount As Integer = 0 To .VisibleColumns.Count - 1
                        dblWidth = .VisibleColumns(intCount).VisibleWidth
                        If dblWidth > 5 Then
                            dblWidth = dblWidth / 6
                            dblWidth = dblWidth + 2
                            GetReportWidth = GetReportWidth + dblWidth
                        End If
                    Next
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rounds a size to a step of 0.05 by dividing by 5, rounding to two places and multiplying
    ''' back. For example, 7 × 0.79 = 5.53 becomes 5 × 1.11 = 5.55 when RoundNumber rounds to two
    ''' decimals.
    ''' </summary>
    Private Function RoundToNearestHalf(ByVal decValue As Decimal, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            RoundToNearestHalf = CDec(5 * gcmlFunction.RoundNumber(CDec(decValue / 5), 2))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one bold LABEL per StdGrid column wider than 5 pixels, at Y = 28 in the header. Each
    ''' label has the column's caption, scaled width, alignment and font size. The column filter and
    ''' X steps are the same as in GetColumnMappingNameFromGrid, which keeps captions and data
    ''' aligned.
    ''' </summary>
    Public Function GetColumnHeaderTextFromGrid(ByVal dgrGrid As ICSGrid.StdGrid, ByVal decScale As Decimal, ByVal typConnection As clsConnectionVars) As String
        Try
            ' Labels start at the left print margin. X is an Integer, so adding fractional widths
            ' rounds the position to a whole unit after every step.
            Dim intPositionX As Integer = Print_Preview.PrintingMargin.Left
            Dim intPositionY As Integer = 28
            Dim dblWidth As Double = 0
            Dim sbHeaderText As String = ""

            With dgrGrid
                If .TableStyles.Count > 0 Then

                    For intCount As Integer = 0 To .Columns_Count - 1
                        dblWidth = .TableStyles(0).GridColumnStyles(intCount).Width
                        ' This uses the same more-than-5-pixel cutoff as GetReportWidth, so the
                        ' columns drawn here are the ones counted when deciding the scale.
                        If dblWidth > 5 Then
                            dblWidth = dblWidth / _dPixelInMillimetre
                            ' With a 100 pixel column at scale 1, the width is 25.4, which stays
                            ' 25.4 after rounding.
                            dblWidth = RoundToNearestHalf(dblWidth * decScale, typConnection)
                            sbHeaderText &= "<LABEL X=""" & CStr(intPositionX) & """ Y=""" & CStr(intPositionY) & """ "
                            sbHeaderText &= " WIDTH=""" & CStr(dblWidth) & """ "
                            sbHeaderText &= " HEIGHT=""5"" "
                            ' DataGrid column alignment maps to the report's right, center or
                            ' left. Any other value prints as left.
                            Select Case .TableStyles(0).GridColumnStyles(intCount).Alignment
                                Case HorizontalAlignment.Right
                                    sbHeaderText &= " ALIGN=""right"" "
                                Case HorizontalAlignment.Center
                                    sbHeaderText &= " ALIGN=""center"" "
                                Case Else
                                    sbHeaderText &= " ALIGN=""left"" "
                            End Select
                            sbHeaderText &= " COLOR=""Black"" "
                            sbHeaderText &= " FONT-BOLD=""TRUE"" "
                            ' The 7 point caption font shrinks with the scale. At 0.79 it becomes
                            ' 5.55.
                            sbHeaderText &= " FONT-SIZE=""" & RoundToNearestHalf(7 * decScale, typConnection) & """>"
                            ' Captions are encoded because they are placed as element text in the
                            ' XML.
                            sbHeaderText &= System.Web.HttpUtility.HtmlEncode(.TableStyles(0).GridColumnStyles(intCount).HeaderText)
                            sbHeaderText &= "</LABEL>" & vbNewLine
                            ' The next column starts after this width plus a scaled gap of 2. The
                            ' X values then match GetReportWidth's 2-per-column estimate when the
                            ' scale is 1.
                            intPositionX = intPositionX + dblWidth

                            intPositionX = intPositionX + RoundToNearestHalf(2 * decScale, typConnection)
                        End If
                    Next
                End If
            End With

            Return sbHeaderText
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' XtraDBGrid version of the column captions. It walks the view's visible columns and uses each
    ''' column's Caption and cell alignment. A missing or non-XtraDBGridView main view gives no
    ''' captions.
    ''' </summary>
    Private Function GetColumnHeaderTextFromGrid(ByVal grdGrid As XtraDBGrid, ByVal decScale As Decimal, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim intPositionX As Integer = Print_Preview.PrintingMargin.Left
            Dim intPositionY As Integer = 28
            Dim dblWidth As Double = 0
            Dim sbHeaderText As String = ""

            If grdGrid.MainView Is Nothing OrElse Not TypeOf grdGrid.MainView Is XtraDBGridView Then
                Return ""
            End If

            With CType(grdGrid.MainView, XtraDBGridView)
                For intCount As Integer = 0 To .VisibleColumns.Count - 1
                    dblWidth = .VisibleColumns(intCount).VisibleWidth
                    ' Besides the 5 pixel cutoff, the column's Visible flag must be True. This
                    ' matches the filter in the data-cell builder for this grid.
                    If dblWidth > 5 And .VisibleColumns(intCount).Visible = True Then
                        dblWidth = dblWidth / 6
                        dblWidth = RoundToNearestHalf(dblWidth * decScale, typConnection)
                        sbHeaderText &= "<LABEL X=""" & CStr(intPositionX) & """ Y=""" & CStr(intPositionY) & """ "
                        sbHeaderText &= " WIDTH=""" & CStr(dblWidth) & """ "
                        sbHeaderText &= " HEIGHT=""5"" "
                        ' DevExpress Far alignment prints as right and Center as center. Near and
                        ' Default both print as left.
                        Select Case .VisibleColumns(intCount).AppearanceCell.HAlignment
                            Case DevExpress.Utils.HorzAlignment.Far
                                sbHeaderText &= " ALIGN=""right"" "
                            Case DevExpress.Utils.HorzAlignment.Center
                                sbHeaderText &= " ALIGN=""center"" "
                            Case Else
                                sbHeaderText &= " ALIGN=""left"" "
                        End Select
                        sbHeaderText &= " COLOR=""Black"" "
                        sbHeaderText &= " FONT-BOLD=""TRUE"" "
                        sbHeaderText &= " FONT-SIZE=""" & RoundToNearestHalf(7 * decScale, typConnection) & """>"
                        sbHeaderText &= System.Web.HttpUtility.HtmlEncode(.VisibleColumns(intCount).Caption)
                        ' Unlike the StdGrid version, no line break follows each label. The XML
                        ' content is the same.
                        sbHeaderText &= "</LABEL>"
                        intPositionX = intPositionX + dblWidth

                        intPositionX = intPositionX + RoundToNearestHalf(2 * decScale, typConnection)
                    End If
                Next
            End With

            Return sbHeaderText
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds one DATA cell per StdGrid column wider than 5 pixels. Each cell names the column's
    ''' MappingName as its content and carries the scaled width, height 3, font size 7, alignment
    ''' and any display format. X positions advance exactly as in GetColumnHeaderTextFromGrid.
    ''' </summary>
    Public Function GetColumnMappingNameFromGrid(ByVal dgrGrid As StdGrid, ByVal decScale As Decimal, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim intPositionX As Integer = Print_Preview.PrintingMargin.Left
            Dim dblWidth As Double = 0
            Dim sbMappingName As String = ""
            Dim strFormating As String = ""

            With dgrGrid
                If .TableStyles.Count > 0 Then

                    For intCount As Integer = 0 To .Columns_Count - 1
                        dblWidth = .TableStyles(0).GridColumnStyles(intCount).Width
                        If dblWidth > 5 Then
                            dblWidth = dblWidth / _dPixelInMillimetre
                            dblWidth = RoundToNearestHalf(dblWidth * decScale, typConnection)

                            sbMappingName &= "<DATA X=""" & CStr(intPositionX) & """ "
                            sbMappingName &= " WIDTH=""" & CStr(dblWidth) & """ "
                            sbMappingName &= " COLOR=""black"" "
                            ' The cell height of 3 times the scale sits inside the body's repeated
                            ' row height of 4 times the scale in landscape, or 5 in portrait.
                            sbMappingName &= " HEIGHT=""" & RoundToNearestHalf(3 * decScale, typConnection) & """ "
                            Select Case .TableStyles(0).GridColumnStyles(intCount).Alignment
                                Case HorizontalAlignment.Right
                                    sbMappingName &= " ALIGN=""right"" "
                                Case HorizontalAlignment.Center
                                    sbMappingName &= " ALIGN=""center"" "
                                Case Else
                                    sbMappingName &= " ALIGN=""left"" "
                            End Select
                            ' Only text box columns expose a Format string. For any other column
                            ' type, the value already held in strFormating is used.
                            If TypeOf (.TableStyles(0).GridColumnStyles(intCount)) Is DataGridTextBoxColumn Then
                                strFormating = DirectCast(.TableStyles(0).GridColumnStyles(intCount), DataGridTextBoxColumn).Format
                            End If
                            ' FORMAT is written only when a format string exists. The text is
                            ' placed into the attribute without encoding.
                            If Not strFormating = "" Then
                                sbMappingName &= " FORMAT=""" & strFormating & """ "
                            End If
                            sbMappingName &= " FONT-SIZE=""" & RoundToNearestHalf(7 * decScale, typConnection) & """>"
                            ' The mapping name is the column name in the data source. It is what
                            ' links this cell to the data given to PrintPreview.
                            sbMappingName &= .TableStyles(0).GridColumnStyles(intCount).MappingName
                            sbMappingName &= "</DATA> "
                            sbMappingName &= vbNewLine

                            ' X is advanced by the same width and gap as the matching header
                            ' label. If one builder changes and not the other, captions drift away
                            ' from their data.
                            intPositionX = intPositionX + dblWidth
                            intPositionX = intPositionX + RoundToNearestHalf(2 * decScale, typConnection)
                        End If
                    Next
                End If
            End With

            Return sbMappingName
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' XtraDBGrid version of the data cells. For each visible column wider than 5 pixels, it writes
    ''' the FieldName with the column's DisplayFormat format string and cell alignment. A missing or
    ''' non-XtraDBGridView main view gives an empty body row.
    ''' </summary>
    Public Function GetColumnMappingNameFromGrid(ByVal grdGrid As XtraDBGrid, ByVal decScale As Decimal, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim intPositionX As Integer = Print_Preview.PrintingMargin.Left
            Dim dblWidth As Double = 0
            Dim sbMappingName As String = ""
            Dim strFormating As String = ""

            If grdGrid.MainView Is Nothing OrElse Not TypeOf grdGrid.MainView Is XtraDBGridView Then
                Return ""
            End If

            With CType(grdGrid.MainView, XtraDBGridView)
                For intCount As Integer = 0 To .VisibleColumns.Count - 1
                    dblWidth = .VisibleColumns(intCount).VisibleWidth
                    If dblWidth > 5 And .VisibleColumns(intCount).Visible = True Then
                        ' Dividing by 6 here must match both GetReportWidth and the caption
                        ' builder for XtraDBGrid. Otherwise the scale or the caption positions
                        ' would not match these cells.
                        dblWidth = dblWidth / 6
                        dblWidth = RoundToNearestHalf(dblWidth * decScale, typConnection)

                        sbMappingName &= "<DATA X=""" & CStr(intPositionX) & """ "
                        sbMappingName &= " WIDTH=""" & CStr(dblWidth) & """ "
                        sbMappingName &= " COLOR=""black"" "
                        sbMappingName &= " HEIGHT=""" & RoundToNearestHalf(3 * decScale, typConnection) & """ "
                        Select Case .VisibleColumns(intCount).AppearanceCell.HAlignment
                            Case DevExpress.Utils.HorzAlignment.Far
                                sbMappingName &= " ALIGN=""right"" "
                            Case DevExpress.Utils.HorzAlignment.Center
                                sbMappingName &= " ALIGN=""center"" "
                            Case Else
                                sbMappingName &= " ALIGN=""left"" "
                        End Select
                        ' The display format string is copied as the cell's FORMAT. An empty
                        ' format writes no attribute.
                        strFormating = .VisibleColumns(intCount).DisplayFormat.FormatString
                        If Not strFormating = "" Then
                            sbMappingName &= " FORMAT=""" & strFormating & """ "
                        End If
                        sbMappingName &= " FONT-SIZE=""" & RoundToNearestHalf(7 * decScale, typConnection) & """>"
                        ' FieldName is the data column name in the DataView, sorted or not, that
                        ' the print methods pass to the preview.
                        sbMappingName &= .VisibleColumns(intCount).FieldName
                        sbMappingName &= "</DATA> "
                        sbMappingName &= vbNewLine

                        ' The position advances by the scaled width plus a scaled 2 unit gap.
                        ' Together with the Integer rounding of X, this reproduces the caption
                        ' positions exactly.
                        intPositionX = intPositionX + dblWidth
                        intPositionX = intPositionX + RoundToNearestHalf(2 * decScale, typConnection)
                    End If
                Next
            End With

            Return sbMappingName
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function
End Class
