''' <summary>
''' Holds one WMS_ReceiptTransaction row as public fields, filled by Populate_WMS_ReceiptTransaction
''' and written by the GetSQL_ builders.
''' </summary>
Public Class cls_WMS_ReceiptTransaction
    'Table:.............................................................................[WMS_ReceiptTransaction]
    Public ID As Long
    Public ReceiptID As Long
    Public DocumentDate As Date
    Public TransactionDate As Date
    Public TransactionQty As Double
    Public TransactionType As StockTransType

End Class
