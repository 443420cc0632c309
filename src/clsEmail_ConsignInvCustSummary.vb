''' <summary>
''' Creates the email log line for a consignment invoice customer summary. It loads the template and
''' the invoice header for typEmailLogLine.RefID and copies the sender, reply-to, CC, BCC and HTML
''' body onto the line. It then fills in the subject and file name by replacing tokens, adds the
''' debtor's receiver addresses, and sets the statuses. Finally it saves the line through
''' clsEmailLogLines.SaveOrUpdateEmailLogLines as a one-item list. The save result is returned, or
''' False if any step throws.
''' </summary>
Public Class clsEmail_ConsignInvCustSummary

    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False

        Try


            Dim typEmailDocTemplate As New cls_EmailDocumentTemplate
            Dim EmailList As New List(Of cls_Email)
            Dim oInvoiceHeader As cls_FMS_InvoiceHeader = Nothing
            Dim eInvoiceRunType As eInvoiceRunType
            Dim EmailLogLines As New List(Of cls_EmailLogLines)

            typEmailDocTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.ConsignInvoiceCustSummary, typEmailLogLine.RefID, typConnection)

            oInvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(typEmailLogLine.RefID, typConnection)
            ' The header's NumField10 holds the INVOICE_RUN_TYPE parameter's ID. Its run type
            ' (NumField1) is carried onto the log line as NumField1.
            eInvoiceRunType = clsParamVar.GetEnum(typConnection, "INVOICE_RUN_TYPE", CInt(oInvoiceHeader.NumField10), ManageParameters.ReturnTypes.NumField1)

            EmailList = clsEmail_Common.GetDebtor_ReceiverEmail(oInvoiceHeader.CustID, typEmailDocTemplate.TemplateForID, typEmailDocTemplate.ReceiverEmailTypeID, typConnection)

            typEmailLogLine.BCC = typEmailDocTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailDocTemplate.ReplyTo
            typEmailLogLine.CC = typEmailDocTemplate.CCEmail
            typEmailLogLine.Emailbody = typEmailDocTemplate._TemplateContent_HTML.ToString()
            typEmailLogLine.RefNo = oInvoiceHeader.InvoiceNo
            typEmailLogLine.Sender = typEmailDocTemplate.Sender

            typEmailLogLine.Subject = typEmailDocTemplate.Subject
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<INVOICENO>>", oInvoiceHeader.InvoiceNo)
            ' Both <<INVOICENO>> and <<CREDITNOTENO>> become the header's InvoiceNo. For example,
            ' "Invoice <<INVOICENO>> for <<CUSTOMERNO>>" with InvoiceNo 1001 and CustCode C01
            ' becomes "Invoice 1001 for C01".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CREDITNOTENO>>", oInvoiceHeader.InvoiceNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNO>>", oInvoiceHeader.CustCode)
            ' TextField3 takes the template's file name and goes through the same three token
            ' replacements as the subject.
            typEmailLogLine.TextField3 = typEmailDocTemplate.Filename

            typEmailLogLine.TextField3 = Replace(typEmailLogLine.TextField3, "<<INVOICENO>>", oInvoiceHeader.InvoiceNo)
            typEmailLogLine.TextField3 = Replace(typEmailLogLine.TextField3, "<<CREDITNOTENO>>", oInvoiceHeader.InvoiceNo)
            typEmailLogLine.TextField3 = Replace(typEmailLogLine.TextField3, "<<CUSTOMERNO>>", oInvoiceHeader.CustCode)

            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)

            typEmailLogLine.NumField1 = eInvoiceRunType

            typEmailLogLine.SendAsOneEmail = typEmailDocTemplate.SendAsOneEmail

            For Each oEmail As cls_Email In EmailList

                ' Blank or whitespace-only addresses are skipped. Each kept address gets the
                ' Default_Email status ID, which PopulateEmailLogLineAddresses counts as
                ' outstanding.
                If Not oEmail.EmailAddress.Trim = "" Then
                    typEmailLogLine.AddNewAddress(oEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Default_Email))
                End If
            Next

            ' Without a usable recipient, the line's StatusID becomes CreateEmailFailed while
            ' GroupStatusID stays Pending. The line is still saved below.
            If typEmailLogLine.Addresses.Count = 0 Then
                typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.CreateEmailFailed, typConnection)
            End If

            Using clsEmailLogLines As New clsEmailLogLines
                EmailLogLines.Add(typEmailLogLine)
            End Using

            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(EmailLogLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
