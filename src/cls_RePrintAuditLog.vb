''' <summary>
''' Holds one reprint audit entry: what was printed, why, by and for whom, when, and how often.
''' </summary>
Public Class cls_RePrintAuditLog

#Region "Declarations"

    Public ID As Long
    Public ReportItem As Integer
    Public ReferenceID As Long
    Public ReprintReasonID As Long
    Public ManualReason As String = ""
    Public UserID As Long
    Public AuthorisationUserID As Long
    Public PrintWhen As Date
    Public PrintCount As Integer

#End Region

#Region "Public Properties"
    Public _DocumentNo As String

#End Region

End Class
