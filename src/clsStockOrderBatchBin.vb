''' <summary>
''' Declared in the DBStructure namespace beside the stock order charge helpers.
''' </summary>
Public Class clsStockOrderBatchBin

End Class
