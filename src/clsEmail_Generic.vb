' Builds pending outgoing e-mail records for any document type from its e-mail template, and
' renders the PDF attachment for such a record when it is sent. CreateEmail loads and validates
' the template for the log line's header type and reference ID, finds the receiving party and its
' addresses, then has GetEmailLogLines fill the log line with the merged subject, body and
' attachment file name before saving it. GetMailAttachments is later given that saved line: it
' reads the file name stored in TextField3 and uses the EXPORT_MAILING_TYPE parameter row for the
' same header type to choose which report to print and which criteria field to filter it by.
' Failures go to the connection's error handler and yield False or an empty list instead of
' throwing.
Imports System.Net.Mail
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports DBStructure.ManageParameters
Imports ICS_Security

Public Class clsEmail_Generic
    Implements IDisposable


  ''' <summary>
  ''' Returns True only when the log line is saved. A template that fails validation, a receiver
  ''' reference ID of zero or less, or an empty receiver list each return False before anything is
  ''' written.
  ''' </summary>
  Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
    Dim blResult As Boolean = False
    Try
      Dim typEmailTemplate As New cls_EmailDocumentTemplate
      Dim lstEmailReceivers As New List(Of cls_Email)
      Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
      Dim eDocType As EnumEmailAndExportType = typEmailLogLine._HeaderEmailAndExportType
      typEmailTemplate = clsEmailTemplate.GetEmailTemplate(eDocType, typEmailLogLine.RefID, typConnection, False, 0)
      If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Return blResult
      Dim eEmailReceiverType As ReferenceType = typEmailTemplate._ReceiverReferenceTypeeNum
      ' The receiving party's ID comes from the document itself, while the template supplies the
      ' kind of party (eEmailReceiverType) and which e-mail type to pick from it.
      Dim lReceiverRefId As Long = clsEmailDocumentTemplate.GetDocumentReceiverReferenceID(eDocType, typEmailLogLine.RefID, typConnection)

      If lReceiverRefId > 0 Then
        lstEmailReceivers = clsEmail.GetEmails(eEmailReceiverType, lReceiverRefId, typConnection, typEmailTemplate.ReceiverEmailTypeID)
      End If


      If lstEmailReceivers.Count < 1 Then Return blResult

      ' Fills _DocumentSenderEmailAddress on the template. Its returned flag is overwritten by the
      ' save below, so the method's result reflects only the save.
      blResult = clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typEmailLogLine.RefID, typConnection)
      typEmailTemplate.Sender = typEmailTemplate._DocumentSenderEmailAddress

      blResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typEmailTemplate, lstEmailReceivers, typEmailLogLine, typConnection), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blResult
  End Function

  ''' <summary>
  ''' Changes and returns the caller's own log line rather than a copy. The list holds that single
  ''' line, with one address added for each receiver whose address is not blank. If the merge view
  ''' has columns but no rows, indexing row 0 throws, the error is logged and an empty list is
  ''' returned.
  ''' </summary>
  Private Shared Function GetEmailLogLines(typEmailTemplate As cls_EmailDocumentTemplate, typEmailReceivers As List(Of cls_Email), typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
    Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
    Try
      If typEmailReceivers.Count < 1 Then Return lstEmailLogLines
      Dim htValues As Hashtable = New Hashtable()
      Dim dvMailMergeData As DataView = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection, 0)

      ' Each column of the first merge row becomes a placeholder keyed by its upper-cased name in
      ' double angle brackets. For example, column InvoiceNo with value 1042 gives <<INVOICENO>>
      ' mapped to "1042". Later rows are ignored.
      For Each objColumn As DataColumn In dvMailMergeData.Table.Columns
        htValues.Add("<<" & objColumn.ColumnName.ToUpper & ">>", dvMailMergeData(0)(objColumn.ColumnName).ToString)
      Next

      With typEmailLogLine
        .CC = typEmailTemplate.CCEmail
        .BCC = typEmailTemplate.BCCEmail
        .ReplyTo = typEmailTemplate.ReplyTo
        .Sender = typEmailTemplate.Sender

        .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)

        .Subject = typEmailTemplate.Subject
        .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htValues, typConnection)
        .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
        .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htValues, True, typConnection)

        ' The merged file name is stored in TextField3, where GetMailAttachments reads it as the
        ' attachment name. The suffix check is case-sensitive: Invoice_<<INVOICENO>> merges to
        ' Invoice_1042 and becomes Invoice_1042.pdf, while an empty name stays empty.
        .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htValues, typConnection)
        If (.TextField3 <> "" AndAlso (.TextField3.EndsWith(".pdf")) = False) Then .TextField3 &= ".pdf"

        .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
      End With

      lstEmailLogLines.Add(typEmailLogLine)
      For Each typReceiver In typEmailReceivers
        ' Receivers whose address is blank or only whitespace are skipped without an error.
        If typReceiver.EmailAddress.Trim <> "" Then typEmailLogLine.AddNewAddress(typReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ReturnTypes.NumField1, False))
      Next
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstEmailLogLines
  End Function

  ''' <summary>
  ''' Returns an empty list when the EXPORT_MAILING_TYPE row for this header type does not set the
  ''' TEXTFIELD5 flag, or when its TEXTFIELD6 report item resolves to zero. sOutputPath is joined
  ''' directly to the file name, so when it is not empty it must end with a path separator.
  ''' </summary>
  Public Function GetMailAttachments(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars, Optional sOutputPath As String = "") As List(Of Attachment)
    Dim lstMailAttachments As New List(Of Attachment)
    Try
      Dim sReportName As String = ""
      Dim msAttachment As New IO.MemoryStream
      If clsParamVar.GetFlag(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.TEXTFIELD5, False) = True Then
        Dim nReportItemID As Long = clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, CStr(typEmailLogLines._HeaderEmailAndExportType), ReturnTypes.TEXTFIELD6, False, False)
        Dim eICSFormsReportItem As enumICSFormsReportItem = clsParamVar.GetEnum(typConnection, "ICS_FORMS_REPORT_ITEM", nReportItemID, ReturnTypes.NumField1, False)
        Dim sCriteriaField As String = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.TEXTFIELD2, False, False)
        If eICSFormsReportItem <> 0 Then
          If sCriteriaField.Trim = "" Then
            sCriteriaField = "ID" 'DEFAULT TO ID
          End If
          ' The name is chosen in this order: the TextField3 value set when the line was created,
          ' else TEXTFIELD1 plus .pdf. The upper-case check then adds .pdf to any name still
          ' lacking it, so Inv becomes Inv.pdf while Inv.PDF stays as it is.
          sReportName = typEmailLogLines.TextField3
          If sReportName = "" Then
            sReportName = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.TEXTFIELD1, False, False)
            sReportName += ".pdf"
          End If
          If sReportName.ToUpper.EndsWith(".PDF") = False Then
            sReportName += ".pdf"
          End If
          Dim typICSForm As New clsICSForms(typConnection, eICSFormsReportItem)
          ' The inner Finally disposes the form even when printing throws. The exception then
          ' reaches the outer handler and no attachment is added.
          Try
          typICSForm.Criteria(sCriteriaField) = typEmailLogLines.RefID
          typICSForm.SetLegacyArguments(typEmailLogLines.RefID, sOutputPath & sReportName)
          typICSForm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
          typICSForm.ReportStream = msAttachment
          typICSForm.Print()
          ' If the report wrote nothing to the stream, the file it was asked to save at
          ' sOutputPath plus the report name is read back instead. A missing file throws, and the
          ' method then returns an empty list.
          If msAttachment.Length = 0 Then
            msAttachment = New IO.MemoryStream(IO.File.ReadAllBytes(sOutputPath & sReportName))
          End If
          Dim objContentType As New Net.Mime.ContentType("application/pdf")
          objContentType.Name = sReportName
          ' Rewinds so the attachment is read from the first byte rather than from wherever
          ' writing stopped.
          msAttachment.Position = 0
          ' The stream is not disposed here because it must stay open for the Attachment;
          ' disposing the attachment releases it.
          Dim typAttachment As Attachment = New Attachment(msAttachment, objContentType)
          lstMailAttachments.Add(typAttachment)

          Finally
            typICSForm.Dispose()
          End Try
        End If 'If eICSFormsReportItem <> 0 Then
      End If 'clsParamVar.GetFlag
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstMailAttachments
  End Function


#Region "IDisposable Support"
  Private disposedValue As Boolean = False ' To detect redundant calls

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only records that disposal happened, so repeated calls do nothing further. The class holds
    ' no other instance fields.
    If Not disposedValue Then
      If disposing Then
      End If
    End If
    Me.disposedValue = True

  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
