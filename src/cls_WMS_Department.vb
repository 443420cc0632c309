' Holds one WMS_Department row as public fields. The cls_Sync attributes mark which fields the
' icsSync base treats as synchronised.
Option Strict On
Imports icsSync

<cls_Sync.Table("WMS_Department", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_Department
    Inherits icsSync.cls_Sync
    ''' <summary>
    ''' ID alone is marked Sync False; it stays 0 until the object is loaded from the table.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long = Nothing

    <cls_Sync.Field(Sync:=True)>
    Public Code As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    ''' <summary>
    ''' This parent link, like EnteredByID and LastUserID to User rows, is flagged for a GUID lookup
    ''' against the named table.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Department", GUIDLookup:=True, GUIDLookupTable:="WMS_Department")>
    Public ParentDepartmentID As Long = Nothing

    <cls_Sync.Field(Sync:=True)>
    Public CanContainProductFlag As Integer = Nothing

    <cls_Sync.Field(Sync:=True)>
    Public DateCreated As Date = Nothing

    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date = Nothing

    <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public EnteredByID As Long = Nothing

    <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUserID As Long = Nothing

    ''' <summary>
    ''' New objects default to active.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

End Class
