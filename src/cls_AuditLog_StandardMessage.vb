' Holds one AuditLog_StandardMessage row as public fields, filled and saved by the shared routines
' in clsAuditLog_StandardMessage.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class cls_AuditLog_StandardMessage
	Public ID As Long
	Public SourceEnum As Integer
	Public ActionEnum As Integer
	Public OldValue As String = ""
	Public NewValue As String = ""
	Public DefaultDescription As String = ""
	Public Description As String = ""
	Public LastUpdated As Date
	Public LastUpdatedUserID As Long = Nothing
End Class
