''' <summary>
''' Holds one purchase-order line as plain public fields, covering the supplier, the product, the
''' ordered and received quantities, and the processing and download dates.
''' </summary>
Public Class cls_GM_PurchaseOrder
    Public ID As Long
    Public PurchaseOrderNo As String = ""
    Public SupplierCode As String = ""
    Public SupplierName As String = ""
    Public ProductCode As String = ""
    Public ProductDescription As String = ""
    Public QtyOrdered As Double
    Public QtyReceived As Double
    Public Processed As Integer
    Public ProcessedDate As Date
    Public DownloadedDate As Date
End Class
