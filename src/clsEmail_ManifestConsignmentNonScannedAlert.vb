' Builds the pending alert e-mail for a manifest and renders its PDF attachment when the e-mail is
' sent. CreateEmail loads the manifest named by the log line's RefID and the template for the
' ManifestNonScannedConsignmentAlert type, and takes receivers from the addresses of the depot in
' the manifest's FromDepotID. GetEmailLogLines then merges the manifest number into the subject,
' body and file name, and the line is saved. GetMailAttachment later reloads the manifest from the
' same RefID and prints the non-scanned consignment report filtered by manifest ID. Missing data
' is reported through the connection's error handler with a message code, and results fall back to
' False or an empty list.
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports DBStructure.ManageParameters
Imports ManageParameters.clsParamVar

Public Class clsEmail_ManifestConsignmentNonScannedAlert
  Implements IDisposable

  ''' <summary>
  ''' Returns False when the manifest is not found (ID below 1, message EmailTemplate_45), when the
  ''' template fails validation, or when the depot has no addresses of the template's receiver
  ''' e-mail type (EmailTemplate_47). Otherwise it returns the save result.
  ''' </summary>
  Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
    Dim blResult As Boolean = False
    Try
      Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
      Dim typEmailTemplate As New cls_EmailDocumentTemplate
      Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(typEmailLogLine.RefID, typConnection, False)
      If typManifest.ID < 1 Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_45", typEmailLogLine.RefID)), MsgBoxStyle.Critical)
        Return blResult
      End If
      ' GET EMAIL TEMPLATE
      typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.ManifestNonScannedConsignmentAlert, typManifest.ID, typConnection, False, 0)
      If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Return blResult

      Dim lstEmailReceivers As List(Of cls_Email) = Get_Depot_Email(typManifest, typConnection, typEmailTemplate.ReceiverEmailTypeID)
      If lstEmailReceivers.Count < 1 Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_47", typManifest.ManifestNumber)), MsgBoxStyle.Critical)
        Return blResult
      End If
      blResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typManifest, lstEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blResult
  End Function

  ''' <summary>
  ''' Fills the caller's log line in place and returns a one-item list holding it. Only
  ''' &lt;&lt;MANIFESTNO&gt;&gt; is offered as a placeholder, so a subject of Manifest
  ''' &lt;&lt;MANIFESTNO&gt;&gt; for manifest M100 merges to Manifest M100.
  ''' </summary>
  Private Shared Function GetEmailLogLines(typManifest As cls_TMS_Manifest, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
    Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
    Try
      If typEmailReceivers.Count < 1 Then Return lstEmailLogLines
      Dim htValues As New Hashtable
      htValues.Clear()
      htValues.Add("<<MANIFESTNO>>", typManifest.ManifestNumber)
      ' SET Emaillogline 
      With typEmailLogLine
        .BCC = typEmailTemplate.BCCEmail
        .CC = typEmailTemplate.CCEmail
        .ReplyTo = typEmailTemplate.ReplyTo
        ' RefNo carries the readable manifest number, while RefID keeps the ID used to reload the
        ' manifest for the attachment.
        .RefNo = typManifest.ManifestNumber
        .Sender = typEmailTemplate.Sender
        .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        .Subject = typEmailTemplate.Subject
        .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htValues, typConnection)
        .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
        .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htValues, True, typConnection)
        .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htValues, typConnection)
        ' An empty merged name becomes Report. No .pdf suffix is added here, and GetMailAttachment
        ' uses TextField3 unchanged as the attachment name.
        If .TextField3 = "" Then .TextField3 = "Report"
        .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
      End With

      lstEmailLogLines.Add(typEmailLogLine)

      For Each typReceiver As cls_Email In typEmailReceivers
        ' Each blank address is logged with EmailTemplate_46 and skipped; the remaining receivers
        ' are still added.
        If typReceiver.EmailAddress.Trim = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_46", typManifest.ManifestNumber)), MsgBoxStyle.Critical)
          Continue For
        End If
        typEmailLogLine.AddNewAddress(typReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ReturnTypes.NumField1, False))
      Next typReceiver

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstEmailLogLines
  End Function

  ''' <summary>
  ''' Returns the default addresses of the consignment's sender party, looked up by SenderID. Errors
  ''' are logged and give an empty list.
  ''' </summary>
  Public Shared Function Get_SenderReceiver_Email(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As List(Of cls_Email)
    Dim lstEmails As New List(Of cls_Email)
    Try
      lstEmails = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, typConsignment.SenderID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstEmails
  End Function

  ''' <summary>
  ''' Looks up the depot held in the manifest's FromDepotID, filtered by lEmailTypeID, which
  ''' defaults to 0 when no type is given. Errors are logged and give an empty list.
  ''' </summary>
  Public Shared Function Get_Depot_Email(typManifest As cls_TMS_Manifest, typConnection As clsConnectionVars, Optional ByVal lEmailTypeID As Long = 0) As List(Of cls_Email)
    Dim lstEmails As New List(Of cls_Email)
    Try
      lstEmails = clsEmail.GetEmails(ReferenceType.DEPOT, typManifest.FromDepotID, typConnection, lEmailTypeID)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstEmails
  End Function


  ''' <summary>
  ''' Unlike CreateEmail, a missing manifest here returns an empty list without logging. An
  ''' attachment is added only when Print returns True and TextField3 is not empty.
  ''' </summary>
  Public Function GetMailAttachment(typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
    Dim lstMailAttachments As New List(Of System.Net.Mail.Attachment)
    Try
      Dim msAttachment As New IO.MemoryStream
      Dim sMimeType As String = "application/pdf"
      Dim eDocType As EnumEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)
      Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(typEmailLogLines.RefID, typConnection, False)
      If typManifest.ID < 1 Then Return lstMailAttachments

      Dim typICSForms As New clsICSForms(typConnection, enumICSFormsReportItem.ManifestConsignmentNonScannedAlert)
      typICSForms.Criteria("ManifestID") = typManifest.ID
      typICSForms.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
      typICSForms.ReportStream = msAttachment

      Dim bReportCreated As Boolean = typICSForms.Print

      If bReportCreated = True And typEmailLogLines.TextField3 <> "" Then
        Dim objContentType As New Net.Mime.ContentType(sMimeType)
        objContentType.Name = typEmailLogLines.TextField3
        ' Rewinds so the attachment is read from the first byte rather than from wherever the
        ' report stopped writing.
        msAttachment.Position = 0
        ' The stream is left open because the Attachment reads from it; disposing the attachment
        ' releases it.
        Dim typAttachment As Net.Mail.Attachment = New Net.Mail.Attachment(msAttachment, objContentType)
        lstMailAttachments.Add(typAttachment)
      End If

      ' Forces two full collections after every print, whether or not an attachment was added.
      GC.Collect()
      GC.Collect()

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return lstMailAttachments
  End Function

#Region "IDisposable Support"
  Private disposedValue As Boolean = False ' To detect redundant calls
  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only sets disposedValue, so later calls do nothing further. The class holds no other
    ' instance fields.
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
