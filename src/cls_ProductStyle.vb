' Describes one ProductStyle row for icsSync.cls_Sync: the class attribute marks the table for
' syncing, and each field attribute says whether that field is synced. Only ID is excluded, and
' both user IDs carry a GUID lookup against the User table.
Imports ICS_Security

<icsSync.cls_Sync.Table("ProductStyle", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_ProductStyle
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Code As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public Description As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(Sync:=True)> Public DateCreated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUserID As Long
End Class
