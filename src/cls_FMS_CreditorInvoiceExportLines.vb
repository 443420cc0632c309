''' <summary>
''' Holds three Long values for one export line; no logic is attached.
''' </summary>
Public Class cls_FMS_CreditorInvoiceExportLines

    Public ID As Long
    Public HeaderID As Long
    Public CreditorInvID As Long

End Class
