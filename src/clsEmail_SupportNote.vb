' Builds pending support-note emails whose template depends on the kind of event stored on the log
' line. CreateEmail reads NumField1 to pick the new-entry, overdue or closed template, loads the
' support note from RefID, validates the template, gets receivers, and hands them to
' GetEmailLogLines before saving. GetEmailLogLines fills the caller's own log line object,
' replacing issue, customer code and customer name placeholders in the subject. GetMergedFilename
' uses the same placeholders to build a PDF file name, which is stored on the log line in
' TextField3. Errors are reported through the connection's handler, and the result is then False
' or empty.
Imports DBStructure.clsEmail
Imports DBStructure.EnumEmailAndExportType

Public Class clsEmail_SupportNote
    Implements IDisposable
    ''' <summary>
    ''' Returns a one-item list holding the caller's log line after it is filled in, or an empty
    ''' list when there are no receivers or something fails first.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typSupportNote As cls_Support_Notes, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As List(Of cls_EmailLogLines)
        Dim typResult As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Try

            Dim strMergedFilename As String = ""
            Dim strDebtorCode As String = ""
            Dim strCompanyName As String = ""
            Dim typDebtor As New clsDebtor
            strMergedFilename = GetMergedFilename(typSupportNote, typEmailTemplate, typConnection)

            ' The code and name start blank and are passed to GetDetails with the debtor ID as the
            ' search field; the subject placeholders below use whatever they hold afterwards.
            typDebtor.GetDetails(typSupportNote.DebtorID, strDebtorCode, strCompanyName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            ' This is a second variable for the same object, not a copy, so every assignment
            ' through it changes typEmailLogLine.
            Dim typEmailLogLineTemp As cls_EmailLogLines = typEmailLogLine
            typEmailLogLineTemp.BCC = typEmailTemplate.BCCEmail
            typEmailLogLineTemp.CC = typEmailTemplate.CCEmail
            typEmailLogLineTemp.ReplyTo = typEmailTemplate.ReplyTo

            ' A body already on the log line is kept; only a blank or whitespace-only body is
            ' replaced with the template HTML.
            If typEmailLogLineTemp.Emailbody.Trim = "" Then typEmailLogLineTemp.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString

            typEmailLogLineTemp.RefNo = typSupportNote.TxnNo
            typEmailLogLineTemp.Sender = typEmailTemplate.Sender
            typEmailLogLineTemp.Subject = typEmailTemplate.Subject
            ' All three replacements ignore case, so "<<issueno>>" and "<<ISSUENO>>" are both
            ' replaced.
            typEmailLogLineTemp.Subject = Replace(typEmailLogLineTemp.Subject, "<<ISSUENO>>", typSupportNote.TxnNo, , , CompareMethod.Text)
            typEmailLogLineTemp.Subject = Replace(typEmailLogLineTemp.Subject, "<<CUSTOMERCODE>>", strDebtorCode, , , CompareMethod.Text)
            typEmailLogLineTemp.Subject = Replace(typEmailLogLineTemp.Subject, "<<CUSTOMERNAME>>", strCompanyName, , , CompareMethod.Text)

            typEmailLogLineTemp.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)
            typEmailLogLineTemp.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)

            ' TextField3 carries the attachment name built from the template's Filename.
            typEmailLogLineTemp.TextField3 = strMergedFilename

            typEmailLogLineTemp.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            ' This only clears the alias; the object is still reachable through typEmailLogLine,
            ' which is what gets added.
            typEmailLogLineTemp = Nothing
            typResult.Add(typEmailLogLine)
            For Each typEmailHeader In typEmailReceivers
                ' A blank address is reported with the support note ID, and the GoTo jumps to the
                ' end of the loop body so that address is skipped.
                If typEmailHeader.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typSupportNote.ID, {typEmailHeader.EmailAddress})
                    GoTo NextEmailAddress
                End If
                typEmailLogLine.AddNewAddress(typEmailHeader.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ManageParameters.ReturnTypes.NumField1, False))
NextEmailAddress:
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = Nothing
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)

            Dim typSupportNote As cls_Support_Notes
            Dim typEmailReceivers As List(Of cls_Email)

            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typSupportNote = clsSupport_Notes.GetSupport_Notes(typEmailLogLine.RefID, typConnection)
            ' Forcing collection twice lets objects freed by finalizers in the first pass be
            ' reclaimed by the second.
            System.GC.Collect() : System.GC.Collect()

            ' NumField1 holds the email type as a number; any value outside the three handled
            ' cases is reported with its enum name and ends the method with False.
            Select Case CType(CInt(typEmailLogLine.NumField1), EnumSupportNoteEmailType)
                Case EnumSupportNoteEmailType.NewEntry
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.SupportNote_NewEntry, typSupportNote.ID, typConnection, False, 0)
                Case EnumSupportNoteEmailType.Overdue
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.SupportNote_Overdue, typSupportNote.ID, typConnection, False, 0)
                Case EnumSupportNoteEmailType.Closed
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.SupportNote_Closed, typSupportNote.ID, typConnection, False, 0)
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "System Support Notes email type [" & CType(CInt(typEmailLogLine.NumField1), EnumSupportNoteEmailType).ToString & "] is not supported.", MsgBoxStyle.Critical)
                    Exit Try
            End Select

            ' A failed validation is reported with the raw NumField1 value, and the method stops
            ' before receivers are fetched.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Email template for EnumSupportNoteEmailType of ." & CInt(typEmailLogLine.NumField1) & " not found.", MsgBoxStyle.Critical) : Exit Try

            Dim blnGetCC As Boolean = New Boolean
            blnGetCC = typEmailLogLine.NumField2
            ' The log line is passed along with the note, so receiver selection can depend on its
            ' fields.
            typEmailReceivers = clsEmail_Common.GetSupportNote_ReceiverEmail(typSupportNote, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, typEmailLogLine)
            Dim typEmailLogLinesReclaim = GetEmailLogLines(typSupportNote, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            blnResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLinesReclaim, typConnection)

            ' Collections are cleared only after the save, because clearing the list earlier would
            ' leave nothing to save; the references are then dropped before the forced collection.
            typSupportNote = Nothing
            typEmailReceivers.Clear() : typEmailReceivers = Nothing
            typEmailTemplate = Nothing
            typEmailLogLinesReclaim.Clear()

            System.GC.Collect() : System.GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Builds a file name from the template's Filename by substituting issue number, customer code
    ''' and customer name, then adds ".pdf". For example, "Issue &lt;&lt;ISSUENO&gt;&gt;
    ''' &lt;&lt;CUSTOMERCODE&gt;&gt;" with TxnNo S100 and code C01 gives "Issue S100 C01.pdf".
    ''' </summary>
    Public Shared Function GetMergedFilename(typSupportNote As cls_Support_Notes, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As clsConnectionVars) As String
        Dim strResult As String = ""
        Try
            Dim strContent As String = typEmailTemplate.Filename
            Dim strDebtorCode As String = ""
            Dim strCompanyName As String = ""
            Dim typDebtor As New clsDebtor

            typDebtor.GetDetails(typSupportNote.DebtorID, strDebtorCode, strCompanyName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            ' If an error happens midway, the handler reports it and whatever strResult holds so
            ' far is returned, which is an empty string if it fails before this line.
            strResult = Replace(strContent, "<<ISSUENO>>", typSupportNote.TxnNo, , , CompareMethod.Text)
            strResult = Replace(strResult, "<<CUSTOMERCODE>>", strDebtorCode, , , CompareMethod.Text)
            strResult = Replace(strResult, "<<CUSTOMERNAME>>", strCompanyName, , , CompareMethod.Text)
            strResult = strResult & ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strResult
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
