' Marks table D for sync with ID excluded, while WarehouseId is synced as a plain value with no
' dependent class or GUID lookup.
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports icsSync.cls_Sync

<Serializable>
<icsSync.cls_Sync.Table("D", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_D
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public WarehouseId As Long

End Class
