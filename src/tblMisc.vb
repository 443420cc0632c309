''' <summary>
''' Declares two records. cls_ClientPreferences is a plain per-field default, hide and mandatory
''' setting with no sync attributes. cls_SysData maps the SysData table for icsSync synchronisation,
''' describing a named object on a named form.
''' </summary>
Public Class cls_ClientPreferences
    Public ID As Long
    Public GroupNameID As Long
    ''' <summary>
    ''' FieldName and the four extended strings have no initialiser and start as Nothing, unlike
    ''' DefaultCode and DefaultDesc.
    ''' </summary>
    Public FieldName As String
    Public DefaultID As Long
    Public Hide As DBConnector.YesNoType
    Public Mandatory As DBConnector.YesNoType
    Public LastUpdated As Date
    Public DefaultCode As String = ""
    Public DefaultDesc As String = ""

#Region "Extended by Variables"
    Public _Description As String
    Public _GroupNameCode As String
    Public _GroupNameDesc As String
    Public _Notes As String
#End Region


End Class

<icsSync.cls_Sync.Table("SysData", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SysData
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public FormName As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ObjectName As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Description As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUserID As Long
    ''' <summary>
    ''' IsModified has no default given, unlike the same field in cls_PrintingFormat and
    ''' cls_SQLStatements, which start at No.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsModified As DBConnector.YesNoType

End Class
