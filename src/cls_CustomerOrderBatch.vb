''' <summary>
''' Plain data record for one serial or batch allocation on a customer order line, linked by order,
''' line and product IDs, with ordered, shipped and back-order quantities and an array of bin-level
''' lines.
''' </summary>
Public Class cls_CustomerOrderBatch
    Public ID As Long
    Public ProductID As Long
    Public SerialBatchID As Long
    Public SerialBatch As String = ""
    Public QtyOrdered As Double
    Public QtyShipped As Double
    Public BackOrderQty As Long
    Public UseByDate As Date
    Public GradeID As Long
    Public MfgDate As Date
    Public CustomerOrderLineID As Long
    Public CustomerOrderID As Long
    Public SOHQuantity As Double
    Public BatchBinLines() As cls_CustomerOrderBatchBin

    Public _OrigQty As Long
    Public _OrigQtyShipped As Long
    Public _OrigSerialBatch As String = ""
End Class
