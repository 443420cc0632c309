' Builds queued debtor-statement e-mails and later renders the statement PDF attached to them.
' CreateEmail treats the log line's RefID as the debtor ID and its NumField1 as a GL calendar ID,
' loads the statement template, can replace its body with the run header's message, and resolves
' the GL period. GetEmailLogLines then fills the same line object and attaches one address per
' receiver, and the result is saved. GetMailAttachment later prints the statement from RefID and
' NumField1 under the name kept in TextField3.
Imports ManageParameters
Imports DBConnector

Public Class clsEmail_Statement : Implements IDisposable
  ''' <summary>
  ''' Changes the caller's line in place and returns it as the only item, or an empty list when
  ''' there are no receivers. Unlike the consignment flow, the sender is always the template's.
  ''' </summary>
  Private Shared Function GetEmailLogLines(ByVal typDebtor As cls_Debtor, ByVal typEmailReceivers As List(Of cls_Email),
                                           ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                           ByVal typEmailLogLine As cls_EmailLogLines,
                                           ByVal sGLPeriod As String,
                                           ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)

    Dim lstReturnVal As New List(Of cls_EmailLogLines)
    Try
      If typEmailReceivers.Count < 1 Then Exit Try

      Dim strFileName As String = ""
      ' The name uses the GL period, which CreateEmail has already checked is non-empty before
      ' calling.
      strFileName = GetFilename(sGLPeriod, typDebtor, typEmailTemplate, typConnection)

      With typEmailLogLine

        .BCC = typEmailTemplate.BCCEmail
        .CC = typEmailTemplate.CCEmail
        .ReplyTo = typEmailTemplate.ReplyTo
        .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
        .RefNo = typDebtor.DebtorNo

        .Sender = typEmailTemplate.Sender
        .TextField1 = sGLPeriod ' to capture GL period
        ' For example, "Statement <<STATEMENTMONTH>> for <<CUSTOMERNO>>" with period P and debtor
        ' 501 becomes "Statement P for 501".
        .Subject = typEmailTemplate.Subject
        .Subject = Replace(.Subject, "<<STATEMENTMONTH>>", sGLPeriod)
        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
        .Subject = Replace(.Subject, "<<CUSTOMERNAME>>", typDebtor.DebtorName)

        .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)

        .TextField3 = strFileName
        .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

      End With

      lstReturnVal.Add(typEmailLogLine)

      For Each mailAddress As cls_Email In typEmailReceivers
        If mailAddress.EmailAddress.Trim = "" Then
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
               New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_20", {typDebtor.DebtorNo, mailAddress.EmailAddress})), MsgBoxStyle.Critical)
        Else
          typEmailLogLine.AddNewAddress(mailAddress.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, CType(4, ManageParameters.ReturnTypes), False))
        End If
      Next

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstReturnVal

  End Function
  ''' <summary>
  ''' Returns True only when the filled line was saved. The body override comes before
  ''' GetEmailLogLines copies the template body into the line. The receiver and GL-period checks
  ''' both run before anything is written.
  ''' </summary>
  Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean

    Dim blnReturnVal As Boolean = False
    Try
      Dim typDebtor As cls_Debtor
      Dim typEmailReceivers As List(Of cls_Email)
      Dim typEmailLogLine_Lines As New List(Of cls_EmailLogLines)
      Dim typEmailTemplate As New cls_EmailDocumentTemplate
      Dim typEmailLogHeader As cls_EmailLogHeader
      Dim sGLPeriod As String = ""

      typDebtor = clsDebtor.GetDebtor(typEmailLogLine.RefID, typConnection, True, False)
      ' The header is read only for its EmailMessage.
      typEmailLogHeader = clsEmailLogHeader.GetEmailLogHeader(typEmailLogLine.HeaderID, typConnection)

      ' get email template
      typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.DebtorStatement, typDebtor.ID, typConnection, False, 0)
      If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

      ' A non-empty header message replaces the template body, with line breaks turned into <BR>.
      ' For example, "Hi", a newline and "See attached" becomes "Hi<BR>See attached".
      If typEmailLogHeader.EmailMessage <> "" Then
        typEmailTemplate._TemplateContent_HTML = New System.Text.StringBuilder
        typEmailTemplate._TemplateContent_HTML.Append(typEmailLogHeader.EmailMessage.Replace(vbNewLine, "<BR>"))
      End If

      typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typDebtor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
      If typEmailReceivers.Count < 1 Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                              New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", {typDebtor.DebtorNo})), MsgBoxStyle.Critical) : Exit Try

      ' CLng turns the stored Double into the calendar key. An empty GLPeriod means no matching
      ' calendar entry, and the method stops with False.
      sGLPeriod = clsGL_Calendar.GetFMS_GL_Calendar(CLng(typEmailLogLine.NumField1), typConnection).GLPeriod
      If sGLPeriod = "" Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                              New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_22", {CStr(typEmailLogLine.NumField1)})), MsgBoxStyle.Critical) : Exit Try

      typEmailLogLine_Lines = GetEmailLogLines(typDebtor, typEmailReceivers, typEmailTemplate, typEmailLogLine, sGLPeriod, typConnection)
      blnReturnVal = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLine_Lines, typConnection)

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnReturnVal
  End Function
  ''' <summary>
  ''' Works like the consignment version, but with period and customer tokens. For example,
  ''' "&lt;&lt;CUSTOMERNO&gt;&gt;_&lt;&lt;STATEMENTMONTH&gt;&gt;" with debtor 501 and period P gives
  ''' "501_P.pdf". A blank template Filename is reported and gives "".
  ''' </summary>
  Public Shared Function GetFilename(ByVal sGLPeriod As String, ByVal typDebtor As cls_Debtor, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars) As String
    Dim strReturnVal As String = ""

    Try

      Dim strFileName As String = typEmailTemplate.Filename.Trim
      If strFileName = "" Then
        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, $"System failed to get default filename for template [{typEmailTemplate.TemplateName}].",
                                                MsgBoxStyle.Critical)
        Exit Try
      End If

      If strFileName <> "" Then
        strFileName = Replace(strFileName, "<<STATEMENTMONTH>>", sGLPeriod)
        strFileName = Replace(strFileName, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
        strFileName = Replace(strFileName, "<<CUSTOMERNAME>>", typDebtor.DebtorName)
        strFileName &= ".pdf"
        strReturnVal = strFileName
      End If

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return strReturnVal
  End Function

  ''' <summary>
  ''' Prints the debtor's statement for the GL calendar ID in NumField1 to sOutputFolder &amp;
  ''' TextField3, joined by plain concatenation. A False print result or an exception gives an empty
  ''' list.
  ''' </summary>
  Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
    Dim lstReturnVal As New List(Of System.Net.Mail.Attachment)
    Try

      Dim blnResult As Boolean = False
      Dim sDocumentFileName As String = ""

      With typEmailLogLines
        sDocumentFileName = .TextField3
        blnResult = clsDebtorAccountPrint.PrintDebtorAccountToPDF(.RefID, CLng(.NumField1), sOutputFolder, sDocumentFileName, typConnection, True)
      End With
      If blnResult = True Then
        lstReturnVal.Add(New System.Net.Mail.Attachment(sOutputFolder & sDocumentFileName))
      End If

    Catch ex As Exception
      Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstReturnVal
  End Function

#Region "IDisposable Support"
  Private disposedValue As Boolean = False

  ''' <summary>
  ''' Only sets the flag, since there is no other instance state.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
