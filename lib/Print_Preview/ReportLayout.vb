''' <summary>
''' Lays out the suite's report XML into page images. A report is a REPORT element (WIDTH and HEIGHT
''' of the page in mm, ORIENTATION, default FONT-NAME, FONT-SIZE, FONT-BOLD, FONT-UNDERLINE) holding
''' sections (HEADER, BODY, FOOTER, ...) stacked down the page, each HEIGHT mm high. A section holds
''' LABEL (text), DATA (the value of the named field of the current data row, with FORMAT), PAGENO,
''' LINE (X1 Y1 X2 Y2) and PICTURE (the named image) elements placed at X, Y (mm from the section's
''' top left), WIDTH, HEIGHT, with ALIGN, COLOR, the font attributes and WRAP-TEXT. A BODY with
''' REPEAT="TRUE" repeats its DATA for each data row every REPEAT-ROW-HEIGHT mm, going on to new pages.
''' </summary>
Friend NotInheritable Class ReportLayout
    ''' <summary>
    ''' Resolution of the page bitmaps, in dots per inch. A size in mm becomes pixels as mm / 25.4 *
    ''' 150, so an A4 page of 210 x 297 mm gives a 1240 x 1754 bitmap.
    ''' </summary>
    Private Const Dpi As Single = 150

    ''' <summary>
    ''' The class has only shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Loads one page or report; markup without a single root is read as a REPORT's content.</summary>
    Friend Shared Function LoadReport(sXML As String) As XmlElement
        ' With no resolver, the parser fetches no external DTDs or entities while loading.
        Dim xmlDoc As New XmlDocument With {.XmlResolver = Nothing}
        Try
            xmlDoc.LoadXml(sXML)
        Catch ex As XmlException
            ' Markup with several top-level elements, such as a run of bare sections, fails the
            ' first load and is read again as children of a REPORT with no attributes, so the page
            ' defaults of 210 x 297 mm apply. Markup that fails for another reason fails again
            ' here, and the exception propagates.
            xmlDoc.LoadXml("<REPORT>" & sXML & "</REPORT>")
        End Try
        Return xmlDoc.DocumentElement
    End Function

    ''' <summary>Renders laid-out pages (each one report without data) to page images.</summary>
    Friend Shared Function RenderPages(sPages As IEnumerable(Of String), hstImages As Hashtable, sWatermark As String) As List(Of Image)
        Dim lstPages As New List(Of Image)
        If sPages Is Nothing Then Return lstPages
        For Each sPage In sPages
            If String.IsNullOrWhiteSpace(sPage) Then Continue For
            ' One page string can yield several images. Passing the count so far makes PAGENO
            ' numbering carry on across pages. With Nothing as data, RenderReport makes one image
            ' per string.
            lstPages.AddRange(RenderReport(sPage, Nothing, hstImages, sWatermark, lstPages.Count))
        Next
        Return lstPages
    End Function

    ''' <summary>Renders a report over the first table of its data to page images.</summary>
    Friend Shared Function RenderReport(sReportXML As String, dtbData As DataTable, hstImages As Hashtable, sWatermark As String, Optional iFirstPageNo As Integer = 0) As List(Of Image)
        Dim xmlReport = LoadReport(sReportXML)
        Dim lstPages As New List(Of Image)
        Dim sngWidth = GetSingle(xmlReport, "WIDTH", 210), sngHeight = GetSingle(xmlReport, "HEIGHT", 297)
        ' The sides are swapped only when the page is given taller than wide, so a page already
        ' wider than tall is not turned back. For example, 210 x 297 with HORIZONTAL becomes 297 x
        ' 210.
        If UCase(Attr(xmlReport, "ORIENTATION")) = "HORIZONTAL" AndAlso sngHeight > sngWidth Then
            Dim t = sngWidth : sngWidth = sngHeight : sngHeight = t
        End If
        Dim rows As New List(Of DataRow)
        If dtbData IsNot Nothing Then rows.AddRange(dtbData.Rows.Cast(Of DataRow)())

        Dim iRow As Integer = 0
        Do
            Dim bmp As New Bitmap(CInt(sngWidth / 25.4F * Dpi), CInt(sngHeight / 25.4F * Dpi))
            bmp.SetResolution(Dpi, Dpi)
            Dim iPageNo = iFirstPageNo + lstPages.Count + 1
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.PageUnit = GraphicsUnit.Millimeter
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                ' Running top of the current section in mm. Sections stack in document order, each
                ' taking its HEIGHT, so a section with no HEIGHT takes 0 and overlaps the next
                ' one.
                Dim sngTop As Single = 0
                ' The row that non-repeated DATA shows on this page: the first row this page's
                ' repeat will draw, or the last row once all rows are used, or Nothing when there
                ' is no data.
                Dim rowFirst As DataRow = If(iRow < rows.Count, rows(iRow), If(rows.Count > 0, rows(rows.Count - 1), Nothing))
                For Each xmlSection In xmlReport.ChildNodes.OfType(Of XmlElement)()
                    Dim sngSectionHeight = GetSingle(xmlSection, "HEIGHT", 0)
                    If IsTrue(Attr(xmlSection, "REPEAT")) AndAlso rows.Count > 0 Then
                        Dim sngRowHeight = GetSingle(xmlSection, "REPEAT-ROW-HEIGHT", 5)
                        Dim sngY As Single = 0
                        ' Rows are placed while they fit inside the section. With HEIGHT 20 and a
                        ' row height of 5, rows go at 0, 5, 10 and 15, so four fit per page. The
                        ' sngY = 0 test forces at least one row per page even when a row is taller
                        ' than the section, so the outer loop always moves on. Every REPEAT
                        ' section shares iRow, so a second one carries on from where the first
                        ' stopped.
                        Do While iRow < rows.Count AndAlso (sngY + sngRowHeight <= sngSectionHeight OrElse sngY = 0)
                            DrawSection(g, xmlSection, xmlReport, sngTop + sngY, rows(iRow), hstImages, iPageNo, True)
                            sngY += sngRowHeight
                            iRow += 1
                        Loop
                        ' A second pass over the same section draws its non-DATA items once at the
                        ' section's top, with rowFirst.
                        DrawSection(g, xmlSection, xmlReport, sngTop, rowFirst, hstImages, iPageNo, False)
                    Else
                        DrawSection(g, xmlSection, xmlReport, sngTop, rowFirst, hstImages, iPageNo, False)
                    End If
                    sngTop += sngSectionHeight
                Next
                If Not String.IsNullOrEmpty(sWatermark) Then DrawWatermark(g, sWatermark, sngWidth, sngHeight)
            End Using
            lstPages.Add(bmp)
        Loop While iRow < rows.Count AndAlso HasRepeat(xmlReport)
        Return lstPages
    End Function

    Private Shared Function HasRepeat(xmlReport As XmlElement) As Boolean
        Return xmlReport.ChildNodes.OfType(Of XmlElement)().Any(Function(x) IsTrue(Attr(x, "REPEAT")))
    End Function

    ''' <summary>Draws a section's elements; bRepeatRow draws only the DATA of one repeated row.</summary>
    Private Shared Sub DrawSection(g As Graphics, xmlSection As XmlElement, xmlReport As XmlElement, sngTop As Single, row As DataRow, hstImages As Hashtable, iPageNo As Integer, bRepeatRow As Boolean)
        For Each xmlItem In xmlSection.ChildNodes.OfType(Of XmlElement)()
            Dim sName = UCase(xmlItem.Name)
            Dim bRepeatSection = IsTrue(Attr(xmlSection, "REPEAT")) AndAlso row IsNot Nothing AndAlso row.Table IsNot Nothing
            ' A repeat-row pass draws only the DATA items of a repeating section, and the ordinary
            ' pass draws everything else. With no row, DATA falls into the ordinary pass and comes
            ' out empty. REPEAT is read from the element being walked, so items in a nested group
            ' are drawn only in the ordinary pass.
            If bRepeatRow <> (sName = "DATA" AndAlso bRepeatSection) Then Continue For
            Dim sngX = GetSingle(xmlItem, "X", 0), sngY = sngTop + GetSingle(xmlItem, "Y", 0)
            Dim sngW = GetSingle(xmlItem, "WIDTH", 0), sngH = GetSingle(xmlItem, "HEIGHT", 0)
            Select Case sName
                Case "LABEL"
                    DrawText(g, xmlItem.InnerText, xmlItem, xmlReport, sngX, sngY, sngW, sngH)
                Case "DATA"
                    DrawText(g, GetFieldText(row, xmlItem.InnerText.Trim, Attr(xmlItem, "FORMAT")), xmlItem, xmlReport, sngX, sngY, sngW, sngH)
                Case "PAGENO"
                    DrawText(g, CStr(iPageNo), xmlItem, xmlReport, sngX, sngY, sngW, sngH)
                Case "LINE"
                    ' Y1 defaults to Y, and Y2 defaults to Y1, which gives a horizontal line. X1
                    ' defaults to X and X2 to X + WIDTH, so X=10, WIDTH=50, Y=5 draws from (10, 5)
                    ' to (60, 5) below the section's top.
                    Dim sngY1 = sngTop + GetSingle(xmlItem, "Y1", GetSingle(xmlItem, "Y", 0))
                    Dim sngY2 = sngTop + GetSingle(xmlItem, "Y2", sngY1 - sngTop)
                    ' THICKNESS is in mm because the page unit is mm. It defaults to 0.2 and is
                    ' never thinner than 0.1.
                    Using pen As New Pen(GetColor(Attr(xmlItem, "COLOR")), Math.Max(GetSingle(xmlItem, "THICKNESS", 0.2), 0.1F))
                        g.DrawLine(pen, GetSingle(xmlItem, "X1", sngX), sngY1, GetSingle(xmlItem, "X2", sngX + sngW), sngY2)
                    End Using
                Case "PICTURE"
                    ' The image is looked up by its name as written, then by its upper-case name.
                    ' A missing entry, or a value that is not an Image, draws nothing.
                    Dim img = If(hstImages Is Nothing, Nothing, TryCast(If(hstImages(xmlItem.InnerText.Trim), hstImages(xmlItem.InnerText.Trim.ToUpper)), Image))
                    If img IsNot Nothing Then
                        ' A missing size is taken from the image's own size: 300 pixels at 96 dpi
                        ' gives 300 / 96 * 25.4 = 79.375 mm.
                        If sngW = 0 Then sngW = img.Width / img.HorizontalResolution * 25.4F
                        If sngH = 0 Then sngH = img.Height / img.VerticalResolution * 25.4F
                        g.DrawImage(img, sngX, sngY, sngW, sngH)
                    End If
                Case Else
                    ' An unknown element that has element children is drawn as a group with the
                    ' same top, so its children keep section-relative coordinates.
                    If xmlItem.HasChildNodes AndAlso xmlItem.ChildNodes.OfType(Of XmlElement)().Any() Then
                        DrawSection(g, xmlItem, xmlReport, sngTop, row, hstImages, iPageNo, bRepeatRow)
                    End If
            End Select
        Next
    End Sub

    Private Shared Function GetFieldText(row As DataRow, sField As String, sFormat As String) As String
        ' A missing row or column gives "", which DrawText then skips.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(sField) Then Return ""
        Dim oValue = row(sField)
        If IsDBNull(oValue) Then Return ""
        If sFormat <> "" AndAlso TypeOf oValue Is IFormattable Then
            ' A FORMAT containing braces is a composite format, for example "{0:N2}". Any other
            ' FORMAT is a format string passed to ToString in the current culture. Values that are
            ' not IFormattable, such as strings, ignore FORMAT.
            If sFormat.Contains("{") Then Return String.Format(sFormat, oValue)
            Return CType(oValue, IFormattable).ToString(sFormat, Nothing)
        End If
        Return oValue.ToString
    End Function

    Private Shared Sub DrawText(g As Graphics, sText As String, xmlItem As XmlElement, xmlReport As XmlElement, sngX As Single, sngY As Single, sngW As Single, sngH As Single)
        If String.IsNullOrEmpty(sText) Then Exit Sub
        Dim fs As FontStyle = FontStyle.Regular
        ' Font attributes on the item override those on the REPORT element. COLOR and ALIGN are
        ' read from the item only.
        If IsTrue(AttrOr(xmlItem, xmlReport, "FONT-BOLD")) Then fs = fs Or FontStyle.Bold
        If IsTrue(AttrOr(xmlItem, xmlReport, "FONT-ITALIC")) Then fs = fs Or FontStyle.Italic
        If IsTrue(AttrOr(xmlItem, xmlReport, "FONT-UNDERLINE")) Then fs = fs Or FontStyle.Underline
        Dim sFont = AttrOr(xmlItem, xmlReport, "FONT-NAME")
        Dim sngSize As Single = 10
        ' A failed parse sets sngSize to 0 and not to the initial 10, so the check on the next
        ' line restores the default.
        Single.TryParse(AttrOr(xmlItem, xmlReport, "FONT-SIZE"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sngSize)
        If sngSize <= 0 Then sngSize = 10
        Using fnt As New Font(If(sFont = "", "Arial", sFont), sngSize, fs, GraphicsUnit.Point), br As New SolidBrush(GetColor(Attr(xmlItem, "COLOR"))), sf As New StringFormat
            Select Case UCase(Attr(xmlItem, "ALIGN"))
                Case "RIGHT" : sf.Alignment = StringAlignment.Far
                Case "CENTER", "CENTRE" : sf.Alignment = StringAlignment.Center
                Case Else : sf.Alignment = StringAlignment.Near
            End Select
            If Not IsTrue(Attr(xmlItem, "WRAP-TEXT")) Then sf.FormatFlags = StringFormatFlags.NoWrap
            ' Only the literal casings <br> and <BR> become line breaks.
            sText = sText.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf)
            ' Drawn in pixels: Mono's GDI+ draws nothing into a layout box given in millimetres.
            Dim state = g.Save()
            ' g.DpiX is the bitmap's resolution of 150, so one mm is 150 / 25.4 ≈ 5.906 pixels,
            ' and X = 10 mm becomes 59.06 pixels. Restoring the saved state puts the page unit
            ' back to mm for the items that follow.
            g.PageUnit = GraphicsUnit.Pixel
            Dim sngPixels As Single = g.DpiX / 25.4F
            ' With a width, text goes into a box, and a missing HEIGHT gives the box 1000 mm so
            ' nothing is clipped. With no width, text is drawn from a point with no bound.
            If sngW > 0 Then
                g.DrawString(sText, fnt, br, New RectangleF(sngX * sngPixels, sngY * sngPixels, sngW * sngPixels, If(sngH > 0, sngH, 1000) * sngPixels), sf)
            Else
                g.DrawString(sText, fnt, br, sngX * sngPixels, sngY * sngPixels, sf)
            End If
            g.Restore(state)
        End Using
    End Sub

    Private Shared Sub DrawWatermark(g As Graphics, sText As String, sngWidth As Single, sngHeight As Single)
        Dim state = g.Save()
        Using fnt As New Font("Arial", 48, FontStyle.Bold, GraphicsUnit.Point), br As New SolidBrush(Color.FromArgb(60, Color.Gray)), sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            ' The origin moves to the page centre in mm and turns -45 degrees, so the grey text at
            ' alpha 60 of 255 rises from left to right.
            g.TranslateTransform(sngWidth / 2, sngHeight / 2)
            g.RotateTransform(-45)
            g.DrawString(sText, fnt, br, 0, 0, sf)
        End Using
        g.Restore(state)
    End Sub

    Private Shared Function Attr(xmlItem As XmlElement, sName As String) As String
        For Each a As XmlAttribute In xmlItem.Attributes
            ' Names match in any case, and the first match wins. The value is trimmed, and a
            ' missing attribute gives "".
            If String.Equals(a.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return a.Value.Trim
        Next
        Return ""
    End Function

    Private Shared Function AttrOr(xmlItem As XmlElement, xmlReport As XmlElement, sName As String) As String
        Dim s = Attr(xmlItem, sName)
        Return If(s <> "", s, Attr(xmlReport, sName))
    End Function

    Private Shared Function GetSingle(xmlItem As XmlElement, sName As String, sngDefault As Single) As Single
        Dim sng As Single
        ' Parsing uses the invariant culture and does not allow thousands separators, so "12.5"
        ' reads as 12.5 in any locale, while "12,5" fails and gives the default.
        If Single.TryParse(Attr(xmlItem, sName), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sng) Then Return sng
        Return sngDefault
    End Function

    Private Shared Function IsTrue(s As String) As Boolean
        ' Only "TRUE" in any case, or "1", counts as true. Anything else, including "", is false.
        Return String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
    End Function

    Private Shared Function GetColor(sColor As String) As Color
        If sColor = "" Then Return Color.Black
        Try
            ' An unparseable colour makes FromHtml throw, which is caught here and gives black.
            Return ColorTranslator.FromHtml(sColor)
        Catch ex As Exception
            Return Color.Black
        End Try
    End Function
End Class
