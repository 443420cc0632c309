' Marks table C for sync with ID excluded. WarehouseId is looked up by GUID in table A through
' cls_A with validation ignored, which closes the chain A to B to C to A. UserId is looked up in
' table D.
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports icsSync.cls_Sync

<Serializable>
<icsSync.cls_Sync.Table("C", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_C
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_A", GUIDLookup:=True, GUIDLookupTable:="A", IgnoreValidation:=True)>
    Public WarehouseId As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_D", GUIDLookup:=True, GUIDLookupTable:="D")>
    Public UserId As Long

End Class
