' Declares a sync-enabled record for table B. ID is not synced, while WarehouseId is synced and
' resolved by GUID lookup in table C through cls_C.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums

Imports ICSTransfers

<Serializable>
<icsSync.cls_Sync.Table("B", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_B
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_C", GUIDLookup:=True, GUIDLookupTable:="C")>
    Public WarehouseId As Long

End Class
