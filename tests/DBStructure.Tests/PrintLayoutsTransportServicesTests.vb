Imports System.Drawing

''' <summary>
''' The transport, services and shared printouts on the print layouts db/schema.sql ships: each printout, run from its
''' public call on a fresh database, gives pages that carry the document's own values where the shipped layout puts them.
''' </summary>
Public Class PrintLayoutsTransportServicesTests

    ''' <summary>The pages of a preview's markup (pages split as the preview splits them), laid out by lib/Print_Preview.</summary>
    Friend Shared Function PreviewPages(sMarkup As String) As List(Of Bitmap)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "PrintLayouts-" & Guid.NewGuid().ToString("N") & ".pdf")
        Print_Preview.PrintPreview.ErrorException = Nothing
        Dim prvPages As New Print_Preview.PrintPreview(False)
        prvPages.PrintToPDF(sFile, sMarkup.Split(New String() {"<!--PAGE-->"}, StringSplitOptions.RemoveEmptyEntries), Nothing, New Hashtable)
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Dim lstPages As List(Of Bitmap) = PrintedPage.PdfPages(sFile)
        File.Delete(sFile)
        Return lstPages
    End Function

End Class
