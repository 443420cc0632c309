' Maps one SalesForecastOffset row, an offset quantity per period, product and warehouse, with
' table sync and every field's sync turned off.
Imports icsSync
<cls_Sync.Table("SalesForecastOffset", IsSync:=False, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_SalesForecastOffset
    Inherits cls_Sync
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=False)> Public PeriodID As Long
    <cls_Sync.Field(Sync:=False)> Public ProductID As Long
    <cls_Sync.Field(Sync:=False)> Public WarehouseID As Long
    <cls_Sync.Field(Sync:=False)> Public ForecastOffsetQty As Long
End Class
