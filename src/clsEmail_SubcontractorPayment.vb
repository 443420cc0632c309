''' <summary>
''' Turns a queued email log line for a subcontractor payment into an email record ready to send,
''' and later renders the payment as a PDF attachment. CreateEmail loads the payment header, then
''' fetches and validates the template before resolving the subcontractor's creditor record and
''' receiver addresses. GetEmailLogLines fills the given log line, naming the file through
''' GetFilename, and CreateEmail saves the result. GetMailAttachment prints to the name stored in
''' TextField3. Along the way the code forces garbage collections and drops its references once the
''' save is done.
''' </summary>
Public Class clsEmail_SubcontractorPayment
    Implements IDisposable


    ''' <summary>
    ''' With no receivers this returns an empty list at once. Otherwise the list holds only the
    ''' passed log line, filled from the template and payment, with one address added per non-blank
    ''' receiver.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typSubcontractorPayment As cls_SubcontractorPaymentHeader, ByVal typCreditor As cls_Creditor, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim iRet As New List(Of cls_EmailLogLines)

        Try
            If typEmailReceivers.Count < 1 Then Return iRet

            Dim sFileName As String = ""

            sFileName = GetFilename(typSubcontractorPayment, typCreditor, typEmailTemplate, typConnection)

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typSubcontractorPayment.PaymentNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' This makes two case-sensitive passes: "<<CREDITORCODE>> pay <<PAYMENTNO>>" with code
            ' S01 and payment number 77 gives "S01 pay 77".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<PAYMENTNO>>", typSubcontractorPayment.PaymentNo, , , CompareMethod.Binary)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CREDITORCODE>>", typCreditor.Code, , , CompareMethod.Binary)

            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
            ' TextField3 is the name GetMailAttachment prints to later.
            typEmailLogLine.TextField3 = sFileName
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            iRet.Add(typEmailLogLine)

            For Each typEmail In typEmailReceivers
                If typEmail.EmailAddress.Trim = "" Then
                    ' This message receives the payment ID rather than the creditor code. Blank
                    ' addresses are skipped and the loop goes on.
                    typConnection.chlHandler.Err_Handler("GetEmailLogLines", New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_36", {typSubcontractorPayment.ID, typEmail.EmailAddress})), MsgBoxStyle.Critical)
                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ManageParameters.ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetEmailLogLines", ex, MsgBoxStyle.Critical)
        End Try

        Return iRet

    End Function

#Region "Create Email"
    ''' <summary>
    ''' Returns True only when the log line was saved. The template is validated before the creditor
    ''' is loaded, so a template that fails the check stops the run before that lookup.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)

            Dim typSubcontractorPayment As cls_SubcontractorPaymentHeader
            Dim typCreditor As cls_Creditor
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typSubcontractorPayment = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(typEmailLogLine.RefID, typConnection)
            ' Each pair forces two full garbage collections between the loads. This adds pauses
            ' but does not change the result.
            GC.Collect() : GC.Collect()
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.SubcontractorPayment, typSubcontractorPayment.ID, typConnection, False, 0)
            GC.Collect() : GC.Collect()

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Function

            ' The creditor record is found through the payment's SubcontractorID, and that
            ' record's own ID then selects the receivers.
            typCreditor = clsSubcontractor.GetCreditor(typSubcontractorPayment.SubcontractorID, typConnection, True)
            typEmailReceivers = clsEmail_Common.GetCreditor_ReceiverEmail(typCreditor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)

            ' With no receivers, EmailTemplate_34 is reported with the creditor code and nothing
            ' is saved. The cleanup below is skipped on this path.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler("CreateEmail", New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_34", {typCreditor.Code})), MsgBoxStyle.Critical)
                Exit Function
            Else
                Dim lstEmailLogLines As List(Of cls_EmailLogLines) = GetEmailLogLines(typSubcontractorPayment, typCreditor, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
                bRet = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)

                ' These references and lists are cleared only after the save, when
                ' SaveOrUpdateEmailLogLines has already used them.
                typSubcontractorPayment = Nothing : typCreditor = Nothing
                typEmailReceivers.Clear : typEmailReceivers = Nothing
                typEmailTemplate = Nothing : lstEmailLogLines.Clear()

                GC.Collect() : GC.Collect()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("CreateEmail", ex, MsgBoxStyle.Critical)

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Replaces &lt;&lt;PAYMENTNO&gt;&gt;, then &lt;&lt;CREDITORCODE&gt;&gt;, then appends ".pdf":
    ''' "Pay_&lt;&lt;PAYMENTNO&gt;&gt;_&lt;&lt;CREDITORCODE&gt;&gt;" becomes "Pay_77_S01.pdf". There
    ''' is no trim or blank check, so an empty template name yields ".pdf". On an exception the
    ''' error is reported and "" is returned.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typSubcontractorPayment As cls_SubcontractorPaymentHeader, ByVal typCreditor As cls_Creditor, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sRet As String = ""

        Try
            sRet = Replace(Replace(typEmailTemplate.Filename, "<<PAYMENTNO>>", typSubcontractorPayment.PaymentNo, , , CompareMethod.Binary), "<<CREDITORCODE>>", typCreditor.Code, , , CompareMethod.Binary) & ".pdf"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetFilename", ex, MsgBoxStyle.Critical)

        End Try

        Return sRet

    End Function

#End Region

#Region "Get Attachment"
    ''' <summary>
    ''' Prints the payment named by RefID to sOutputFolder joined directly with TextField3, so the
    ''' folder must end in a separator. The file is attached only when printing reports success;
    ''' otherwise the list is empty.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of Net.Mail.Attachment)
        Dim iRet As New List(Of Net.Mail.Attachment)

        Try
            With typEmailLogLines
                If clsSubcontractorPayment.PrintPaymentToPDF(.RefID, sOutputFolder & .TextField3, typConnection) Then
                    iRet.Add(New Net.Mail.Attachment(sOutputFolder & .TextField3))
                End If
            End With
            GC.Collect() : GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetMailAttachment", ex, MsgBoxStyle.Critical)

        End Try

        Return iRet

    End Function
#End Region


    ''' <summary>
    ''' All working members are Shared, so disposing only sets this flag.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
