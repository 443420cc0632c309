Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Sends e-mail through the SMTP server it names (SMTPServer and Port, with Credentials and
''' EnableSSL when the server asks for them; a server named as host:port is reached on that port).
''' SendMail answers False on failure and keeps the reason in ErrorException.
''' </summary>
Public Class clsMail
    Implements IDisposable

    Public SMTPServer As String = ""
    Public Port As Integer = 25
    Public EnableSSL As Boolean
    Public Credentials As NetworkCredential
    ''' <summary>The sender used when SendMail is given none.</summary>
    Public From As String = ""
    Public ErrorException As Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal sSMTPServer As String)
        SMTPServer = sSMTPServer
    End Sub

    ''' <summary>
    ''' Sends one message. sTo, sCCTo and sBCCTo may each hold several addresses separated by ";"
    ''' or ","; empty entries are skipped.
    ''' </summary>
    Public Function SendMail(ByVal sSubject As String, ByVal sBody As String, ByVal sFrom As String, ByVal sTo As String,
                             Optional ByVal sCCTo As String = "", Optional ByVal sBCCTo As String = "",
                             Optional ByVal bIsHTMLMail As Boolean = True,
                             Optional ByVal objMailAttachment As List(Of Attachment) = Nothing) As Boolean
        ErrorException = Nothing
        Try
            If String.IsNullOrEmpty(sFrom) Then sFrom = From
            Using msgMail As New MailMessage()
                msgMail.From = New MailAddress(sFrom)
                AddAddresses(msgMail.To, sTo)
                AddAddresses(msgMail.CC, sCCTo)
                AddAddresses(msgMail.Bcc, sBCCTo)
                msgMail.Subject = sSubject
                msgMail.Body = sBody
                msgMail.IsBodyHtml = bIsHTMLMail
                If objMailAttachment IsNot Nothing Then
                    For Each attFile As Attachment In objMailAttachment
                        msgMail.Attachments.Add(attFile)
                    Next
                End If
                Dim sHost As String = SMTPServer, iPort As Integer = Port
                Dim arrServer() As String = If(SMTPServer, "").Split(":"c)
                If arrServer.Length = 2 AndAlso Integer.TryParse(arrServer(1), iPort) Then sHost = arrServer(0) Else iPort = Port
                Using smtpClient As New SmtpClient(sHost, iPort)
                    smtpClient.EnableSsl = EnableSSL
                    If Credentials IsNot Nothing Then
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = Credentials
                    End If
                    smtpClient.Send(msgMail)
                End Using
            End Using
            Return True
        Catch ex As Exception
            ErrorException = ex
            Return False
        End Try
    End Function

    Private Shared Sub AddAddresses(ByVal colAddresses As MailAddressCollection, ByVal sAddresses As String)
        If String.IsNullOrEmpty(sAddresses) Then Exit Sub
        For Each sAddress As String In sAddresses.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If sAddress.Trim <> "" Then colAddresses.Add(sAddress.Trim)
        Next
    End Sub

    ''' <summary>Each message and SMTP connection is released when SendMail ends, so nothing is left to free.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
