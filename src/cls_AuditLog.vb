' Plain data holder for one audit log record: public fields with no behavior, where the string
' fields start empty and AuditLogStandardMessageID starts at 0.
Imports CentralHandlerLibrary

Public Class cls_AuditLog
    Public ID As Long
    Public UserID As Long
    Public AuditTime As System.DateTime
    Public SourceEnum As EnumAuditLog_SourceName
    Public ActionEnum As EnumAuditLog_Action
    Public SourceIPAddress As String = ""
    Public SourcePCName As String = ""
    Public ReferenceCode As String = ""
    Public LangID As Long
    Public Description As String = ""
    Public AuditLogStandardMessageID As Long = 0
    Public VersionNumber As String = ""
End Class
