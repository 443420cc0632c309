' Holds one stock revaluation record as public fields, with previous and new cost price per
' product and warehouse; the cls_Sync.Table attribute ties the class to the WMS_StockRevaluation
' table and marks it for syncing.
Imports CommonLibrary.CommonGlobalFunctions
Imports icsSync
Imports Newtonsoft.Json.Converters

#Region "Sync Classes"

<cls_Sync.Table("WMS_StockRevaluation", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_StockRevaluation
  Inherits cls_Sync

  Public ID As Long
  Public ProductID As Long
  Public PrevCostPrice As Double
  Public UpdatedBy As Long
  Public UpdatedDate As DateTime
  Public WarehouseID As Long
  Public SOHQty As Double
  Public NewCostPrice As Double
  Public PurchaseOrderID As Long
  Public _NeedsDistribution As Boolean

End Class


#End Region
