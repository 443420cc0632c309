Imports DBConnector

''' <summary>
''' Stock of one serial or batch in one bin. Nullable columns are held in value types, so a null
''' reads as 0 or as a year-1 date.
''' </summary>
Public Class cls_WMS_ProdWHBatchBin

    Public ID As Long '////Int, Primary Key, Identity Column
    Public PrincipalID As Long '////Int
    Public ProductID As Long '////Int
    Public WarehouseID As Long '////Int
    Public BinLocationID As Long '////Int
    Public Serial_Batch As String = "" '////NVarChar(50)
    Public GradeID As Long '////Int, Nullable
    Public SOHQty As Double '////Float, Nullable
    Public ReservedQty As Double '////Float, Nullable
    Public LastMovement As Date '////DateTime, Nullable
    Public LastStocktake As Date '////DateTime, Nullable
    Public UseByDate As Date '////DateTime, Nullable
    Public MfgDate As Date '////DateTime, Nullable
    ''' <summary>
    ''' Active is an Int32 here for a TinyInt column.
    ''' </summary>
    Public Active As Int32 '////TinyInt, Nullable
    Public InStockTake As YesNoType '////Int, Nullable
    Public LastReceiptDate As Date '////DateTime, Nullable

End Class
