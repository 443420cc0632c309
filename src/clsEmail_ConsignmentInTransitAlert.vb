' Queues an in-transit alert to a consignment's receiver and builds the attachments sent with it.
' CreateEmail uses the log line's RefID as the consignment ID and checks that the consignment and
' its debtor exist. It then loads and validates the Consignment_InTransit_Alert template, finds
' the receiver's addresses through Get_SenderReceiver_Email, and saves the log line filled by
' GetEmailLogLines. GetMailAttachments can add a PDF of the consignment form, named from
' TextField3, and a third-party invoice read from document storage through
' GetThirdPartyInvoiceFileName; each is switched on by its own client preference. Failures are
' reported to the connection's error handler and become False, or an empty or partial list.
Imports CentralHandlerLibrary
Imports System.Net.Mail
Imports System.Net.Mime
Imports ICS_Enums

''' <summary>
''' The alert logic lives in shared methods; an instance is needed only for GetMailAttachments, and
''' disposing it releases nothing because the class keeps no resources.
''' </summary>
Public Class clsEmail_ConsignmentInTransitAlert
    Implements IDisposable
    ''' <summary>
    ''' Returns True only when the consignment and debtor exist, the template validates, at least
    ''' one receiver address is found and the save succeeds; every early exit leaves the result
    ''' False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typConsignmentInfo As cls_TMS_Consignment
            Dim lstEmail_Receivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            typConsignmentInfo = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False)
            ' A returned consignment ID below 1 means RefID matched no consignment.
            If typConsignmentInfo.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", {typEmailLogLine.RefID.ToString})), vbCritical)
                Exit Try
            End If
            'get debtor info 
            Dim typDebtorInfo As cls_Debtor = clsDebtor.GetDebtor(typConsignmentInfo.DebtorID, typConnection, True, False)
            ' The debtor is only checked for existence here; GetEmailLogLines reads the debtor
            ' again when the sender name is blank.
            If typDebtorInfo.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", {typConsignmentInfo.DebtorID.ToString})), vbCritical)
                Exit Try
            End If

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_InTransit_Alert, typConsignmentInfo.ID, typConnection, False, 0)

            ' No error is logged here on a failed validation, so any message about the template
            ' has to come from ValidateEmailTemplate.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Try
            End If

            ' The addresses belong to the consignment's receiver and are filtered by the
            ' template's ReceiverEmailTypeID; if none are found, this is logged with the
            ' consignment ID and the process stops.
            lstEmail_Receivers = Get_SenderReceiver_Email(typConsignmentInfo, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If lstEmail_Receivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_47", {typConsignmentInfo.ID.ToString})), vbCritical)
                Exit Try
            End If

            lstEmailLogLines = GetEmailLogLines(typConsignmentInfo, lstEmail_Receivers, typEmailTemplate, typEmailLogLine, typConnection)
            ' The list saved here holds the single filled log line with its addresses, or is empty
            ' if GetEmailLogLines failed before adding it.
            blnReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Fills the passed log line with template settings and placeholder-replaced text and returns
    ''' it as the only item, or returns an empty list when no receivers are given. The placeholders
    ''' supplied are &lt;&lt;CONSIGNMENTNO&gt;&gt;, &lt;&lt;SENDERNAME&gt;&gt; and
    ''' &lt;&lt;RECEIVERNAME&gt;&gt;.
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
            'if nulll use debtor name
            If String.IsNullOrWhiteSpace(strSenderName) Then
                strSenderName = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, False, False).DebtorName
            End If
            'Get receiver Name
            Dim strReceiverName = typConsignment.ReceiverContactName
            ' The receiver's contact name is preferred; when it is empty or only whitespace,
            ' ReceiverName fills <<RECEIVERNAME>> instead.
            If String.IsNullOrWhiteSpace(strReceiverName) Then
                strReceiverName = typConsignment.ReceiverName
            End If

            htbKeyValues.Clear()
            htbKeyValues.Add("<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
            htbKeyValues.Add("<<SENDERNAME>>", strSenderName)
            htbKeyValues.Add("<<RECEIVERNAME>>", strReceiverName)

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
            ' GetMailAttachments reads this value back to name the consignment PDF, appending .pdf
            ' when it is missing.
            typEmailLogLine.TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htbKeyValues, typConnection) 'filename used to save attachment should be stored in text3
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            ' At most one log line is returned; each receiver address is added to this line rather
            ' than creating another.
            lstEmailLogLines.Add(typEmailLogLine)

            For Each typEmail As cls_Email In typEmailReceivers
                ' Blank addresses are logged and skipped without stopping the loop; an address of
                ' Nothing throws on Trim and ends the loop through the Catch below.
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
    ''' Uses the consignment's ReceiverID, not its SenderID, to find addresses of the requested
    ''' email type; when there are none, the receiver's default addresses are returned instead.
    ''' </summary>
    Public Shared Function Get_SenderReceiver_Email(typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, ByVal lEmailTypeID As Long) As List(Of cls_Email)
        Dim lstEmailDetails As New List(Of cls_Email)
        Try
            lstEmailDetails = clsEmail.GetEmails(ReferenceType.SenderReceiver, typConsignment.ReceiverID, typConnection, lEmailTypeID)
            If lstEmailDetails.Count = 0 Then
                '20140218 this is a business prefrence setting, default status = "EMAIL IF EMPTY"
                lstEmailDetails = clsEmail.GetDefaultEmails(ReferenceType.SenderReceiver, typConsignment.ReceiverID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstEmailDetails
    End Function

    ''' <summary>
    ''' Builds up to two PDF attachments, each gated by its own client preference compared with the
    ''' Yes value: the rendered consignment form and the stored third-party invoice. With both
    ''' preferences off, the list is empty. Because the list is declared outside Try, a failure
    ''' while attaching the invoice still returns the consignment attachment that was already added.
    ''' </summary>
    Public Function GetMailAttachments(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim lstAttachments As New List(Of System.Net.Mail.Attachment)
        Try
            Dim blnAttachmentSuccess As Boolean = True
            'For attachment
            'Attach Consignment
            'Attach TPI
            Dim strConsignmentFileName As String = ""
            Dim strConsignmentStream As New System.IO.MemoryStream
            Dim strFilePath As String = ""
            Dim strTpiFileName As String = ""
            Dim strTPIDocumentID As String = ""

            'Attach Consignment to Email
            If clsClientPreferences.GetClientPrefDefaultID("ATTACH_CONSIGNMENT_TO_IN_TRANSIT_EMAIL", typConnection) = clsYesNoVar.Yes(typConnection) Then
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
                ' The consignment ID reaches the form twice, as the ConsignmentID criterion and as
                ' its legacy arguments.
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
                    ' Attachment reads from the stream's current position, so the rewind above
                    ' makes sure the whole PDF written by Print is included.
                    lstAttachments.Add(typAttachment)
                End If

                ' The form is disposed only after the attachment is built; the MemoryStream it
                ' wrote into stays with the attachment.
                typConsignmentForm.Dispose()
                blnAttachmentSuccess = True
            End If

            'Attach the TPI File from document storage
            If clsClientPreferences.GetClientPrefDefaultID("ATTACH_TPI_TO_IN_TRANSIT_EMAIL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                'Get the file path
                If GetThirdPartyInvoiceFileName(typEmailLogLines.RefID, typConnection, strTPIDocumentID, strTpiFileName) Then
                    ' Reached only when a CO_TPI document row was found; the helper fills in the
                    ' storage ID and the stored file name through its ByRef arguments.
                    strFilePath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentStorage, typConnection)
                    ' A trailing backslash is added when missing so the ID can be appended
                    ' directly: D:\Docs with ID 57 gives D:\Docs\57.
                    If strFilePath.EndsWith("\") = False Then
                        strFilePath = String.Format("{0}\", strFilePath)
                    End If

                    ' The file on disk is named by its DocumentStorage ID, while the attachment
                    ' shows the stored file name. A missing file throws here, and the Catch
                    ' returns whatever was attached before. FileShare.Read lets other readers open
                    ' the file at the same time.
                    Dim fsStream As New System.IO.FileStream(String.Format("{0}{1}", strFilePath, strTPIDocumentID), System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

                    'Use ICS MIME Type
                    Dim typAttachmentMime As New System.Net.Mime.ContentType("application/pdf")
                    'Set the attachment name
                    typAttachmentMime.Name = strTpiFileName
                    'Reset Stream Position
                    fsStream.Position = 0
                    'Add Attachment to lstReturn
                    Dim typAttachment As New System.Net.Mail.Attachment(fsStream, typAttachmentMime)
                    ' The FileStream is handed to the attachment unclosed, so it stays open until
                    ' the attachment is disposed.
                    lstAttachments.Add(typAttachment)
                End If
            End If



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstAttachments
    End Function

    'this will get the third party invoice file name stored in the document storage for the respective consignment 
    Private Shared Function GetThirdPartyInvoiceFileName(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, ByRef sTPIDocumentID As String, ByRef sTPIFileName As String) As Boolean
        Try
            Dim strSQL As String = ""
            Dim datadsFiles As DataSet
            strSQL = ""
            strSQL &= " SELECT "
            strSQL &= vbTab & "  DOC.ID AS DocStorageID "
            strSQL &= vbTab & ", DOC.Filename "
            ' The joins go from the consignment to its customer order and then to document storage
            ' rows that reference that order, keeping only rows whose reference type parameter is
            ' CUSTOMER_ORDER and whose category is CO_TPI.
            strSQL &= " FROM TMS_Consignment " & vbNewLine
            strSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID " & vbNewLine
            strSQL &= " INNER JOIN DocumentStorage DOC ON DOC.ReferenceID = CustomerOrder.ID " & vbNewLine
            strSQL &= " INNER JOIN Param P_RefType on P_RefType.Param = 'DOC_STORAGE_REF_TYPE' AND P_RefType.ID = DOC.ReferenceTypeID AND P_RefType.Code = 'CUSTOMER_ORDER' " & vbNewLine
            strSQL &= " INNER JOIN Param P_Category on P_Category.Param = 'DOCUMENT_STORAGE_CATEGORY' AND P_Category.ID = DOC.CategoryID AND P_Category.Code = 'CO_TPI' " & vbNewLine
            ' The ID is a Long, so concatenating it puts a plain number into the SQL text.
            strSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID
            datadsFiles = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty gives one of three results: Error is logged with the connector's last
            ' exception, False means rows exist, and True (no rows) falls through to Return False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(datadsFiles)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is used when the order has several invoice documents, and
                    ' with no ORDER BY that row is whichever the database returns first. Column
                    ' lookup by name falls back to ignoring case, so FileName matches the selected
                    ' Filename column.
                    sTPIFileName = datadsFiles.Tables(0).Rows(0).Item("FileName").ToString()
                    sTPIDocumentID = datadsFiles.Tables(0).Rows(0).Item("DocStorageID").ToString()
                    Return True
            End Select
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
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
