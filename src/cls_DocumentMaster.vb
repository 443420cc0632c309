' Holds plain data. cls_DocumentMaster mirrors the DocumentMaster columns that clsDocumentMaster
' reads and writes, and cls_DocumentTemplate holds a template's fields together with a builder for
' its HTML content.
Imports CentralHandlerLibrary
Imports ICS_Security
Imports DBConnector


Public Class cls_DocumentMaster
    Public ID As Long
    Public CRMNoteID As Long
    Public CreateByID As Long
    Public CreateDate As Date
    Public GroupID As Long
    Public DocumentPath As String = ""
    Public DocumentName As String = ""
    Public ReferenceID As Long
End Class

Public Class cls_DocumentTemplate
    Public ID As Long
    Public GroupID As Long
    Public CRMCategoryID As Long
    Public CRMNoteID As Long
    Public Template_Code As String = ""
    Public Template_Name As String = ""
    Public Template_Detail As String = ""
    ''' <summary>
    ''' New templates default to active and to not sending as one email.
    ''' </summary>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public Subject As String = ""
    Public Sender As String = ""
    Public ReceiverEmailTypeID As Long
    Public SendAsOneEmail As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public _TemplateContent_HTML As New System.Text.StringBuilder

End Class
