''' <summary>
''' Holds one email's addresses, subject, body, template type and export file settings. The save-as
''' dialog is shown by default.
''' </summary>
Public Class cls_EmailTemplate

#Region " Class Variables "
    Public Name As String = ""
    Public Sender As String = ""
    Public Receiver As String = ""
    Public ReceiverEmailTypeID As Long
    Public CC As String = ""
    Public BCC As String = ""
    Public ReplyTo As String = ""
    Public Subject As String = ""
    Public Body As String = ""
    Public TemplateType As EnumEmailAndExportType
    Public ShowSaveAsDialog As Boolean = True
    Public ExportFileInfo As New cls_ExportFileInfo

#End Region

End Class
