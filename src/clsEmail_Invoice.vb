' Turns an invoice or credit note into a pending email log line, then renders the PDF attachment
' when that line is sent. CreateEmail loads the invoice header, picks the invoice or credit-note
' template by record type, validates it and gathers receiver addresses. It then passes them to
' GetEmailLogLines, which fills the caller's log line, and saves the result. The run type is
' stored in NumField1 and the file name in TextField3. GetMailAttachment later reads both back to
' choose a report, producing the PDF through PrintSingleInvoice or, for sales orders, an in-memory
' stream. Errors go to the connection's handler rather than propagating, so callers see False, an
' empty string or an empty list.
Imports System.Net.Mail
Imports ICS_Enums

Public Class clsEmail_Invoice
    Implements IDisposable

#Region "IDisposable Support"

    ''' <summary>
    ''' Set by Dispose(Boolean) and checked only there.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

#End Region

    ''' <summary>
    ''' Shared and created lazily by the first WMS invoice attachment, using that call's connection,
    ''' then reused by every later call in the process.
    ''' </summary>
    Shared _typDebtorDefaults As clsDefaultValueVar


    ''' <summary>
    ''' Fills the passed-in log line in place rather than creating a new one, so the returned list
    ''' holds at most that one object. With no receivers the list is empty and the line is left
    ''' untouched.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstEmailLogLine As New List(Of cls_EmailLogLines)

        Try
            If typEmailReceivers.Count > 0 Then
                Dim sFileName As String = ""
                ' The run type is resolved from the header's NumField10 through the
                ' INVOICE_RUN_TYPE parameter and drives the report choice in GetMailAttachment.
                Dim eType As eInvoiceRunType = clsParamVar.GetEnum(typConnection, "INVOICE_RUN_TYPE", typInvoice.NumField10, ManageParameters.ReturnTypes.NumField1)

                sFileName = GetFilename(typInvoice, typEmailTemplate, typConnection)

                typEmailLogLine.BCC = typEmailTemplate.BCCEmail
                typEmailLogLine.CC = typEmailTemplate.CCEmail
                typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
                typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                typEmailLogLine.RefNo = typInvoice.InvoiceNo
                typEmailLogLine.Sender = typEmailTemplate.Sender
                typEmailLogLine.Subject = typEmailTemplate.Subject
                ' Both invoice and credit-note placeholders take InvoiceNo. For example "Invoice
                ' <<INVOICENO>> for <<CUSTOMERNO>>" with InvoiceNo 1001 and CustCode ABC becomes
                ' "Invoice 1001 for ABC".
                typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo)
                typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CREDITNOTENO>>", typInvoice.InvoiceNo)
                typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)
                typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
                ' These two fields are the only inputs GetMailAttachment reads besides RefID, so
                ' they must stay in step with its Select Case.
                typEmailLogLine.NumField1 = eType
                typEmailLogLine.TextField3 = sFileName
                typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
                ' Added before the addresses, so if the loop throws, the caller still gets the
                ' line with only the addresses added so far.
                lstEmailLogLine.Add(typEmailLogLine)

                For Each typEmail In typEmailReceivers
                    ' A blank address is reported and skipped, but the loop continues. If every
                    ' address is blank, the line is still returned with no addresses.
                    If typEmail.EmailAddress.Trim = "" Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_18", {typInvoice.ID, typEmail.EmailAddress})), MsgBoxStyle.Critical)
                    Else
                        ' Each address gets its own detail status, looked up from the
                        ' EMAILLOGDETAIL_STATUS parameter list.
                        typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4))
                    End If
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstEmailLogLine
    End Function

    ''' <summary>
    ''' Returns True only when SaveOrUpdateEmailLogLines succeeds. Every GoTo FinishOff path, and
    ''' any exception, returns False with nothing saved. The caller's typEmailLogLine is modified in
    ''' place, and RefID must hold the invoice header ID.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(typEmailLogLine.RefID, typConnection)
            GC.Collect()
            GC.Collect()

            ' The record type comes from Type_InvCred. Invoice and ServiceInvoice share the
            ' invoice template, while any other type is reported with the type name and invoice
            ' ID.
            Select Case clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvoice.Type_InvCred, ManageParameters.ReturnTypes.NumField1)
                Case eInvoiceRecordType.Invoice, eInvoiceRecordType.ServiceInvoice
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Invoice, typInvoice.ID, typConnection)
                Case eInvoiceRecordType.CreditNotes
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CreditNotes, typInvoice.ID, typConnection)
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_26", {CType(clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvoice.Type_InvCred, ManageParameters.ReturnTypes.NumField1), eInvoiceRecordType).ToString, typInvoice.ID})), MsgBoxStyle.Critical)
                    ' Jumping to FinishOff skips the save, so no log line is written for an
                    ' unhandled record type.
                    GoTo FinishOff
            End Select
            GC.Collect()
            GC.Collect()

            ' Validation reports its own errors, so an invalid template just stops here with
            ' False.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then GoTo FinishOff

            ' The base receiver list comes from the debtor, filtered by the template's receiver
            ' email type.
            typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typInvoice.CustID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)

            ' Manual invoices with NumField6 above zero also get addresses from that
            ' SENDERRECEIVER reference. If it has none of the template's receiver type, its
            ' default email is added, but only when non-empty.
            If (clsParamVar.GetEnum(typConnection, "INVOICE_RUN_TYPE", typInvoice.NumField10, ManageParameters.ReturnTypes.NumField1) = eInvoiceRunType.Manual_Invoice AndAlso typInvoice.NumField6 > 0) Then
                Dim typEmails As List(Of cls_Email)

                typEmails = clsEmail.GetEmails(ReferenceType.SENDERRECEIVER, typInvoice.NumField6, typConnection, typEmailTemplate.ReceiverEmailTypeID)

                If typEmails Is Nothing OrElse typEmails.Count = 0 Then
                    Dim typEmail As cls_Email
                    typEmail = clsEmail.GetDefaultEmail(ReferenceType.SENDERRECEIVER, typInvoice.NumField6, typConnection)

                    If typEmail.EmailAddress <> "" Then
                        typEmailReceivers.Add(typEmail)
                    End If
                Else
                    typEmailReceivers.AddRange(typEmails)
                End If
            End If

            ' Checked after the extra addresses are merged, so a manual invoice can proceed even
            ' when the debtor itself has no addresses.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", {typInvoice.CustCode})), MsgBoxStyle.Critical)
                GoTo FinishOff
            End If

            lstEmailLogLines = GetEmailLogLines(typInvoice, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)

            typInvoice = Nothing
            typEmailReceivers.Clear()
            typEmailReceivers = Nothing
            typEmailTemplate = Nothing
            ' Only the local list is cleared; the log line object itself stays populated for the
            ' caller.
            lstEmailLogLines.Clear()

            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

FinishOff:
        Return bReturn
    End Function

    ''' <summary>
    ''' Applies the same placeholder substitution as the subject and appends ".pdf". A template
    ''' "INV_&lt;&lt;INVOICENO&gt;&gt;" with InvoiceNo 1001 gives "INV_1001.pdf". On an exception it
    ''' returns "" after reporting.
    ''' </summary>
    Public Shared Function GetFilename(typInvoice As cls_FMS_InvoiceHeader, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As clsConnectionVars) As String
        Dim sFilename As String = ""

        Try
            sFilename = Replace(typEmailTemplate.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo)
            sFilename = Replace(sFilename, "<<CREDITNOTENO>>", typInvoice.InvoiceNo)
            sFilename = Replace(sFilename, "<<CUSTOMERNO>>", typInvoice.CustCode) & ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sFilename
    End Function

    ''' <summary>
    ''' Returns zero or one attachment. sOutputFolder is concatenated directly with the file name,
    ''' so it must already end with a path separator. Disposing the attachments is left to the
    ''' caller.
    ''' </summary>
    Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim typReturn As New List(Of System.Net.Mail.Attachment)

        Try
            Dim bCreated As Boolean = False
            Dim sFileName As String = ""
            Dim lInvoiceID As Long = typEmailLogLines.RefID
            Dim eType As eInvoiceRunType
            Dim msPDF As System.IO.MemoryStream = Nothing

            Dim attachment As System.Net.Mail.Attachment

            sFileName = typEmailLogLines.TextField3
            eType = typEmailLogLines.NumField1

            Select Case eType
                Case eInvoiceRunType.Manual_Invoice
                    bCreated = PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.Fin_DebtorManualInvoice, sOutputFolder, sFileName, typConnection)

                Case eInvoiceRunType.Manual_CreditNotes
                    bCreated = PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.Fin_DebtorManualCreditNote, sOutputFolder, sFileName, typConnection)

                ' Consignment runs re-read the header. Credit notes get the TMS credit-note form.
                ' Otherwise NumField3 is compared with the INVOICE_TYPE parameter ID returned for
                ' NumField1 value 1, giving the detailed form on a match and the consolidated form
                ' otherwise.
                Case eInvoiceRunType.Consignment
                    Dim typInvHead As cls_FMS_InvoiceHeader
                    typInvHead = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
                    Dim eRType = clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvHead.Type_InvCred, ManageParameters.ReturnTypes.NumField1)

                    If eRType = eInvoiceRecordType.CreditNotes Then
                        bCreated = PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.TMS_CreditNote, sOutputFolder, sFileName, typConnection)

                    ElseIf typInvHead.NumField3 = Val(typConnection.prmParameters.GetParamID("INVOICE_TYPE", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.ID)) Then
                        bCreated = PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.TMS_Invoice_Detailed, sOutputFolder, sFileName, typConnection)
                    Else
                        bCreated = PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.TMS_Invoice_Consolidated, sOutputFolder, sFileName, typConnection)
                    End If

                ' The sales-order PDF comes back as a MemoryStream instead of being printed to
                ' sOutputFolder. A non-null stream counts as created and switches the attachment
                ' branch below.
                Case eInvoiceRunType.SalesOrder
                    Dim typSalesOrderPrint As New clsSalesOrderPrint
                    Try
                        msPDF = typSalesOrderPrint.PrintInvoicePDF(lInvoiceID, "", "", typConnection)
                        If Not msPDF Is Nothing Then
                            bCreated = True
                        End If
                    Finally
                        typSalesOrderPrint.Dispose()
                    End Try

                Case eInvoiceRunType.WMS_Invoice
                    Dim lPrintFormID As Long = 0
                    ' The print form ID stays 0, the same as PrintSingleInvoice's default, unless
                    ' the DDEF_SHOW_WMS_INVOICE_FORMS debtor default is set. In that case the
                    ' debtor's own WMS email format is used.
                    If _typDebtorDefaults Is Nothing Then _typDebtorDefaults = New clsDefaultValueVar(typConnection, "DEBTOR_DEFAULTS")
                    If _typDebtorDefaults.GetValue_HideValue("DDEF_SHOW_WMS_INVOICE_FORMS") Then lPrintFormID = GetDebtorEmailFormatID(lInvoiceID, typConnection)

                    bCreated = PrintSingleInvoice(lInvoiceID, enumICSFormsReportItem.WMS_Invoice, sOutputFolder, sFileName, typConnection, lPrintFormID)

                Case Else
                    ' bCreated stays False, so an unknown run type yields an empty list rather
                    ' than an exception.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unknown Invoice Run Type [" & eType.ToString & "]", MsgBoxStyle.Critical)
            End Select

            If bCreated = True Then
                If msPDF Is Nothing Then
                    ' File-based reports are attached from the path they were printed to, so the
                    ' file must still exist at this point.
                    attachment = New System.Net.Mail.Attachment(sOutputFolder & sFileName)
                    typReturn.Add(attachment)
                    attachment = Nothing
                Else
                    'MUST SET THE POSITION TO 0 OTHERWISE THE STREAM POINTER IS MOVED TO THE END OF THE STREAM
                    msPDF.Position = 0
                    ' sFileName names the stream attachment, so the recipient still sees the .pdf
                    ' name taken from the log line.
                    attachment = New System.Net.Mail.Attachment(msPDF, sFileName)

                    typReturn.Add(attachment)
                    attachment = Nothing
                End If
            End If

            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns the form's Print result. The form object is disposed in the Finally block even when
    ''' Print throws, and the exception is then reported so the method returns False. The
    ''' destination is fixed to SaveToPDF both in the constructor and on the property, and the
    ''' output path is folder plus file name.
    ''' </summary>
    Public Shared Function PrintSingleInvoice(ByVal lInvoiceID As Long, ByVal eReportItem As enumICSFormsReportItem, ByVal sOutputFolder As String, ByVal sFilename As String, typConnection As clsConnectionVars, Optional lPrintFormID As Long = 0) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim typICSFormsMSWord As clsICSForms

            typICSFormsMSWord = New clsICSForms(typConnection, eReportItem, enumICSFormsOutputDestination.SaveToPDF, lPrintFormID)
            Try

            typICSFormsMSWord.Criteria("InvoiceID") = lInvoiceID
            typICSFormsMSWord.ReportDestination = enumICSFormsOutputDestination.SaveToPDF

            typICSFormsMSWord.ReportFilename = sOutputFolder & sFilename

            typICSFormsMSWord.SetLegacyArguments(lInvoiceID, sOutputFolder, sFilename)

            'Do the report
            bReturn = typICSFormsMSWord.Print
            Finally
                typICSFormsMSWord.Dispose()
            End Try

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Looks up the debtor's WMSInvoiceEmailFormatID by joining the invoice header to its debtor.
    ''' It returns 0 when no row is found, when the query errors, or when the column is null.
    ''' </summary>
    Private Shared Function GetDebtorEmailFormatID(lInvoiceID As Long, typConnection As clsConnectionVars) As Long
        Dim lReturn As Long

        Try
            Dim sSQL As String = ""
            ' lInvoiceID is a Long, so it is concatenated into the SQL as a plain number.
            sSQL = "SELECT Debtor.WMSInvoiceEmailFormatID FROM FMS_InvoiceHeader INNER JOIN Debtor ON Debtor.ID = FMS_InvoiceHeader.CustID WHERE FMS_InvoiceHeader.ID = " & lInvoiceID


            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Function returns lReturn's default of 0 after reporting the connector's
                    ' error.
                    Exit Function

                Case DBConnector.TrueFalseErrorType.True
                    Exit Function
            End Select

            ' Reads only the first row. A DBNull value fails the conversion to Long and is
            ' reported by the Catch, leaving 0.
            lReturn = ds.Tables(0).Rows(0).Item("WMSInvoiceEmailFormatID")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lReturn
    End Function

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' The class holds no resources, so Dispose only records that it ran.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Suppressing finalization matches the standard dispose pattern; the class defines no
        ' finalizer of its own.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
