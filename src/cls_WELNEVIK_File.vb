' Holds an export file's invoice headers and consignment detail lines, together with its export
' filename and a text buffer. The constructor creates the buffer and both arrays empty, so callers
' can append without checking for Nothing.
Imports System.Text


Public Class cls_WELNEVIK_File
    Public Header() As cls_WELNEVIK_Header
    Public Detail() As cls_WELNEVIK_Detail
    Public Filename_ForExport As String = ""
    Public FileContent As StringBuilder

    Public Sub New()
        Me.FileContent = New StringBuilder
        ReDim Me.Header(-1)
        ReDim Me.Detail(-1)

    End Sub
End Class


Public Class cls_WELNEVIK_Header
    Public InvoiceNo As String = ""
    Public InvoiceDate As Date
    Public Currency As String = ""
    Public TotalNetAmount As Decimal
    Public TotalTaxAmount As Decimal
    Public TotalGrossAmount As Decimal
    Public _InvoiceID As Long

End Class

Public Class cls_WELNEVIK_Detail
    Public ConsignmentNo As String = ""
    Public NetAmount As Decimal
    Public TaxAmount As Decimal
    Public GrossAmount As Decimal
    Public _InvoiceID As Long

End Class
