''' <summary>
''' Maps a SysMessage row for the icsSync framework. ID is marked Sync:=False while the other fields
''' sync, and UserID is flagged for GUID lookup against the User table.
''' </summary>
<icsSync.cls_Sync.Table("SysMessage", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SysMessage
    Inherits icsSync.cls_Sync

#Region "Fields"
    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Name As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public Description As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UserID As Long

#End Region


End Class
