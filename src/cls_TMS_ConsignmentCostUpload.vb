''' <summary>
''' Holds one uploaded cost row by subcontractor code, invoice number and consignment number;
''' underscore-prefixed fields carry related IDs and import error text.
''' </summary>
Public Class cls_TMS_ConsignmentCostUpload
    Public ID As Long
    Public SubcontractorCode As String = ""
    Public InvoiceNo As String = ""
    Public Charges As Double
    Public UploadDateTime As Date
    Public ConsignmentNo As String = ""
    Public Reversed As Integer
    Public _SubcontractorID As Long
    Public _ConsignmentID As Long
    Public _ImportErrors As String
End Class
