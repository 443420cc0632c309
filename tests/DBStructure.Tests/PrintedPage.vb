Imports System.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' Reads a printout back: the page images of a PDF that lib/Print_Preview wrote (one image a page),
''' and whether a page carries ink in a box given in millimetres from its top left, where a layout
''' puts a document's value.
''' </summary>
Public Module PrintedPage

    ''' <summary>The page images of a PDF file, one a page.</summary>
    Public Function PdfPages(sFile As String) As List(Of Bitmap)
        Dim lstPages As New List(Of Bitmap)
        Using pdf As PdfDocument = PdfReader.Open(sFile, PdfDocumentOpenMode.Import)
            For Each page As PdfPage In pdf.Pages
                Dim dctObjects = page.Resources.Elements.GetDictionary("/XObject")
                If dctObjects Is Nothing Then Continue For
                For Each sKey In dctObjects.Elements.Keys
                    Dim dctImage = TryCast(CType(dctObjects.Elements(sKey), PdfSharp.Pdf.Advanced.PdfReference).Value, PdfDictionary)
                    If dctImage Is Nothing OrElse dctImage.Elements.GetName("/Subtype") <> "/Image" Then Continue For
                    lstPages.Add(ToBitmap(dctImage))
                    Exit For
                Next
            Next
        End Using
        Return lstPages
    End Function

    ''' <summary>An 8-bit RGB or grey image stream as a bitmap.</summary>
    Private Function ToBitmap(dctImage As PdfDictionary) As Bitmap
        Dim iWidth = dctImage.Elements.GetInteger("/Width"), iHeight = dctImage.Elements.GetInteger("/Height")
        Dim bytPixels() As Byte = dctImage.Stream.UnfilteredValue
        Dim iChannels = bytPixels.Length \ (iWidth * iHeight)
        Dim bmp As New Bitmap(iWidth, iHeight)
        For y = 0 To iHeight - 1
            For x = 0 To iWidth - 1
                Dim i = (y * iWidth + x) * iChannels
                bmp.SetPixel(x, y, If(iChannels >= 3, Color.FromArgb(bytPixels(i), bytPixels(i + 1), bytPixels(i + 2)), Color.FromArgb(bytPixels(i), bytPixels(i), bytPixels(i))))
            Next
        Next
        Return bmp
    End Function

    ''' <summary>True when a dark pixel lies in the box (millimetres from the top left of a page of iPageWidth mm).</summary>
    Public Function HasInk(bmpPage As Bitmap, sngX As Single, sngY As Single, sngWidth As Single, sngHeight As Single, Optional sngPageWidth As Single = 210) As Boolean
        Dim sngPixels As Single = bmpPage.Width / sngPageWidth
        For y = CInt(sngY * sngPixels) To Math.Min(bmpPage.Height - 1, CInt((sngY + sngHeight) * sngPixels))
            For x = CInt(sngX * sngPixels) To Math.Min(bmpPage.Width - 1, CInt((sngX + sngWidth) * sngPixels))
                If bmpPage.GetPixel(x, y).GetBrightness() < 0.5 Then Return True
            Next
        Next
        Return False
    End Function

End Module
