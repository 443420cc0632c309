' Resolves which email addresses a document or notice goes to, for debtors, creditors, prospects
' and support notes, and asks the user to confirm before sending to a debtor. The debtor, creditor
' and prospect lookups pick an email type and fetch matching addresses through clsEmail.GetEmails.
' Debtors and creditors use their own type for the mailing type or else the template default,
' while prospects always use the default. Every lookup returns an empty list instead of throwing.
' ValidateEmailAndConfirm chains a template lookup into GetDebtor_ReceiverEmail, and
' ReplaceHashValues fills template placeholders from a Hashtable.
Option Compare Text
Imports System.Web
Imports ICS_Security

Public Class clsEmail_Common

    Public Shared Function GetDebtor_ReceiverEmail(lDebtorID As Long, lExportMailingTypeID As Long, lTemplateEmail_ReceiverEmailTypeID_Default As Long, typConnection As clsConnectionVars) As List(Of cls_Email)
        Dim typDebtorEmailList As New List(Of cls_Email)
        Try
            Dim lDebtorEmailTypeID As Long = clsDebtor.GetDebtorEmailTypeID(lDebtorID, lExportMailingTypeID, typConnection)
            ' A type ID below 1 means the debtor has none set for this mailing type, so for
            ' example 0 falls back to the template's default receiver email type.
            If lDebtorEmailTypeID < 1 Then
                lDebtorEmailTypeID = lTemplateEmail_ReceiverEmailTypeID_Default
            End If
            typDebtorEmailList = clsEmail.GetEmails(ReferenceType.DEBTOR, lDebtorID, typConnection, lDebtorEmailTypeID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorEmailList
    End Function

    Public Shared Function GetCreditor_ReceiverEmail(lCreditorID As Long, lExportMailingTypeID As Long, lTemplateEmail_ReceiverEmailTypeID_Default As Long, typConnection As clsConnectionVars, Optional lSenderReceiverID As Long = 0) As List(Of cls_Email)
        Dim typEmailList As New List(Of cls_Email)
        Try
            Dim lEmailTypeID As Long = clsCreditor.GetCreditorEmailTypeID(lCreditorID, lExportMailingTypeID, typConnection)
            If lEmailTypeID < 1 Then
                lEmailTypeID = lTemplateEmail_ReceiverEmailTypeID_Default
            End If

            ' A sender/receiver's addresses take precedence over the creditor's, but only when it
            ' has at least one of the chosen email type; an empty result falls through to the
            ' creditor lookup.
            If lSenderReceiverID > 0 Then
                Dim typSendReceiverEmailList As List(Of cls_Email) = clsEmail.GetEmails(ReferenceType.SENDERRECEIVER, lSenderReceiverID, typConnection, lEmailTypeID)
                If typSendReceiverEmailList.Count > 0 Then
                    typEmailList = typSendReceiverEmailList
                    Return typEmailList
                End If
            End If
            Dim typCreditorEmailList As List(Of cls_Email) = clsEmail.GetEmails(ReferenceType.CREDITOR, lCreditorID, typConnection, lEmailTypeID)
            typEmailList = typCreditorEmailList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailList
    End Function


    Public Shared Function GetProspect_ReceiverEmail(lProspectID As Long, lExportMailingTypeID As Long, lTemplateEmail_ReceiverEmailTypeID_Default As Long, typConnection As clsConnectionVars, Optional lSenderReceiverID As Long = 0) As List(Of cls_Email)
        Dim typEmailList As New List(Of cls_Email)
        Try
            ' Prospects have no per-mailing-type lookup, so the template's default email type is
            ' always used.
            Dim lEmailTypeID As Long = lTemplateEmail_ReceiverEmailTypeID_Default

            If lSenderReceiverID > 0 Then
                Dim typSendReceiverEmailList As List(Of cls_Email) = clsEmail.GetEmails(ReferenceType.SENDERRECEIVER, lSenderReceiverID, typConnection, lEmailTypeID)
                If typSendReceiverEmailList.Count > 0 Then
                    typEmailList = typSendReceiverEmailList
                    Return typEmailList
                End If
            End If
            Dim typCreditorEmailList As List(Of cls_Email) = clsEmail.GetEmails(ReferenceType.PROSPECT, lProspectID, typConnection, lEmailTypeID)
            typEmailList = typCreditorEmailList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailList
    End Function

    Public Shared Function GetSupportNote_ReceiverEmail(typSupportNote As cls_Support_Notes, lExportMailingTypeID As Long, lTemplateEmail_ReceiverEmailTypeID_Default As Long, typConnection As clsConnectionVars, typEmailLogLine As cls_EmailLogLines) As List(Of cls_Email)
        Dim typSupNoteEmailList As New List(Of cls_Email)
        Try
            Dim typUser As New ICS_Security.cls_User
            Dim typList As New List(Of cls_Email)

            ' String.Contains compares ordinally, so Option Compare Text does not apply and the
            ' marker must match case exactly.
            If typEmailLogLine.Emailbody.Contains("***Overdue Task***") Then

                Dim ssBody As String = typEmailLogLine.Emailbody
                Dim typTask As New cls_SupportTask

                ' For an overdue-task notice, NumField2 of the log line holds the support task ID,
                ' and that task's assignee is added ahead of the note's allocated user.
                Dim lUserID = clsSupportTask.GetSupportTask(CLng(typEmailLogLine.NumField2), typConnection).AssignedTo
                Dim typEmail = New cls_Email
                typEmail.EmailAddress = ICS_Security.clsUser.GetUser(lUserID).Email
                typEmail.ReferenceType = ReferenceType.USER
                typEmail.ReferenceID = lUserID
                typList.Add(typEmail)

            End If

            ' The allocated user is always added, so an overdue notice yields two entries, which
            ' may repeat the same user since duplicates are not removed.
            Dim typEmail2 = New cls_Email
            typEmail2.EmailAddress = ICS_Security.clsUser.GetUser(typSupportNote.AllocatedToID).Email
            typEmail2.ReferenceType = ReferenceType.USER
            typEmail2.ReferenceID = typSupportNote.AllocatedToID
            typList.Add(typEmail2)

            ' The list is published only after every lookup succeeds; an exception in any user or
            ' task lookup leaves the empty list to be returned.
            typSupNoteEmailList = typList

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSupNoteEmailList
    End Function

    Public Shared Function ValidateEmailAndConfirm(lDebtorID As Long, eEmailingType As EnumEmailAndExportType, typConnection As clsConnectionVars, Optional bShowError As Boolean = True) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim template As New cls_EmailDocumentTemplate
            ' The email/export type's TextField1 holds the template directory ID, and Val turns a
            ' blank or non-numeric value into 0.
            Dim lEmailDirectoryID As Long = Val(clsEmailAndExportTypeVar.GetValue(eEmailingType, typConnection, ManageParameters.ReturnTypes.TextField1))


            template = clsEmailDocumentTemplate.GetEmailTemplate("WHERE EmailTemplate.Active = " & 1 & " AND TemplateForID = " & lEmailDirectoryID, typConnection)
            ' The template's TemplateForID stands in as the mailing type and its
            ' ReceiverEmailTypeID as the fallback email type.
            Dim typList As List(Of cls_Email) = clsEmail_Common.GetDebtor_ReceiverEmail(lDebtorID, template.TemplateForID, template.ReceiverEmailTypeID, typConnection)
            If typList.Count < 1 Then
                ' bShowError only controls this message; with it False, an empty list skips both
                ' the message and the prompt and the function returns False.
                If bShowError Then
                    typConnection.chlHandler.MLMsg_Handler("clsEmailLog_3", MsgBoxStyle.Critical, {eEmailingType.ToString})
                    Return bReturn
                End If
            End If

            If typList.Count > 0 Then

                Dim sMessage As String = ""
                Select Case eEmailingType
                    Case EnumEmailAndExportType.Invoice
                        sMessage = "clsEmailLog_5"
                    Case EnumEmailAndExportType.CreditNotes
                        sMessage = "clsEmailLog_6"
                    Case EnumEmailAndExportType.DebtorStatement
                        sMessage = "clsEmailLog_7"
                    Case Else
                        sMessage = "clsEmailLog_4"
                End Select
                ' The prompt shows only the first address, with the message key picked by document
                ' type; any answer but Yes returns False.
                If typConnection.chlHandler.MLMsg_Handler(sMessage, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, {typList.Item(0).EmailAddress}) <> MsgBoxResult.Yes Then
                    Return bReturn
                End If

            End If
            ' True only when addresses were found and the user confirmed.
            bReturn = typList.Count > 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    Public Shared Function ReplaceHashValues(ascInComing As String, hstString As Hashtable, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ascInComing
        Try
            ' Delegates with HTML encoding off, so keys and values are substituted as raw text.
            sReturn = ReplaceHashValues(ascInComing, hstString, False, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


    Public Shared Function ReplaceHashValues(ascInComing As String, hstString As Hashtable, bUseHTMLEncoding As Boolean, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ascInComing
        Try
            ' Entries are applied one after another in Hashtable order, which is not defined, so a
            ' value that itself contains another key may or may not be replaced in turn.
            For Each de As DictionaryEntry In hstString
                If bUseHTMLEncoding = True Then
                    ' Key and value are both encoded, so a key with "<" matches "&lt;" in the
                    ' text. This path is case-sensitive.
                    sReturn = Replace(sReturn, System.Web.HttpUtility.HtmlEncode(de.Key), System.Web.HttpUtility.HtmlEncode(de.Value), 1, -1, CompareMethod.Binary)
                Else
                    ' The Compare argument takes the file's Option Compare Text, so this path
                    ' ignores case: a key "[name]" also replaces "[NAME]".
                    sReturn = Replace(sReturn, de.Key, de.Value)
                End If

            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


End Class
