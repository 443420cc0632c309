' Turns the main view of a grid control into a printable report and shows it in a preview dialog.
' The constructor loads font names, sizes and styles from stored printing parameters, and
' PrintXtraGrid then checks its inputs, sets the usable paper width, builds the fonts and the
' column scale factor, and assembles a page header band and a detail band. CreateHeader and
' CreateDetail both call CreateRow, which places one label per visible column, so the fields they
' read must be set first. All widths and positions are in tenths of a millimetre, the report's
' unit.
Imports System.Drawing
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Drawing
Imports DevExpress.XtraReports.UI
Imports ManageParameters

Public Class clsXtraGridToReport

    ''' <summary>
    ''' Divisor used only when FitToPageWidth is off, to turn a grid column width into report units
    ''' together with the per-call factor in CreateRow.
    ''' </summary>
    Private Const _dPixelInMillimetre As Double = 3.93708
    Private _typReport As XtraReport
    Private _typConnection As clsConnectionVars
    Private _lPaperAvailableWidth As Integer
    ''' <summary>
    ''' Multiplier from grid column width to report width when fitting to the page;
    ''' CalculateColumnRatio overwrites it on every print.
    ''' </summary>
    Private _decColumnWidthRatio As Decimal = 1
    Private _typGridTitleFont As Font
    Private _typTableHeaderFont As Font
    Private _typContentFont As Font
    Private _typTableHeader As XRTable
    Private _typTableDetail As XRTable
    ''' <summary>
    ''' _typTableHeader and _typTableDetail take whatever CreateRow returns; the cells themselves
    ''' end up as controls of the bands.
    ''' </summary>
    Private _lRealTableWidth As Long

    Property XtraGrid As GridControl
    Property CompanyName As String
    Property Title As String
    Property PrintTitle As Boolean = True
    ''' <summary>
    ''' Width 2970 and height 2100 in the report unit are copied onto the report size in
    ''' PrintXtraGrid.
    ''' </summary>
    ReadOnly Property PaperSize As New Printing.PaperSize("A4", 2970, 2100)
    Property PageMargins As New Printing.Margins(70, 70, 70, 70)
    Property Landscape As Boolean = True
    Property PageHeaderHeight As Long = 80
    Property GridTitle As String
    Property GridTitleFontName As String
    Property GridTitleFontSize As Long
    Property GridTitleFontStyle As String
    Property GridTitleTop As Long = 10
    Property GridTitleWidth As Long = 350
    Property GridTitleHeight As Long = 30
    Property ContentFontName As String
    Property ContentFontSize As Long
    Property ContentFontStyle As String
    Property TableHeaderFontName As String
    Property TableHeaderFontSize As Long
    Property TableHeaderFontStyle As String
    ''' <summary>
    ''' Only the Top value (60) is read, as the vertical offset of the header cells, which keeps
    ''' them below the title labels in the page header.
    ''' </summary>
    Property TableHeaderMargins As New Printing.Margins(0, 0, 60, 2)
    Property TableHeaderHeight As Long = 12
    Property TableRowHeight As Long = 12
    Property TableCellMargins As New Printing.Margins(2, 2, 2, 2)
    Property LabelWidth As Long = 200
    Property LabelHeight As Long = 10
    Property FirstRowLabelTop As Long = 15
    Property SecondRowLabelTop As Long = 28
    Property LabelMargins As New Printing.Margins(10, 10, 2, 2)
    Property FitToPageWidth As Boolean = True

    ''' <summary>
    ''' Each font name and style is read from the XTRAGRID_PRINTING_OPTION defaults and then
    ''' resolved through the FONT or FONT_STYLE parameter lists, while sizes are taken directly from
    ''' the defaults.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Dim Grid_Param As clsDefaultValueVar
        _typConnection = typConnection

        Grid_Param = New clsDefaultValueVar(typConnection, "XTRAGRID_PRINTING_OPTION")


        GridTitleFontName = clsParamVar.GetValue(typConnection, "FONT", ReturnTypes.ID, Grid_Param.GetValue_DefaultValue("GRID_TITLE_FONTNAME"), ReturnTypes.ID, False, False)
        GridTitleFontSize = Grid_Param.GetValue_DefaultValue("GRID_TITLE_FONTSIZE")
        GridTitleFontStyle = clsParamVar.GetValue(typConnection, "FONT_STYLE", ReturnTypes.ID, Grid_Param.GetValue_DefaultValue("GRID_TITLE_FONTSTYLE"), ReturnTypes.ID, False, False)

        TableHeaderFontName = clsParamVar.GetValue(typConnection, "FONT", ReturnTypes.ID, Grid_Param.GetValue_DefaultValue("TABLE_HEADER_FONTNAME"), ReturnTypes.ID, False, False)
        TableHeaderFontSize = Grid_Param.GetValue_DefaultValue("TABLE_HEADER_FONTSIZE")
        TableHeaderFontStyle = clsParamVar.GetValue(typConnection, "FONT_STYLE", ReturnTypes.ID, Grid_Param.GetValue_DefaultValue("TABLE_HEADER_FONTSTYLE"), ReturnTypes.ID, False, False)


        ContentFontName = clsParamVar.GetValue(typConnection, "FONT", ReturnTypes.ID, Grid_Param.GetValue_DefaultValue("CONTENT_FONTNAME"), ReturnTypes.ID, False, False)
        ContentFontSize = Grid_Param.GetValue_DefaultValue("CONTENT_FONTSIZE")
        ContentFontStyle = clsParamVar.GetValue(typConnection, "FONT_STYLE", ReturnTypes.ID, Grid_Param.GetValue_DefaultValue("CONTENT_FONTSTYLE"), ReturnTypes.ID, False, False)

        ' A size stored as zero falls back to 14 for the grid title and 7 for header and content
        ' text, so BuildFont never gets a zero size from these defaults.
        If GridTitleFontSize = 0 Then
            GridTitleFontSize = 14
        End If
        If TableHeaderFontSize = 0 Then
            TableHeaderFontSize = 7
        End If
        If ContentFontSize = 0 Then
            ContentFontSize = 7
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after the preview dialog closes; a missing grid, a missing title while
    ''' PrintTitle is on, or any exception yields False, and bSilentMode only suppresses the two
    ''' validation messages, not the error handler.
    ''' </summary>
    Public Function PrintXtraGrid(Optional bSilentMode As Boolean = True) As Boolean
        Dim printTool As ReportPrintTool = Nothing

        Try
            'Check if there is a XtraGrid assigned
            If XtraGrid Is Nothing Then
                If Not bSilentMode Then _typConnection.chlHandler.MLMsg_Handler("clsXtraGridToReport_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Check if there is a valid Grid Title
            If PrintTitle AndAlso GridTitle = "" Then
                If Not bSilentMode Then _typConnection.chlHandler.MLMsg_Handler("clsXtraGridToReport_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Must be set before the fonts, column ratio and bands are built, since
            ' CalculateColumnRatio, CreateHeader and CreateRow all read it: 1044 in landscape, 794
            ' in portrait.
            _lPaperAvailableWidth = IIf(Landscape, 1044, 794)

            _typGridTitleFont = BuildFont(GridTitleFontName, GridTitleFontSize, GridTitleFontStyle)
            _typContentFont = BuildFont(ContentFontName, ContentFontSize, ContentFontStyle)
            _typTableHeaderFont = BuildFont(TableHeaderFontName, TableHeaderFontSize, TableHeaderFontStyle)

            'Populate _decColumnWidthRatio
            CalculateColumnRatio(XtraGrid.MainView)

            ' Margins, landscape flag and page size are applied before the bands are added so the
            ' bands are laid out against the final page.
            _typReport = New XtraReport With {.ReportUnit = ReportUnit.TenthsOfAMillimeter, .Landscape = Landscape, .Margins = PageMargins}
            _typReport.WidthF = PaperSize.Width
            _typReport.HeightF = PaperSize.Height

            ' The grid's data source is cast to a DataView; any other type throws here and ends in
            ' the Catch, so the method returns False.
            _typReport.DataSource = CType(XtraGrid.DataSource, DataView)

            Dim sWaterMarkTxt As String = _typConnection.chlHandler.GetMLMessage("WatermarkText")

            With _typReport
                ' Header first, then detail; each call fills its band through CreateRow using the
                ' fonts and widths prepared above.
                .Bands.Add(CreateHeader)
                .Bands.Add(CreateDetail)

                With .ExportOptions.PrintPreview
                    .SaveMode = SaveMode.UsingSaveFileDialog
                    .DefaultExportFormat = PrintingSystemCommand.None
                    ' The default export name is the grid title followed by the current day in
                    ' dd-MM-yyyy, passed through GetValidFilename, and the file goes to the temp
                    ' folder.
                    .DefaultFileName = clsCommonFunctions.GetValidFilename(GridTitle & " " & Now.ToString("dd-MM-yyyy"), _typConnection)
                    .DefaultDirectory = System.IO.Path.GetTempPath()
                    .ShowOptionsBeforeExport = False
                    .ActionAfterExport = ActionAfterExport.None
                End With

                .Watermark.Text = sWaterMarkTxt
                .Watermark.ForeColor = Color.Gray
                .Watermark.ShowBehind = True
                .Watermark.TextTransparency = 140
                .Watermark.Font = New Font("Arial", 36, FontStyle.Bold)
            End With

            printTool = New ReportPrintTool(_typReport)
            '###############################################################################
            ' SET PREVIEW PERMISSIONS
            '###############################################################################

            Dim aPSystem As PrintingSystemBase = printTool.PrintingSystem
            ' Printing, direct printing and PDF export are hidden, so from the preview the user
            ' can only view the report or use the remaining export commands.
            aPSystem.SetCommandVisibility(PrintingSystemCommand.Print, CommandVisibility.None)
            aPSystem.SetCommandVisibility(PrintingSystemCommand.PrintDirect, CommandVisibility.None)
            aPSystem.SetCommandVisibility(PrintingSystemCommand.ExportPdf, CommandVisibility.None)

            printTool.PreviewForm.PrintBarManager.MainMenu.Visible = False
            printTool.PreviewForm.PrintBarManager.LargeIcons = True

            printTool.ShowPreviewDialog()
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If Not printTool Is Nothing Then
                ' Disposal runs after ShowPreviewDialog returns or after an exception, releasing
                ' the print tool on every path that created it.
                printTool.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The band height is PageHeaderHeight (80 by default); header cells sit at
    ''' TableHeaderMargins.Top and the separator line at the bottom, so the header block is drawn on
    ''' every page whether or not PrintTitle is set.
    ''' </summary>
    Private Function CreateHeader() As Band
        Try
            Dim typBand As New PageHeaderBand With {.HeightF = PageHeaderHeight}

            With typBand
                _typTableHeader = CreateRow(typBand, True)

                If PrintTitle Then
                    ' The grid title is centred by its left edge: in landscape (1044 − 350) / 2 =
                    ' 347.
                    Dim xrlGridTitle As XRLabel = CreateLabel(_typGridTitleFont, GridTitle, New SizeF(GridTitleWidth, GridTitleHeight), New PointF((_lPaperAvailableWidth - GridTitleWidth) / 2, GridTitleTop), TextAlignment.MiddleCenter)
                    Dim xrlCompany As XRLabel = CreateLabel(_typContentFont, CompanyName, New SizeF(LabelWidth, LabelHeight), New PointF(LabelMargins.Left, FirstRowLabelTop), TextAlignment.MiddleLeft)
                    Dim xrlTitle As XRLabel = CreateLabel(_typContentFont, Title, New SizeF(LabelWidth, LabelHeight), New PointF(LabelMargins.Left, SecondRowLabelTop), TextAlignment.MiddleLeft)
                    ' Date and page-number labels are right-aligned against the usable width: 1044
                    ' − 10 − 200 = 834 in landscape, so they end 10 units before the right edge.
                    Dim xrlDate As XRLabel = CreateLabel(_typContentFont, Date.Now.ToString("yyyy-MM-dd hh:mm:ss tt") & " by " & _typConnection.chlHandler.UserName, New SizeF(LabelWidth, LabelHeight), New PointF(_lPaperAvailableWidth - LabelMargins.Right - LabelWidth, FirstRowLabelTop), TextAlignment.MiddleRight)
                    ' PageInfo.NumberOfTotal fills {0} with the current page and {1} with the page
                    ' count.
                    Dim xrlPageNumber As New XRPageInfo With {.SizeF = New SizeF(LabelWidth, LabelHeight), .LocationF = New PointF(_lPaperAvailableWidth - LabelMargins.Right - LabelWidth, SecondRowLabelTop), .Font = _typContentFont, .PageInfo = PageInfo.NumberOfTotal, .TextFormatString = "Page No.: {0}/{1}", .TextAlignment = TextAlignment.MiddleRight}

                    .Controls.Add(xrlGridTitle)
                    .Controls.Add(xrlCompany)
                    .Controls.Add(xrlTitle)
                    .Controls.Add(xrlDate)
                    .Controls.Add(xrlPageNumber)
                End If

                ' A 2-unit-high line at PageHeaderHeight − 2 (78 by default) keeps the rule inside
                ' the band while spanning the whole usable width.
                Dim xrline As New XRLine With {.SizeF = New SizeF(_lPaperAvailableWidth, 2), .LocationF = New PointF(0, PageHeaderHeight - 2)}
                .Controls.Add(xrline)
            End With

            Return typBand
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function CreateDetail() As Band
        Try
            ' Band height is the row height plus the top and bottom cell margins, 12 + 2 + 2 = 16
            ' with the defaults.
            Dim typBand As New DetailBand With {.HeightF = TableRowHeight + TableCellMargins.Top + TableCellMargins.Bottom, .KeepTogetherWithDetailReports = True}

            With typBand
                _typTableDetail = CreateRow(typBand, False)
            End With
            Return typBand
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function CreateLabel(typFont As Font, sText As String, typSize As SizeF, typLoc As PointF, Optional eTextAlign As TextAlignment = TextAlignment.MiddleCenter) As XRLabel
        Dim xrl As New XRLabel With {.Font = typFont, .Text = sText, .SizeF = typSize, .LocationF = typLoc, .TextAlignment = eTextAlign}
        Return xrl
    End Function

    ''' <summary>
    ''' Cells are placed left to right in VisibleIndex order, each as a label added straight to the
    ''' band; bIsTableHeader selects captions and header styling, otherwise each cell is bound to
    ''' its column's field.
    ''' </summary>
    Private Function CreateRow(typBand As Band, bIsTableHeader As Boolean)
        Try
            ' Factor applied in the non-fitting branch: landscape gives 10 × 1044 / 2830 ≈ 3.689.
            Dim decOneCentimeterInPixel As Decimal = (10 * _lPaperAvailableWidth) / 2830
            Dim gdvGridView As GridView = XtraGrid.MainView

            Dim typRow As New XRTableRow With {.WidthF = (From Columns In gdvGridView.VisibleColumns Select Columns.Width).Sum}
            Dim decRemainingWidth As Decimal = _lPaperAvailableWidth
            Dim decSumOfWidth As Decimal = 0

            For Each Columns As GridColumn In (From col As GridColumn In gdvGridView.VisibleColumns Order By col.VisibleIndex)
                ' The top offset is 60 for header cells (TableHeaderMargins.Top) and 2 for detail
                ' cells (TableCellMargins.Top).
                Dim typCell As New XRLabel With {.Borders = BorderSide.None, .LeftF = decSumOfWidth, .HeightF = TableRowHeight, .TopF = IIf(bIsTableHeader, TableHeaderMargins.Top, TableCellMargins.Top)}

                'Add caption on table header OR add binding on table detail
                With typCell
                    If bIsTableHeader Then
                        ' A first visible column whose field is named "Select" is captioned "CHK"
                        ' instead of its own caption.
                        If Columns.VisibleIndex = 0 And Columns.FieldName = "Select" Then
                            .Text = "CHK"
                        Else
                            .Text = Columns.Caption
                        End If
                    Else
                        ' The field name serves as the expression that sets the cell's Text when
                        ' the detail band prints each row of the DataView.
                        .ExpressionBindings.Add(New ExpressionBinding("BeforePrint", "Text", Columns.FieldName))
                    End If
                End With

                'Adjust column width
                If FitToPageWidth Then
                    ' Example: landscape with visible widths 200, 300 and 100 gives a ratio of
                    ' 1044 / 600 = 1.74, so the cells are 348, 522 and 174 wide and fill the row
                    ' exactly.
                    typCell.WidthF = Columns.Width * _decColumnWidthRatio
                Else
                    ' Example: a 100-wide grid column in landscape becomes 100 / 3.93708 × 3.689 ≈
                    ' 93.7.
                    typCell.WidthF = Columns.Width / _dPixelInMillimetre * decOneCentimeterInPixel

                    ' If the cell does not fit in what is left of the current page width, the
                    ' running offset skips the leftover space and the cell starts at the next
                    ' multiple of the usable width; with 50 left at offset 994, the offset jumps
                    ' to 1044 and the remaining width resets before this cell's width is
                    ' subtracted.
                    If decRemainingWidth < typCell.WidthF Then
                        decSumOfWidth += decRemainingWidth
                        typCell.LeftF = decSumOfWidth

                        decRemainingWidth = _lPaperAvailableWidth
                    End If
                End If

                ' An overshoot past the right edge of less than 2 is trimmed away: left 900 and
                ' width 145.5 end at 1045.5, so the width becomes 144 and the cell ends at 1044;
                ' larger overshoots are left as they are.
                If typCell.LeftF + typCell.WidthF - _lPaperAvailableWidth > 0 And typCell.LeftF + typCell.WidthF - _lPaperAvailableWidth < 2 Then  '+2 for rounding issue
                    typCell.WidthF = _lPaperAvailableWidth - typCell.LeftF
                End If

                ' The running offset and the remaining width both move by the final width, so the
                ' next cell starts exactly where this one ends.
                decSumOfWidth += typCell.WidthF
                decRemainingWidth -= typCell.WidthF

                'Formatting
                typCell.HeightF = IIf(bIsTableHeader, TableHeaderHeight, TableRowHeight)
                typCell.Font = IIf(bIsTableHeader, _typTableHeaderFont, _typContentFont)

                ' When the lowercased type name matches one of these three, the grid's display
                ' format string is wrapped as {0:...} and the text goes to the right; otherwise
                ' the text is centred.
                Select Case Columns.ColumnType.Name.ToLower
                    Case "integer", "long", "decimal"
                        typCell.TextFormatString = "{0:" & Columns.DisplayFormat.FormatString & "}"
                        typCell.TextAlignment = TextAlignment.MiddleRight
                    Case Else
                        typCell.TextAlignment = TextAlignment.MiddleCenter
                End Select

                'Do not wrap the text in the cell
                typCell.WordWrap = False

                'Get text alignment from the grid
                Select Case Columns.AppearanceCell.HAlignment
                    Case HorzAlignment.Near
                        typCell.TextAlignment = TextAlignment.MiddleLeft
                    Case HorzAlignment.Center
                        typCell.TextAlignment = TextAlignment.MiddleCenter
                    Case HorzAlignment.Far
                        typCell.TextAlignment = TextAlignment.MiddleRight
                End Select

                typCell.Padding = New PaddingInfo(3, 3, 0, 0)

                typBand.Controls.Add(typCell)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums the widths of the visible columns and divides the usable paper width by that sum; it
    ''' must run after _lPaperAvailableWidth is set.
    ''' </summary>
    Private Sub CalculateColumnRatio(gdvGridView As GridView)
        Dim lTotalWidth As Long = 0

        For Each clnColumns As GridColumn In gdvGridView.VisibleColumns
            lTotalWidth += clnColumns.Width
        Next

        _decColumnWidthRatio = _lPaperAvailableWidth / lTotalWidth
    End Sub

    ''' <summary>
    ''' The match against installed family names is exact and case-sensitive.
    ''' </summary>
    Private Function IsFontNameValid(sFontName As String) As Boolean
        'Return True if sFontName is a valid True Type Font for the current system
        Dim sifcInstalledFonts As New System.Drawing.Text.InstalledFontCollection
        Dim sifArray As FontFamily()

        sifArray = sifcInstalledFonts.Families

        Return (From sFontFamily In sifArray Where sFontFamily.Name = sFontName).Count > 0
    End Function

    ''' <summary>
    ''' Falls back to Microsoft Sans Serif when the name is not installed, then turns the style code
    ''' into FontStyle flags through the FONT_STYLE parameter list.
    ''' </summary>
    Private Function BuildFont(sFontName As String, decFontSize As Decimal, sFontStyle As String) As Font
        'Verify if provided sFontName exists or not in your system, if not set FontName to a default one.
        If IsFontNameValid(sFontName) = False Then
            sFontName = "Microsoft Sans Serif"
        End If

        Dim clsManageParam As New clsManageParameters With {.CentralHandler = _typConnection.chlHandler}
        Dim bIsBold As Boolean, bIsItalic As Boolean, bIsUnderline As Boolean, bIsStrikeout As Boolean
        Dim ParamFontStyle As cls_Param = clsManageParam.GetParamClass("FONT_STYLE", SearchParam_SortByTypes.ID, sFontStyle)
        Dim ParamBold As cls_Param = clsManageParam.GetParamClass("FONT_STYLE", SearchParam_SortByTypes.ID, "B")
        Dim ParamUnderline As cls_Param = clsManageParam.GetParamClass("FONT_STYLE", SearchParam_SortByTypes.ID, "U")
        Dim ParamItalic As cls_Param = clsManageParam.GetParamClass("FONT_STYLE", SearchParam_SortByTypes.ID, "I")
        Dim ParamStrikeOut As cls_Param = clsManageParam.GetParamClass("FONT_STYLE", SearchParam_SortByTypes.ID, "S")
        Dim FontStyleValue As Long

        ' Each flag is set when the chosen style's NumField1 shares bits with that style's mask;
        ' if the chosen code is not found, all flags stay False and the font is Regular.
        If ParamFontStyle IsNot Nothing Then
            FontStyleValue = ParamFontStyle.NumField1

            bIsBold = (FontStyleValue And ParamBold.NumField1)
            bIsItalic = (FontStyleValue And ParamItalic.NumField1)
            bIsUnderline = (FontStyleValue And ParamUnderline.NumField1)
            bIsStrikeout = (FontStyleValue And ParamStrikeOut.NumField1)
        End If


        ' Flags are ORed onto Regular, so a code whose NumField1 holds both the bold and the
        ' italic mask gives a bold italic font.
        Dim eFontStyle As FontStyle
        eFontStyle = FontStyle.Regular

        If bIsBold Then
            eFontStyle = eFontStyle Or FontStyle.Bold
        End If

        If bIsItalic Then
            eFontStyle = eFontStyle Or FontStyle.Italic
        End If

        If bIsUnderline Then
            eFontStyle = eFontStyle Or FontStyle.Underline
        End If

        If bIsStrikeout Then
            eFontStyle = eFontStyle Or FontStyle.Strikeout
        End If


        'Return your font with correct styles
        Return New Font(sFontName, decFontSize, eFontStyle)
    End Function
End Class
