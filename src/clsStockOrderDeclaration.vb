''' <summary>
''' Declarations of the stock order's parameter codes.
''' </summary>
Public Class clsStockOrderDeclaration
    ''' <summary>
    ''' STOCK_ORDER_STATUS codes (NumField1), continuing StockOrderStatus and eStockOrderStatus.
    ''' </summary>
    Public Enum StockOrderStatus
        BatchComplete = 10
    End Enum
End Class
