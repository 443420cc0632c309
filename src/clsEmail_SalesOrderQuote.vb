' Prepares a pending email log entry for a sales order quote, and later renders that quote as a
' PDF attachment. CreateEmail loads the quote and its template, then picks receivers from the
' prospect or the customer. GetEmailLogLines fills the passed log line from the template and adds
' the receiver addresses, and the result is saved. The PDF name from GetFilename is kept in
' TextField3, so GetMailAttachment, called later with the saved line, prints the quote to that
' exact file and attaches it. Each method sends exceptions to the connection's error handler and
' returns its default result: False, an empty list or an empty string.
#Region "Imports..."
Imports CommonLibrary
Imports DocumentHandler

#End Region

Public Class clsEmail_SalesOrderQuote
    Implements IDisposable

#Region "Create eMail..."
    ''' <summary>
    ''' Returns True only when SaveOrUpdateEmailLogLines reports success. Every early exit leaves
    ''' bSuccessful False: a quote ID below 1, a template that fails validation, or no receivers.
    ''' The incoming log line's RefID is the quote ID that is looked up.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False

#Region "Variables..."
        Dim typEmailLogLinesList As New List(Of cls_EmailLogLines)
        Dim typEmailReceivers As List(Of cls_Email)
        Dim typEmailTemplate As New cls_EmailDocumentTemplate
        Dim typSalesOrderQuote As cls_SalesOrder
#End Region

        Try
            typSalesOrderQuote = clsSalesOrder_Quote.GetSalesOrder(typEmailLogLine.RefID, typConnection, False)  'requires debtor information(debtorno, even if prospect) from GetSalesOrder, it requires more information

            ' An ID below 1 is treated as "quote not found"; the message EmailTemplate_41 is
            ' reported with that ID and the function returns False.
            If typSalesOrderQuote.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_41", {typSalesOrderQuote.ID})), MsgBoxStyle.Critical)
                Exit Function
            End If

            ' The template is selected by the SalesOrderQuote email type and the quote ID, and it
            ' must pass ValidateEmailTemplate before TemplateForID and ReceiverEmailTypeID are
            ' used below.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.SalesOrderQuote, typSalesOrderQuote.ID, typConnection, False, 0)
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Function

            With typSalesOrderQuote
                ' A positive ProspectID takes precedence, so prospect addresses are used even when
                ' CustomerID is also filled; otherwise debtor addresses are read by CustomerID.
                If .ProspectID > 0 Then
                    typEmailReceivers = clsEmail_Common.GetProspect_ReceiverEmail(.ProspectID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
                Else
                    typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                End If


                ' With no receivers nothing is built or saved, and the function returns False.
                If typEmailReceivers.Count < 1 Then Exit Function

                typEmailLogLinesList = GetEmailLogLines(typSalesOrderQuote, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            End With

            ' The save result becomes the function result; because it is assigned before the
            ' cleanup below, an exception raised during cleanup still returns this value.
            bSuccessful = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLinesList, typConnection)

#Region "Dispose object..."

            typSalesOrderQuote = Nothing
            typEmailReceivers.Clear()
            typEmailReceivers = Nothing
            typEmailTemplate = Nothing
            typEmailLogLinesList.Clear()


#End Region

#Region "Garbage collector..."
            GC.Collect()
            GC.Collect()

#End Region

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful
    End Function
#End Region

#Region "Purchase order Confirmation..."
    ''' <summary>
    ''' Sets the template fields, subject and status on the caller's log line and returns a list
    ''' holding that single line. One address is then added to the line for each non-blank receiver.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typSalesOrderQuote As cls_SalesOrder,
                                             ByVal typEmailReceivers As List(Of cls_Email),
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines,
                                             ByVal typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLineList As New List(Of cls_EmailLogLines)

        Try
            ' An empty receiver list returns an empty list before any prospect or debtor lookup is
            ' made.
            If typEmailReceivers.Count < 1 Then Return typEmailLogLineList

#Region "Variables..."
            Dim sFileName As String = ""
            Dim sDebtorNo As String = ""    'should contain code (ifs prospect or customer)
            Dim sDebtorName As String = ""  'should contain name (ifs prospect or customer)
#End Region

            With typSalesOrderQuote
                ' Uses the same prospect-first rule as CreateEmail, so the number and name put in
                ' the subject belong to the party whose addresses were chosen.
                If .ProspectID > 0 Then
                    Dim typProspect As cls_Prospect = clsProspect.GetProspect(.ProspectID, typConnection, False)
                    sDebtorNo = typProspect.ProspectNo      'should contain code (ifs prospect or customer)
                    sDebtorName = typProspect.ProspectName  'should contain name (ifs prospect or customer)
                Else
                    Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
                    sDebtorNo = typDebtor.DebtorNo          'should contain code (ifs prospect or customer)
                    sDebtorName = typDebtor.DebtorName      'should contain name (ifs prospect or customer)
                End If
            End With


            ' The file name is worked out now and stored in TextField3, so GetMailAttachment can
            ' later produce the PDF under the same name.
            sFileName = GetFilename(typSalesOrderQuote, typEmailTemplate, typConnection)

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            ' The body is copied from the template's HTML unchanged; placeholder replacement below
            ' is applied only to the subject.
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typSalesOrderQuote.OrderNo      'ordered id
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.Subject = typEmailTemplate.Subject

            ' Replace is case-sensitive here, and placeholders that are absent leave the subject
            ' unchanged. For example, "Quote <<QUOTENO>> for <<CUSTOMERNAME>>" with OrderNo Q100
            ' and name Acme gives "Quote Q100 for Acme".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<QUOTENO>>", typSalesOrderQuote.OrderNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNO>>", sDebtorNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNAME>>", sDebtorName)


            ' The line status and the group status both start at the Pending value read through
            ' clsEmailLogLineStatusVar.
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, CType(6, ManageParameters.ReturnTypes))
            typEmailLogLine.TextField3 = sFileName

            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            typEmailLogLineList.Add(typEmailLogLine)

#Region "Set email address..."
            For Each typEmail As cls_Email In typEmailReceivers
                ' Empty or whitespace-only addresses are skipped; repeated addresses are not
                ' filtered and are each added.
                If typEmail.EmailAddress.Trim = "" Then Continue For

                ' Each address is added with a status ID read from the EMAILLOGDETAIL_STATUS
                ' parameter group.
                typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection,
                                                                                       "EMAILLOGDETAIL_STATUS",
                                                                                       4,
                                                                                       CType(4, ManageParameters.ReturnTypes),
                                                                                       False))
            Next
#End Region

        Catch ex As Exception
            ' After an exception the list is returned as it stands: empty if the failure came
            ' before the line was added, otherwise holding the partly addressed line.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typEmailLogLineList

    End Function

    ''' <summary>
    ''' Takes the template's Filename, swaps &lt;&lt;QUOTENO&gt;&gt; for the order number and always
    ''' appends ".pdf". For example, "Quote_&lt;&lt;QUOTENO&gt;&gt;" with OrderNo Q100 gives
    ''' "Quote_Q100.pdf". An exception returns an empty string.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typSalesOrderQuote As cls_SalesOrder, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sFileName As String = ""

        Try
            sFileName = Replace(typEmailTemplate.Filename, "<<QUOTENO>>", typSalesOrderQuote.OrderNo) & ".pdf"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sFileName
    End Function

    ''' <summary>
    ''' Prints the quote whose ID is the log line's RefID to a PDF at sOutputFolder &amp;
    ''' TextField3. Only when Print reports success is that file attached; otherwise the list comes
    ''' back empty. The folder and the name are joined directly, so the folder must end with a path
    ''' separator: "C:\Out\" plus "Quote_Q100.pdf".
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim typAttachments As New List(Of System.Net.Mail.Attachment)

        Try
#Region "Variables..."
            Dim typAttachment As System.Net.Mail.Attachment
            Dim lID As Long
            Dim bSuccessful As Boolean = False
            Dim sFileName As String = ""
#End Region

            lID = typEmailLogLines.RefID
            sFileName = typEmailLogLines.TextField3

            Dim clsForms As New clsICSForms(typConnection, enumICSFormsReportItem.SalesOrderQuote)
            ' The same ID, folder and file name are given both through Criteria/ReportFilename and
            ' through SetLegacyArguments.
            clsForms.Criteria("ID") = lID
            clsForms.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
            clsForms.ReportFilename = sOutputFolder & sFileName
            clsForms.SetLegacyArguments(lID,
                                sOutputFolder,
                                sFileName)
            bSuccessful = clsForms.Print()
            ' The forms object is disposed before the generated file is opened as an attachment.
            clsForms.Dispose()

            If bSuccessful Then
                ' The attachment is built from the same folder-plus-name path that Print was told
                ' to write.
                typAttachment = New System.Net.Mail.Attachment(sOutputFolder & sFileName)
                typAttachments.Add(typAttachment)
                typAttachment = Nothing
            End If

#Region "Garbage collector..."
            GC.Collect()
            GC.Collect()

#End Region

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


        Return typAttachments
    End Function
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set to True by the first Dispose call.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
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
