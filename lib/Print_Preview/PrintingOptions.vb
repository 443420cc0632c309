''' <summary>How a report is e-mailed or exported from the preview.</summary>
Public Class PrintingOptions
    Public Property Email As New EmailOptions
    Public Property EmailSend As New EmailSendOptions
    Public Property ExportOptions As New ExportFileOptions
End Class

''' <summary>The message a report is e-mailed with.</summary>
Public Class EmailOptions
    Public Property Receiver As String = ""
    Public Property CC As String = ""
    Public Property BCC As String = ""
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property IsHtmlMail As Boolean
    Public Property ShowSaveAsDialogBeforeMailing As Boolean = True
End Class

''' <summary>How the e-mail is sent: the mail server, the sender and the template it came from.</summary>
Public Class EmailSendOptions
    ''' <summary>Send through the cloud mail service instead of the local mail client.</summary>
    Public Property IsCloudEmail As Boolean
    Public Property SMTPServer As String = ""
    Public Property Port As Integer = 25
    Public Property EnableSSL As Boolean
    Public Property Credentials As System.Net.NetworkCredential
    Public Property From As String = ""
    Public Property UserEmail As String = ""
    Public Property ReplyTo As String = ""
    ''' <summary>When set, every mail goes to this address instead of the receiver (test systems).</summary>
    Public Property TestOnlyEmail As String = ""
    Public Property EmailTemplateName As String = ""
    Public Property DocumentName As String = ""
End Class

''' <summary>Where and under which name the report is exported.</summary>
Public Class ExportFileOptions
    Public Property FilePath As String = ""
    Public Property Filename As String = ""
    Public Property ShowSaveAsDialogBeforeExport As Boolean = True
End Class
