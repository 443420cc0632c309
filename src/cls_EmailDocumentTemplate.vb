' Holds one email document template's settings as public fields with no behaviour, including
' sender, receiver, copy and subject details plus content buffers and sender and receiver
' reference data. No member here is private despite the region name.
Imports System.Text
Imports DBConnector

Public Class cls_EmailDocumentTemplate
	
#Region "Public Variables"
	
	Public ID As Long
  Public TemplateName As String = ""
	Public TemplateForID As Long
	Public Sender As String = ""
	Public ReceiverEmailTypeID As Long
	Public CCEmail As String = ""
	Public BCCEmail As String = ""
	Public ReplyTo As String = ""
	Public Subject As String = ""
	Public LastUpdated As Date
	Public LastUserID As Long
	Public Note As String = ""
	Public CreateByID As Long
	Public CreateDate As Date
  Public Active As Integer
  ''' <summary>
  ''' Filename and DefaultPath have no initializer, so they start as Nothing, unlike the other
  ''' strings here, which start as "".
  ''' </summary>
  Public Filename As String
  Public SenderEmailTypeID As Long
  Public DefaultPath As String
  Public ShowSaveAsDialog As Integer
  Public TemplateUserID As Long
  Public UseSender As Integer
  Public UseSenderCC As Integer
  Public UseSenderBCC As Integer
  ''' <summary>
  ''' YesNoType is imported from DBConnector, and this field starts as No.
  ''' </summary>
  Public SendAsOneEmail As YesNoType = YesNoType.No

#End Region

#Region "Private Variables"
  ''' <summary>
  ''' Each StringBuilder is created with the object, so the content buffers are never Nothing on a
  ''' new instance.
  ''' </summary>
  Public _TemplateContent_RTF As New StringBuilder
  Public _TemplateContent_HTML As New StringBuilder
  Public _TemplateContent_TXT As New StringBuilder
  Public _SenderReferenceTypeID As Long = 0
  Public _SenderReferenceTypeCode As String = ""
  Public _SenderReferenceTypeDescription As String = ""
  Public _SenderReferenceTypeeNum As Integer = 0
  Public _ReceiverReferenceTypeID As Long = 0
  Public _ReceiverReferenceTypeCode As String = ""
  Public _ReceiverReferenceTypeDescription As String = ""
  Public _ReceiverReferenceTypeeNum As Integer = 0
  Public _SQLGetDocumentSenderID As String = ""
  Public _DocumentSenderEmailAddress As String = ""
#End Region
End Class
