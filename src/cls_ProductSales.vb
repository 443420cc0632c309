''' <summary>
''' A product's sales totals, as clsProductSales.GetProductSalesToDate sums them.
''' </summary>
Public Class cls_ProductSales
    Public TotalSalesQty As Double
    Public TotalSalesPrice As Double
End Class
