''' <summary>
''' Maps a SystemNotes row for the icsSync framework. The field attributes mark which columns sync:
''' ID and _ReferenceDesc are excluded. The user and status fields carry GUID lookups against the
''' User and PARAM tables with their dependant classes. TypeID adds lookup table and column
''' settings, and ReferenceID names TypeID as its lookup field and skips validation. Clone returns a
''' MemberwiseClone, a shallow copy in which this class's fields are values or strings. If cloning
''' throws, the error is reported and a fresh empty note is returned instead.
''' </summary>
<icsSync.cls_Sync.Table("SystemNotes", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SystemNotes
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM",
     DependantClass:="Param.SYSTEM_NOTES_TYPE",
     LookupTableName:="Param.SYSTEM_NOTES_TYPE",
     LookupTableFieldName:="ID",
     LookupReferenceTableFieldName:="NumField2")> Public TypeID As Long

    <icsSync.cls_Sync.Field(Sync:=True, LookUpFieldName:="TypeID", IgnoreValidation:=True)> Public ReferenceID As Long


    <icsSync.cls_Sync.Field(Sync:=True)> Public EnteredDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public RequiredDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public CompletedDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public ItemDesc As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ItemDetail As String = ""

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UserID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SYSTEM_NOTES_STATUS")> Public StatusID As Long

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUpdatedByUserID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date

    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef1 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef2 As String = ""

    <icsSync.cls_Sync.Field(Sync:=False)> Public _ReferenceDesc As String = ""

    Function Clone(typConnection As clsConnectionVars) As cls_SystemNotes

        Dim oSystemNote As New cls_SystemNotes
        Try

            oSystemNote = DirectCast(Me.MemberwiseClone(), cls_SystemNotes)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return oSystemNote

    End Function

End Class
