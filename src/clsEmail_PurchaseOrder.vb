''' <summary>
''' Turns a queued email log line for a purchase order or purchase forecast into an email record
''' ready to send, and later renders the order as a PDF attachment. CreateEmail loads the order and
''' its supplier, picks the template for the run type and validates it, then finds the supplier's
''' receiver addresses. GetEmailLogLines fills the passed log line from the template, using
''' GetFileName to name the attachment, and CreateEmail saves the result. GetMailAttachment runs
''' later: it reads that stored name back from TextField3 and prints the order to it. Errors go to
''' the connection's handler instead of being thrown.
''' </summary>
Public Class clsEmail_PurchaseOrder
    Implements IDisposable

#Region "Create Email"
    ''' <summary>
    ''' Returns True only when the filled log line was saved. A failed template check, an empty
    ''' receiver list or any caught exception all yield False. RefID on the incoming line is read as
    ''' the purchase order ID.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal iEmailLogLinesTypeID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)

            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim typCreditor As cls_Creditor
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typPurchaseOrder = DBStructure.clsPurchaseOrder.GetPurchaseOrder(typEmailLogLine.RefID, typConnection, False)

            typCreditor = clsCreditor.GetCreditor(typPurchaseOrder.SupplierID, typConnection, True)

            ' A run type matching neither case leaves the new empty template in place, and that
            ' instance is what reaches ValidateEmailTemplate.
            Select Case iEmailLogLinesTypeID
                Case EnumEmailLogDetailRunType.PurchaseOrder
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PurchaseOrder, typPurchaseOrder.ID, typConnection, False, typPurchaseOrder.EnteredByID)
                Case EnumEmailLogDetailRunType.PurchaseForecast
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PurchaseForecast, typPurchaseOrder.ID, typConnection, False, typPurchaseOrder.EnteredByID)
            End Select

            ' Exit Function here returns the Boolean default, False, and nothing is saved.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Function
            ' The lookup is narrowed by the order's SupplierSenderReceiverID as well as by the
            ' template's target and receiver type.
            typEmailReceivers = clsEmail_Common.GetCreditor_ReceiverEmail(typPurchaseOrder.SupplierID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, typPurchaseOrder.SupplierSenderReceiverID)
            ' With no receivers, the supplier code is reported and the line is not saved.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler("CreateEmail", New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_29", {typCreditor.Code})), MsgBoxStyle.Critical)
                Exit Function
            Else
                typEmailLogLines = GetEmailLogLines(typCreditor, typPurchaseOrder, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

                bRet = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("CreateEmail", ex, MsgBoxStyle.Critical)

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' The returned list holds at most one entry: the passed log line, with its fields copied from
    ''' the template and one address added per non-blank receiver. After an exception the list is
    ''' returned as it stood, which is empty if the failure came before the line was added.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typCreditor As cls_Creditor, ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim iRet As New List(Of cls_EmailLogLines)

        Try
            Dim sFilename As String = ""

            sFilename = GetFileName(typCreditor, typPurchaseOrder, typEmailTemplate, typConnection)

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typPurchaseOrder.OrderNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.TextField1 = typCreditor.Code
            ' The match is case-sensitive (Binary), so "<<orderno>>" would stay in the subject
            ' unchanged.
            typEmailLogLine.Subject = Replace(typEmailTemplate.Subject, "<<ORDERNO>>", typPurchaseOrder.OrderNo, , , CompareMethod.Binary)
            With typEmailLogLine
                sFilename = Replace(sFilename, "<<ORDERNO>>", typPurchaseOrder.OrderNo, , , CompareMethod.Binary)

                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
                ' GetMailAttachment later prints to the name stored in TextField3, so this field
                ' carries the name from creation to sending.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

                iRet.Add(typEmailLogLine)

                For Each typEmail In typEmailReceivers
                    ' A blank address is reported and skipped, and the loop carries on with the
                    ' remaining receivers.
                    If typEmail.EmailAddress.Trim = "" Then
                        typConnection.chlHandler.Err_Handler("GetEmailLogLines", New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_30", {typCreditor.Code, typEmail.EmailAddress})), MsgBoxStyle.Critical)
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
    ''' Builds the PDF name from the template's Filename: "PO_&lt;&lt;ORDERNO&gt;&gt;" with order
    ''' number 1001 becomes "PO_1001.pdf". A blank or whitespace-only name is reported and returned
    ''' as "" with no ".pdf" suffix.
    ''' </summary>
    Private Shared Function GetFileName(ByVal typCreditor As cls_Creditor, ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars)
        Dim sFileName As String = ""

        Try
            sFileName = typEmailTemplate.Filename.Trim()

            If sFileName = "" Then
                typConnection.chlHandler.Err_Handler("GetFileName", "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Return sFileName
            End If

            sFileName = Replace(sFileName, "<<ORDERNO>>", typPurchaseOrder.OrderNo, , , CompareMethod.Binary)

            sFileName &= ".pdf"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetFileName", ex, MsgBoxStyle.Critical)

        End Try

        Return sFileName

    End Function
#End Region

#Region "Get Attachment"
    ''' <summary>
    ''' Prints the order named by RefID into sOutputFolder under the name in TextField3 and wraps
    ''' that file as a single attachment. The folder and name are joined with no separator, so
    ''' sOutputFolder must already end with one. If printing fails or throws, the list comes back
    ''' empty.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of Net.Mail.Attachment)
        Dim iRet As New List(Of Net.Mail.Attachment)

        Try
            Dim sFileName As String = ""
            Dim bRet As Boolean = True

            With typEmailLogLines
                sFileName = .TextField3
                bRet = clsPurchaseOrder.PrintPurchaseOrderToPDF(.RefID, sOutputFolder, sFileName, typConnection, Nothing)
            End With

            If bRet Then iRet.Add(New Net.Mail.Attachment(sOutputFolder & sFileName))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler("GetMailAttachment", ex, MsgBoxStyle.Critical)

        End Try

        Return iRet

    End Function
#End Region

    ''' <summary>
    ''' Every working member is Shared, so an instance carries no state and disposing it only sets
    ''' this flag.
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
