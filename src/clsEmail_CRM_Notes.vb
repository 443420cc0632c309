' Queues an email for a CRM note by filling an email log line from the note, its email template
' and parameter lookups, then saving it through clsEmailLogLines.SaveOrUpdateEmailLogLines.
' CreateEmail drives the work and calls GetFilename to derive the PDF attachment name, which it
' stores in the log line's TextField3. The note is found through the log line's RefID, so callers
' must set RefID before calling CreateEmail.
Imports ManageParameters
Public Class clsEmail_CRM_Notes
    Implements IDisposable

    Public Enum EnumCRMEmailType

        ''' <summary>
        ''' Reminder
        ''' </summary>
        ''' <remarks></remarks>
        Reminder = 1

    End Enum

    ''' <summary>
    ''' Returns True only when the save succeeds. A missing note, a template that fails validation
    ''' or any exception leaves it False, with the problem passed to Err_Handler.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typCRM As cls_CRM_Notes
            Dim sFileName As String = ""
            typCRM = clsCRM_Notes.GetCRM_Notes(typEmailLogLine.RefID, typConnection)
            ' An ID below 1 is treated as no note found for RefID, and the ID is passed into the
            ' message.
            If typCRM.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, New System.Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_33", New String() {typCRM.ID})), MsgBoxStyle.Critical)
                Exit Function
            End If
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CRM_Notes, typCRM.ID, typConnection, False, 0)
            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then Exit Function
            Dim typParam As ManageParameters.cls_Param
            Dim typCRMStatus As ManageParameters.cls_Param
            Dim typCRMProgressionStatus As ManageParameters.cls_Param
            Dim typCRMCategory As ManageParameters.cls_Param
            Dim typCRMCode As ManageParameters.cls_Param
            Dim typUsers As ICS_Security.cls_User
            Dim typManager As ICS_Security.cls_User
            Dim sCode As String = ""
            Dim sName As String = ""
            With typCRM
                typParam = typConnection.prmParameters.GetParamClass("CRM_NOTES_TYPE", .NotesTypeID)
                typCRMProgressionStatus = typConnection.prmParameters.GetParamClass("CRM_PROGRESSION_STATUS", .ProgressionStatusID)
                typCRMStatus = typConnection.prmParameters.GetParamClass("CRM_STATUS", .StatusID)
                typCRMCategory = typConnection.prmParameters.GetParamClass("CRM_CATEGORY", .CategoryID)
                typCRMCode = typConnection.prmParameters.GetParamClass("CRM_CODE", .CodeID)
                ' NumField1 of the note-type parameter picks which party supplies the code and
                ' name. A value outside the three cases leaves both empty, so the <<TYPECODE>> and
                ' <<TYPENAME>> placeholders are replaced with nothing.
                Select Case typParam.NumField1
                    Case CRM_NotesType.Prospect
                        With clsProspect.GetProspect(.ProspectID, typConnection, False)
                            sCode = .ProspectNo
                            sName = .ProspectName
                        End With
                    Case CRM_NotesType.Debtor
                        With clsDebtor.GetDebtor(.DebtorID, typConnection, False, False)
                            sCode = .DebtorNo
                            sName = .DebtorName
                        End With
                    Case CRM_NotesType.Creditor
                        With clsCreditor.GetCreditor(.CreditorID, typConnection, False)
                            sCode = .Code
                            sName = .Name
                        End With
                End Select
                typUsers = ICS_Security.clsUser.GetUser(.AssignedToUserID)
                typManager = ICS_Security.clsUser.GetUser(.ManagerID)
                sFileName = GetFilename(.TxnNo, typEmailTemplate, typConnection)
            End With
            typEmailLogLine.StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection))
            typEmailLogLine.GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection))
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            ' The manager's email goes to CC, and the assigned user is the one address added as a
            ' recipient here.
            typEmailLogLine.CC = typManager.Email
            typEmailLogLine.AddNewAddress(typUsers.Email, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4))
            typEmailLogLine.RefNo = typCRM.TxnNo

            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' Replace uses the default binary comparison, so placeholders match only in exact
            ' upper case; a subject holding <<NoteTxnNo>> keeps it unchanged.
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<NOTETXNNO>>", typCRM.TxnNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<NOTETYPE>>", typParam.Description)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<TYPECODE>>", sCode)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<TYPENAME>>", sName)
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.TextField3 = sFileName
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            typEmailLogLines.Add(typEmailLogLine)
            ' The single line is wrapped in a list because SaveOrUpdateEmailLogLines takes a list,
            ' and its result becomes the function's result.
            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Trims the template's file name, substitutes the note's transaction number and appends .pdf,
    ''' e.g. 'Note_&lt;&lt;NOTETXNNO&gt;&gt;' with 'N100' gives 'Note_N100.pdf'. A blank template
    ''' name returns an empty string without the extension.
    ''' </summary>
    Public Shared Function GetFilename(ByVal sTxnNo As String, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As clsConnectionVars) As String
        GetFilename = ""
        Try
            Dim sReturn As String = typEmailTemplate.Filename.Trim
            If sReturn = "" Then Exit Function
            sReturn = Replace(sReturn, "<<NOTETXNNO>>", sTxnNo)
            sReturn &= ".pdf"
            GetFilename = sReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As clsConnectionVars) As List(Of System.Net.Mail.Attachment)
        GetMailAttachment = New List(Of System.Net.Mail.Attachment)
        Try


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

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
