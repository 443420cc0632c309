''' <summary>
''' Financial status of a stock order.
''' </summary>
Public Enum eStockOrderFinStatus
    Entered = 1
    Priced = 2
    Processed = 3
    Cancelled = 4
End Enum
