' Queues an email for a pre-delivery confirmation and later renders that confirmation's report for
' the same email. CreateEmail loads the confirmation named by the log line's RefID and fetches its
' template and the sender/receiver's addresses. GetEmailLogLines then fills the single log line
' with sender fields, subject and body, plus one pending address per non-blank receiver, before
' the line is saved. GetMailAttachment reloads the confirmation from RefID and uses the file name
' kept in TextField3. Depending on a client preference, it produces a PDF attachment, HTML
' appended to the email body, or both. Errors go to the connection's error handler and yield False
' or an empty list.
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Reflection
Imports DBConnector

Public Class clsEmail_PreDeliveryConfirmation
    Implements IDisposable

    ''' <summary>
    ''' The result is what the save reported, and False when no line was saved; a missing
    ''' confirmation or an exception also gives False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate
            Dim typPDConfirm As cls_TMS_PreDeliveryConfirmation

            typPDConfirm = clsPreDeliveryConfirmation.GetTMS_PreDeliveryConfirmation(typEmailLogLine.RefID, typConnection)
            ' An ID of 0 means no confirmation exists for RefID, and no email is created.
            If typPDConfirm.ID = 0 Then Exit Function

            ''Get_default email templates to send
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PreDeliveryConfirmation, typPDConfirm.ID, typConnection, False, 0)
            Call clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection)

            ' The template's ReceiverEmailTypeID chooses the address type;
            ' GetPreDeliveryConfirmation_ReceiverEmail falls back to default addresses when that
            ' type yields none.
            typEmailReceivers = GetPreDeliveryConfirmation_ReceiverEmail(typPDConfirm, typConnection, typEmailTemplate.ReceiverEmailTypeID)

            typEmailLogLines = GetEmailLogLines(typPDConfirm, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection) AndAlso typEmailLogLines.Count > 0

            typEmailReceivers.Clear()
            typEmailLogLines.Clear()

            System.GC.Collect()
            System.GC.Collect()


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty list when there are no receivers, and otherwise a list holding only the
    ''' passed log line, filled in place. If every receiver address is blank, the line is still
    ''' returned with no addresses, so CreateEmail goes on to save it.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typPDConfirm As cls_TMS_PreDeliveryConfirmation,
                                          ByVal typEmailReceivers As List(Of cls_Email),
                                          ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                          ByVal typEmailLogLine As cls_EmailLogLines,
                                          ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)

        Dim typEmailLogLines As New List(Of cls_EmailLogLines)

        Try
            If typEmailReceivers.Count < 1 Then Return typEmailLogLines

            Dim htmReplacementVals As New Hashtable
            htmReplacementVals.Clear()
            ' <<MANIFESTNO>> comes from the manifest linked to the confirmation, and
            ' <<SENDERRECEIVER>> from the confirmation itself. Both feed the subject, body and
            ' file name.
            htmReplacementVals.Add("<<MANIFESTNO>>", clsTMS_Manifest.GetTMS_Manifest(typPDConfirm.ManifestID, typConnection, False).ManifestNumber)
            htmReplacementVals.Add("<<SENDERRECEIVER>>", typPDConfirm._SenderReceiverName)

            If typEmailTemplate Is Nothing Then
                typEmailTemplate = New cls_EmailDocumentTemplate()
            End If

            ' This call gets the template and the confirmation ID; the template's
            ' _DocumentSenderEmailAddress is read right after it.
            clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typPDConfirm.ID, typConnection)

            With typEmailLogLine
                .Sender = typEmailTemplate.Sender
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo

                ' A non-empty document sender address replaces each field whose Use flag is 1. For
                ' example, UseSender = 1 with UseSenderCC = 0 replaces the sender but keeps the
                ' template's CC.
                If typEmailTemplate._DocumentSenderEmailAddress <> "" Then
                    If typEmailTemplate.UseSender = 1 Then .Sender = typEmailTemplate._DocumentSenderEmailAddress
                    If typEmailTemplate.UseSenderCC = 1 Then .CC = typEmailTemplate._DocumentSenderEmailAddress
                    If typEmailTemplate.UseSenderBCC = 1 Then .BCC = typEmailTemplate._DocumentSenderEmailAddress
                End If

                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                ' RefNo holds the sender/receiver name, the same value used for
                ' <<SENDERRECEIVER>>.
                .RefNo = typPDConfirm._SenderReceiverName

                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htmReplacementVals, typConnection)
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htmReplacementVals, True, typConnection)

                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htmReplacementVals, typConnection)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            typEmailLogLines.Add(typEmailLogLine)
            For Each dr As cls_Email In typEmailReceivers
                ' A blank address is reported through message EmailTemplate_39 with the
                ' confirmation ID and skipped; the rest are added as pending.
                If dr.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", CInt(typPDConfirm.ID), dr.EmailAddress)
                Else
                    typEmailLogLine.AddNewAddress(dr.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS",
                                                                         EnumEmailLogDetailStatus.Pending, CType(4, ManageParameters.ReturnTypes),
                                                                         False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailLogLines

    End Function
    ''' <summary>
    ''' Renders output for the confirmation in RefID, naming it from TextField3 as saved by
    ''' GetEmailLogLines. HTML output is appended to the passed line's Emailbody, which this method
    ''' does not save.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)

        Dim attArray As List(Of System.Net.Mail.Attachment) = New List(Of System.Net.Mail.Attachment)
        Try
            Dim lRecordVarTypeID As Long = typEmailLogLines.RefID
            Dim bstring As Boolean = False
            Dim msStream As New MemoryStream
            Dim msHTML As New MemoryStream
            Dim sFilename As String = ""
            Dim sContentType As String = ""
            Call clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)

            Dim typPreDeliveryConfrimation As cls_TMS_PreDeliveryConfirmation = clsPreDeliveryConfirmation.GetTMS_PreDeliveryConfirmation(typEmailLogLines.RefID, typConnection)
            If typPreDeliveryConfrimation.ID < 1 Then Return attArray

            sFilename = typEmailLogLines.TextField3
            ' A blank name becomes "Confirmation request.pdf", and ".pdf" is appended when
            ' missing. The test is case-sensitive, so "Notice.PDF" becomes "Notice.PDF.pdf".
            If sFilename.Trim = "" Then sFilename = "Confirmation request.pdf"

            If sFilename.EndsWith(".pdf") = False Then sFilename = sFilename & ".pdf"

            sContentType = "application/pdf"

            ' When the client preference PRE_DELIV_EMAIL_HTML_PDF is Yes, two reports run: the
            ' HTML form goes into the body and the PDF form is attached. Otherwise a single report
            ' runs and its output is used one way or the other.
            If clsClientPreferences.GetClientPrefDefaultID("PRE_DELIV_EMAIL_HTML_PDF", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Dim objICSForms_Html As New clsICSForms(typConnection, enumICSFormsReportItem.PreDeliveryConf_HTML)
                objICSForms_Html.ReportDestination = enumICSFormsOutputDestination.SaveToHTML
                objICSForms_Html.Criteria("ManifestID") = typPreDeliveryConfrimation.ManifestID
                objICSForms_Html.Criteria("SenderReceiverID") = typPreDeliveryConfrimation.SenderReceiverID
                objICSForms_Html.ReportStream = msHTML
                ' The HTML report writes to its own stream so that its output stays apart from the
                ' PDF stream used next.
                bstring = objICSForms_Html.Print()

                ' Rewinding before reading makes the text start at the first byte written.
                msHTML.Position = 0
                If bstring Then
                    Dim sHTML As String = ""
                    ' Disposing the reader also closes msHTML, which is not used again.
                    Using reader As New StreamReader(msHTML, System.Text.Encoding.UTF8)
                        sHTML = reader.ReadToEnd()
                    End Using
                    typEmailLogLines.Emailbody &= Chr(13) & Chr(10) & sHTML
                End If
                Dim objICSForms_PDF = New clsICSForms(typConnection, enumICSFormsReportItem.PreDeliveryConfirmation)
                objICSForms_PDF.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
                objICSForms_PDF.Criteria("ManifestID") = typPreDeliveryConfrimation.ManifestID
                objICSForms_PDF.Criteria("SenderReceiverID") = typPreDeliveryConfrimation.SenderReceiverID
                objICSForms_PDF.ReportStream = msStream
                bstring = objICSForms_PDF.Print()

                msStream.Position = 0
                If bstring And objICSForms_PDF.ReportDestination <> enumICSFormsOutputDestination.SaveToHTML Then
                    Dim content As New System.Net.Mime.ContentType(sContentType)
                    content.Name = sFilename
                    Dim oAttachment As New System.Net.Mail.Attachment(msStream, content)
                    attArray.Add(oAttachment)
                End If
            Else
                'Just run and send corresponding output
                Dim objICSForms = New clsICSForms(typConnection, enumICSFormsReportItem.PreDeliveryConfirmation)
                ' The new report object keeps HTML output if it already reports SaveToHTML; any
                ' other destination becomes PDF.
                If objICSForms.ReportDestination <> enumICSFormsOutputDestination.SaveToHTML Then
                    objICSForms.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
                End If
                objICSForms.Criteria("ManifestID") = typPreDeliveryConfrimation.ManifestID
                objICSForms.Criteria("SenderReceiverID") = typPreDeliveryConfrimation.SenderReceiverID
                objICSForms.ReportStream = msStream
                bstring = objICSForms.Print()

                msStream.Position = 0
                ' HTML output goes into the body whether or not Print returned True, while PDF is
                ' attached only when it did. The reader closes msStream, which is never attached
                ' in this branch.
                If objICSForms.ReportDestination = enumICSFormsOutputDestination.SaveToHTML Then
                    Dim sString As String = ""
                    Using reader As New StreamReader(msStream, System.Text.Encoding.UTF8)
                        sString = reader.ReadToEnd()
                    End Using
                    typEmailLogLines.Emailbody &= Chr(13) & Chr(10) & sString
                ElseIf bstring Then
                    Dim content As New System.Net.Mime.ContentType(sContentType)
                    content.Name = sFilename
                    Dim oAttachment As New System.Net.Mail.Attachment(msStream, content)
                    attArray.Add(oAttachment)
                End If
            End If

            System.GC.Collect()
            System.GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return attArray

    End Function

    ''' <summary>
    ''' When lReceiverEmailTypeID is above 0, uses the sender/receiver's addresses of that type. If
    ''' that finds none, or the type is 0, the sender/receiver's default addresses are used instead.
    ''' An exception returns whatever list was assigned before it.
    ''' </summary>
    Public Shared Function GetPreDeliveryConfirmation_ReceiverEmail(ByVal typPDConfirm As cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars,
                                                                 Optional ByVal lReceiverEmailTypeID As Long = 0) As List(Of cls_Email)

        GetPreDeliveryConfirmation_ReceiverEmail = New List(Of cls_Email)
        Try
            If lReceiverEmailTypeID > 0 Then
                GetPreDeliveryConfirmation_ReceiverEmail = clsEmail.GetEmails(ReferenceType.SENDERRECEIVER, typPDConfirm.SenderReceiverID, typConnection, lReceiverEmailTypeID)
            End If

            If GetPreDeliveryConfirmation_ReceiverEmail.Count = 0 Then
                GetPreDeliveryConfirmation_ReceiverEmail = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, typPDConfirm.SenderReceiverID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls


    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is held to release, so the flag only records that Dispose has run.
        If Not Me.disposedValue Then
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
