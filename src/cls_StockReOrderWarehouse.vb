''' <summary>
''' Links a stock re-order to one warehouse. The one-argument constructor sets only WarehouseID,
''' leaving both other IDs at zero.
''' </summary>
Public Class cls_StockReOrderWarehouse

#Region " Attributes "

    Public ID As Long
    Public StockReOrderID As Long
    Public WarehouseID As Long

#End Region

#Region " Constructors "

    Public Sub New()

    End Sub

    Public Sub New(lWarehouseID As Long)
        WarehouseID = lWarehouseID
    End Sub

#End Region

End Class
