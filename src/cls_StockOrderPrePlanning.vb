Imports ICS_Enums

''' <summary>
''' Links a stock order line to a bin location with a quantity.
''' </summary>
Public Class cls_StockOrderPrePlanning

    Public ID As Long '////Int, Primary Key, Identity Column
    Public StockOrderLineID As Long '////Int
    Public BinLocationID As Long '////Int
    Public Qty As Double '////Float

End Class
