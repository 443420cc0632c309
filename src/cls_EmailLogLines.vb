' Holds one queued e-mail and its recipients, with generic number and text fields whose meaning
' depends on the e-mail type.
Imports DBConnector
Public Class cls_EmailLogLines
  Public ID As Long
  Public HeaderID As Long
  Public Subject As String = ""
  Public Sender As String = ""
  Public CC As String = ""
  Public BCC As String = ""
  Public ReplyTo As String = ""
  Public RefID As Long
  Public RefNo As String = ""
  Public TypeID As Long
  Public Emailbody As String = ""
  Public LastUserID As Long
  Public LastUpdated As DateTime
  Public StatusID As Long
  ''' <summary>
  ''' Consignment e-mails keep their EnumConsignmentEmailType here, and statement e-mails keep the
  ''' GL calendar ID.
  ''' </summary>
  Public NumField1 As Double
  Public NumField2 As Double
  Public NumField3 As Double
  Public TextField1 As String = ""
  Public TextField2 As String = ""
  Public TextField3 As String = ""  'reserve for file name of the attachment
  Public GroupID As Long
  Public GroupStatusID As Long
  Public ScheduleTime As System.DateTime

  Public SendAsOneEmail As DBConnector.YesNoType = YesNoType.No 'for email file attachment
  Public _HeaderEmailAndExportType As Integer

  Public Addresses As New List(Of cls_EmailLogLineAddress)

  ''' <summary>
  ''' Blank or whitespace-only addresses are ignored, and the address is stored untrimmed.
  ''' </summary>
  Public Sub AddNewAddress(ByVal sEmailAddress As String, ByVal lStatusID As Long)
    If sEmailAddress.Trim <> "" Then
      Dim m_EmailLogLinesAddress As New cls_EmailLogLineAddress
      m_EmailLogLinesAddress.EmailAddress = sEmailAddress
      m_EmailLogLinesAddress.StatusID = lStatusID
      Addresses.Add(m_EmailLogLinesAddress)
    End If
  End Sub

  ''' <summary>
  ''' MemberwiseClone is shallow, so the clone shares this Addresses list, and adding an address to
  ''' either object changes both.
  ''' </summary>
  Public Function Clone() As cls_EmailLogLines
    Return DirectCast(Me.MemberwiseClone, cls_EmailLogLines)
  End Function

End Class

Public Class cls_EmailLogLinesAttachment

  Public ID As Long
  Public EmaiLlogLinesID As Long
  Public FileName As String = ""
  Public FileSzie As Double
  Public Attachment As Byte() = Nothing
  Public _Attachment_VarName As String = "?"

End Class
