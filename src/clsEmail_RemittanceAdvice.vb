''' <summary>
''' Turns a queued email log line for a creditor payment into a remittance advice email record ready
''' to send, and later renders the remittance as a PDF attachment. CreateEmail loads the payment
''' header and its creditor, fetches and validates the remittance template, and collects the
''' creditor's receiver addresses. GetEmailLogLines fills the given log line, using GetFileName to
''' name the attachment, and CreateEmail saves it. GetMailAttachment reads that name back from
''' TextField3 and prints the remittance to it. Failures are reported through the connection's error
''' handler rather than thrown.
''' </summary>
Public Class clsEmail_RemittanceAdvice
    Implements IDisposable

#Region "Create Email"
    ''' <summary>
    ''' Returns True only when the filled log line was saved. A failed template check, an empty
    ''' receiver list or a caught exception returns False. RefID on the incoming line is read as the
    ''' payment header ID.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)

            Dim typPayment As cls_FMS_CreditorPaymentsHeader
            Dim typCreditor As cls_Creditor
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typPayment = DBStructure.clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(typEmailLogLine.RefID, typConnection)

            typCreditor = clsCreditor.GetCreditor(typPayment.CreditorID, typConnection, True)

            ' A fixed 0 is passed as the last argument here, and again to the receiver lookup
            ' below.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Remittance, typPayment.ID, typConnection, False, 0)
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Function

            ' Receivers are found by the ID of the creditor record loaded above.
            typEmailReceivers = clsEmail_Common.GetCreditor_ReceiverEmail(typCreditor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
            ' With no receivers, the creditor code is reported and nothing is saved.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler("CreateEmail", New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_29", {typCreditor.Code})), MsgBoxStyle.Critical)
                Exit Function
            Else
                typEmailLogLines = GetEmailLogLines(typCreditor, typPayment, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
                bRet = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("CreateEmail", ex, MsgBoxStyle.Critical)

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Fills the passed log line from the template and payment, then returns a list holding just
    ''' that line, with one address added for each non-blank receiver. After an exception the list
    ''' is returned as far as it got.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typCreditor As cls_Creditor, ByVal typPayment As cls_FMS_CreditorPaymentsHeader, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim iRet As New List(Of cls_EmailLogLines)

        Try
            Dim sFilename As String = ""

            sFilename = GetFileName(typCreditor, typPayment, typEmailTemplate, typConnection)

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typPayment.PaymentNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.TextField1 = typCreditor.Code
            ' This is a case-sensitive token swap: "Remittance <<PAYMENTNO>>" with payment number
            ' P55 gives "Remittance P55".
            typEmailLogLine.Subject = Replace(typEmailTemplate.Subject, "<<PAYMENTNO>>", typPayment.PaymentNo, , , CompareMethod.Binary)
            With typEmailLogLine
                sFilename = Replace(sFilename, "<<PAYMENTNO>>", typPayment.PaymentNo, , , CompareMethod.Binary)
                ' The line status and the group status both start as Pending.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                ' GetMailAttachment reads the file name from TextField3, so this field passes the
                ' name from creation to sending.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

                iRet.Add(typEmailLogLine)

                For Each typEmail In typEmailReceivers
                    ' Blank addresses are reported and skipped without stopping the loop.
                    If typEmail.EmailAddress.Trim = "" Then
                        typConnection.chlHandler.Err_Handler("GetEmailLogLines", New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_20", {typCreditor.Code, typEmail.EmailAddress})), MsgBoxStyle.Critical)
                    Else
                        typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ManageParameters.ReturnTypes.NumField1, False))
                    End If
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetEmailLogLines", ex, MsgBoxStyle.Critical)

        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Trims the template's Filename, substitutes the payment number and appends ".pdf". A blank
    ''' name is reported and returned as "" with no suffix.
    ''' </summary>
    Private Shared Function GetFileName(ByVal typCreditor As cls_Creditor, ByVal typPayment As cls_FMS_CreditorPaymentsHeader, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars)
        Dim sFileName As String = ""

        Try
            sFileName = typEmailTemplate.Filename.Trim()

            If sFileName = "" Then
                typConnection.chlHandler.Err_Handler("GetFileName", "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Return sFileName
            End If

            sFileName = Replace(sFileName, "<<PAYMENTNO>>", typPayment.PaymentNo, , , CompareMethod.Binary)

            sFileName &= ".pdf"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetFileName", ex, MsgBoxStyle.Critical)

        End Try

        Return sFileName

    End Function
#End Region

#Region "Get Attachment"
    ''' <summary>
    ''' The print call gets folder and name already joined into one path, and the attachment opens
    ''' that same path, so sOutputFolder must end in a separator. An empty list means printing
    ''' failed or threw.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of Net.Mail.Attachment)
        Dim iRet As New List(Of Net.Mail.Attachment)

        Try
            Dim sFileName As String = ""
            Dim bRet As Boolean = True

            With typEmailLogLines
                sFileName = .TextField3
                bRet = clsCreditorPayment.PrintRemittanceToPDF(.RefID, sOutputFolder & sFileName, typConnection)
            End With

            If bRet Then
                iRet.Add(New Net.Mail.Attachment(sOutputFolder & sFileName))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetMailAttachment", ex, MsgBoxStyle.Critical)

        End Try

        Return iRet

    End Function
#End Region

    ''' <summary>
    ''' All working members are Shared, so disposing an instance only sets this flag.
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
