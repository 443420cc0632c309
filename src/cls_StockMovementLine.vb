''' <summary>
''' Holds one product line of a stock movement with its quantities and cost. Its batch detail list
''' is created with each instance.
''' </summary>
Public Class cls_StockMovementLine

    Public ID As Long
    Public ProductID As Long
    Public UOMID As Long
    Public TransferQty As Double
    Public SOHQuantity As Double
    Public StockMovementID As Long
    Public ToProductID As Long
    Public ProductCost As Double

    Public BatchDetailLines As New List(Of cls_StockMovementBatchDetail)


    Public _TraceabilityID As Double
    Public _ProductCode As String = ""

End Class
