' Stands in for the DevExpress WinForms suite (XtraReports): a report of bands holding controls, laid out
' into page images over its data, previewed, printed and exported; only the members DBStructure calls.
Imports System.ComponentModel
Imports DevExpress.XtraPrinting

Namespace XtraReports
    ''' <summary>A report a print tool can show.</summary>
    Public Interface IReport
        ReadOnly Property PrintingSystem As PrintingSystem
        Sub CreateDocument()
    End Interface
End Namespace

Namespace XtraReports.Parameters
    ''' <summary>A value the report's queries and expressions read.</summary>
    Public Class Parameter
        Public Property Name As String = ""
        Public Property Type As Type = GetType(String)
        Public Property Value As Object
    End Class

    Public Class ParameterCollection
        Inherits System.Collections.ObjectModel.Collection(Of Parameter)
        ''' <summary>The parameter named so, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(name As String) As Parameter
            Get
                Return Me.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class
End Namespace

Namespace XtraReports.UI
    Public Enum ReportUnit
        HundredthsOfAnInch
        TenthsOfAMillimeter
        Pixels
    End Enum

    ''' <summary>Binds a control's property to a data field (the expression) when the control prints.</summary>
    Public Class ExpressionBinding
        Public Property PropertyName As String
        Public Property Expression As String
        ''' <summary>
        ''' The eventName argument is ignored and not kept in this stub, unlike DevExpress, where
        ''' ExpressionBinding keeps it as its EventName property.
        ''' </summary>
        Public Sub New(eventName As String, propertyName As String, expression As String)
            Me.PropertyName = propertyName
            Me.Expression = expression
        End Sub
    End Class

    ''' <summary>Any element placed on a report, in report units.</summary>
    Public Class XRControl
        Public Property Name As String = ""
        Public Property Text As String = ""
        Public Property Width As Single
        Public Property Height As Single
        Public Property Left As Single
        Public Property Top As Single
        Public Property BackColor As Color = Color.Transparent
        Public Property ForeColor As Color = Color.Black
        Public Property Font As Font
        Public Property TextAlignment As XtraPrinting.TextAlignment
        Public Property Borders As BorderSide
        Public Property Padding As PaddingInfo
        Public Property WordWrap As Boolean = True
        ''' <summary>A composite format with {0} for the value, e.g. "{0:n2}".</summary>
        Public Property TextFormatString As String = ""
        Public ReadOnly Property Controls As New XRControlCollection
        Public ReadOnly Property ExpressionBindings As New List(Of ExpressionBinding)

        Public Property WidthF As Single
            Get
                Return Width
            End Get
            Set(value As Single)
                Width = value
            End Set
        End Property
        Public Property HeightF As Single
            Get
                Return Height
            End Get
            Set(value As Single)
                Height = value
            End Set
        End Property
        Public Property LeftF As Single
            Get
                Return Left
            End Get
            Set(value As Single)
                Left = value
            End Set
        End Property
        Public Property TopF As Single
            Get
                Return Top
            End Get
            Set(value As Single)
                Top = value
            End Set
        End Property
        Public Property SizeF As SizeF
            Get
                Return New SizeF(Width, Height)
            End Get
            Set(value As SizeF)
                Width = value.Width
                Height = value.Height
            End Set
        End Property
        Public Property LocationF As PointF
            Get
                Return New PointF(Left, Top)
            End Get
            Set(value As PointF)
                Left = value.X
                Top = value.Y
            End Set
        End Property

        ''' <summary>The text printed for a data row: the bound field's value, through TextFormatString.</summary>
        Public Overridable Function GetPrintText(row As DataRowView, iPage As Integer, iPageCount As Integer) As String
            Dim oValue As Object = Text
            Dim bnd = ExpressionBindings.FirstOrDefault(Function(b) String.Equals(b.PropertyName, "Text", StringComparison.OrdinalIgnoreCase))
            If bnd IsNot Nothing Then
                ' Only a bracketed field name is read here: the brackets are trimmed, and the
                ' result is looked up as a column of the row. DevExpress evaluates the binding as
                ' a full expression, which can include functions, operators and parameters, so any
                ' other expression gives an empty text in this stub.
                Dim sField = bnd.Expression.Trim("["c, "]"c)
                oValue = If(row IsNot Nothing AndAlso row.DataView.Table.Columns.Contains(sField), row(sField), Nothing)
                If IsDBNull(oValue) Then oValue = Nothing
            End If
            If oValue Is Nothing Then Return ""
            If TextFormatString <> "" Then Return String.Format(TextFormatString, oValue)
            Return oValue.ToString
        End Function
    End Class

    Public Class XRControlCollection
        Inherits System.Collections.ObjectModel.Collection(Of XRControl)
    End Class

    Public Class XRLabel
        Inherits XRControl
    End Class

    Public Class XRTableCell
        Inherits XRLabel
    End Class

    Public Class XRTableRow
        Inherits XRControl
        Public ReadOnly Property Cells As New System.Collections.ObjectModel.Collection(Of XRTableCell)
    End Class

    Public Class XRTable
        Inherits XRControl
        Public ReadOnly Property Rows As New System.Collections.ObjectModel.Collection(Of XRTableRow)
    End Class

    ''' <summary>A horizontal line across the control's box.</summary>
    Public Class XRLine
        Inherits XRControl
    End Class

    ''' <summary>Page information: the page number, or "page of total" through TextFormatString.</summary>
    Public Class XRPageInfo
        Inherits XRControl
        Public Property PageInfo As PageInfo = PageInfo.Number
        Public Overrides Function GetPrintText(row As DataRowView, iPage As Integer, iPageCount As Integer) As String
            Dim sFormat = If(TextFormatString <> "", TextFormatString, If(PageInfo = PageInfo.NumberOfTotal, "{0} / {1}", "{0}"))
            Return String.Format(sFormat, iPage, iPageCount)
        End Function
    End Class

    ''' <summary>A horizontal strip of a report page.</summary>
    Public Class Band
        Inherits XRControl
    End Class

    ''' <summary>Printed once for each data row.</summary>
    Public Class DetailBand
        Inherits Band
        Public Property KeepTogetherWithDetailReports As Boolean
    End Class

    ''' <summary>Printed at the top of every page.</summary>
    Public Class PageHeaderBand
        Inherits Band
    End Class

    Public Class BandCollection
        Inherits System.Collections.ObjectModel.Collection(Of Band)
    End Class

    ''' <summary>Text printed across every page.</summary>
    Public Class Watermark
        Public Property Text As String = ""
        Public Property ForeColor As Color = Color.Gray
        Public Property Font As New Font("Arial", 36, FontStyle.Bold)
        Public Property ShowBehind As Boolean = True
        ''' <summary>0 (opaque) to 255 (invisible).</summary>
        Public Property TextTransparency As Integer = 50
    End Class

    ''' <summary>A report: page settings, bands over a data source, laid out into PrintingSystem's pages.</summary>
    Public Class XtraReport
        Inherits Component
        Implements IReport
        Private Const Dpi As Single = 150
        Private _bCreated As Boolean
        Private ReadOnly _lines As New List(Of List(Of String))

        Public Property Name As String = ""
        Public Property ReportUnit As ReportUnit
        Public Property PageWidth As Integer = 850
        Public Property PageHeight As Integer = 1100
        Public Property Landscape As Boolean
        Public Property BackColor As Color = Color.White
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property Margins As New System.Drawing.Printing.Margins(100, 100, 100, 100)
        Public Property PrinterName As String = ""
        Public Property RequestParameters As Boolean = True
        Public Property ShowPrintMarginsWarning As Boolean = True
        Public ReadOnly Property Bands As New BandCollection
        Public ReadOnly Property Parameters As New XtraReports.Parameters.ParameterCollection
        Public ReadOnly Property Watermark As New Watermark
        Public ReadOnly Property PrintingSystem As New XtraPrinting.PrintingSystem Implements IReport.PrintingSystem
        ''' <summary>Raised before the document is built (and so before it prints).</summary>
        Public Event BeforePrint As System.Drawing.Printing.PrintEventHandler
        ''' <summary>The saved layout this report was loaded from.</summary>
        Public Property Layout As String = ""

        ''' <summary>Loads the layout saved in the stream (read from its start).</summary>
        Public Sub LoadLayout(stmLayout As IO.Stream)
            ' The layout is only kept as text in this stub, and the bands and controls are not
            ' rebuilt from it. DevExpress LoadLayout restores the saved report definition into the
            ' report.
            stmLayout.Position = 0
            Layout = New IO.StreamReader(stmLayout).ReadToEnd()
        End Sub

        ''' <summary>The page width; sets PageWidth.</summary>
        Public Property WidthF As Single
            Get
                Return PageWidth
            End Get
            Set(value As Single)
                PageWidth = CInt(value)
            End Set
        End Property
        Public Property HeightF As Single
            Get
                Return PageHeight
            End Get
            Set(value As Single)
                PageHeight = CInt(value)
            End Set
        End Property

        ''' <summary>The built pages (other reports' pages may be appended to them).</summary>
        Public ReadOnly Property Pages As List(Of Image)
            Get
                Return PrintingSystem.Pages
            End Get
        End Property

        Public ReadOnly Property ExportOptions As XtraPrinting.ExportOptions
            Get
                Return PrintingSystem.ExportOptions
            End Get
        End Property

        Private ReadOnly Property UnitsPerInch As Single
            Get
                Select Case ReportUnit
                    Case ReportUnit.TenthsOfAMillimeter : Return 254
                    Case ReportUnit.Pixels : Return 96
                    Case Else : Return 100
                End Select
            End Get
        End Property

        ''' <summary>The rows of the data source (a DataView, DataTable, DataSet with DataMember, or filled SqlDataSource).</summary>
        Private Function GetRows() As List(Of DataRowView)
            Dim tbl As DataTable = Nothing
            Dim src = DataSource
            If TypeOf src Is DataAccess.Sql.SqlDataSource Then
                Dim sds = CType(src, DataAccess.Sql.SqlDataSource)
                sds.Fill()
                src = sds.Result
            End If
            If TypeOf src Is DataView Then Return CType(src, DataView).Cast(Of DataRowView)().ToList()
            If TypeOf src Is DataTable Then tbl = CType(src, DataTable)
            If TypeOf src Is DataSet Then
                Dim dts = CType(src, DataSet)
                If DataMember <> "" AndAlso dts.Tables.Contains(DataMember) Then tbl = dts.Tables(DataMember) Else If dts.Tables.Count > 0 Then tbl = dts.Tables(0)
            End If
            If tbl Is Nothing Then Return New List(Of DataRowView)
            Return tbl.DefaultView.Cast(Of DataRowView)().ToList()
        End Function

        ''' <summary>Lays the bands out over the data into page images: page headers on each page, the detail band once a row.</summary>
        Public Sub CreateDocument() Implements IReport.CreateDocument
            RaiseEvent BeforePrint(Me, New System.Drawing.Printing.PrintEventArgs())
            PrintingSystem.Pages.Clear()
            _lines.Clear()
            Dim sngW As Single = PageWidth, sngH As Single = PageHeight
            If Landscape AndAlso sngW < sngH Then
                Dim t = sngW : sngW = sngH : sngH = t
            End If
            Dim rows = GetRows()
            ' Plan: the bands (with their row and top) on each page.
            Dim pages As New List(Of List(Of Tuple(Of Band, DataRowView, Single)))
            Dim headers = Bands.OfType(Of PageHeaderBand)().ToList()
            Dim details = Bands.OfType(Of DetailBand)().ToList()
            Dim others = Bands.Where(Function(b) Not TypeOf b Is PageHeaderBand AndAlso Not TypeOf b Is DetailBand).ToList()
            Dim page As List(Of Tuple(Of Band, DataRowView, Single)) = Nothing
            Dim sngY As Single = 0
            Dim sngBottom = sngH - Margins.Bottom
            Dim newPage = Sub()
                              page = New List(Of Tuple(Of Band, DataRowView, Single))
                              pages.Add(page)
                              sngY = Margins.Top
                              For Each b In headers
                                  page.Add(Tuple.Create(CType(b, Band), If(rows.Count > 0, rows(0), Nothing), sngY))
                                  sngY += b.Height
                              Next
                          End Sub
            newPage()
            For Each b In others
                page.Add(Tuple.Create(b, If(rows.Count > 0, rows(0), Nothing), sngY))
                sngY += b.Height
            Next
            Dim detailRows As IEnumerable(Of DataRowView) = If(rows.Count > 0, rows, New List(Of DataRowView) From {Nothing})
            For Each row In detailRows
                For Each b In details
                    If sngY + b.Height > sngBottom AndAlso page.Count > headers.Count Then newPage()
                    page.Add(Tuple.Create(CType(b, Band), row, sngY))
                    sngY += b.Height
                Next
            Next
            Dim sngScale = Dpi / UnitsPerInch
            For iPage = 0 To pages.Count - 1
                ' Each page is rendered as a bitmap at 150 dpi in this stub. DevExpress instead
                ' builds a document of bricks, so its exports keep text and vector graphics rather
                ' than page images.
                Dim bmp As New Bitmap(Math.Max(1, CInt(sngW * sngScale)), Math.Max(1, CInt(sngH * sngScale)))
                bmp.SetResolution(Dpi, Dpi)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(BackColor)
                    g.ScaleTransform(sngScale, sngScale)
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                    If Watermark.ShowBehind Then DrawWatermark(g, sngW, sngH)
                    For Each item In pages(iPage)
                        Dim line As New List(Of Tuple(Of Single, String))
                        DrawControls(g, item.Item1.Controls, Margins.Left, item.Item3, item.Item2, iPage + 1, pages.Count, line)
                        If line.Count > 0 Then _lines.Add(line.OrderBy(Function(t) t.Item1).Select(Function(t) t.Item2).ToList())
                    Next
                    If Not Watermark.ShowBehind Then DrawWatermark(g, sngW, sngH)
                End Using
                PrintingSystem.Pages.Add(bmp)
            Next
            _bCreated = True
        End Sub

        Private Sub DrawControls(g As Graphics, controls As XRControlCollection, sngLeft As Single, sngTop As Single, row As DataRowView, iPage As Integer, iPageCount As Integer, line As List(Of Tuple(Of Single, String)))
            For Each ctl In controls
                Dim rect As New RectangleF(sngLeft + ctl.Left, sngTop + ctl.Top, ctl.Width, ctl.Height)
                If ctl.BackColor <> Color.Transparent AndAlso ctl.BackColor.A > 0 Then
                    Using br As New SolidBrush(ctl.BackColor)
                        g.FillRectangle(br, rect)
                    End Using
                End If
                If TypeOf ctl Is XRLine Then
                    Using pen As New Pen(ctl.ForeColor, Math.Max(1, ctl.Height / 2))
                        g.DrawLine(pen, rect.Left, rect.Top + rect.Height / 2, rect.Right, rect.Top + rect.Height / 2)
                    End Using
                ElseIf TypeOf ctl Is XRBarCode Then
                    Using img = CType(ctl, XRBarCode).ToImage()
                        g.DrawImage(img, rect)
                    End Using
                ElseIf TypeOf ctl Is XRTable Then
                    Dim sngRowTop = rect.Top
                    For Each tr In CType(ctl, XRTable).Rows
                        Dim cells As New XRControlCollection
                        Dim sngX As Single = 0
                        For Each c In tr.Cells
                            c.Left = sngX : c.Top = 0
                            If c.Height = 0 Then c.Height = tr.Height
                            sngX += c.Width
                            cells.Add(c)
                        Next
                        DrawControls(g, cells, rect.Left, sngRowTop, row, iPage, iPageCount, line)
                        sngRowTop += tr.Height
                    Next
                Else
                    Dim sText = ctl.GetPrintText(row, iPage, iPageCount)
                    If sText <> "" Then
                        line.Add(Tuple.Create(rect.Left, sText))
                        DrawText(g, ctl, sText, rect)
                    End If
                End If
                If ctl.Borders <> BorderSide.None Then
                    Using pen As New Pen(Color.Black, 1)
                        If ctl.Borders.HasFlag(BorderSide.Left) Then g.DrawLine(pen, rect.Left, rect.Top, rect.Left, rect.Bottom)
                        If ctl.Borders.HasFlag(BorderSide.Top) Then g.DrawLine(pen, rect.Left, rect.Top, rect.Right, rect.Top)
                        If ctl.Borders.HasFlag(BorderSide.Right) Then g.DrawLine(pen, rect.Right, rect.Top, rect.Right, rect.Bottom)
                        If ctl.Borders.HasFlag(BorderSide.Bottom) Then g.DrawLine(pen, rect.Left, rect.Bottom, rect.Right, rect.Bottom)
                    End Using
                End If
                If ctl.Controls.Count > 0 AndAlso Not TypeOf ctl Is XRTable Then DrawControls(g, ctl.Controls, rect.Left, rect.Top, row, iPage, iPageCount, line)
            Next
        End Sub

        Private Sub DrawText(g As Graphics, ctl As XRControl, sText As String, rect As RectangleF)
            Dim fnt = If(ctl.Font, Control.DefaultFont)
            ' Fonts are in points; the page is drawn in report units.
            Using f As New Font(fnt.FontFamily, fnt.SizeInPoints / 72.0F * UnitsPerInch, fnt.Style, GraphicsUnit.World), br As New SolidBrush(ctl.ForeColor), sf As New StringFormat
                Dim a = ctl.TextAlignment.ToString()
                sf.Alignment = If(a.EndsWith("Right"), StringAlignment.Far, If(a.EndsWith("Center"), StringAlignment.Center, StringAlignment.Near))
                sf.LineAlignment = If(a.StartsWith("Bottom"), StringAlignment.Far, If(a.StartsWith("Middle"), StringAlignment.Center, StringAlignment.Near))
                If Not ctl.WordWrap Then sf.FormatFlags = StringFormatFlags.NoWrap
                Dim pad = If(ctl.Padding, New PaddingInfo(0, 0, 0, 0))
                Dim r As New RectangleF(rect.Left + pad.Left, rect.Top + pad.Top, Math.Max(1, rect.Width - pad.Left - pad.Right), Math.Max(1, rect.Height - pad.Top - pad.Bottom))
                g.DrawString(sText, f, br, r, sf)
            End Using
        End Sub

        Private Sub DrawWatermark(g As Graphics, sngW As Single, sngH As Single)
            If String.IsNullOrEmpty(Watermark.Text) Then Exit Sub
            Dim state = g.Save()
            Using f As New Font(Watermark.Font.FontFamily, Watermark.Font.SizeInPoints / 72.0F * UnitsPerInch, Watermark.Font.Style, GraphicsUnit.World),
                  br As New SolidBrush(Color.FromArgb(255 - Math.Max(0, Math.Min(255, Watermark.TextTransparency)), Watermark.ForeColor)),
                  sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.TranslateTransform(sngW / 2, sngH / 2)
                g.RotateTransform(-45)
                g.DrawString(Watermark.Text, f, br, 0, 0, sf)
            End Using
            g.Restore(state)
        End Sub

        Private Sub EnsureDocument()
            If Not _bCreated Then CreateDocument()
        End Sub

        Public Sub ExportToPdf(path As String)
            EnsureDocument()
            PrintingSystem.ExportToPdf(path)
        End Sub
        Public Sub ExportToPdf(stream As IO.Stream)
            EnsureDocument()
            PrintingSystem.ExportToPdf(stream)
        End Sub

        ''' <summary>The first page as an image in the options' format (PNG where GDI+ cannot encode it).</summary>
        Public Sub ExportToImage(stream As IO.Stream, options As ImageExportOptions)
            EnsureDocument()
            If PrintingSystem.Pages.Count = 0 Then Exit Sub
            ' Only the first page is written here. DevExpress image export in its default
            ' single-file mode renders all pages into one image.
            Dim img = PrintingSystem.Pages(0)
            Try
                img.Save(stream, If(options.Format, Imaging.ImageFormat.Png))
            Catch ex As Exception
                img.Save(stream, Imaging.ImageFormat.Png)
            End Try
        End Sub

        ''' <summary>One line a printed band, its texts from left to right joined by the separator.</summary>
        Public Sub ExportToText(stream As IO.Stream, options As TextExportOptions)
            EnsureDocument()
            TableExport.WriteText(_lines, stream, options)
        End Sub
        Public Sub ExportToHtml(stream As IO.Stream, Optional options As HtmlExportOptions = Nothing)
            EnsureDocument()
            ' The options argument is ignored in this stub, unlike DevExpress, which applies the
            ' HTML export options it is given.
            TableExport.WriteHtml(_lines, stream, Name)
        End Sub
        Public Sub ExportToHtml(path As String)
            Using fs As New IO.FileStream(path, IO.FileMode.Create)
                ExportToHtml(fs)
            End Using
        End Sub
        Public Sub ExportToRtf(stream As IO.Stream)
            EnsureDocument()
            TableExport.WriteRtf(_lines, stream)
        End Sub
        Public Sub ExportToXls(stream As IO.Stream)
            EnsureDocument()
            TableExport.WriteXls(_lines, stream)
        End Sub
        Public Sub ExportToXlsx(stream As IO.Stream)
            EnsureDocument()
            TableExport.WriteXlsx(_lines, stream)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then PrintingSystem.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Shows, prints or exports a report.</summary>
    Public Class ReportPrintTool
        Implements IDisposable
        Private _previewForm As Preview.PrintPreviewFormEx
        Private _ribbonForm As Preview.PrintPreviewRibbonFormEx
        Public ReadOnly Property Report As IReport
        Public ReadOnly Property PrintingSystem As XtraPrinting.PrintingSystemBase
        Public Sub New(report As IReport)
            Me.Report = report
            PrintingSystem = report.PrintingSystem
        End Sub

        Public ReadOnly Property PreviewForm As Preview.PrintPreviewFormEx
            Get
                If _previewForm Is Nothing Then _previewForm = New Preview.PrintPreviewFormEx With {.PrintingSystem = PrintingSystem}
                Return _previewForm
            End Get
        End Property
        Public ReadOnly Property PreviewRibbonForm As Preview.PrintPreviewRibbonFormEx
            Get
                If _ribbonForm Is Nothing Then _ribbonForm = New Preview.PrintPreviewRibbonFormEx With {.PrintingSystem = PrintingSystem}
                Return _ribbonForm
            End Get
        End Property

        Private Sub EnsureDocument()
            If PrintingSystem.Pages.Count = 0 Then Report.CreateDocument()
        End Sub

        Public Sub ShowPreviewDialog()
            EnsureDocument()
            PreviewForm.ShowDialog()
        End Sub
        Public Sub ShowRibbonPreviewDialog()
            EnsureDocument()
            PreviewRibbonForm.ShowDialog()
        End Sub
        Public Sub ShowRibbonPreview()
            EnsureDocument()
            PreviewRibbonForm.Show()
        End Sub
        ''' <summary>Prints on the report's printer (PrinterName), else the default printer.</summary>
        Public Sub Print()
            EnsureDocument()
            Dim pst As New System.Drawing.Printing.PrinterSettings
            Dim rpt = TryCast(Report, XtraReport)
            If rpt IsNot Nothing AndAlso rpt.PrinterName <> "" Then pst.PrinterName = rpt.PrinterName
            PrintingSystem.Print(pst)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _previewForm IsNot Nothing Then _previewForm.Dispose()
            If _ribbonForm IsNot Nothing Then _ribbonForm.Dispose()
        End Sub
    End Class
End Namespace

Namespace XtraPrinting.BarCode
    Public Enum Code128Charset
        CharsetAuto
        CharsetA
        CharsetB
        CharsetC
    End Enum

    ''' <summary>How a barcode's bars are drawn (its symbology).</summary>
    Public MustInherit Class BarCodeGeneratorBase
        Friend MustOverride ReadOnly Property Format As ZXing.BarcodeFormat
        Friend Overridable Function PrepareText(sText As String) As String
            Return sText
        End Function
    End Class

    Public Class Code128Generator
        Inherits BarCodeGeneratorBase
        Public Property CharacterSet As Code128Charset = Code128Charset.CharsetAuto
        Friend Overrides ReadOnly Property Format As ZXing.BarcodeFormat = ZXing.BarcodeFormat.CODE_128
    End Class

    ''' <summary>GS1-128: Code 128 with FNC1 separators.</summary>
    Public Class EAN128Generator
        Inherits Code128Generator
        Public Property FNC1Substitute As String = "#"
        Public Property HumanReadableText As Boolean = True
        Friend Overrides Function PrepareText(sText As String) As String
            ' FNC1 is written as the GS character (29), which the Code 128 writer encodes as FNC1.
            Return If(FNC1Substitute = "", sText, sText.Replace(FNC1Substitute, ChrW(29)))
        End Function
    End Class

    Public Class Code39ExtendedGenerator
        Inherits BarCodeGeneratorBase
        Public Property CalcCheckSum As Boolean = True
        Public Property WideNarrowRatio As Single = 3
        Friend Overrides ReadOnly Property Format As ZXing.BarcodeFormat = ZXing.BarcodeFormat.CODE_39
    End Class

    Public Class EAN13Generator
        Inherits BarCodeGeneratorBase
        Friend Overrides ReadOnly Property Format As ZXing.BarcodeFormat = ZXing.BarcodeFormat.EAN_13
    End Class

    Public Class EAN8Generator
        Inherits BarCodeGeneratorBase
        Friend Overrides ReadOnly Property Format As ZXing.BarcodeFormat = ZXing.BarcodeFormat.EAN_8
    End Class

    Public Enum BarCodeOrientation
        Normal
        UpsideDown
        RotateLeft
        RotateRight
    End Enum
End Namespace

Namespace XtraReports.UI
    ''' <summary>A barcode of its Text in the chosen symbology (drawn by ZXing.Net).</summary>
    Public Class XRBarCode
        Inherits XRControl
        Public Property Symbology As XtraPrinting.BarCode.BarCodeGeneratorBase = New XtraPrinting.BarCode.Code128Generator
        Public Property ShowText As Boolean = True
        Public Property AutoModule As Boolean
        ''' <summary>The width of the narrowest bar, in report units.</summary>
        Public Property [Module] As Single = 2
        Public Property BarCodeOrientation As XtraPrinting.BarCode.BarCodeOrientation
        Public Property Alignment As XtraPrinting.TextAlignment

        ''' <summary>The barcode as a bitmap of the control's size (Width x Height pixels, at least 1).</summary>
        Public Function ToImage() As Image
            Dim writer As New ZXing.BarcodeWriter With {.Format = Symbology.Format}
            ' The bitmap is sized from the control's Width and Height, used directly as pixels.
            ' Module, AutoModule, Alignment, and generator settings such as CalcCheckSum,
            ' WideNarrowRatio, CharacterSet and HumanReadableText all have no effect in this stub.
            ' DevExpress uses Module for the width of the narrowest bar and honours those options.
            writer.Options = New ZXing.Common.EncodingOptions With {.Width = Math.Max(1, CInt(Width)), .Height = Math.Max(1, CInt(Height)), .PureBarcode = Not ShowText, .Margin = 0}
            If TypeOf Symbology Is XtraPrinting.BarCode.EAN128Generator Then writer.Options.Hints(ZXing.EncodeHintType.GS1_FORMAT) = True
            Dim bmp As Bitmap = writer.Write(Symbology.PrepareText(Text))
            Select Case BarCodeOrientation
                Case XtraPrinting.BarCode.BarCodeOrientation.UpsideDown : bmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Case XtraPrinting.BarCode.BarCodeOrientation.RotateLeft : bmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
                Case XtraPrinting.BarCode.BarCodeOrientation.RotateRight : bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End Select
            Return bmp
        End Function
    End Class
End Namespace
