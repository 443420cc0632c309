''' <summary>
''' Queues a cancellation notice for a customer order by turning an existing email log line into a
''' pending message for the debtor's addresses. CreateEmail is the entry point: it loads the order
''' named by the log line's RefID, fetches and validates the CustomerOrderCancelled template, looks
''' up receivers, and passes everything to GetEmailLogLines before saving. GetEmailLogLines fills in
''' the caller's log line object itself rather than a copy, so the caller sees the changes. Each
''' failure is reported through the connection's error handler and ends with a False result.
''' </summary>
Public Class clsEmail_CustomerOrderCancelled
    Implements IDisposable
    ''' <summary>
    ''' Returns True only if every lookup succeeds and SaveOrUpdateEmailLogLines reports success.
    ''' Every early Exit Try leaves blnResult at its initial value.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        ' Nothing assigned to a Boolean is False, so this is the default result for every failure
        ' path.
        Dim blnResult As Boolean = Nothing
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)

            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            Dim typCustomerOrder As cls_CustomerOrder
            typCustomerOrder = clsCustomerOrder.GetCustomerOrder(typEmailLogLine.RefID, typConnection, False)
            ' An ID below 1 means no order was found for RefID; the multilingual message is given
            ' the RefID, and the method stops before any template lookup.
            If (typCustomerOrder.ID < 1) Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_37", {typEmailLogLine.RefID})), MsgBoxStyle.Critical) : Exit Try


            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CustomerOrderCancelled, typCustomerOrder.ID, typConnection, False, 0)

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

            typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typCustomerOrder.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
            ' With no receivers nothing is saved and the result stays False.
            If typEmailReceivers.Count < 1 Then Exit Try

            blnResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typCustomerOrder, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Returns a list holding just the passed log line, filled from the template and order, or an
    ''' empty list if there are no receivers or an error occurs before the line is added.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typCustomerOrder As cls_CustomerOrder, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typResult As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Try

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typCustomerOrder.CustomerReference
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' CompareMethod.Text makes the placeholder match case-insensitive, so a subject of
            ' "Order <<customerreference>> cancelled" with reference PO123 becomes "Order PO123
            ' cancelled".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERREFERENCE>>", typCustomerOrder.CustomerReference, , , CompareMethod.Text)

            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)

            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            ' The line is added before the addresses because the list holds a reference; addresses
            ' added in the loop still appear on the item in the list.
            typResult.Add(typEmailLogLine)
            For Each typEmailHeader In typEmailReceivers
                ' Blank or whitespace-only addresses are skipped silently, so the line can be
                ' saved with fewer addresses than receivers returned.
                If typEmailHeader.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typEmailHeader.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ManageParameters.ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function
#Region " IDisposable Support "
    ''' <summary>
    ''' Set by Dispose so later calls skip the cleanup branch, which holds nothing here.
    ''' </summary>
    Private disposedValue As Boolean = False   ' To detect redundant calls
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
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
