''' <summary>
''' Turns a queued e-mail log line for a consignment pre-delivery into a saved, addressed e-mail,
''' and separately renders that pre-delivery's PDF attachment. CreateEmail loads the pre-delivery
''' from the line's RefID, then loads and validates the pre-delivery template. It gathers the
''' sender/receiver's addresses and hands them to GetEmailLogLines, which writes sender, copies,
''' subject, body and filename onto the incoming line and attaches each address before CreateEmail
''' saves it. GetMailAttachment is called later with a log line, reloads the same pre-delivery from
''' RefID and prints its form into an in-memory PDF. Exceptions go to the connection's error handler
''' rather than being thrown.
''' </summary>
Public Class clsEmail_ConsignPreDelivery
    Implements IDisposable

    Private disposedValue As Boolean


    ''' <summary>
    ''' Returns True only when the save succeeds and at least one log line was built; every early
    ''' exit before the save leaves it False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try

            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate
            Dim typCNPreDel As cls_TMS_CNPreDelivery


            'Get the pre-delivery
            typCNPreDel = clsCNPreDelivery.GetTMS_CNPreDelivery(typEmailLogLine.RefID, typConnection)
            ' An ID of 0 means no pre-delivery was found for RefID, so nothing is saved and False
            ' is returned.
            If typCNPreDel.ID = 0 Then Exit Try

            'get document
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.ConsignPreDelivery, typCNPreDel.ID, typConnection)
            If (clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False) Then Exit Try

            'Get the email for the sender/receiver
            typEmailReceivers = clsEmail.GetEmails(ReferenceType.SENDERRECEIVER, typCNPreDel.SenderReceiverID, typConnection, typEmailTemplate.ReceiverEmailTypeID)

            'check if we got an email for the specific type (cc, bcc)
            If typEmailReceivers.Count = 0 Then
                ' When no address of the template's receiver type exists, the default addresses
                ' are used. If these are empty too, the Count check after the save keeps the
                ' result False.
                typEmailReceivers = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, typCNPreDel.SenderReceiverID, typConnection)
            End If


            typEmailLogLines = GetEmailLogLines(typCNPreDel, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            ' AndAlso evaluates the save first, so SaveOrUpdateEmailLogLines is called even for an
            ' empty list; the Count test then rejects that case.
            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection) AndAlso typEmailLogLines.Count > 0

            typEmailReceivers.Clear()
            typEmailLogLines.Clear()

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Fills the caller's line in place and returns it as the only list element; receivers become
    ''' addresses on that one line. With no receivers the list comes back empty.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typCNPreDeliv As cls_TMS_CNPreDelivery, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try


            If typEmailReceivers.Count < 1 Then Exit Try

            Dim typSenderReceiver As New clsSenderReceiver
            Dim sRefNo As String = ""
            Dim oHashTable As New Hashtable
            oHashTable.Clear()

            'get document
            If typEmailTemplate Is Nothing Then
                ' A missing template is replaced by an empty one so the member reads below do not
                ' hit Nothing.
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If

            ' get the senders email address fromnthe sendinglocationID
            clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typCNPreDeliv.ID, typConnection)

            ' RefNo below takes sRefNo as it stands after this lookup of the sender/receiver by
            ' ID.
            typSenderReceiver.GetDetails(typCNPreDeliv.SenderReceiverID, "", sRefNo, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            With typEmailLogLine
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = sRefNo
                .Sender = typEmailTemplate.Sender
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail

                'Update the senders email address, if there is one
                If typEmailTemplate._DocumentSenderEmailAddress <> "" Then
                    ' Each Use flag overrides only its own field. For example, UseSender = 1 with
                    ' UseSenderCC = 0 puts the document sender address in Sender while CC keeps
                    ' the template's CCEmail.
                    If typEmailTemplate.UseSender = 1 Then .Sender = typEmailTemplate._DocumentSenderEmailAddress
                    If typEmailTemplate.UseSenderCC = 1 Then .CC = typEmailTemplate._DocumentSenderEmailAddress
                    If typEmailTemplate.UseSenderBCC = 1 Then .BCC = typEmailTemplate._DocumentSenderEmailAddress
                End If

                .Subject = typEmailTemplate.Subject
                ' oHashTable is emptied above and nothing is added to it here; the body call
                ' differs only by its extra True argument.
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, oHashTable, typConnection)
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, oHashTable, True, typConnection)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                ' The processed template filename is stored in TextField3; this class's
                ' GetMailAttachment names its file itself.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, oHashTable, typConnection)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With
            ' The line enters the result before any address is attached, so CreateEmail's Count
            ' check passes once this point is reached.
            typEmailLogLines.Add(typEmailLogLine)

            For Each typEmail As cls_Email In typEmailReceivers

                ' Blank addresses raise a warning and are skipped; the remaining receivers are
                ' still added.
                If typEmail.EmailAddress.Trim = "" Then
                    'message "Unwanted" Email account found for Emailtemplate TypCNPreDelivery.ID, emailaccount omitted
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_44", MsgBoxStyle.Exclamation, New String() {typEmail.EmailAddress})
                    Continue For
                End If
                typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4))

            Next
        Catch ex As Exception
            ' On an exception the list is returned as built so far, possibly holding the line with
            ' only some addresses.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try
        Return typEmailLogLines
    End Function

    ''' <summary>
    ''' Returns one PDF attachment when the pre-delivery exists and printing succeeds; otherwise an
    ''' empty list.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)

        Dim typAttachments As New List(Of System.Net.Mail.Attachment)

        Try

            Dim bReturn As Boolean
            Dim memoryStream As New System.IO.MemoryStream   ' needs to be disposed
            Dim sAttachmentName As String = ""
            Dim sMimeType As String = ""
            Dim iExportType As EnumEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)

            Dim typCnpreDel As cls_TMS_CNPreDelivery
            typCnpreDel = clsCNPreDelivery.GetTMS_CNPreDelivery(typEmailLogLines.RefID, typConnection)
            If typCnpreDel.ID < 1 Then Exit Try

            Dim ifrm As New clsICSForms(typConnection, enumICSFormsReportItem.ConsignPreDelivery)
            ifrm.Criteria("CNPreDeliveryID") = typCnpreDel.ID
            ifrm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
            ' The stream stays open because the returned Attachment reads from it; disposing that
            ' attachment releases it.
            ifrm.ReportStream = memoryStream
            bReturn = ifrm.Print
            sAttachmentName = "Confirmation request.pdf"
            sMimeType = "application/pdf"

            If bReturn And sAttachmentName <> "" Then
                Dim [ctype] As New System.Net.Mime.ContentType(sMimeType)
                [ctype].Name = sAttachmentName
                ' Reset to position 0 in the memory stream before attaching
                memoryStream.Position = 0

                Dim attachment As New System.Net.Mail.Attachment(memoryStream, [ctype])
                typAttachments.Add(attachment)
            End If

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typAttachments

    End Function


#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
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
