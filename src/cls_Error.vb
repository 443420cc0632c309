''' <summary>
''' Maps an ErrorLog row for icsSync synchronisation: the user who logged it, when, the message and
''' its source.
''' </summary>
<icsSync.cls_Sync.Table("ErrorLog", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Error

    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User")>
    Public UserID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LogWhen As Date

    ''' <summary>
    ''' DBFieldName stores this under the column name Error while the member is called ErrorMsg.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DBFieldName:="Error")>
    Public ErrorMsg As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Source As String = ""


#Region "Extended Variables"
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _UserName As String = ""
#End Region

End Class
