' Turns two kinds of consignment notification, a pickup notice and a proof of delivery (POD), into
' pending email log entries, and builds the PDF attachments those entries need. Each CreateEmail
' loads the consignment named by the log line's RefID, loads and validates the matching email
' template, and resolves the recipients. GetEmailLogLines then fills that same log line in place
' from the template, replaces the placeholders in the subject, body and file name, and adds each
' non-blank address before the line is saved. When the mail is sent, GetMailAttachment reads RefID
' and TextField3 back from the log line to render or fetch the PDFs, and GetPODInvoiceAttachments
' repeats the POD step for every consignment on an invoice. Failures are reported through the
' connection's handler rather than thrown, so callers see False, an empty list or a partial list.
Imports System.Net.Mail
Imports System.IO
Imports System.Windows.Forms
Imports System.Net.Mime
Imports DBConnector.clsDataAccess
Imports CentralHandlerLibrary.Handler

''' <summary>
''' Queues a pickup notification email for a consignment and renders the pickup notification report
''' as an in-memory PDF attachment.
''' </summary>
Public Class clsEmail_PickupNotification
    Implements IDisposable


    ''' <summary>
    ''' Returns True only when the consignment, template and at least one recipient are found and
    ''' SaveOrUpdateEmailLogLines succeeds. Every early exit logs through the handler and returns
    ''' False, and an exception leaves bSuccess at False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines,
                                       ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim typEmailLogLines As List(Of cls_EmailLogLines) = New List(Of cls_EmailLogLines)

            Dim typConsignment As cls_TMS_Consignment
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate = New cls_EmailDocumentTemplate

            ' An ID below 1 means no consignment was found for RefID; nothing is queued and an
            ' error is logged.
            typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False)
            If typConsignment.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", typConsignment.ID.ToString)), MsgBoxStyle.Critical)
                Return False
            End If

            ' The template is looked up by notification type and consignment ID;
            ' ValidateEmailTemplate decides whether it is usable before any recipient lookup.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PickupNotification, typConsignment.ID, typConnection, False, 0)

            'Validate Email_Template
            If Not (clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection)) Then
                Return False
            End If

            ' Recipients are the consignment sender's addresses of the email type the template
            ' asks for; only when that returns none does the code fall back to the sender's
            ' default addresses.
            typEmailReceivers = clsEmail.GetEmails(ReferenceType.SENDERRECEIVER, typConsignment.SenderID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If typEmailReceivers.Count = 0 Then
                typEmailReceivers = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, typConsignment.SenderID, typConnection)
            End If

            ' Checked after the fallback, so this fails only when both the typed and the default
            ' lookups came back empty.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_42", typConsignment.Consignment_Number)), MsgBoxStyle.Critical)
                Return False
            End If

            Dim lst As List(Of cls_EmailLogLines)

            ' The list returned holds the caller's own log line object, now filled with template
            ' content and addresses, which is what gets saved.
            lst = GetEmailLogLines(typConsignment, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            bSuccess = clsEmailLogLines.SaveOrUpdateEmailLogLines(lst, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Fills the passed log line in place and returns it as the only item of a new list, or returns
    ''' an empty list when there are no receivers or an exception occurs before it is added.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typConsignment As cls_TMS_Consignment, _
                                             ByVal typEmailReceivers As List(Of cls_Email), _
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                             ByVal typEmailLogLine As cls_EmailLogLines, _
                                             ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines = New List(Of cls_EmailLogLines)
        Try

            ' With no receivers the empty list is returned, so the save in CreateEmail gets
            ' nothing to write.
            If Not (typEmailReceivers.Count > 0) Then
                Exit Try
            End If

            ' replace email template <<field>> with consignment details
            Dim hsTbl As Hashtable = New Hashtable
            hsTbl.Clear()
            ' Only the consignment number is available as a placeholder in pickup templates; any
            ' other <<...>> token is passed to ReplaceHashValues with no value for it in this
            ' table.
            hsTbl.Add("<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .RefNo = typConsignment.Consignment_Number
                .Sender = typEmailTemplate.Sender
                ' The line and its group both start in the Pending status, looked up by ID from
                ' the status parameter list.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, hsTbl, typConnection)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                ' The body is replaced through the overload with the extra True argument, while
                ' the subject and file name use the shorter form.
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, hsTbl, True, typConnection)
                ' TextField3 carries the attachment file name that GetMailAttachment later gives
                ' to the PDF. If the template file name resolves to an empty string,
                ' "Consignment.pdf" is used so the attachment is still produced.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, hsTbl, typConnection)
                If .TextField3 = "" Then
                    .TextField3 = "Consignment.pdf"
                End If
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            ' The line is added before the addresses; because the list holds the same object,
            ' addresses added in the loop below are part of what is saved.
            typEmailLogLines.Add(typEmailLogLine)

            For Each typEmail As cls_Email In typEmailReceivers
                ' A blank address is logged and skipped without stopping the loop, so the other
                ' receivers are still added.
                If typEmail.EmailAddress.Trim = "" Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_43", typConsignment.Consignment_Number)), MsgBoxStyle.Critical)

                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (typEmailLogLines)
    End Function

    ''' <summary>
    ''' Instance method, unlike the Shared POD version. It reprints the pickup notification report
    ''' for the line's consignment into a memory stream and wraps the result as a PDF attachment.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of Net.Mail.Attachment)
        Dim typEnd As EnumEmailLogDetailRunType

        Dim objMailAttachments As List(Of Net.Mail.Attachment) = New List(Of Net.Mail.Attachment)
        Try
            ' The report writes into this stream, and the attachment reads from the same stream,
            ' so it has to stay open until the mail is sent.
            Dim memstream As MemoryStream = New MemoryStream()
            Dim sContentType As String = "application/pdf"
            typEnd = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)

            Dim typConsignment = clsConsignment.GetConsignment(typEmailLogLines.RefID, typConnection, False)

            ' A missing consignment gives back an empty attachment list rather than an error.
            If typConsignment.ID < 1 Then Exit Try

            '    Proceed to print the Pick up Notification here 
            Dim typICSForm As New clsICSForms(typConnection, enumICSFormsReportItem.PickupNotification)

            ' The report is filtered by consignment ID and sent to a PDF stream instead of a file
            ' or printer.
            typICSForm.Criteria("ConsignmentID") = typConsignment.ID

            typICSForm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
            typICSForm.ReportStream = memstream
            ' An attachment is added only when Print reports success and the log line has a file
            ' name in TextField3. Otherwise the list stays empty.
            If typICSForm.Print Then
                If Not typEmailLogLines.TextField3 = "" Then

                    Dim typContType As ContentType
                    ' The content type's Name becomes the attachment's file name as the recipient
                    ' sees it, taken from TextField3, for example "Consignment.pdf".
                    typContType = New ContentType(sContentType)
                    typContType.Name = typEmailLogLines.TextField3
                    ' The report leaves the stream positioned at its end. Rewinding it lets the
                    ' attachment read the PDF from the first byte instead of an empty remainder.
                    memstream.Position = 0

                    Dim typAttachment As Net.Mail.Attachment = New Net.Mail.Attachment(memstream, typContType)

                    objMailAttachments.Add(typAttachment)
                End If
            End If
            Call GC.Collect()
            Call GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objMailAttachments
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call so later calls do nothing; the class holds no resources to
    ''' release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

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

''' <summary>
''' Queues a proof-of-delivery email to a consignment's debtor and gathers the POD attachments, both
''' for a single consignment and for all consignments on an invoice.
''' </summary>
Public Class clsEmail_ConsignmentPOD
    Implements IDisposable

    ''' <summary>
    ''' Same flow as the pickup version, with an extra debtor lookup. Recipients come from the
    ''' debtor instead of the sender, and there is no fallback to default addresses.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines,
                                       ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim typEmailLogLines As List(Of cls_EmailLogLines) = New List(Of cls_EmailLogLines)

            Dim typConsignment As cls_TMS_Consignment
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate = New cls_EmailDocumentTemplate

            typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False)
            If typConsignment.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", typEmailLogLine.RefID)), MsgBoxStyle.Critical)
                Return False
            End If

            'Get Debtor
            Dim typDebtor = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True, False)
            ' The debtor must exist because its number and name fill the template placeholders and
            ' appear in the error messages below.
            If typDebtor.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", typConsignment.DebtorID.ToString)), MsgBoxStyle.Critical)
                Return False
            End If

            '    Proceed to process the email Template (else do nothing)
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_POD, typConsignment.ID, typConnection, False, 0)

            'Validate Email_Template
            If Not (clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection)) Then
                Return False
            End If

            ' Receiver addresses are picked by debtor, the template's TemplateForID and its
            ' receiver email type.
            typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typConsignment.DebtorID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)


            ' No recipients means nothing is queued; the error names the debtor number so the
            ' missing setup can be found.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", typDebtor.DebtorNo)), MsgBoxStyle.Critical)
                Return False
            End If

            Dim lst As List(Of cls_EmailLogLines)
            lst = GetEmailLogLines(typEmailReceivers, typEmailTemplate, typEmailLogLine, typConsignment, typDebtor, typConnection)

            bSuccess = clsEmailLogLines.SaveOrUpdateEmailLogLines(lst, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Same contract as the pickup version: returns a one-item list holding the caller's log line,
    ''' filled in place, or an empty list when there are no receivers or an exception occurs first.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typEmailReceivers As List(Of cls_Email),
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines,
                                             ByVal typConsignment As cls_TMS_Consignment,
                                             ByVal typDebtor As cls_Debtor,
                                             ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines = New List(Of cls_EmailLogLines)
        Try

            If Not (typEmailReceivers.Count > 0) Then
                Exit Try
            End If

            ' replace email template <<field>> with debtor details
            Dim hsTbl As Hashtable = New Hashtable
            hsTbl.Clear()
            ' POD templates can use consignment number, consignment reference, customer reference,
            ' debtor number and debtor name as placeholders.
            hsTbl.Add("<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
            hsTbl.Add("<<CONSIGNMENTREF>>", typConsignment.Consignment_Reference)
            hsTbl.Add("<<CUSTOMERREF>>", typConsignment.CustomerReference)
            hsTbl.Add("<<CUSTOMERNO>>", typDebtor.DebtorNo)
            hsTbl.Add("<<CUSTOMERNAME>>", typDebtor.DebtorName)

            With typEmailLogLine
                .Sender = typEmailTemplate.Sender
                .CC = typEmailTemplate.CCEmail
                .BCC = typEmailLogLine.BCC
                .ReplyTo = typEmailTemplate.ReplyTo
                .RefNo = typConsignment.Consignment_Number
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, hsTbl, typConnection)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, hsTbl, True, typConnection)
                ' Here TextField3 keeps whatever the template file name resolves to, even an empty
                ' string; GetMailAttachment then adds the ".pdf" extension when it builds the file
                ' name.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, hsTbl, typConnection)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            typEmailLogLines.Add(typEmailLogLine)

            For Each typEmail As cls_Email In typEmailReceivers
                ' A blank address is reported with the debtor number and skipped; the remaining
                ' addresses are still added.
                If typEmail.EmailAddress.Trim = "" Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_25", typDebtor.DebtorNo, typEmail.EmailAddress)), MsgBoxStyle.Critical)

                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (typEmailLogLines)
    End Function

    ''' <summary>
    ''' Collects up to two attachments: a copy of the consignment's stored POD image file and a
    ''' freshly rendered POD report. Both are written into sOutputFolder, which is joined to the
    ''' file name with no separator added, so it has to end with one.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String,
                                             ByVal typEmailLogLines As cls_EmailLogLines,
                                             ByVal typConnection As clsConnectionVars) As List(Of Net.Mail.Attachment)
        Dim typPOD As New cls_POD

        Dim objMailAttachments As List(Of Net.Mail.Attachment) = New List(Of Net.Mail.Attachment)
        Try
            Dim sPrintFile As String
            sPrintFile = ""

            Dim blMoveServerFile As Boolean = False
            ' With no server interface available the image is read directly from the file system
            ' through GetFile; otherwise it is fetched through the server interface.
            If DirectCast(typConnection.chlHandler.ServerInterface, SystemPublicInterface.iPublicInterface) Is Nothing Then
                blMoveServerFile = True
            End If


            With typEmailLogLines
                ' The POD header for the consignment gives the stored image file name and the
                ' header POD ID used further down.
                typPOD = clsPOD.GetPODDetail(.RefID, typConnection, False)

                ' proceed to get the latest POD  - first check the file name inside the consignment
                If Not (typPOD.PODImageFilename.Trim = "") Then

                    ' The saved copy is named after TextField3, not after the stored image file
                    ' name.
                    sPrintFile = typEmailLogLines.TextField3

                    ' Only the bare file name is kept so that the copy always lands in
                    ' sOutputFolder.
                    If sPrintFile.Contains("\") Then
                        sPrintFile = Path.GetFileName(sPrintFile)
                    End If

                    ' Ensures a ".pdf" ending. For example "POD_881" becomes "POD_881.pdf",
                    ' "a.pdf" stays as it is, and an empty name becomes ".pdf".
                    If Len(sPrintFile) > 4 Then
                        If Not (Right(sPrintFile, 4) = ".pdf") Then
                            sPrintFile = sPrintFile & ".pdf"
                        End If
                    Else
                        sPrintFile = sPrintFile & ".pdf"
                    End If


                    ' Any exception while copying the stored image is caught at the end of this
                    ' block without a report, so the rendered POD report below is still attempted.
                    Try
                        ' The image location parameter gets a trailing backslash so that appending
                        ' the image file name forms a full path; when it is empty, the image file
                        ' name is used on its own.
                        Dim sFileLocation As String = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", ManageParameters.SearchParam_SortByTypes.Code, "Default").TextField1

                        If sFileLocation <> "" Then
                            If Right(sFileLocation, 1) <> "\" Then
                                sFileLocation = sFileLocation & "\"
                            End If
                        End If


                        ' The output file is opened before the content is fetched, and the writer
                        ' is closed on every exit from this block.
                        Dim fsSource As FileStream = New FileStream(sOutputFolder & sPrintFile, FileMode.Create)
                        Dim br As BinaryWriter = New BinaryWriter(fsSource)

                        Dim cls_DownloadFile As SystemPublicInterface.cls_FileStructure = New SystemPublicInterface.cls_FileStructure
                        If blMoveServerFile = True Then
                            cls_DownloadFile = GetFile(sFileLocation & typPOD.PODImageFilename, typConnection)
                        Else
                            cls_DownloadFile = typConnection.chlHandler.ServerInterface.GetFile(sFileLocation & typPOD.PODImageFilename)
                        End If
                        ' An empty Filename is how both GetFile and the server interface signal
                        ' that the file was not found; the user is told and no attachment is
                        ' added.
                        If cls_DownloadFile.Filename = "" Then
                            br.Close()
                            typConnection.chlHandler.MLMsg_Handler("FileNotFoundOnServer", MsgBoxStyle.Exclamation, typPOD.PODImageFilename)
                            Exit Try
                        End If
                        ' A found file with no content is reported as empty and also gives no
                        ' attachment.
                        If cls_DownloadFile.FileContent Is Nothing Then
                            br.Close()
                            typConnection.chlHandler.MLMsg_Handler("FileEmpty", MsgBoxStyle.Exclamation)
                            Exit Try
                        End If
                        br.Write(cls_DownloadFile.FileContent)
                        br.Close()
                        fsSource.Close()
                        ' This attachment opens the copied file by path, so the file has to stay
                        ' in the output folder until the mail has been sent.
                        objMailAttachments.Add(New Net.Mail.Attachment(sOutputFolder & sPrintFile))
                    Catch ex As Exception
                    End Try

                End If

                ' The POD IDs come from the consignment's item lines. The header POD ID is used
                ' only when the item lines give none, so a consignment with either source gets the
                ' rendered report.
                Dim objPOD_Image = clsCNItemLine.GetPODList(.RefID, typConnection)
                If typPOD.PODID > 0 And objPOD_Image.Count = 0 Then
                    objPOD_Image.Add(typPOD.PODID)
                End If
                If objPOD_Image.Count > 0 Then

                    ' Create PDF file
                    sPrintFile = "ConsignmentPOD_" & .RefID.ToString & "_" & Now.ToString("yyyyMMdd-HHmmss") & ".pdf"

                    ' The file name has the pattern
                    ' "ConsignmentPOD_<RefID>_<yyyyMMdd-HHmmss>.pdf", so RefID 1502 gives
                    ' "ConsignmentPOD_1502_" followed by the timestamp. Two renders of one
                    ' consignment within the same second would get the same name.
                    Dim typForm = New clsICSForms(typConnection, enumICSFormsReportItem.TMS_POD)
                    typForm.Criteria("ConsignmentID") = typEmailLogLines.RefID
                    typForm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
                    typForm.ReportFilename = sOutputFolder & sPrintFile
                    typForm.Print()
                    ' The form is disposed before the file is attached; the attachment only needs
                    ' the path.
                    typForm.Dispose()

                    objMailAttachments.Add(New Net.Mail.Attachment(sOutputFolder & sPrintFile))
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objMailAttachments
    End Function

    ''' <summary>
    ''' Reads a whole file into a cls_FileStructure, filling content, bare file name and directory.
    ''' An empty path or a missing file returns the structure unfilled, and callers detect that
    ''' through its empty Filename.
    ''' </summary>
    Public Shared Function GetFile(ByVal sFullPathFileName As String,
                                    ByVal typConnection As clsConnectionVars) As SystemPublicInterface.cls_FileStructure
        Dim cls_UpladedFile As New SystemPublicInterface.cls_FileStructure
        Try
            If sFullPathFileName = "" Then Exit Try

            If File.Exists(sFullPathFileName) Then
                With cls_UpladedFile
                    Dim fs As FileStream = New FileStream(sFullPathFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim br As BinaryReader = New BinaryReader(fs)
                    ' VB array bounds are upper indices, so Length - 1 gives exactly Length bytes;
                    ' a zero-length file gives an empty array.
                    Dim bytes(fs.Length - 1) As Byte
                    br.Read(bytes, 0, fs.Length)
                    br.Close()
                    fs.Close()
                    .FileContent = bytes
                    .Filename = System.IO.Path.GetFileName(sFullPathFileName)
                    .DirectoryFullPath = System.IO.Path.GetDirectoryName(sFullPathFileName)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (cls_UpladedFile)
    End Function


    ''' <summary>
    ''' Appends the POD attachments of every qualifying consignment on the invoice to the caller's
    ''' list and returns that same list. On any failure the list is returned with whatever had been
    ''' added so far.
    ''' </summary>
    Public Shared Function GetPODInvoiceAttachments(ByVal lInvoiceID As Long,
                                                    ByVal sOutputFolder As String,
                                                    ByVal typAttachments As List(Of Net.Mail.Attachment),
                                                    ByVal typConnection As clsConnectionVars, ByVal eMyInvoiceRunType As Integer) As List(Of Net.Mail.Attachment)
        Try
            Dim sSql As String = ""
            Dim iRowsToWorkOn As Integer
            Dim sCurrentConsignment As String = ""
            Dim sConsignmentNos As String = ""

            Dim objData As DataSet

            Dim sPODImageFilename As String = ""
            Dim sFileLocation As String = ""
            Dim sPrintFile As String
            Dim typEmailLogLine As New cls_EmailLogLines
            Dim typEnd As EnumEmailLogDetailRunType
            'find the path
            sFileLocation = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", ManageParameters.SearchParam_SortByTypes.Code, "Default").TextField1
            If sFileLocation <> "" Then
                If Right(sFileLocation, 1) <> "\" Then
                    sFileLocation = sFileLocation & "\"
                End If
            End If

            Dim blMoveServerFile As Boolean = False

            If DirectCast(typConnection.chlHandler.ServerInterface, SystemPublicInterface.iPublicInterface) Is Nothing Then
                blMoveServerFile = True
            End If

            ' get list of consignment, check each consignment for an existing image in TMS, then check for POD Table items (via ConsignmentID and or OrderID)

            sSql = "SELECT CNH.PODImageFilename, CNH.Consignment_Number , CNH.ID as ConsignmentID "
            ' Picks the consignments billed on this invoice that have either a stored POD image
            ' name or a header POD ID.
            sSql = sSql & " FROM TMS_Consignment as CNH "
            sSql = sSql & " WHERE CNH.InvoiceID = " & lInvoiceID

            ' DATALENGTH greater than 0 excludes NULL and empty image names, and the OR keeps
            ' consignments that only have a POD record.
            sSql = sSql & " AND (datalength(CNH.PODImageFilename) > 0 OR PODID > 0) "
            sSql = sSql & " order by Consignment_Number "

            ' For this invoice run type the invoice consignment numbers come from the order line
            ' not the Consignment Header InvoiceID
            If eMyInvoiceRunType = 7 Then
                ' For this run type the consignments are reached through the sales order named in
                ' the invoice header's numfield1, via its order lines. One consignment can
                ' therefore appear once per order line.
                sSql = "SELECT CNH.PODImageFilename, CNH.Consignment_Number, CNH.ID AS ConsignmentID " &
                       "FROM FMS_InvoiceHeader as IVH " &
                       " join SalesOrderLine SOL on SOL.SalesOrderID =  IVH.numfield1" &
                       " join TMS_Consignment CNH on CNH.ID = SOL.ConsignmentID " &
                       " WHERE IVH.ID = " & lInvoiceID &
                       " AND (datalength(CNH.PODImageFilename) > 0 OR PODID > 0) " &
                       " order by Consignment_Number "
            End If

            objData = typConnection.dbcConnector.GetDataSet(sSql)
            With typConnection.dbcConnector
                ' An empty result returns the list unchanged. An error result is logged and the
                ' connector's error is cleared before returning, and only a non-empty result goes
                ' on to the loop.
                Select Case .DatasetIsEmpty(objData)
                    Case DBConnector.TrueFalseErrorType.True
                        Exit Try
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        .ClearErrorException()
                        Exit Try
                    Case DBConnector.TrueFalseErrorType.False
                End Select
            End With

            For Each objR As DataRow In objData.Tables(0).Rows
                ' Rows are ordered by consignment number, so duplicate rows for one consignment
                ' sit next to each other; comparing with the previous number makes each
                ' consignment be attached once. For example, rows A, A, B give two calls.
                If Not (sCurrentConsignment = objR("Consignment_Number").ToString.Trim) Then
                    sCurrentConsignment = objR("Consignment_Number").ToString.Trim

                    ' One log line object is reused for every row. Only RefID and TextField3 are
                    ' set, which are the fields GetMailAttachment reads.
                    typEmailLogLine.RefID = CLng(objR("ConsignmentID"))
                    typEmailLogLine.TextField3 = objR("PODImageFilename").ToString.Trim
                    ' TextField3 holds the stored image file name here, so the copied image
                    ' attachment is named after it, with ".pdf" ensured.
                    typAttachments.AddRange(GetMailAttachment(sOutputFolder, typEmailLogLine, typConnection))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (typAttachments)
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call; this class has no resources of its own to release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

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
