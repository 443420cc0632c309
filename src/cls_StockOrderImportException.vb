''' <summary>
''' One logged exception from importing a stock order, with the raw line and file it came from.
''' </summary>
Public Class cls_StockOrderImportException

    Public ID As Long '////Int, Primary Key, Identity Column
    Public StockOrderID As Long '////Int
    Public RawDataLine As String = "" '////NVarChar(MAX)
    Public ErrorMessage As String = "" '////NVarChar(MAX)
    Public FileName As String = "" '////NVarChar(MAX)
    Public LogWhen As Date '////DateTime
    Public ExceptionTypeID As Long '////Int
    ''' <summary>
    ''' Holds 0 or 1 for the Bit column.
    ''' </summary>
    Public IsExceptionCleared As Int32 '////Bit, Not Null

End Class
