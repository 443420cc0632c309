' Turns a pending stock-order email log line into a ready-to-send one, and later produces its PDF
' attachment. CreateEmail loads the stock order named by the log line's RefID. It then fetches and
' validates the stock-order email template and looks up the customer's receiver addresses.
' GetEmailLogLines fills the log line from the template and attaches those addresses, and the
' result is saved. The PDF file name is built from the template's Filename and the order number,
' kept in TextField1, and read back by GetMailAttachment when the order is printed. Failures are
' reported through the connection's handler and end as False or an empty list.
Imports CentralHandlerLibrary.useful
Imports CentralHandlerLibrary
Imports ManageParameters
Imports System.Net.Mail
Imports Newtonsoft.Json

Public Class clsEmail_StockOrder : Implements IDisposable
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim bIsOK = False

        Try
            Dim lstReceivers As New List(Of cls_EmailLogLines)
            Dim lstEmailReceiver As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            ' The log line's RefID is the stock order ID; GetMailAttachment prints the same ID
            ' again.
            Dim typStockOrder As cls_StockOrder = clsStockOrder.GetStockOrder(typEmailLogLine.RefID, typConnection, False)

            ' An ID below 1 is taken as 'no such stock order'; the error is reported with the
            ' RefID and nothing is saved.
            If typStockOrder.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_37", {typEmailLogLine.RefID})), MsgBoxStyle.Critical)
                Return False
            End If

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.StockOrder, typStockOrder.ID, typConnection, False, 0)

            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then Return False

            'Get Receivers Email Addresses
            lstEmailReceiver = clsEmail_Common.GetDebtor_ReceiverEmail(typStockOrder.Customer.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)

            ' With no receiver addresses the log line is never saved and the call returns False.
            If lstEmailReceiver.Count < 1 Then Return False

            ' The result is whatever the save reports; any exception above leaves bIsOK False.
            bIsOK = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typStockOrder, lstEmailReceiver, typEmailTemplate, typEmailLogLine, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK
    End Function

    ''' <summary>
    ''' Fills the caller's log line from the template and stock order, adds it to the returned list,
    ''' then attaches one address per non-blank receiver. An empty receiver list returns an empty
    ''' list.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typStockOrder As cls_StockOrder, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstReceivers As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Try

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typStockOrder.CustomerReference
            typEmailLogLine.Sender = typEmailTemplate.Sender

            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' vbTextCompare makes the placeholder match case-insensitively, so
            ' <<customerreference>> in a subject is replaced too.
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERREFERENCE>>", typStockOrder.CustomerReference, , , vbTextCompare)


            ' Both the line status and its group status start as Pending.
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ReturnTypes))
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ReturnTypes))
            ' TextField1 carries the file name built from the template; GetMailAttachment uses it as the PDF
            ' name.
            typEmailLogLine.TextField1 = CStr(GetFilename(typStockOrder, typEmailTemplate, typConnection))
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail


            lstReceivers.Add(typEmailLogLine)

            For Each typReceiver In typEmailReceivers
                ' Blank or whitespace-only addresses are skipped rather than stored.
                If typReceiver.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, CType(4, ReturnTypes), False))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReceivers
    End Function
    ''' <summary>
    ''' Prints the stock order in RefID to PDF under the name kept in TextField1 and returns it as
    ''' an attachment; if printing reports failure the list is empty.
    ''' </summary>
    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of Attachment)
        Dim lstAttachment As New List(Of Attachment)

        Try
            Dim sFilename = typEmailLogLines.TextField1
            If clsStockOrderPrint.PrintStockOrderToPDF(typConnection, typEmailLogLines.RefID, sOutputFolder, sFilename) Then
                ' The path is plain concatenation, so sOutputFolder must already end with a path
                ' separator; e.g. "Out\" and "SO_1234.pdf" give "Out\SO_1234.pdf".
                lstAttachment.Add(New Attachment(sOutputFolder & sFilename))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstAttachment
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Shared Function GetFilename(typConnection As clsConnectionVars) As String
        Try
            Return "test.pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object and the caller converts it with CStr.
    ''' Example: template Filename " SO_&lt;&lt;ORDERNO&gt;&gt; " with OrderNo 1234 gives
    ''' "SO_1234.pdf".
    ''' </summary>
    Private Shared Function GetFilename(typStockOrder As cls_StockOrder, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As clsConnectionVars)
        Dim sFilename As String = ""
        Try
            sFilename = typEmailTemplate.Filename.Trim

            ' A blank template file name is reported and returned as an empty string, without the
            ' .pdf extension.
            If sFilename = "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Exit Try
            End If

            ' Binary compare makes this replacement case-sensitive, unlike the subject
            ' placeholder; only the exact <<ORDERNO>> is replaced.
            sFilename = Replace(sFilename, "<<ORDERNO>>", typStockOrder.OrderNo, , , CompareMethod.Binary)
            sFilename &= ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sFilename
    End Function

End Class
