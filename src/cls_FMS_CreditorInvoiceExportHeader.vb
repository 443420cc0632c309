''' <summary>
''' Holds one export header row's values for the reader and SQL builders.
''' </summary>
Public Class cls_FMS_CreditorInvoiceExportHeader
    Public ID As Long
    Public Export_Number As String = ""
    Public Invoice_Type As Long
    Public Export_TypeID As Long
    Public CreatedDate As Date
    Public CreatedByID As Long

End Class
