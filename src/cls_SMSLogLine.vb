''' <summary>
''' Data holder for one SMSLogLine row, filled by Populate_SMSLogLine and written by the SQL
''' builders.
''' </summary>
Public Class cls_SMSLogLine
    Public ID As Long
    Public SMSLogID As Long
    Public TelephoneNo As String = ""
    Public StatusID As Long
    Public LastUserID As Long
    Public LastUpdated As Date
    Public ExternalMessageID As String = ""
    Public ErrorMessage As String = ""
    Public AttemptNumber As Integer
End Class
