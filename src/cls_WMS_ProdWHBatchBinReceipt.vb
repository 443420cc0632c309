''' <summary>
''' Holds one WMS_ProdWHBatchBinReceipt row as public fields. NegativeReceiptFlag starts as No,
''' which decides whether the receipt lookup matches ReceiptDate.
''' </summary>
Public Class cls_WMS_ProdWHBatchBinReceipt
    'Table:........................................................................[WMS_ProdWHBatchBinReceipt]
    Public ID As Long
    Public ReferenceTypeID As Long
    Public ReferenceID As Long
    Public ReceiptDate As Date
    Public SOHQty As Double
    Public ProdWHBatchBinID As Long
    Public NegativeReceiptFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public ReferenceDetailLineID As Long


End Class
