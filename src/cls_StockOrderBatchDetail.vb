Imports DBConnector

''' <summary>
''' Batch detail of a stock order line, holding ordered, received and confirmed quantities next to
''' their SOH counterparts. Underscored members are not columns.
''' </summary>
Public Class cls_StockOrderBatchDetail

    Public ID As Long '////Int, Primary Key, Identity Column
    Public StockOrderID As Long '////Int
    Public StockOrderLineID As Long '////Int
    Public QtyOrdered As Double '////Float
    Public SOHQtyOrdered As Double '////Float
    Public QtyReceived As Double '////Float
    Public SOHQtyReceived As Double '////Float
    Public SerialBatch As String = "" '////NVarChar(50)
    Public UseByDate As Date '////DateTime
    Public MfgDate As Date '////DateTime
    Public GradeID As Long '////Int
    Public BinLocationID As Long '////Int
    Public QtyBackOrder As Double '////Float
    Public QtyConfirmed As Double '////Float
    Public SOHQtyConfirmed As Double '////Float
    Public UnitCost As Double '////Float
    Public Notes As String = "" '////NVarChar(500)
    Public ScannedFlag As YesNoType = YesNoType.No '////Int
    Public PDAQtyReceived As Double '////Float
    Public PackageID As Long '////Int
    Public IncludeSlipSheet As YesNoType = YesNoType.No '////Int

    Public _OrigQtyReceived As Decimal
    ''' <summary>
    ''' Of this same type; Nothing until assigned.
    ''' </summary>
    Public _OrigBatchLine As cls_StockOrderBatchDetail
    Public _PackageNumberID As Long

End Class
