' Stands in for the DevExpress WinForms suite (XtraGrid): the grid view's focus, selection, sorting, options
' and exports, and the grid control's update batching, only the members DBStructure calls.
Imports System.Linq
Namespace XtraGrid
    Partial Public Class GridControl
        Private _iUpdateCount As Integer

        ''' <summary>The views the grid holds (the designer lists them here).</summary>
        Public ReadOnly Property ViewCollection As New ViewCollection

        ''' <summary>Holds back repainting until the matching EndUpdate.</summary>
        Public Sub BeginUpdate()
            _iUpdateCount += 1
            SuspendLayout()
        End Sub

        Public Sub EndUpdate()
            If _iUpdateCount = 0 Then Return
            _iUpdateCount -= 1
            ResumeLayout()
            If _iUpdateCount = 0 Then Invalidate()
        End Sub
    End Class

    Public Class ViewCollection
        Inherits System.Collections.ObjectModel.Collection(Of Views.Base.BaseView)
        Public Sub AddRange(views As Views.Base.BaseView())
            For Each v In views
                Add(v)
            Next
        End Sub
    End Class
End Namespace

Namespace XtraGrid.Columns
    Partial Public Class GridColumn
        ''' <summary>The width the column takes on screen (0 when hidden).</summary>
        Public ReadOnly Property VisibleWidth As Integer
            Get
                Return If(Visible, Width, 0)
            End Get
        End Property
    End Class

    Public Class GridColumnSortInfoCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumnSortInfo)
        Friend Event Changed As EventHandler

        Public Sub ClearAndAddRange(infos As GridColumnSortInfo())
            Items.Clear()
            For Each inf In infos
                Items.Add(inf)
            Next
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridColumnSortInfo)
            MyBase.InsertItem(index, item)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace XtraGrid.Views.Base
    Public Enum ShowFilterPanelMode
        [Default]
        ShowAlways
        Never
    End Enum
End Namespace

Namespace XtraGrid.Views.Grid
    Public Class GridOptionsView
        Public Property ColumnAutoWidth As Boolean = True
        Public Property ShowFooter As Boolean
        Public Property GroupFooterShowMode As GroupFooterShowMode = GroupFooterShowMode.VisibleIfExpanded
        Public Property ShowFilterPanelMode As Base.ShowFilterPanelMode
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
    End Class

    Public Class GridOptionsPrint
        Public Property PrintFooter As Boolean = True
        Public Property PrintDetails As Boolean
        Public Property ExpandAllDetails As Boolean
    End Class

    Public Class GridOptionsMenu
        Public Property ShowGroupSummaryEditorItem As Boolean
    End Class

    Public Class GridOptionsBehavior
        Public Property [ReadOnly] As Boolean
        Public Property FocusLeaveOnTab As Boolean
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
    End Class

    Public Class GridOptionsNavigation
        Public Property EnterMoveNextColumn As Boolean
        Public Property UseTabKey As Boolean = True
    End Class

    ''' <summary>What a view's rows come from.</summary>
    Public Class DataController
        Private ReadOnly _view As GridView
        Friend Sub New(view As GridView)
            _view = view
        End Sub
        Public ReadOnly Property DataSource As Object
            Get
                Return _view.DataSource
            End Get
        End Property
    End Class

    Partial Public Class GridView
        Private ReadOnly _selected As New SortedSet(Of Integer)
        Private _iSortLock As Integer
        Private _sortInfo As Columns.GridColumnSortInfoCollection

        Public Property Name As String = ""
        Public Property FocusedColumn As Columns.GridColumn
        Public ReadOnly Property OptionsView As New GridOptionsView
        Public ReadOnly Property OptionsPrint As New GridOptionsPrint
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsNavigation As New GridOptionsNavigation

        ''' <summary>The rows the view shows: a DataView over the grid's data.</summary>
        Public ReadOnly Property DataSource As Object
            Get
                Dim tbl = DataTable
                If tbl Is Nothing Then Return Nothing
                If TypeOf GridControl.DataSource Is DataView Then Return GridControl.DataSource
                Return tbl.DefaultView
            End Get
        End Property

        Public ReadOnly Property DataController As DataController
            Get
                Return New DataController(Me)
            End Get
        End Property

        Private ReadOnly Property View As DataView
            Get
                Return TryCast(DataSource, DataView)
            End Get
        End Property

        ''' <summary>A row's handle is its place in the data view.</summary>
        Public Function GetRowHandle(dataSourceIndex As Integer) As Integer
            Return dataSourceIndex
        End Function

        Public Function GetDataSourceRowIndex(rowHandle As Integer) As Integer
            Return rowHandle
        End Function

        Public Function GetFocusedRowCellValue(fieldName As String) As Object
            Return GetRowCellValue(FocusedRowHandle, fieldName)
        End Function

        ''' <summary>The value of the focused cell (Nothing when no column has focus).</summary>
        Public Function GetFocusedValue() As Object
            If FocusedColumn Is Nothing Then Return Nothing
            Return GetRowCellValue(FocusedRowHandle, FocusedColumn.FieldName)
        End Function

        ''' <summary>Puts the focused cell in edit: the stand-in edits in the grid control itself, so it takes focus.</summary>
        Public Sub ShowEditor()
            If GridControl IsNot Nothing Then GridControl.Focus()
        End Sub

        Public Sub Focus()
            If GridControl IsNot Nothing Then GridControl.Focus()
        End Sub

#Region "Selection"
        Public Sub ClearSelection()
            _selected.Clear()
        End Sub

        Public Sub SelectRow(rowHandle As Integer)
            If rowHandle >= 0 AndAlso rowHandle < RowCount Then _selected.Add(rowHandle)
        End Sub

        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                Return _selected.Count
            End Get
        End Property

        Public Function GetSelectedRows() As Integer()
            Return _selected.ToArray
        End Function

        ''' <summary>Deletes the selected rows from the data.</summary>
        Public Sub DeleteSelectedRows()
            Dim dv = View
            If dv Is Nothing Then Return
            For Each h In _selected.Reverse.ToArray
                If h < dv.Count Then dv(h).Delete()
            Next
            _selected.Clear()
        End Sub
#End Region

#Region "Columns and sorting"
        ''' <summary>The shown columns, in their on-screen order.</summary>
        Public ReadOnly Property VisibleColumns As List(Of Columns.GridColumn)
            Get
                Return Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList
            End Get
        End Property

        Public ReadOnly Property SortInfo As Columns.GridColumnSortInfoCollection
            Get
                If _sortInfo Is Nothing Then
                    _sortInfo = New Columns.GridColumnSortInfoCollection
                    AddHandler _sortInfo.Changed, Sub() ApplySort()
                End If
                Return _sortInfo
            End Get
        End Property

        ''' <summary>The columns the rows are sorted by, first key first.</summary>
        Public ReadOnly Property SortedColumns As List(Of Columns.GridColumn)
            Get
                Dim lst = SortInfo.Select(Function(s) s.Column).Where(Function(c) c IsNot Nothing).ToList
                For Each col In Columns
                    If col.SortOrder <> Data.ColumnSortOrder.None AndAlso Not lst.Contains(col) Then lst.Add(col)
                Next
                Return lst
            End Get
        End Property

        ''' <summary>Holds back sorting until EndSort.</summary>
        Public Sub BeginSort()
            _iSortLock += 1
        End Sub

        Public Sub EndSort()
            If _iSortLock > 0 Then _iSortLock -= 1
            ApplySort()
        End Sub

        Private Sub ApplySort()
            If _iSortLock > 0 Then Return
            For Each col In Columns
                col.SortOrder = Data.ColumnSortOrder.None
            Next
            Dim keys As New List(Of String)
            For Each s In SortInfo
                If s.Column Is Nothing OrElse s.SortOrder = Data.ColumnSortOrder.None Then Continue For
                s.Column.SortOrder = s.SortOrder
                keys.Add("[" & s.Column.FieldName & "]" & If(s.SortOrder = Data.ColumnSortOrder.Descending, " DESC", " ASC"))
            Next
            Dim dv = View
            If dv IsNot Nothing Then dv.Sort = String.Join(", ", keys)
        End Sub

        ''' <summary>Gives each shown column the width of its widest text (caption or cell), in the grid's font.</summary>
        Public Sub BestFitColumns()
            Dim fnt = If(GridControl IsNot Nothing, GridControl.Font, Control.DefaultFont)
            For Each col In VisibleColumns
                Dim iWidth = TextRenderer.MeasureText(col.Caption, fnt).Width
                For iRow = 0 To RowCount - 1
                    iWidth = Math.Max(iWidth, TextRenderer.MeasureText(col.DisplayFormat.GetDisplayText(GetRowCellValue(iRow, col.FieldName)), fnt).Width)
                Next
                col.Width = iWidth + 8
            Next
        End Sub
#End Region

#Region "Export"
        Private Function CellText(iRow As Integer, col As Columns.GridColumn, bDisplayText As Boolean) As String
            Dim oValue = GetRowCellValue(iRow, col.FieldName)
            If bDisplayText Then Return col.DisplayFormat.GetDisplayText(oValue)
            If oValue Is Nothing OrElse oValue Is DBNull.Value Then Return ""
            Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Writes the shown columns (a caption line, then one line a row) as separated text.</summary>
        Public Sub ExportToText(stream As IO.Stream, options As XtraPrinting.TextExportOptions)
            Dim cols = VisibleColumns
            Using w As New IO.StreamWriter(stream, If(options.Encoding, Text.Encoding.UTF8), 4096, True)
                w.WriteLine(String.Join(options.Separator, cols.Select(Function(c) TextField(c.Caption, options))))
                For iRow = 0 To RowCount - 1
                    Dim r = iRow
                    w.WriteLine(String.Join(options.Separator, cols.Select(Function(c) TextField(CellText(r, c, options.TextExportMode = XtraPrinting.TextExportMode.Text), options))))
                Next
            End Using
        End Sub

        Public Sub ExportToCsv(stream As IO.Stream, options As XtraPrinting.CsvExportOptions)
            ExportToText(stream, options)
        End Sub

        Private Shared Function TextField(sValue As String, options As XtraPrinting.TextExportOptions) As String
            If options.QuoteStringsWithSeparators AndAlso (sValue.Contains(options.Separator) OrElse sValue.Contains("""") OrElse sValue.Contains(vbLf) OrElse sValue.Contains(vbCr)) Then
                Return """" & sValue.Replace("""", """""") & """"
            End If
            Return sValue
        End Function

        ''' <summary>Writes the shown columns as an HTML table.</summary>
        Public Sub ExportToHtml(stream As IO.Stream)
            Dim cols = VisibleColumns
            Using w As New IO.StreamWriter(stream, New Text.UTF8Encoding(False), 4096, True)
                w.WriteLine("<html><head><meta charset=""utf-8""><title>" & Net.WebUtility.HtmlEncode(Name) & "</title></head><body><table border=""1"" cellspacing=""0"">")
                w.WriteLine("<tr>" & String.Concat(cols.Select(Function(c) "<th>" & Net.WebUtility.HtmlEncode(c.Caption) & "</th>")) & "</tr>")
                For iRow = 0 To RowCount - 1
                    Dim r = iRow
                    w.WriteLine("<tr>" & String.Concat(cols.Select(Function(c) "<td>" & Net.WebUtility.HtmlEncode(CellText(r, c, True)) & "</td>")) & "</tr>")
                Next
                w.WriteLine("</table></body></html>")
            End Using
        End Sub

        ''' <summary>Writes the shown columns as an Excel XML (SpreadsheetML 2003) workbook of one sheet.</summary>
        Public Sub ExportToXls(stream As IO.Stream)
            Dim cols = VisibleColumns
            Dim x = Function(s As String) Security.SecurityElement.Escape(s)
            Using w As New IO.StreamWriter(stream, New Text.UTF8Encoding(False), 4096, True)
                w.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?><?mso-application progid=""Excel.Sheet""?>")
                w.WriteLine("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Sheet1""><Table>")
                w.WriteLine("<Row>" & String.Concat(cols.Select(Function(c) "<Cell><Data ss:Type=""String"">" & x(c.Caption) & "</Data></Cell>")) & "</Row>")
                For iRow = 0 To RowCount - 1
                    Dim r = iRow
                    w.WriteLine("<Row>" & String.Concat(cols.Select(Function(c) XlsCell(GetRowCellValue(r, c.FieldName), CellText(r, c, False)))) & "</Row>")
                Next
                w.WriteLine("</Table></Worksheet></Workbook>")
            End Using
        End Sub

        Private Shared Function XlsCell(oValue As Object, sText As String) As String
            Dim sType = If(IsNumericValue(oValue), "Number", "String")
            Return "<Cell><Data ss:Type=""" & sType & """>" & Security.SecurityElement.Escape(sText) & "</Data></Cell>"
        End Function

        Private Shared Function IsNumericValue(oValue As Object) As Boolean
            Return TypeOf oValue Is Integer OrElse TypeOf oValue Is Long OrElse TypeOf oValue Is Short OrElse TypeOf oValue Is Decimal OrElse TypeOf oValue Is Double OrElse TypeOf oValue Is Single OrElse TypeOf oValue Is Byte
        End Function

        ''' <summary>Writes the shown columns as an Office Open XML workbook (.xlsx) of one sheet.</summary>
        Public Sub ExportToXlsx(stream As IO.Stream)
            Dim cols = VisibleColumns
            Dim sb As New Text.StringBuilder
            sb.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
            sb.Append("<row>" & String.Concat(cols.Select(Function(c) InlineCell(c.Caption))) & "</row>")
            For iRow = 0 To RowCount - 1
                Dim r = iRow
                sb.Append("<row>" & String.Concat(cols.Select(Function(c)
                                                                   Dim oValue = GetRowCellValue(r, c.FieldName)
                                                                   If IsNumericValue(oValue) Then Return "<c><v>" & CellText(r, c, False) & "</v></c>"
                                                                   Return InlineCell(CellText(r, c, True))
                                                               End Function)) & "</row>")
            Next
            sb.Append("</sheetData></worksheet>")
            Using zip As New IO.Compression.ZipArchive(stream, IO.Compression.ZipArchiveMode.Create, True)
                AddZipText(zip, "[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>")
                AddZipText(zip, "_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
                AddZipText(zip, "xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>")
                AddZipText(zip, "xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>")
                AddZipText(zip, "xl/worksheets/sheet1.xml", sb.ToString)
            End Using
        End Sub

        Private Shared Function InlineCell(sText As String) As String
            Return "<c t=""inlineStr""><is><t xml:space=""preserve"">" & Security.SecurityElement.Escape(sText) & "</t></is></c>"
        End Function

        Private Shared Sub AddZipText(zip As IO.Compression.ZipArchive, sName As String, sText As String)
            Using w As New IO.StreamWriter(zip.CreateEntry(sName).Open(), New Text.UTF8Encoding(False))
                w.Write(sText)
            End Using
        End Sub

        ''' <summary>Writes the shown columns as an RTF table.</summary>
        Public Sub ExportToRtf(stream As IO.Stream)
            Dim cols = VisibleColumns
            Dim rowDef As New Text.StringBuilder("\trowd\trgaph60")
            Dim iRight = 0
            For Each c In cols
                iRight += Math.Max(c.Width, 20) * 15
                rowDef.Append("\clbrdrt\brdrs\clbrdrl\brdrs\clbrdrb\brdrs\clbrdrr\brdrs\cellx" & iRight)
            Next
            Using w As New IO.StreamWriter(stream, Text.Encoding.ASCII, 4096, True)
                w.WriteLine("{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\fs18")
                w.WriteLine(rowDef.ToString & String.Concat(cols.Select(Function(c) "\intbl\b " & RtfText(c.Caption) & "\b0\cell")) & "\row")
                For iRow = 0 To RowCount - 1
                    Dim r = iRow
                    w.WriteLine(rowDef.ToString & String.Concat(cols.Select(Function(c) "\intbl " & RtfText(CellText(r, c, True)) & "\cell")) & "\row")
                Next
                w.WriteLine("}")
            End Using
        End Sub

        Private Shared Function RtfText(sText As String) As String
            Dim sb As New Text.StringBuilder
            For Each ch In sText
                Select Case ch
                    Case "\"c, "{"c, "}"c : sb.Append("\" & ch)
                    Case ControlChars.Cr : 
                    Case ControlChars.Lf : sb.Append("\line ")
                    Case Else
                        If AscW(ch) > 127 Then sb.Append("\u" & AscW(ch).ToString & "?") Else sb.Append(ch)
                End Select
            Next
            Return sb.ToString
        End Function

        ''' <summary>Writes the shown columns as a PDF table: drawn on A4 page images, then written as PDF pages.</summary>
        Public Sub ExportToPdf(stream As IO.Stream)
            Dim cols = VisibleColumns
            Dim pages As New List(Of Image)
            Const iPageW = 794, iPageH = 1123, iMargin = 38, iLineH = 18
            Dim iTotal = Math.Max(1, cols.Sum(Function(c) Math.Max(c.Width, 20)))
            Dim dScale = Math.Min(1.0, (iPageW - 2 * iMargin) / iTotal)
            Using fnt As New Font("Arial", 8), fntBold As New Font("Arial", 8, FontStyle.Bold)
                Dim iRow = 0
                Do
                    Dim bmp As New Bitmap(iPageW, iPageH)
                    bmp.SetResolution(96, 96)
                    Using g = Graphics.FromImage(bmp)
                        g.Clear(Color.White)
                        Dim y = iMargin
                        DrawPdfLine(g, cols, dScale, iMargin, y, fntBold, Function(c) c.Caption)
                        y += iLineH
                        Do While iRow < RowCount AndAlso y + iLineH <= iPageH - iMargin
                            Dim r = iRow
                            DrawPdfLine(g, cols, dScale, iMargin, y, fnt, Function(c) CellText(r, c, True))
                            y += iLineH
                            iRow += 1
                        Loop
                    End Using
                    pages.Add(bmp)
                Loop While iRow < RowCount
            End Using
            Try
                XtraPrinting.PageExport.WritePdf(pages, stream)
            Finally
                For Each p In pages
                    p.Dispose()
                Next
            End Try
        End Sub

        Private Shared Sub DrawPdfLine(g As Graphics, cols As List(Of Columns.GridColumn), dScale As Double, x As Integer, y As Integer, fnt As Font, getText As Func(Of Columns.GridColumn, String))
            For Each c In cols
                Dim w = CInt(Math.Max(c.Width, 20) * dScale)
                TextRenderer.DrawText(g, getText(c), fnt, New Rectangle(x, y, w - 4, 18), Color.Black, TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine)
                x += w
            Next
        End Sub
#End Region
    End Class
End Namespace
