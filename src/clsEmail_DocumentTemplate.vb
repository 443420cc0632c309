''' <summary>
''' Queues a debtor document e-mail. CreateEmail reads the document template given by the log line's
''' NumField1 for the debtor in RefID, validates it and fetches the debtor's addresses of the
''' template's receiver type. GetEmailLogLines then writes body, sender, subject and pending
''' statuses onto that same line and attaches each non-blank address. It returns the line in a
''' one-item list that CreateEmail saves. Both methods read RefID as a debtor ID.
''' </summary>
Public Class clsEmail_DocumentTemplate
    Implements IDisposable

    Private disposedValue As Boolean = False


    ''' <summary>
    ''' Fills the caller's line in place, and receivers become addresses of that single line. With
    ''' no receivers an empty list is returned and the line is untouched.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typDocument As cls_DocumentTemplate, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try


            If typEmailReceivers.Count < 1 Then Exit Try

            typEmailLogLine.Emailbody = typDocument._TemplateContent_HTML.ToString
            typEmailLogLine.Sender = typDocument.Sender


            With typEmailLogLine
                Dim typDebtor As cls_Debtor


                ' The debtor is looked up again from RefID just for the subject placeholders.
                typDebtor = clsDebtor.GetDebtor(typEmailLogLine.RefID, typConnection)

                .Subject = typDocument.Subject
                ' Replace matches these tokens case-sensitively by default; e.g. "Invoice
                ' <<DEBTORNO>>" with DebtorNo "10045" becomes "Invoice 10045".
                .Subject = Replace(.Subject, "<<DEBTORNO>>", typDebtor.DebtorNo)
                .Subject = Replace(.Subject, "<<DEBTORNAME>>", typDebtor.DebtorName)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                .NumField1 = typEmailLogLine.NumField1

                .SendAsOneEmail = typDocument.SendAsOneEmail
            End With
            typEmailLogLines.Add(typEmailLogLine)

            For Each _EmailReceivers As cls_Email In typEmailReceivers

                ' A blank address is reported as a critical error with clsEmail_DocumentTemplate_1
                ' and skipped; the loop continues with the rest.
                If _EmailReceivers.EmailAddress.Trim = "" Then
                    'Massage: en <Document template no email template assigned: <Template Name> for Template ID: <Template ID> no email account found for <Debtor.ID> Lodgemnt ID: <LodgementID>
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         New Exception(typConnection.chlHandler.GetMLMessage("clsEmail_DocumentTemplate_1", typEmailLogLine.RefID, _EmailReceivers.EmailAddress)),
                                                         vbCritical)
                Else
                    typEmailLogLine.AddNewAddress(_EmailReceivers.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4))
                End If
            Next
        Catch ex As Exception
            ' An exception returns whatever was built so far.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try
        Return typEmailLogLines
    End Function


    ''' <summary>
    ''' Returns the save result; a template that fails validation, an empty receiver list or any
    ''' exception returns False without saving.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try

            Dim typDocumentTemplate As New cls_DocumentTemplate
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)

            ' NumField1 is converted to the template ID, and RefID is passed alongside it.
            typDocumentTemplate = clsDocumentTemplate.GetDocumentTemplate(Convert.ToInt64(typEmailLogLine.NumField1), typEmailLogLine.RefID, typConnection)
            If (clsDocumentTemplate.ValidateDocumentTemplate(typDocumentTemplate, typConnection) = False) Then Exit Try

            typEmailReceivers = clsEmail.GetEmails(ReferenceType.DEBTOR, typEmailLogLine.RefID, typConnection, typDocumentTemplate.ReceiverEmailTypeID)
            ' Only the template's receiver type is searched; with no match, error EmailTemplate_21
            ' is raised for the debtor and nothing is saved.
            If typEmailReceivers.Count < 1 Then
                'message "No email template assigned: <Template Name> for Template ID: <Document Type ID> no email account found for <Debtor.ID>
                Dim ex As Exception = New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", typEmailLogLine.RefID))
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
                Exit Try
            End If
            typEmailLogLines = GetEmailLogLines(typDocumentTemplate, typEmailReceivers, typEmailLogLine, typConnection)

            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

            typDocumentTemplate = Nothing
            typEmailReceivers.Clear()
            typEmailReceivers = Nothing
            typEmailLogLines.Clear()
            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturn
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
