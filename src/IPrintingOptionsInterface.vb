' Contract exposing a document name, its printing options and a list of mail attachments.
Imports System.Net.Mail

Public Interface IPrintingOptionsInterface

    Property DocumentName() As String

    Property PrintingOptions() As Print_Preview.PrintingOptions

    Property EmailAttachments() As List(Of Attachment)

End Interface
