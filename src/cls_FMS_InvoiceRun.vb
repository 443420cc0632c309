' Plain invoice-run record: number, type, dates, user and invoiced flag, with no sync attributes.
Imports DBConnector

Public Class cls_FMS_InvoiceRun
    Public ID As Long
    Public RunNo As String = ""
    Public RunTypeID As Long
    Public RunDate As Date
    Public FromDate As Date
    Public UpToDate As Date
    Public UserID As Long
    Public Invoiced As YesNoType = YesNoType.No
End Class
