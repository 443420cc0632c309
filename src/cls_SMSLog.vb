''' <summary>
''' Plain data holder for one SMS log header; SMSLogLines starts as an empty list, so lines can be
''' added without a null check.
''' </summary>
Public Class cls_SMSLog
    Public ID As Long
    Public DocumentTypeID As Long
    Public DocumentID As Long
    Public DocumentNo As String = ""
    Public StatusID As Long
    Public LastUpdated As Date
    Public LastUserID As Long
    Public CreateByID As Long
    Public CreateDate As Date
    Public Message As String = ""
    Public ErrorMessage As String = ""
    Public DocumentID_2 As Long = 0
    Public _SMSSetupID As Long
    Public SMSLogLines As New List(Of cls_SMSLogLine) From {}
End Class
