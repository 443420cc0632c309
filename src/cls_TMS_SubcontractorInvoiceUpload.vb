''' <summary>
''' Holds one uploaded invoice row; UploadDateTime is set to Now when the object is created,
''' Processed and Reversed start at zero, and underscore-prefixed fields carry IDs and errors.
''' </summary>
Public Class cls_TMS_SubcontractorInvoiceUpload
    Public ID As Long
    Public SubcontractorCode As String = ""
    Public InvoiceNo As String = ""
    Public Charges As Decimal
    Public UploadDateTime As Date = Now
    Public ManifestNo As String = ""
    Public Processed As Integer = 0
    Public ConsignmentNo As String = ""
    Public Reversed As Integer = 0
    Public _SubcontractorID As Long
    Public _ConsignmentID As Long
    Public _ManifestID As Long
    Public _ImportErrors As String
End Class
