' Queues outgoing emails for three kinds of documents: pro-forma invoices for sales orders,
' pro-forma invoices for sales quotes, and rejected customer orders. Each CreateEmail follows the
' same path. It loads the source record from the log line's RefID, then loads and validates a
' template and collects receiver addresses. GetEmailLogLines then fills in the caller's log line,
' and the result is saved through SaveOrUpdateEmailLogLines. The two pro-forma classes also build
' a PDF filename and store it in TextField3. GetMailAttachment later reads that filename back,
' together with RefID, to render the PDF, so CreateEmail must run first for the same log line.
' Errors go to the connection's handler, and the methods return False, an empty list or an empty
' string instead of throwing.
Imports CentralHandlerLibrary
Imports DevExpress.XtraRichEdit.Model
Public Class clsEmail_ProFormaInvoice_SalesOrder
    Implements IDisposable
#Region "   Email"
    ''' <summary>
    ''' Returns True only when the final save reports success. A missing order, an invalid template,
    ''' no receivers or any exception all leave it False. The passed log line is filled in place, so
    ''' the caller sees the changes after the call.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        bReturn = False
        Try


            Dim lstEmail_ToSend As New List(Of cls_EmailLogLines)
            Dim lstEmailReceiver As List(Of cls_Email)
            Dim typSalesOrder As cls_SalesOrder
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            'GET Invoice
            typSalesOrder = clsSalesOrder.GetSalesOrder(typEmailLogLine.RefID, typConnection, False)
            'TEST INVOICE EXISTS
            If typSalesOrder.ID < 1 Then
                ' A missing order is reported by building an exception from the multilingual
                ' message key with the ID as its argument. Nothing is thrown, and the function
                ' returns False.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_41", {CStr(typSalesOrder.ID)})), MsgBoxStyle.Critical)
                Exit Function
            End If
            'GET EMAILTEMPLATE
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.ProFormaInvoice_SalesOrder, typSalesOrder.ID, typConnection, False, 0)
            'TEST EMAIL EXISTS
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Function
            End If
            'GET EMAIL CUSTOMER EMPLOYEES
            lstEmailReceiver = clsEmail_Common.GetDebtor_ReceiverEmail(typSalesOrder.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
            ' With no receivers nothing is queued or saved, so the log line is left unsaved.
            If lstEmailReceiver.Count < 1 Then
                Exit Function
            End If
            'CREATE EMAIL LINES


            lstEmail_ToSend = GetEmailLogLines(typSalesOrder, lstEmailReceiver, typEmailTemplate, typEmailLogLine, typConnection)
            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmail_ToSend, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Creates no new log line. It fills the caller's log line and returns a list holding that one
    ''' object, or an empty list when there are no receivers. If an exception occurs after the Add
    ''' below, the list still holds the partly filled line.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typSalesOrder As cls_SalesOrder, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate,
                                             typEmailLogLine As cls_EmailLogLines,
                                             typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstReturn As New List(Of cls_EmailLogLines)
        Try

            If typEmailReceivers.Count < 1 Then
                Return lstReturn
            End If
            Dim sRefNo As String = ""
            Dim sFilename As String = ""
            With typSalesOrder
                ' Reference pairs the order and back-order numbers, e.g. OrderNo "1001" and
                ' BackOrderNo "2" give "1001-2".
                sRefNo = .OrderNo & "-" & .BackOrderNo
                clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
            End With
            sFilename = GetFilename(typSalesOrder, typEmailTemplate, typConnection)
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                ' The body is copied from the template's HTML as is; no placeholders in it are
                ' replaced here.
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typSalesOrder.OrderNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' <<INVOICENO>> gets the bare order number, while <<ORDERNO>> and <<DOCUMENT>> get
                ' the pair. For example, "Invoice <<INVOICENO>> (<<ORDERNO>>)" becomes "Invoice
                ' 1001 (1001-2)". Replace here uses the default binary compare, so placeholders in
                ' other casing stay untouched.
                .Subject = Replace(.Subject, "<<INVOICENO>>", typSalesOrder.OrderNo)
                .Subject = Replace(.Subject, "<<ORDERNO>>", sRefNo)
                .Subject = Replace(.Subject, "<<DOCUMENT>>", sRefNo)
                ' Status and group status both start as the pending value looked up through the
                ' connection.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                ' TextField3 carries the PDF filename to GetMailAttachment, which opens exactly
                ' this name.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With
            ' The line is added before its addresses. The list holds the same object, so the
            ' addresses added below show up in the returned item.
            lstReturn.Add(typEmailLogLine)
            For Each typEmailReceiver As cls_Email In typEmailReceivers
                ' Blank or whitespace-only addresses are skipped, and duplicates are not filtered.
                ' An address of Nothing makes Trim throw, which ends the loop through the Catch
                ' with only the earlier addresses attached.
                If typEmailReceiver.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typEmailReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, CType(4, ManageParameters.ReturnTypes), False))
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstReturn

    End Function

#End Region

    ''' <summary>
    ''' Fills the template's filename pattern and appends ".pdf". For example,
    ''' "ProForma_&lt;&lt;ORDERNO&gt;&gt;" with order 1001 and back order 2 gives
    ''' "ProForma_1001-2.pdf". A pattern already ending in ".pdf" gets the extension twice.
    ''' </summary>
    Public Shared Function GetFilename(typSalesOrder As cls_SalesOrder, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As clsConnectionVars) As String
        Dim sFilename As String = ""
        Try
            Dim sTemp As String = typEmailTemplate.Filename
            With typSalesOrder
                ' <<ORDERNO>> and <<DOCUMENTNO>> both become the order-backorder pair, and
                ' <<INVOICENO>> becomes the bare order number. Matching is case-sensitive.
                sFilename = Replace(Replace(Replace(sTemp, "<<ORDERNO>>", .OrderNo & "-" & .BackOrderNo), "<<DOCUMENTNO>>", .OrderNo & "-" & .BackOrderNo), "<<INVOICENO>>", .OrderNo) & ".pdf"
            End With
            Return sFilename
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after the Catch. If the Replace line threw, the result is the initial empty
        ' string.
        GetFilename = sFilename
    End Function

    ''' <summary>
    ''' Renders the order's pro-forma invoice to PDF in sOutputFolder under the name saved in
    ''' TextField3. The PDF is wrapped as a single attachment. If printing returns False or anything
    ''' throws, the list comes back empty.
    ''' </summary>
    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim typReturn As New List(Of System.Net.Mail.Attachment)
        Try
            Dim sFileName As String = ""
            Dim lOrderID As Long = 0


            lOrderID = typEmailLogLines.RefID
            sFileName = typEmailLogLines.TextField3
            Dim mailattachment As System.Net.Mail.Attachment
            If clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(lOrderID,
                                                              sOutputFolder,
                                                             sFileName,
                                                             typConnection,
                                                             False, Nothing) Then
                ' The path is plain concatenation, so sOutputFolder needs a trailing separator.
                ' For example, "C:\Out\" with "ProForma_1001-2.pdf" gives the full path. The
                ' caller owns the returned attachment and its disposal.
                mailattachment = New System.Net.Mail.Attachment(sOutputFolder & sFileName)
                typReturn.Add(mailattachment)
                mailattachment = Nothing
            End If

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' The class holds no resources. Dispose only records this flag, and calling it again just sets
    ''' the flag once more.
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
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

Public Class clsEmail_ProFormaInvoice_SalesQuote
    Implements IDisposable
#Region "   Email"
    ''' <summary>
    ''' Same flow as the sales-order class, but the quote is loaded through clsSalesOrder_Quote and
    ''' the template uses the sales-quote pro-forma type.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        bReturn = False
        Try


            Dim lstEmail_ToSend As New List(Of cls_EmailLogLines)
            Dim lstEmailReceiver As List(Of cls_Email)
            Dim typSalesOrderQuote As cls_SalesOrder
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            'GET InvoiceQuote
            typSalesOrderQuote = clsSalesOrder_Quote.GetSalesOrder(typEmailLogLine.RefID, typConnection, False)
            'TEST INVOICE EXISTS
            If typSalesOrderQuote.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_41", {CStr(typSalesOrderQuote.ID)})), MsgBoxStyle.Critical)
                Exit Function
            End If
            'GET EMAILTEMPLATE
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.ProFormaInvoice_SalesQuote, typSalesOrderQuote.ID, typConnection, False, 0)
            'TEST EMAIL EXISTS
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Function
            End If
            'GET EMAIL CUSTOMER EMPLOYEES
            With typSalesOrderQuote
                ' A quote with a ProspectID above zero takes its receivers from the prospect.
                ' Otherwise it takes them from the customer, so a quote with a prospect never
                ' reads customer contacts here.
                If .ProspectID > 0 Then
                    lstEmailReceiver = clsEmail_Common.GetProspect_ReceiverEmail(.ProspectID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
                Else
                    lstEmailReceiver = clsEmail_Common.GetDebtor_ReceiverEmail(.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                End If


                ' Kept inside the With block so both receiver branches share the empty check and
                ' the line building.
                If lstEmailReceiver.Count < 1 Then
                    Exit Function
                End If
                'CREATE EMAIL LINES


                lstEmail_ToSend = GetEmailLogLines(typSalesOrderQuote, lstEmailReceiver, typEmailTemplate, typEmailLogLine, typConnection)
            End With
            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmail_ToSend, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Fills the caller's log line as in the sales-order class. The difference is how the reference
    ''' text depends on whether the quote belongs to a prospect.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typSalesOrderQuote As cls_SalesOrder, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate,
                                             typEmailLogLine As cls_EmailLogLines,
                                             typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstReturn As New List(Of cls_EmailLogLines)
        Try

            If typEmailReceivers.Count < 1 Then
                Return lstReturn
            End If
            Dim sRefNo As String = ""
            Dim sFilename As String = ""
            With typSalesOrderQuote
                ' Prospect quotes use the bare order number, e.g. "1001". Customer quotes use the
                ' pair, e.g. "1001-2". This changes what <<ORDERNO>> and <<DOCUMENT>> become in
                ' the subject.
                If .ProspectID > 0 Then
                    clsProspect.GetProspect(.ProspectID, typConnection, False)
                    sRefNo = .OrderNo
                Else
                    clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
                    sRefNo = .OrderNo & "-" & .BackOrderNo
                End If
            End With
            sFilename = GetFilename(typSalesOrderQuote, typEmailTemplate, typConnection)
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typSalesOrderQuote.OrderNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                .Subject = Replace(.Subject, "<<INVOICENO>>", typSalesOrderQuote.OrderNo)
                .Subject = Replace(.Subject, "<<ORDERNO>>", sRefNo)
                .Subject = Replace(.Subject, "<<DOCUMENT>>", sRefNo)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                ' TextField3 is read back by this class's GetMailAttachment as the PDF name.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With
            lstReturn.Add(typEmailLogLine)
            For Each typEmailReceiver As cls_Email In typEmailReceivers
                If typEmailReceiver.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typEmailReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, CType(4, ManageParameters.ReturnTypes), False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn
    End Function

#End Region

    ''' <summary>
    ''' Quote variant of the filename pattern. &lt;&lt;QUOTENO&gt;&gt; and &lt;&lt;INVOICENO&gt;&gt;
    ''' get the bare order number and &lt;&lt;DOCUMENTNO&gt;&gt; gets the pair.
    ''' &lt;&lt;ORDERNO&gt;&gt; is not replaced here, so a pattern using it keeps the literal text.
    ''' For example, "Quote_&lt;&lt;QUOTENO&gt;&gt;" gives "Quote_1001.pdf".
    ''' </summary>
    Public Shared Function GetFilename(typSalesOrderQuote As cls_SalesOrder, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As clsConnectionVars) As String
        Dim sFilename As String = ""
        Try
            Dim sTemp As String = typEmailTemplate.Filename
            With typSalesOrderQuote
                sFilename = Replace(Replace(Replace(sTemp, "<<QUOTENO>>", .OrderNo), "<<DOCUMENTNO>>", .OrderNo & "-" & .BackOrderNo), "<<INVOICENO>>", .OrderNo) & ".pdf"
            End With
            Return sFilename
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after the Catch, returning the empty initial value when the Replace line
        ' threw.
        GetFilename = sFilename
    End Function

    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim typReturn As New List(Of System.Net.Mail.Attachment)
        Try
            Dim sFileName As String = ""
            Dim lOrderID As Long = 0


            lOrderID = typEmailLogLines.RefID
            sFileName = typEmailLogLines.TextField3
            Dim mailattachment As System.Net.Mail.Attachment
            ' Uses the same print routine as the sales-order class, but passes True as the fifth
            ' argument where that class passes False. The path rules and the empty-list result on
            ' failure are the same.
            If clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(lOrderID,
                                                                    sOutputFolder,
                                                                   sFileName,
                                                                   typConnection,
                                                                   True, Nothing) Then
                mailattachment = New System.Net.Mail.Attachment(sOutputFolder & sFileName)
                typReturn.Add(mailattachment)
                mailattachment = Nothing
            End If

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Only a flag; there is nothing to release.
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
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

Public Class clsEmail_RejectedCustomerOrder
    Implements IDisposable

#Region "   Email"
    ''' <summary>
    ''' Here RefID is treated as the debtor ID. Unlike the pro-forma classes, nothing checks that
    ''' the debtor was found before its ID is used for receivers.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        bReturn = False
        Try


            Dim lstEmail_ToSend As New List(Of cls_EmailLogLines)
            Dim lstEmailReceiver As List(Of cls_Email)
            Dim typDebtor As cls_Debtor
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            'GET DEBTOR
            typDebtor = clsDebtor.GetDebtor(typEmailLogLine.RefID, typConnection, True, False)

            'GET TEMPLATE FOR RejectedCustomerOrder
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.RejectedCustomerOrder, typEmailLogLine.ID, typConnection, False, 0)
            'TEST IF EMAILTEMPLATE EXISTS
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Function
            End If
            'GET TEMPLATERECEIVERS EMAIL ADDRESSES
            lstEmailReceiver = clsEmail_Common.GetDebtor_ReceiverEmail(typDebtor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
            'TEST IF CUSTOMER HAS CONTACTS
            If lstEmailReceiver.Count < 1 Then
                ' No contacts means nothing is saved and the function returns False.
                Exit Function
            End If
            'CREATE EMAIL LINES


            lstEmail_ToSend = GetEmailLogLines(typDebtor, lstEmailReceiver, typEmailTemplate, typEmailLogLine, typConnection)
            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmail_ToSend, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Unlike the pro-forma versions, this does not set RefNo or TextField3. Whatever the caller
    ''' put there stays, and TextField1 to TextField3 feed the subject placeholders.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typDebtor As cls_Debtor, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate,
                                             typEmailLogLine As cls_EmailLogLines,
                                             typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstReturn As New List(Of cls_EmailLogLines)
        Try


            If typEmailReceivers.Count < 1 Then
                Return lstReturn
            End If

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                'Replace subject values
                .Subject = Replace(.Subject, "<<ORDERREFERENCE>>", .TextField1, , , CompareMethod.Text)
                .Subject = Replace(.Subject, "<<CUSTOMERREFERENCE>>", .TextField2, , , CompareMethod.Text)
                .Subject = Replace(.Subject, "<<FILENAME>>", .TextField3, , , CompareMethod.Text)
                ' Both statuses start as the pending value, as in the other classes.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))

                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With
            ' Added before the address loop, so the returned object carries every address added
            ' below.
            lstReturn.Add(typEmailLogLine)
            For Each typEmailReceiver As cls_Email In typEmailReceivers
                ' Whitespace-only addresses are skipped. Each kept address gets the status ID
                ' looked up under "EMAILLOGDETAIL_STATUS".
                If typEmailReceiver.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typEmailReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, CType(4, ManageParameters.ReturnTypes), False))
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Only a flag; Dispose releases nothing else.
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
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
