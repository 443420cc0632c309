''' <summary>
''' Queues an email for a creditor invoice and later supplies its PDF attachment. CreateEmail loads
''' the invoice named by the log line's RefID, accepts only plain invoices, validates the template
''' and gathers the creditor's receiver addresses. It then hands these to GetEmailLogLines and saves
''' the result through clsEmailLogLines.SaveOrUpdateEmailLogLines. GetFilename builds the PDF name
''' stored in TextField3, and GetMailAttachment reads that name back at send time, so it depends on
''' CreateEmail having saved the line first.
''' </summary>
Public Class clsEmail_CreditorInvoice
    Implements IDisposable

    ''' <summary>
    ''' Returns an empty list when there are no receivers. Otherwise it fills typEmailLogLine from
    ''' the template and invoice, adds each non-blank receiver to it as an address, and returns a
    ''' list holding that one line.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, _
                                               ByVal typCreditor As cls_Creditor, _
                                               ByVal typEmailReceivers As List(Of cls_Email), _
                                               ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                               ByVal typEmailLogLine As cls_EmailLogLines, _
                                               ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typReturn As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then
                Return typReturn
            End If


            Dim sFileName As String = ""
            sFileName = GetFilename(typCreditorInvoice, typCreditor, typEmailTemplate, typConnection)
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typCreditorInvoice.InvoiceNo
            typEmailLogLine.Sender = typEmailTemplate.Sender

            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' CompareMethod.Text makes these placeholders case-insensitive, so <<invoiceno>> and
            ' <<INVOICENO>> are both replaced.
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<INVOICENO>>", typCreditorInvoice.InvoiceNo, , , CompareMethod.Text)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CREDITORCODE>>", typCreditor.Code, , , CompareMethod.Text)
            typEmailLogLine.StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection))
            typEmailLogLine.GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection))

            ' The invoice's record type is kept on the line as a number in NumField1.
            typEmailLogLine.NumField1 = CInt(typCreditorInvoice.AdjustNoteFlag)
            typEmailLogLine.TextField3 = sFileName

            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            typReturn.Add(typEmailLogLine)
            For Each typEmailReceiver As cls_Email In typEmailReceivers
                ' A blank address is reported with the invoice ID and skipped, so the remaining
                ' receivers are still added.
                If typEmailReceiver.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, New System.Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_36", New String() {typCreditorInvoice.ID, typEmailReceiver.EmailAddress})), MsgBoxStyle.Critical)
                    Continue For
                End If
                typEmailLogLine.AddNewAddress(typEmailReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typCreditorInvoice As cls_FMS_CreditorInvoice
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typCreditor As cls_Creditor
            ' RefID on the incoming log line must hold the invoice ID.
            typCreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typEmailLogLine.RefID, typConnection, True, False)
            GC.Collect()
            GC.Collect()
            ' Only the Invoice record type has a template here. Any other AdjustNoteFlag is
            ' reported with its numeric value and the invoice ID, and no email is created.
            Select Case typCreditorInvoice.AdjustNoteFlag
                Case eCreditorInvoiceRecType.Invoice
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CreditorInvoice, typCreditorInvoice.ID, typConnection, False, 0)
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, New System.Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_35", New String() {CInt(typCreditorInvoice.AdjustNoteFlag), typCreditorInvoice.ID})), MsgBoxStyle.Critical)
                    Exit Function
            End Select
            GC.Collect()
            GC.Collect()

            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then Exit Function
            ' Receivers are chosen by the creditor together with the template's TemplateForID and
            ' ReceiverEmailTypeID. The creditor is loaded before the count check so that its code
            ' can appear in the error message.
            typEmailReceivers = clsEmail_Common.GetCreditor_ReceiverEmail(typCreditorInvoice.CreditorID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
            typCreditor = clsCreditor.GetCreditor(typCreditorInvoice.CreditorID, typConnection, True)
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, New System.Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_34", New String() {typCreditor.Code})), MsgBoxStyle.Critical)
                Exit Function
            End If

            typEmailLogLines = GetEmailLogLines(typCreditorInvoice, typCreditor, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            ' The save's result is the function's result; the clean-up that follows does not
            ' change it.
            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

            typCreditorInvoice = Nothing
            typCreditor = Nothing
            typEmailReceivers.Clear()
            typEmailReceivers = Nothing
            typEmailTemplate = Nothing

            typEmailLogLines.Clear()
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the CRM-note version, this neither trims nor checks for an empty template name, so an
    ''' empty name yields just '.pdf'. For example,
    ''' 'INV_&lt;&lt;INVOICENO&gt;&gt;_&lt;&lt;CREDITORCODE&gt;&gt;' with invoice 1001 and creditor
    ''' C01 gives 'INV_1001_C01.pdf'.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typCreditorInvoice As cls_FMS_CreditorInvoice, _
                                          ByVal typCreditor As cls_Creditor, _
                                          ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                          ByVal typConnection As clsConnectionVars) As String
        GetFilename = ""
        Try

            GetFilename = Replace(typEmailTemplate.Filename, "<<INVOICENO>>", typCreditorInvoice.InvoiceNo, , , CompareMethod.Text)
            GetFilename = Replace(GetFilename, "<<CREDITORCODE>>", typCreditor.Code, , , CompareMethod.Text)
            GetFilename &= ".pdf"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        GetMailAttachment = New List(Of System.Net.Mail.Attachment)
        Try
            With typEmailLogLines
                ' The folder and the stored file name are joined without a separator, so
                ' sOutputFolder must end with one, e.g. 'C:\Out\' plus 'INV_1001_C01.pdf'. The
                ' attachment is added only when PrintInvoiceToPDF reports success; otherwise the
                ' list stays empty.
                If clsCreditorInvoice.PrintInvoiceToPDF(.RefID, sOutputFolder & .TextField3, typConnection) Then GetMailAttachment.Add(New System.Net.Mail.Attachment(sOutputFolder & .TextField3))
            End With
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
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
