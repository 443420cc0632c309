''' <summary>
''' Maps the PrintingFormat table for icsSync synchronisation: a report's name, layout, SQL
''' statement and change flags. It also holds an image lookup and an auto ID SQL text, both flagged
''' Sync:=False.
''' </summary>
<icsSync.cls_Sync.Table("PrintingFormat", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_PrintingFormat
    Inherits icsSync.cls_Sync
    ''' <summary>
    ''' ID carries no Field attribute, unlike every other member of this class.
    ''' </summary>
    Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Name As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Report As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public SQL_Statement As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public UserID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsModified As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DoNotRelease As DBConnector.YesNoType = DBConnector.YesNoType.No

#Region "Extended By Variables"
    '
    ' Lists with the images assigned to this printing report
    ' Key = ImageName
    ' Value = ImageID
    '
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _ImageNames As New Hashtable

    '
    '   SQL Statement return the AutoID for table: PrintingFormat
    '
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _SQL_AutoID As String = ""

#End Region
End Class
