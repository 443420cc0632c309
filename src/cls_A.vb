' Declares a sync-enabled record for table A. ID is kept out of sync, while WarehouseId is synced
' and resolved by GUID lookup in table B through cls_B.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums

Imports ICSTransfers

<Serializable>
<icsSync.cls_Sync.Table("A", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_A
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_B", GUIDLookup:=True, GUIDLookupTable:="B")>
    Public WarehouseId As Long


End Class
