''' <summary>
''' Plain holder for one stock valuation's IDs and timestamps, with no methods or validation.
''' </summary>
Public Class cls_WMS_StockValuation
    Public ID As Int64
    Public ValuationDate As DateTime
    Public WarehouseID As Int64
    Public Lastupdated As DateTime
    Public UpdatedByID As Int64
    Public PrincipalID As Int64
    Public StocktakeID As Int64
End Class
