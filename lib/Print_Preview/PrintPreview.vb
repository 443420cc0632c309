Imports System.Drawing.Printing
Imports DevExpress.XtraPrinting

''' <summary>Which output PrintTo writes.</summary>
Public Enum EnumExportType
    ExportToPDF
    ExportToStream
End Enum

''' <summary>
''' The suite's print preview: shows, prints or exports a report laid out in the report XML (see
''' ReportLayout), either as finished pages or as a report over its data.
''' Errors while printing are kept in ErrorException; with SuppressErrors set no message is shown.
''' </summary>
Public Class PrintPreview
    ''' <summary>The last error met while printing, or Nothing.</summary>
    Public Shared Property ErrorException As Exception
    ''' <summary>When set, printing errors are only kept in ErrorException, not shown.</summary>
    Public Shared Property SuppressErrors As Boolean
    ''' <summary>When set, reports wider than the page are shrunk to fit it.</summary>
    Public Shared Property SizeToFitPage As Boolean

    ''' <summary>When set (super users), the preview lets the user change the page markup before printing.</summary>
    Public Property EditingMode As Boolean
    ''' <summary>Text printed faintly across every page, or "".</summary>
    Public Property WatermarkText As String = ""
    ''' <summary>The number of copies chosen in the last ShowPrintDialogICSForms.</summary>
    Public Property ICSFormsNumberOfCopiesToPrint As Integer = 1

    Private ReadOnly _bShowOnly As Boolean

    ''' <param name="bShowOnly">When set, the preview only shows the pages: it offers no print or export.</param>
    Public Sub New(bShowOnly As Boolean)
        _bShowOnly = bShowOnly
    End Sub

#Region "Preview"
    Public Sub PrintPreview(sPages() As String, Optional oParent As Object = Nothing, Optional hstImages As Hashtable = Nothing, Optional prnOption As PrintingOptions = Nothing)
        Try
            ShowPreview(sPages, hstImages, oParent, prnOption)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintPreview(typPrintInfo As cls_PrintingInfo_Multiple)
        Try
            ShowPreview(RenderMultiple(typPrintInfo), typPrintInfo.ParentObject_Optional, Nothing)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintPreview(sReportXML As String, dtsReport As DataSet, oParent As Object, Optional hstImages As Hashtable = Nothing, Optional prnOption As PrintingOptions = Nothing)
        Try
            ShowPreview(ReportLayout.RenderReport(sReportXML, FirstTable(dtsReport), hstImages, WatermarkText), oParent, prnOption)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintPreview(sReportXML As String, dvwReport As DataView, oParent As Object, Optional prnOption As PrintingOptions = Nothing)
        Try
            ShowPreview(ReportLayout.RenderReport(sReportXML, If(dvwReport Is Nothing, Nothing, dvwReport.ToTable()), Nothing, WatermarkText), oParent, prnOption)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub
#End Region

#Region "Printer"
    Public Sub PrintToPrinter(sPages() As String, oParent As Object, pstSettings As PrinterSettings, Optional hstImages As Hashtable = Nothing)
        Try
            Print(ReportLayout.RenderPages(sPages, hstImages, WatermarkText), pstSettings)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Prints the pages, asking for the printer first when bShowPrintDialog is set.</summary>
    Public Sub PrintToPrinter(sPages() As String, oParent As Object, hstImages As Hashtable, bShowPrintDialog As Boolean)
        Try
            Dim pstSettings As New PrinterSettings
            If bShowPrintDialog AndAlso ShowPrintDialog(pstSettings) <> DialogResult.OK Then Exit Sub
            Print(ReportLayout.RenderPages(sPages, hstImages, WatermarkText), pstSettings)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintToPrinter(typPrintInfo As cls_PrintingInfo_Multiple, pstSettings As PrinterSettings)
        Try
            Print(RenderMultiple(typPrintInfo), pstSettings)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Public Sub PrintToPrinter(sReportXML As String, dtsReport As DataSet, hstImages As Hashtable, pstSettings As PrinterSettings)
        Try
            Print(ReportLayout.RenderReport(sReportXML, FirstTable(dtsReport), hstImages, WatermarkText), pstSettings)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Lets the user pick the printer; a settings object is made when none is given.</summary>
    Public Function ShowPrintDialog(ByRef pstSettings As PrinterSettings) As DialogResult
        If pstSettings Is Nothing Then pstSettings = New PrinterSettings
        Using dlg As New PrintDialog With {.PrinterSettings = pstSettings, .UseEXDialog = True, .AllowSomePages = False}
            Return dlg.ShowDialog()
        End Using
    End Function

    ''' <summary>The print dialog for the forms printing; keeps the copies chosen in ICSFormsNumberOfCopiesToPrint.</summary>
    Public Function ShowPrintDialogICSForms(ByRef pstSettings As PrinterSettings) As DialogResult
        Dim dlgResult = ShowPrintDialog(pstSettings)
        If dlgResult = DialogResult.OK Then ICSFormsNumberOfCopiesToPrint = Math.Max(1, CInt(pstSettings.Copies))
        Return dlgResult
    End Function
#End Region

#Region "PDF"
    Public Sub PrintToPDF(sFilePathAndName As String, sPages() As String, oParent As Object, hstImages As Hashtable, Optional prnOption As PrintingOptions = Nothing)
        Try
            WritePdf(ReportLayout.RenderPages(sPages, hstImages, WatermarkText), sFilePathAndName, Nothing)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Writes the report over its data as PDF: to stmOutput when given, else to the file.</summary>
    Public Sub PrintToPDF(sReportXML As String, dtsReport As DataSet, oParent As Object, hstImages As Hashtable, sFilePathAndName As String, Optional prnOption As PrintingOptions = Nothing, Optional stmOutput As IO.Stream = Nothing)
        Try
            WritePdf(ReportLayout.RenderReport(sReportXML, FirstTable(dtsReport), hstImages, WatermarkText), sFilePathAndName, stmOutput)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Writes the pages as PDF, to the stream for ExportToStream, else to the file.</summary>
    Public Sub PrintTo(eExportType As EnumExportType, sPages() As String, oParent As Object, hstImages As Hashtable, sFilePathAndName As String, stmOutput As IO.Stream)
        Try
            WritePdf(ReportLayout.RenderPages(sPages, hstImages, WatermarkText), sFilePathAndName, If(eExportType = EnumExportType.ExportToStream, stmOutput, Nothing))
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Writes several reports as one PDF file.</summary>
    Public Sub ExportTo(typPrintInfo As cls_PrintingInfo_Multiple, sFilePathAndName As String, prnOption As PrintingOptions)
        Try
            WritePdf(RenderMultiple(typPrintInfo), sFilePathAndName, Nothing)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub
#End Region

#Region "Helpers"
    Private Shared Function FirstTable(dtsReport As DataSet) As DataTable
        If dtsReport Is Nothing OrElse dtsReport.Tables.Count = 0 Then Return Nothing
        Return dtsReport.Tables(0)
    End Function

    Private Function RenderMultiple(typPrintInfo As cls_PrintingInfo_Multiple) As List(Of Image)
        Dim lstPages As New List(Of Image)
        For Each typReport In typPrintInfo.ReportInfo
            If typReport._ReportXML = "" Then Continue For
            lstPages.AddRange(ReportLayout.RenderReport(typReport._ReportXML, FirstTable(typReport.ReportDataset), typReport.ReportImages, WatermarkText, lstPages.Count))
        Next
        Return lstPages
    End Function

    Private Shared Sub WritePdf(lstPages As List(Of Image), sFilePathAndName As String, stmOutput As IO.Stream)
        Try
            If stmOutput IsNot Nothing Then
                PageExport.WritePdf(lstPages, stmOutput)
            Else
                Dim sDir = IO.Path.GetDirectoryName(sFilePathAndName)
                If sDir <> "" AndAlso Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
                Using fs As New IO.FileStream(sFilePathAndName, IO.FileMode.Create)
                    PageExport.WritePdf(lstPages, fs)
                End Using
            End If
        Finally
            DisposePages(lstPages)
        End Try
    End Sub

    Private Sub Print(lstPages As List(Of Image), pstSettings As PrinterSettings)
        Try
            Using doc = PageExport.CreatePrintDocument(lstPages, pstSettings)
                doc.PrintController = New StandardPrintController
                doc.Print()
            End Using
        Finally
            DisposePages(lstPages)
        End Try
    End Sub

    Private Shared Sub DisposePages(lstPages As List(Of Image))
        For Each img In lstPages
            img.Dispose()
        Next
        lstPages.Clear()
    End Sub

    ''' <summary>Shows the pages (as markup, so that in EditingMode they can be changed first).</summary>
    Private Sub ShowPreview(sPages() As String, hstImages As Hashtable, oParent As Object, prnOption As PrintingOptions)
        If EditingMode AndAlso sPages IsNot Nothing Then
            Using frmEdit As New Form With {.Text = "Page markup", .Width = 900, .Height = 700}
                Dim txt As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = String.Join(vbCrLf & "<!--PAGE-->" & vbCrLf, sPages)}
                Dim btn As New Button With {.Text = "Preview", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                frmEdit.Controls.Add(txt)
                frmEdit.Controls.Add(btn)
                frmEdit.AcceptButton = Nothing
                If frmEdit.ShowDialog(TryCast(oParent, IWin32Window)) = DialogResult.OK Then
                    sPages = txt.Text.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries)
                End If
            End Using
        End If
        ShowPreview(ReportLayout.RenderPages(sPages, hstImages, WatermarkText), oParent, prnOption)
    End Sub

    Private Sub ShowPreview(lstPages As List(Of Image), oParent As Object, prnOption As PrintingOptions)
        Try
            Using doc = PageExport.CreatePrintDocument(lstPages, Nothing), dlg As New PrintPreviewDialog With {.Document = doc, .Width = 900, .Height = 1000}
                Dim tls = dlg.Controls.OfType(Of ToolStrip)().FirstOrDefault()
                If tls IsNot Nothing Then
                    ' The first button prints; a show-only preview offers no output.
                    If _bShowOnly AndAlso tls.Items.Count > 0 Then tls.Items(0).Visible = False
                    If Not _bShowOnly Then
                        Dim btnPdf As New ToolStripButton("PDF")
                        AddHandler btnPdf.Click, Sub() SavePdfFromPreview(lstPages, prnOption)
                        tls.Items.Add(btnPdf)
                    End If
                End If
                dlg.ShowDialog(TryCast(oParent, IWin32Window))
            End Using
        Finally
            DisposePages(lstPages)
        End Try
    End Sub

    ''' <summary>Saves the previewed pages as PDF, at the options' path and name unless they ask for the save dialog.</summary>
    Private Shared Sub SavePdfFromPreview(lstPages As List(Of Image), prnOption As PrintingOptions)
        Try
            Dim exp = If(prnOption Is Nothing, New ExportFileOptions, prnOption.ExportOptions)
            Dim sFile = IO.Path.Combine(exp.FilePath, If(exp.Filename = "", "Report", exp.Filename))
            If Not sFile.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then sFile &= ".pdf"
            If exp.ShowSaveAsDialogBeforeExport OrElse exp.FilePath = "" Then
                Using dlg As New SaveFileDialog With {.Filter = "PDF (*.pdf)|*.pdf", .FileName = IO.Path.GetFileName(sFile), .InitialDirectory = exp.FilePath}
                    If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
                    sFile = dlg.FileName
                End Using
            End If
            Using fs As New IO.FileStream(sFile, IO.FileMode.Create)
                PageExport.WritePdf(lstPages, fs)
            End Using
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Private Shared Sub ReportError(ex As Exception)
        ErrorException = ex
        If Not SuppressErrors Then MessageBox.Show(ex.Message, "Print", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
#End Region
End Class
