''' <summary>
''' Stock order date fields numbered from 1: DateWanted is 1, ETADate 2, ReceiptDate 3 and OrderDate
''' 4.
''' </summary>
Public Enum EnumStockOrderDateNames
    DateWanted = 1
    ETADate
    ReceiptDate
    OrderDate
End Enum
