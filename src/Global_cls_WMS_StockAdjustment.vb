' Two record classes map the WMS_StockAdjustment header table and its WMS_StockAdjustmentLine rows
' onto public fields, and both inherit cls_Sync. Each Table attribute sets IsSync, and each Field
' attribute sets Sync to include or exclude a column. Each line points back to its header through
' StockAdjustmentID and to one stock transaction through StockTransactionID.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports icsSync
Imports icsSync.cls_Sync
Imports ICS_Security


#Region " cls_WMS_StockAdjustment "
<Table("WMS_StockAdjustment", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_StockAdjustment
    Inherits cls_Sync
    ''' <summary>
    ''' ID is the only field marked Sync:=False. Columns that reference other tables, such as the
    ''' warehouse, user, principal and product IDs, carry a DependantClass and a GUIDLookupTable.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True)> Public AdjustmentNo As String = ""
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")> Public WarehouseID As Long
    <Field(Sync:=True)> Public AdjustmentDate As Date
    <Field(Sync:=True)> Public DateCreated As Date
    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")> Public PrincipalID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
    <Field(Sync:=True)> Public ActualAdjustmentDate As Date

End Class
#End Region

#Region " cls_WMS_StockAdjustmentLine "
<Table("WMS_StockAdjustmentLine", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_StockAdjustmentLine
    Inherits cls_Sync
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_StockAdjustment", GUIDLookup:=True, GUIDLookupTable:="WMS_StockAdjustment")> Public StockAdjustmentID As Long
    ''' <summary>
    ''' ProductCost is a Double, and the line-saving code writes it into SQL in round-trip "R"
    ''' format.
    ''' </summary>
    <Field(Sync:=True)> Public ProductCost As Double
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_StockTransaction", GUIDLookup:=True, GUIDLookupTable:="WMS_StockTransaction")> Public StockTransactionID As Long

End Class
#End Region
