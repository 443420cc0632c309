''' <summary>
''' How a sales order is being entered.
''' </summary>
Public Enum eSalesOrderProcessMode
    Quote = 1
    CopyOrder = 2
    MakeOrder = 3
End Enum
