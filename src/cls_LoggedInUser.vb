''' <summary>
''' Plain record of one user session: the user, client IP and machine, SQL session ID and times.
''' </summary>
Public Class cls_LoggedInUser
    Public ID As Long
    Public UserID As Long
    Public IPAddress As String = ""
    Public MachineName As String = ""
    Public SQLSessionID As Long
    Public LoginTime As Date
    Public CreatedTime As Date
    Public VersionNumber As String = ""
End Class
