' Queues a pickup in-transit alert for a consignment and builds its PDF attachment. CreateEmail
' treats the log line's RefID as a consignment ID. It checks that the consignment and its debtor
' exist, then loads and validates the Consignment_Pickup_InTransit_Alert template. It finds
' recipients through Get_Receiver_Email, and GetEmailLogLines fills the log line before it is
' saved. GetEmailLogLines stores the template file name, with its placeholders filled, in
' TextField3, and GetMailAttachments later reads that value to name the rendered consignment PDF.
' Each method reports failures through the connection's error handler and returns False or an
' empty list instead of throwing.
Imports CentralHandlerLibrary
Imports System.Net.Mail
Imports System.Net.Mime
Imports ICS_Enums

''' <summary>
''' The alert logic lives in shared methods; an instance is needed only for GetMailAttachments, and
''' disposing it releases nothing because the class keeps no resources.
''' </summary>
Public Class clsEmail_ConsignPickupInTransitAlert
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when every check passes and SaveOrUpdateEmailLogLines reports success;
    ''' each early Exit Try leaves blnReturn False, so False means nothing was queued.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typConsignmentInfo As cls_TMS_Consignment
            Dim lstEmail_Receivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            ' The RefID on the log line is read as the consignment ID, and a returned ID below 1
            ' is treated as no consignment found.
            typConsignmentInfo = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False)
            If typConsignmentInfo.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", {typEmailLogLine.RefID.ToString})), vbCritical)
                Exit Try
            End If
            'get debtor info 
            Dim typDebtorInfo As cls_Debtor = clsDebtor.GetDebtor(typConsignmentInfo.DebtorID, typConnection, True, False)
            ' The debtor is loaded only to confirm that it exists; none of its fields are used
            ' later in this method.
            If typDebtorInfo.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", {typConsignmentInfo.DebtorID.ToString})), vbCritical)
                Exit Try
            End If
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_Pickup_InTransit_Alert, typConsignmentInfo.ID, typConnection, False, 0)

            ' No error is logged here when validation fails, so any message about an invalid
            ' template has to come from ValidateEmailTemplate itself.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Try
            End If


            ' Recipients are chosen by the template's ReceiverEmailTypeID; an empty result stops
            ' the process with a message naming the consignment number and sender.
            lstEmail_Receivers = Get_Receiver_Email(typConsignmentInfo, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If lstEmail_Receivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("EmailTemplate_51", {typConsignmentInfo.Consignment_Number, typConsignmentInfo.SenderName}), vbCritical)
                Exit Try
            End If
            lstEmailLogLines = GetEmailLogLines(typConsignmentInfo, lstEmail_Receivers, typEmailTemplate, typEmailLogLine, typConnection)
            ' The saved list holds the single filled log line, or is empty if GetEmailLogLines
            ' failed before adding it.
            blnReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Fills the given log line from the template and the consignment and returns it as the only
    ''' item of the list, or returns an empty list when there are no receivers. The placeholders
    ''' &lt;&lt;CONSIGNMENTNO&gt;&gt;, &lt;&lt;CONSIGNMENT_REFERENCE&gt;&gt; and
    ''' &lt;&lt;SENDERNAME&gt;&gt; are replaced in the subject, the HTML body and the file name.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typConsignment As cls_TMS_Consignment, _
                                        ByVal typEmailReceivers As List(Of cls_Email),
                                        ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                        ByVal typEmailLogLine As cls_EmailLogLines,
                                        ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
        Try

            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If

            Dim htbKeyValues As New Hashtable
            Dim strSenderName As String = typConsignment.SenderName
            ' A sender name that is empty or only whitespace falls back to the debtor's name for
            ' <<SENDERNAME>>.
            If String.IsNullOrWhiteSpace(strSenderName) Then
                strSenderName = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, False, False).DebtorName
            End If

            htbKeyValues.Clear()
            htbKeyValues.Add("<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
            htbKeyValues.Add("<<CONSIGNMENT_REFERENCE>>", typConsignment.Consignment_Reference)
            htbKeyValues.Add("<<SENDERNAME>>", strSenderName)
            
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.RefNo = CStr(typConsignment.ID)
            typEmailLogLine.Sender = typEmailTemplate.Sender
            ' Both the line status and the group status start at the ID of the Pending status.
            typEmailLogLine.StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            typEmailLogLine.GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            typEmailLogLine.Subject = typEmailTemplate.Subject
            typEmailLogLine.Subject = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Subject, htbKeyValues, typConnection)
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.Emailbody = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Emailbody, htbKeyValues, True, typConnection)
            ' TextField3 carries the attachment file name to GetMailAttachments, which appends
            ' .pdf when it is missing and uses Consignment.pdf when the value is empty.
            typEmailLogLine.TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htbKeyValues, typConnection)
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            ' At most one log line is returned; each recipient becomes an address on this line
            ' rather than a separate line.
            lstEmailLogLines.Add(typEmailLogLine)

            For Each typEmail As cls_Email In typEmailReceivers
                ' Blank addresses are logged and skipped without stopping the loop: with two
                ' receivers where one address is blank, one address is added and one error is
                ' logged. An address of Nothing throws on Trim and ends the loop through the Catch
                ' below.
                If typEmail.EmailAddress.Trim() = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_46", {typConsignment.Consignment_Number})), vbCritical)
                    Continue For
                End If
                ' The per-address status comes from the EMAILLOGDETAIL_STATUS parameter and is
                ' looked up again for every receiver.
                Dim intStatusPending As Integer = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
                typEmailLogLine.AddNewAddress(typEmail.EmailAddress, intStatusPending)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstEmailLogLines
    End Function

    ''' <summary>
    ''' Looks up the consignment sender's addresses of the given email type; if none exist, the
    ''' sender's default addresses are used instead. An exception returns whatever the list held
    ''' before the failing call.
    ''' </summary>
    Public Shared Function Get_Receiver_Email(typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, ByVal lEmailTypeID As Long) As List(Of cls_Email)
        Dim lstEmailDetails As New List(Of cls_Email)
        Try
            lstEmailDetails = clsEmail.GetEmails(ReferenceType.SenderReceiver, typConsignment.SenderID, typConnection, lEmailTypeID)
            If lstEmailDetails.Count = 0 Then
                '20140218 this is a business prefrence setting, default status = "EMAIL IF EMPTY"
                lstEmailDetails = clsEmail.GetDefaultEmails(ReferenceType.SenderReceiver, typConsignment.SenderID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstEmailDetails
    End Function

    ''' <summary>
    ''' Renders the consignment form for RefID into an in-memory PDF and returns it as one
    ''' attachment; an exception while rendering returns an empty list. The attachment takes over
    ''' the MemoryStream, so the stream must stay open until the mail is sent.
    ''' </summary>
    Public Function GetMailAttachments(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim lstAttachments As New List(Of System.Net.Mail.Attachment)
        Try
            Dim blnAttachmentSuccess As Boolean = True
            'For attachment
            'Attach Consignment

            Dim strConsignmentFileName As String = ""
            Dim strConsignmentStream As New System.IO.MemoryStream

            'If not found get default consignment file name
            strConsignmentFileName = typEmailLogLines.TextField3 ' EmailLogLine stirage filename in textfield3
            If strConsignmentFileName = "" Then
                strConsignmentFileName = "Consignment.pdf" '"Consignment_Number.pdf"
            End If
            ' The extension check is case-sensitive: CN123 becomes CN123.pdf, while Report.PDF
            ' becomes Report.PDF.pdf.
            If strConsignmentFileName.EndsWith(".pdf") = False Then
                strConsignmentFileName = String.Format("{0}.pdf", strConsignmentFileName)
            End If
            'Use the Consignment Form ICS Report to produce PDF Output (see the ICS Report Library document)
            Dim typConsignmentForm = New clsICSForms(typConnection, enumICSFormsReportItem.Consignment)
            ' The consignment ID reaches the form twice, as the ConsignmentID criterion and as its
            ' legacy arguments.
            typConsignmentForm.Criteria.Item("ConsignmentID") = typEmailLogLines.RefID
            typConsignmentForm.SetLegacyArguments(typEmailLogLines.RefID)
            typConsignmentForm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
            typConsignmentForm.ReportStream = strConsignmentStream
            typConsignmentForm.Print()

            'Save Attachment to stream
            If blnAttachmentSuccess = True Then
                'Use ICS MIME Type
                Dim typAttachmentMime As New System.Net.Mime.ContentType("application/pdf")
                'Set the attachment name
                typAttachmentMime.Name = strConsignmentFileName
                'Reset Stream Position
                strConsignmentStream.Position = 0
                'Add Attachment to lstReturn
                Dim typAttachment As New System.Net.Mail.Attachment(strConsignmentStream, typAttachmentMime)
                ' Attachment reads from the stream's current position, so the rewind above makes
                ' sure the whole PDF written by Print is included.
                lstAttachments.Add(typAttachment)
            End If

            ' The form is disposed only after the attachment is built; the MemoryStream it wrote
            ' into stays with the attachment.
            typConsignmentForm.Dispose()
            blnAttachmentSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstAttachments
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set the first time Dispose runs; with no resources held, it only records that disposal
    ''' happened.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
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
        ' Dispose(True) marks the instance as disposed, and SuppressFinalize tells the runtime
        ' that no finalizer work remains.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
