''' <summary>
''' Plain data record for one bin-level pick against a customer order batch, linked by order, line
''' and batch IDs, holding PickQty and SOHQuantity.
''' </summary>
Public Class cls_CustomerOrderBatchBin
    Public ID As Long
    Public CustomerOrderID As Long
    Public CustomerOrderLineID As Long
    Public CustomerOrderBatchID As Long

    Public GradeID As Long
    Public ProdWHBatchBinID As Long
    Public PickQty As Double

    Public SOHQuantity As Double

    Public _BinLocationID As Long
    Public _OrigProdWHBatchBinID As Long
    Public _OrigSOHQuantity As Integer
End Class
