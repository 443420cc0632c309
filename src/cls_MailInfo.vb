' Holds the settings and content for one outgoing mail message: server address and port (25 unless
' set), SSL and credentials, addresses, subject, body (HTML unless set) and attachments.
Imports System.Net.Mail

Public Class cls_MailInfo

    Public ServerIPAddress As String = ""
    Public EnableSSL As Boolean
    Public SMTPServerPortNo As Integer = 25
    Public Username As String = ""
    Public Password As String = ""
    Public Sender As String = ""
    Public Receiver As String = ""
    Public CC As String = ""
    Public BCC As String = ""
    Public Subject As String = ""
    Public Body As String = ""
    Public IsHTML As Boolean = True
    Public UseDefaultAuthentication As Boolean = False
    Public Attachment As List(Of Attachment) = New List(Of Attachment)


End Class
