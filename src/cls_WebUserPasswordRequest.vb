' Maps WebUserPasswordRequest rows onto a cls_Sync subclass; the table attribute and every field
' attribute set their sync flag to False.
Imports icsSync

<cls_Sync.Table("WebUserPasswordRequest", IsSync:=False, SyncType:="icsSync.cls_Sync")> _
Public Class cls_WebUserPasswordRequest
    Inherits cls_Sync

        <cls_Sync.Field(Sync:=False)> _
        Public ID As Long
        <cls_Sync.Field(Sync:=False)> _
        Public WebUserID As Long
		<cls_Sync.Field(Sync:=False)> _
		Public RequestID As Guid
		<cls_Sync.Field(Sync:=False)> _
		Public RequestDateTime As DateTime
	End Class
