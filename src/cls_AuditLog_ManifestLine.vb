' Holds one manifest-line audit entry: user, time, source and action enums, description, and
' linked standard message and trigger queue IDs.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class cls_AuditLog_ManifestLine
    Public ID As Long
    Public UserID As Long
    Public AuditTime As Date
    Public SourceEnum As EnumAuditLog_SourceName
    Public ActionEnum As EnumAuditLog_Action
    Public Description As String=""
    Public AuditLogStandardMessageID As Long
    Public TriggerQueueID As Long
End Class
