''' <summary>
''' Email address record linked to a referenced entity by ReferenceID and ReferenceType, with
''' attributes that tell the icsSync base which fields sync and how lookups resolve. Fields prefixed
''' with an underscore, and ID, are excluded from sync.
''' </summary>
<Serializable()> <icsSync.cls_Sync.Table("Email", IsSync:=True, SyncType:="icsSync.cls_Sync")> Public Class cls_Email : Inherits icsSync.cls_Sync
   <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EMAIL_TYPE")> Public EmailTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True, LookUpFieldName:="ReferenceType", IgnoreValidation:=True)> Public ReferenceID As Long
    <icsSync.cls_Sync.Field(Sync:=True, LookupTableName:="Param.REFERENCE_TYPE", LookupTableFieldName:="NumField1", LookupReferenceTableFieldName:="NumField2")> Public ReferenceType As ReferenceType
    <icsSync.cls_Sync.Field(Sync:=True)> Public EmailAddress As String = ""
   <icsSync.cls_Sync.Field(Sync:=True)> Public IsDefault As Integer
   <icsSync.cls_Sync.Field(Sync:=True)> Public Description As String = ""
   <icsSync.cls_Sync.Field(Sync:=False)> Public _SQL_ReferenceID As String = ""
   <icsSync.cls_Sync.Field(Sync:=False)> Public _EmailTypeCode As String = ""
   <icsSync.cls_Sync.Field(Sync:=False)> Public _IsDeleted As Boolean

   ''' <summary>
   ''' MemberwiseClone gives a shallow copy: strings and value fields are copied as values or shared
   ''' immutable references. On failure the error is reported and a new, blank instance is returned.
   ''' </summary>
   Public Function Clone(ByVal typConnection As DBStructure.clsConnectionVars) As cls_Email
      Dim typEmail As New cls_Email
      Try
         typEmail = Me.MemberwiseClone
      Catch excError As System.Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try
      Return typEmail
   End Function

End Class
