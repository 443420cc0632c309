' Exercises the preview object that print jobs hand their markup to, judging its output by
' counting page objects in the PDF it writes. Each PDF test switches on SuppressErrors and clears
' the shared ErrorException first, so a failure is recorded there rather than shown, and a fault
' left by an earlier test can't pass for a new one. The wrapping test calls the text splitter
' directly on a DevExpress printing graph measured in millimetres.
Imports System.Drawing
Imports System.Collections
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The print preview the print jobs hand their pages to (clsPrinting.PrintPreviewObject): laid-out
''' pages and reports over data are written as PDF, a repeating body runs on to new pages, and a
''' failure is kept in ErrorException without a box.
''' </summary>
Public Class PrintPreviewTests

    ''' <summary>
    ''' The file is read as code page 28591 (ISO-8859-1), where each byte maps to one character, so
    ''' binary streams don't break the read. The lookahead rules out the /Pages tree node and longer
    ''' names, which leaves one match per page object.
    ''' </summary>
    Private Shared Function PdfPageCount(sFile As String) As Integer
        Return Regex.Matches(File.ReadAllText(sFile, System.Text.Encoding.GetEncoding(28591)), "/Type\s*/Page(?![s\w])").Count
    End Function

    Private Shared Function TempPdf() As String
        Return Path.Combine(Path.GetTempPath(), "PrintPreviewTests-" & Guid.NewGuid().ToString("N") & ".pdf")
    End Function

    <Fact>
    Public Sub PagesArePrintedToPdfOnePageEach()
        Dim sFile = TempPdf()
        Dim sPages() As String = {
            "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LABEL X=""10"" Y=""5"" WIDTH=""100"" HEIGHT=""6"">Stock Transfer</LABEL><PAGENO X=""180"" Y=""5"" WIDTH=""20"" HEIGHT=""6""/></HEADER></REPORT>",
            "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LINE X1=""10"" Y1=""10"" X2=""200"" Y2=""10"" COLOR=""Black""/></HEADER></REPORT>"}
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing

        ' Two markup strings go in, so two PDF pages are expected.
        clsPrinting.PrintPreviewObject.PrintToPDF(sFile, sPages, Nothing, New Hashtable)

        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal(2, PdfPageCount(sFile))
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub RepeatingBodyRunsOnToANewPage()
        Dim sFile = TempPdf()
        Dim dts As New DataSet
        Dim tbl = dts.Tables.Add("Table")
        tbl.Columns.Add("Code", GetType(String))
        For i = 1 To 12
            tbl.Rows.Add("P" & i)
        Next
        ' 50 mm of body at 10 mm a row holds 5 rows a page, so 12 rows take 3 pages.
        Dim sReport = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LABEL X=""10"" Y=""5"" WIDTH=""50"" HEIGHT=""6"">Code</LABEL></HEADER>" &
                      "<BODY HEIGHT=""50"" REPEAT=""TRUE"" REPEAT-ROW-HEIGHT=""10""><DATA X=""10"" WIDTH=""50"" HEIGHT=""6"">Code</DATA></BODY><FOOTER HEIGHT=""10""/></REPORT>"
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing

        ' This overload takes the report markup and the data set first and the file name last, the
        ' reverse of the page overload.
        clsPrinting.PrintPreviewObject.PrintToPDF(sReport, dts, Nothing, New Hashtable, sFile)

        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal(3, PdfPageCount(sFile))
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub FailureIsKeptWithoutABox()
        Print_Preview.PrintPreview.SuppressErrors = True
        Print_Preview.PrintPreview.ErrorException = Nothing

        ' An empty file name with a bare report must fail, and the failure lands in ErrorException
        ' instead of a message box.
        clsPrinting.PrintPreviewObject.PrintToPDF("", {"<REPORT/>"}, Nothing, Nothing)

        Assert.NotNull(Print_Preview.PrintPreview.ErrorException)
        ' Cleared again so the shared field is empty for whatever runs next.
        Print_Preview.PrintPreview.ErrorException = Nothing
    End Sub

    <Fact>
    Public Sub WrapTextKeepsEveryCharacterAcrossChunks()
        Dim sText = String.Join(" ", Enumerable.Repeat("The quick brown fox jumps over the lazy dog.", 40))
        Dim grpGraph = (New DevExpress.XtraPrinting.PrintingSystem).Graph
        grpGraph.PageUnit = GraphicsUnit.Millimeter
        Dim iStart = 0
        Dim sJoined As New System.Text.StringBuilder
        Dim iChunks = 0
        Using fnt As New Font("Arial", 10)
            Do While iStart < sText.Length
                Dim szf As SizeF, iFitted As Integer
                ' Each call returns the text that fits 80 by 20 mm and sets iFitted to the number
                ' of characters of the remainder it consumed, so advancing by iFitted walks the
                ' whole text.
                Dim sChunk = Print_Preview.PrintPreview_CommonFunction.GetWrapText(szf, sText.Substring(iStart), 80, 20, grpGraph, fnt, iFitted)
                Assert.True(iFitted > 0)
                ' The half-millimetre over the 20 mm limit allows for rounding in the measured
                ' height.
                Assert.True(szf.Height <= 20.5)
                sJoined.Append(sChunk)
                iStart += iFitted
                iChunks += 1
            Loop
        End Using
        Assert.True(iChunks > 1)
        ' Joined together, the chunks must rebuild the text exactly, so no space or character is
        ' lost at a break.
        Assert.Equal(sText, sJoined.ToString)
    End Sub
End Class
