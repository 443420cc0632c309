''' <summary>
''' Holds one generated reorder line, with a field for each column of the StockReOrderLine table
''' that clsStockReOrderLine reads and writes. OrderQty and CostPrice are Decimal, while the stock
''' quantities are Double, and Populate casts each column to these types.
''' </summary>
Public Class cls_StockReOrderLine

    Public ID As Long
    Public StockReOrderID As Long
    Public ProductID As Long
    Public ProductUOMID As Long
    Public OrderQty As Decimal
    Public SupplierID As Long
    Public CostPrice As Decimal
    Public PurchaseUOMID As Long
    Public WarehouseID As Long
    Public ManuallyAddedLine As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public StorageUOMID As Long
    Public SOHQty As Double
    Public InTransitQty As Double
    Public CommittedQty As Double
    Public OnOrderQty As Double
    Public MinStockLevel As Double
    Public MaxStockLevel As Double
    Public CalcReorder As Double
    Public StorageConversion As Double
    Public StorageQty As Double

    Public SourceSOHQty As Double
    Public SourceAvailQty As Double
    Public OrdersOnTheWay As Double
    Public WIPQty As Double

End Class
