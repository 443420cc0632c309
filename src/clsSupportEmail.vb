' Finds support notes and tasks whose follow-up or estimated completion dates have passed and that
' have had no reminder yet, then emails a reminder for each and records it.
' FindSupportIssuesThatNeedReminders runs the query built by Get_SQL_SupportNotesAndTasks and
' splits the rows into note reminders and task reminders. It sends them through
' clsEmailLog.SupportNote and hands back a readable list of what was sent through a ByRef string.
' The other senders read the mail server and default addresses from the EMAIL_SETUP parameter row
' chosen by the support emailing type, and ask the user before falling back to a default address.
' Each method catches its own exceptions, passes them to the connection's error handler, and
' returns False or an empty string.
Imports CentralHandlerLibrary
Imports System.Net.Mail
Public Class clsSupportEmail

    ''' <summary>
    ''' Holds one pending reminder. Note entries leave TaskID at 0 and TaskDetail unset; task
    ''' entries leave NoteDesc unset.
    ''' </summary>
    Private Class clsNoteTasks
        Public NoteID As Long
        Public TaskID As Long
        Public TxnNo As String
        Public NoteDesc As String
        Public TaskDetail As String
    End Class
    ''' <summary>
    ''' Returns True when there are no matching rows, or when the last send-and-record step
    ''' succeeded and no note step failed. sListOfIssueNumbers is only rewritten when rows are
    ''' found; on the no-rows and error paths it keeps the caller's value.
    ''' </summary>
    Public Shared Function FindSupportIssuesThatNeedReminders(ByRef sListOfIssueNumbers As String, typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim dsIssues As DataSet

            Dim sTxnNo As String = String.Empty
            Dim sUserEmailAddress As String = ""
            Dim sErrorMessage As String = ""
            Dim sSupportDescription As String = ""

            Dim dtmNow As DateTime = Now()

            Dim lstSupportNoteTask As New List(Of clsNoteTasks)
            Dim lstSupportNoteID As New List(Of Long)
            Dim lstSupportTaskID As New List(Of Long)

            Dim lstNoteTasks As New List(Of clsNoteTasks)


            sSQL = Get_SQL_SupportNotesAndTasks(typConnection)
            dsIssues = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Error reports the connector's last exception; True
            ' means no rows and counts as success.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsIssues)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    'Proceed

                    With dsIssues.Tables(0)


                        ' Reset only here, after rows were found, so the ByRef result lists only
                        ' what this call sent.
                        sListOfIssueNumbers = String.Empty
                        lstSupportNoteTask.Clear()
                        lstSupportNoteID.Clear()

                        ' The query returns one row per note and task pair, with the note's
                        ' columns repeated on each row. A row may be returned only because its
                        ' task qualifies, so the note condition is tested again here.
                        For Each drv As DataRowView In .DefaultView

                            ' Rows for the same note share the same note columns, so only the
                            ' first qualifying row per SupportNotesID makes a reminder. Without
                            ' this check a note with three tasks would be emailed three times.
                            If lstSupportNoteID.Contains(drv("SupportNotesID")) Then Continue For

                            ' The overdue columns are day counts, with 0 when the date is empty.
                            ' For example, a follow-up date 2 days ago gives 2, which qualifies if
                            ' NoteNumRemindersSent is 0. A date of today gives 0 and a future date
                            ' gives a negative count, and neither qualifies.
                            If (drv("SupportNoteFollowUpOverDueDays") > 0 OrElse drv("SupportNoteEstCompleteOverDueDays") > 0) AndAlso Not IsDBNull(drv("NoteNumRemindersSent")) AndAlso drv("NoteNumRemindersSent") = 0 Then
                                Dim typSupportNoteTask As New clsNoteTasks
                                typSupportNoteTask.TxnNo = drv("TxnNo")
                                typSupportNoteTask.NoteID = drv("SupportNotesID")
                                typSupportNoteTask.NoteDesc = drv("NoteDescription").ToString
                                lstSupportNoteTask.Add(typSupportNoteTask)
                                lstSupportNoteID.Add(typSupportNoteTask.NoteID)
                            End If
                        Next drv

                        lstNoteTasks.Clear()
                        lstSupportTaskID.Clear()
                        For Each drv As DataRowView In .DefaultView

                            ' Notes with no task come from the LEFT JOIN with a null
                            ' SupportTaskID. Its ToString is empty, Val turns that into 0, and the
                            ' row is skipped here.
                            Dim lngSupportTaskID As Long = CLng(Val(drv("SupportTaskID").ToString))
                            If lngSupportTaskID = 0 Then
                                Continue For
                            End If


                            ' Each task appears on at most one row per note, but the list still
                            ' keeps a task from being queued twice.
                            If lstSupportTaskID.Contains(lngSupportTaskID) Then
                                Continue For
                            End If

                            ' Only the task's own follow-up date counts here; the estimated
                            ' completion date applies to notes alone.
                            If drv("SupportTaskFollowUpOverDueDays") > 0 AndAlso Not IsDBNull(drv("TaskNumRemindersSent")) AndAlso drv("TaskNumRemindersSent") = 0 Then
                                Dim typNoteTask As New clsNoteTasks
                                typNoteTask.TxnNo = drv("TxnNo")
                                typNoteTask.NoteID = drv("SupportNotesID")
                                typNoteTask.TaskID = lngSupportTaskID
                                typNoteTask.TaskDetail = drv("SupportTaskDetail")
                                lstNoteTasks.Add(typNoteTask)
                                lstSupportTaskID.Add(typNoteTask.TaskID)
                            End If
                        Next drv

                    End With


                    ' Notes are sent before tasks. Each loop stops at its own first failure, but
                    ' the task loop still runs after a note failure, and the value returned is
                    ' False if either loop failed, otherwise whatever the last step set.
                    Dim blnNoteFailed As Boolean = False
                    ' One email-log object is shared by both loops and disposed at the end of the
                    ' Using block, even if a send throws.
                    Using typEmailLog As New clsEmailLog.SupportNote(typConnection)

                        For Each drItem In lstSupportNoteTask
                            ' Passing 0 as the task ID marks this as a note-level reminder. The
                            ' same call with a real task ID is used for tasks below.
                            blnResult = typEmailLog.EmailSupportReminder(drItem.NoteID, 0, drItem.TxnNo, "")

                            If blnResult = True Then
                                If sListOfIssueNumbers <> "" Then sListOfIssueNumbers &= vbNewLine

                                sListOfIssueNumbers &= "Support Note: " & drItem.TxnNo & " Desc: " & drItem.NoteDesc
                                ' Runs only after the email succeeded. The query picks only rows
                                ' whose reminder count is 0, so this update is what stands between
                                ' the note and the next run. If the email fails, nothing is
                                ' recorded and the note stays eligible.
                                blnResult = clsSupport_Notes.UpdateSupportNotes_ReminderEmailSent(drItem.NoteID, typConnection)
                            End If
                            If blnResult = False Then
                                blnNoteFailed = True
                                Exit For
                            End If
                        Next drItem

                        ' The task loop reuses blnResult. If both lists are empty, blnResult keeps
                        ' its initial False, even though rows were found.
                        For Each drItem In lstNoteTasks
                            blnResult = typEmailLog.EmailSupportReminder(drItem.NoteID, drItem.TaskID, drItem.TxnNo, "")
                            If blnResult = True Then
                                If sListOfIssueNumbers <> "" Then sListOfIssueNumbers &= vbNewLine

                                sListOfIssueNumbers &= "Support Note: " & drItem.TxnNo & " Task detail: " & drItem.TaskDetail.ToString
                                blnResult = clsSupportTask.UpdateSupportTask_ReminderEmailSent(drItem.TaskID, typConnection)
                            End If
                            If blnResult = False Then
                                Exit For
                            End If
                        Next drItem
                        If blnNoteFailed Then blnResult = False

                    End Using


                ' An empty result counts as success; the ByRef list is left untouched.
                Case DBConnector.TrueFalseErrorType.True
                    'No contracts to process
                    blnResult = True
                    Return blnResult
            End Select

            Return blnResult

        Catch ex As Exception
            ' After logging, execution falls off the end of the function, which returns the
            ' Boolean default, False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the reminder query as one string. The inner SELECT turns each date into days overdue,
    ''' and the outer WHERE applies the same note and task tests that
    ''' FindSupportIssuesThatNeedReminders checks again row by row.
    ''' </summary>
    Private Shared Function Get_SQL_SupportNotesAndTasks(typConnection As clsConnectionVars) As String
        Dim sSQL As String = String.Empty
        Try

            sSQL &= "SELECT * FROM" & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= "SELECT " & vbNewLine
            sSQL &= "	SN.[TxnNo]" & vbNewLine
            sSQL &= "	,SN.[Detail] AS SupportNoteDetail" & vbNewLine
            sSQL &= "	,ST.Detail AS SupportTaskDetail" & vbNewLine
            sSQL &= "	,ST.FollowUpDate AS SupportTaskFollowupDate" & vbNewLine
            ' DATEDIFF in days counts midnight boundaries up to now. ISNULL maps a missing date to
            ' 0, so a note or task with no date is never treated as overdue.
            sSQL &= "	,ISNULL(DATEDIFF(d,ST.[FollowUpDate],GETDATE()),0) AS SupportTaskFollowUpOverDueDays" & vbNewLine
            sSQL &= "	,ISNULL(DATEDIFF(d,SN.[FollowupDate],GETDATE()),0) AS SupportNoteFollowUpOverDueDays" & vbNewLine
            sSQL &= "	,ISNULL(DATEDIFF(d,SN.[EstCompDate],GETDATE()),0) AS SupportNoteEstCompleteOverDueDays" & vbNewLine
            sSQL &= "	,SN.[ID] AS SupportNotesID" & vbNewLine
            sSQL &= "	,ST.ID AS SupportTaskID" & vbNewLine
            sSQL &= "	,PNOTESTATUS.Code AS SupportNotesStatusCode" & vbNewLine
            sSQL &= "	,PNOTESTATUS.Description AS SupportNotesStatusDesc" & vbNewLine
            sSQL &= "	,PNOTESTATUS.NumField1 AS SupportNotesStatusEnum" & vbNewLine
            sSQL &= "	,PTASKSTATUS.Code AS SupportTaskStatusCode" & vbNewLine
            sSQL &= "	,PTASKSTATUS.Description AS SupportTaskStatusDesc" & vbNewLine
            sSQL &= "	,PTASKSTATUS.NumField1 AS SupportTaskStatusEnum " & vbNewLine
            sSQL &= "	,SN.[TxnDate]" & vbNewLine
            sSQL &= "	,SN.[TxnTime]" & vbNewLine
            sSQL &= "	,SN.[EnteredDate]" & vbNewLine
            sSQL &= "	,SN.[EstCompDate]" & vbNewLine
            sSQL &= "	,SN.[CompletedDate]" & vbNewLine
            sSQL &= "	,SN.[DebtorID]" & vbNewLine
            sSQL &= "	,SN.[AllocatedToID]" & vbNewLine
            sSQL &= "	,SN.[FollowUpByID]" & vbNewLine
            sSQL &= "	,SN.[Contact]" & vbNewLine
            sSQL &= "	,SN.[ReportedBy]" & vbNewLine
            sSQL &= "	,SN.[NoteDescription]" & vbNewLine
            sSQL &= "	,SN.[FollowUpDescription]" & vbNewLine
            sSQL &= "	,SN.[CategoryID]" & vbNewLine
            sSQL &= "	,SN.[PriorityID]" & vbNewLine
            sSQL &= "	,SN.[CodeID]" & vbNewLine
            sSQL &= "	,SN.[FixDetail]" & vbNewLine
            sSQL &= "	,SN.[StatusID]" & vbNewLine
            sSQL &= "	,SN.[FinStatusID]" & vbNewLine
            sSQL &= "	,SN.[FollowupDate]" & vbNewLine
            sSQL &= "	,SN.[CreatedDateTime]" & vbNewLine
            sSQL &= "	,SN.[LastUpdated]" & vbNewLine
            sSQL &= "	,SN.[CreatedByUserID]" & vbNewLine
            sSQL &= "	,SN.[LastUpdatedByUserID]" & vbNewLine
            sSQL &= "	,SN.[ProgressionStatusID]" & vbNewLine
            sSQL &= "	,SN.[SupplierID]" & vbNewLine
            sSQL &= "	,SN.[ClassID]" & vbNewLine
            sSQL &= "	,SN.[SupplierContact]" & vbNewLine
            sSQL &= "    ,SN.NumRemindersSent AS NoteNumRemindersSent" & vbNewLine
            sSQL &= "    ,SN.LastReminderSent AS NoteLastReminderSent" & vbNewLine
            sSQL &= "    ,ISNULL(DATEDIFF(d,SN.LastReminderSent,GETDATE()),0) AS DaysSinceNoteLastReminderSent" & vbNewLine
            sSQL &= "    ,ST.NumRemindersSent AS TaskNumRemindersSent" & vbNewLine
            sSQL &= "    ,ST.LastReminderSent AS TaskLastReminderSent" & vbNewLine
            sSQL &= "    ,ISNULL(DATEDIFF(d,ST.LastReminderSent,GETDATE()),0) AS DaysSinceTaskLastReminderSent" & vbNewLine

            sSQL &= "  FROM [Support_Notes] SN" & vbNewLine
            ' The LEFT JOIN keeps notes that have no tasks; their ST columns, including
            ' SupportTaskID, come back null.
            sSQL &= "  LEFT JOIN SupportTask ST ON ST.SupportNotesID = SN.ID" & vbNewLine
            sSQL &= "  LEFT JOIN Param PNOTESTATUS ON PNOTESTATUS.Param = 'SUPPORT_STATUS' AND PNOTESTATUS.ID = SN.StatusID   " & vbNewLine
            sSQL &= "  LEFT JOIN Param PTASKSTATUS ON PTASKSTATUS.Param = 'SUPPORT_TASK_STATUS' AND PTASKSTATUS.ID = ST.StatusID   " & vbNewLine
            sSQL &= "  WHERE " & vbNewLine
            ' Because this filters on a LEFT JOINed column, a note with no matching SUPPORT_STATUS
            ' row has a null NumField1. NOT IN then evaluates to unknown, so that note is
            ' excluded.
            sSQL &= "	PNOTESTATUS.NumField1 NOT IN (14,16) /* Not CANCELED, CLOSED  */" & vbNewLine

            sSQL &= ") AS CurrentSupportTasks  " & vbNewLine
            ' A row passes if either its note or its task is overdue with no reminder sent. A null
            ' reminder count fails "= 0", so those rows are dropped.
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= "	( SupportNoteFollowUpOverDueDays > 0" & vbNewLine
            sSQL &= "	OR" & vbNewLine
            sSQL &= "	SupportNoteEstCompleteOverDueDays > 0 ) " & vbNewLine
            sSQL &= "	AND " & vbNewLine
            sSQL &= "	NoteNumRemindersSent = 0 " & vbNewLine
            sSQL &= ")" & vbNewLine
            sSQL &= "  OR " & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= "	SupportTaskFollowUpOverDueDays > 0" & vbNewLine
            sSQL &= "	AND " & vbNewLine
            sSQL &= "	TaskNumRemindersSent = 0 " & vbNewLine
            sSQL &= ")" & vbNewLine
            ' The sort groups each note's rows together, so reminders are sent in note then task
            ' order.
            sSQL &= " ORDER BY SupportNotesID, SupportTaskID " & vbNewLine


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sends one email per task in the dictionary and keeps going after a failure. It returns False
    ''' if any send failed or an exception occurred, and True for an empty dictionary.
    ''' </summary>
    Private Shared Function SendTaskEmail(sSupportNo As String,
                                     sSupportDescription As String,
                                     dicSupportTasks As Dictionary(Of Long, cls_SupportTask),
                                     typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try

            Dim blnAllMailsSnet As Boolean = True

            Dim sMailServer As String = ""
            Dim sEmailSubject_Default As String = ""
            Dim sEmailHeader_Default As String = ""

            ' The emailing type ID chooses which EMAIL_SETUP row supplies the mail server and the
            ' default addresses.
            Dim lngEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", eEmailingType.SupportEmail, ManageParameters.ReturnTypes.NumField1, False)

            ' Description and TextField2 become the default sender and receiver in
            ' SendIndividualTaskEmail. This matches ShouldSendFromDefaultEmailAddress, which reads
            ' Description, and ShouldSendToDefaultEmailAddress, which reads TextField2.
            With typConnection.prmParameters.GetParamClass("EMAIL_SETUP", ManageParameters.SearchParam_SortByTypes.Code, lngEmailType)
                sEmailSubject_Default = .Description
                sMailServer = .TextField1
                sEmailHeader_Default = .TextField2
            End With

            For Each lngSupportID In dicSupportTasks.Keys
                If SendIndividualTaskEmail(dicSupportTasks(lngSupportID),
                                           sSupportNo,
                                           sSupportDescription,
                                           sMailServer,
                                           sEmailSubject_Default,
                                           sEmailHeader_Default,
                                           typConnection) = False Then
                    blnAllMailsSnet = False
                End If
            Next

            blnResult = blnAllMailsSnet

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function


    ''' <summary>
    ''' The sender is the current user and the recipient is the task's assigned user. A blank
    ''' address on either side prompts for the matching default. The default sender is always CC'd
    ''' along with the assigned user.
    ''' </summary>
    Private Shared Function SendIndividualTaskEmail(typSupportTask As cls_SupportTask,
                                                    sSupportNo As String,
                                                    sSupportDescription As String,
                                                    sMailServer As String,
                                                    sEmailSender_Default As String,
                                                    sEmailReceiver_Default As String,
                                                    typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim typUserInfo As New ICS_Security.cls_User
            Dim sSupportEmailSender As String = ""
            Dim sSupportEmailAddress As String = ""
            Dim sEmailSubject As String = ""

            Dim sEmailBody As String = ""

            Dim sEmailSender_CCTask As String = ""

            Dim typUser As ICS_Security.cls_User

            ' The From address comes from the logged-in user, not from the task.
            typUser = ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID)

            'Default to support email address
            Dim typSearchOptions As New ICS_Security.cls_SearchUser_OptionTypes
            ' LoadUserDetail fills typUserInfo for the AssignedTo user ID. That user's address
            ' becomes the main recipient.
            With typSearchOptions
                .SearchKey = typSupportTask.AssignedTo
                .SearchType = ICS_Security.SearchUser_Types.ID

                ICS_Security.clsUser.LoadUserDetail(typUserInfo, typSearchOptions)

            End With

            sSupportEmailAddress = typUserInfo.Email
            sSupportEmailSender = typUser.Email

            ' frmSupport_7 asks whether to send from the default sender. Answering No leaves the
            ' function without sending.
            If sSupportEmailSender.Trim = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", New String() {sEmailSender_Default}), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    sSupportEmailSender = sEmailSender_Default
                Else
                    ' Exit Function returns the function's default value, False, so a declined
                    ' prompt reports as a failed send.
                    Exit Function
                End If
            End If

            If sSupportEmailAddress.Trim = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", New String() {sEmailReceiver_Default}), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    sSupportEmailAddress = sEmailReceiver_Default
                Else
                    Exit Function
                End If
            End If

            ' Uses the same frmSupport_9 subject, with the support number filled in, as
            ' SendIndividualEmails.
            sEmailSubject = typConnection.chlHandler.GetMLMessage("frmSupport_9", New String() {sSupportNo})

            ' The message text and description are joined with vbNewLine, while the task lines
            ' below are joined with <br>.
            sEmailBody = typConnection.chlHandler.GetMLMessage("frmSupport_10", New String() {sSupportNo}) & vbNewLine & sSupportDescription

            With typSupportTask
                sEmailBody &= "<br><br>Task Code: " & ._TaskCode_Code
                sEmailBody &= "<br>Progression: " & ._ProgressionDescription

                sEmailBody &= "<br>Assigned To: " & ICS_Security.clsUser.GetUser(.AssignedTo).Name
                sEmailBody &= "<br>Status: " & ._StatusCode
                sEmailBody &= "<br>Detail:"
                sEmailBody &= "<br>---------------------------------------------------------------"
                ' Line breaks in the detail are replaced with <br> to match the markup used for
                ' the other lines.
                sEmailBody &= "<br>" & typSupportTask.Detail.Replace(vbNewLine, "<br>")
                sEmailBody &= "<br>---------------------------------------------------------------"
                ' Each date line is added only when gcmlFunction.ValidDate accepts it. Dates are
                ' written as day/month/year, for example 05/03/2024.
                If gcmlFunction.ValidDate(.FollowUpDate) Then
                    sEmailBody &= "<br>" & "Follow Up Date: " & .FollowUpDate.ToString("dd/MM/yyyy")
                End If
                If gcmlFunction.ValidDate(.CompletionDate_Estimation) Then
                    sEmailBody &= "<br>" & "Est. Completion Date: " & .CompletionDate_Estimation.ToString("dd/MM/yyyy")
                End If
                If gcmlFunction.ValidDate(.CompletionDate) Then
                    sEmailBody &= "<br>" & "Completion Date: " & .CompletionDate.ToString("dd/MM/yyyy")
                End If
            End With

            ' The CC string joins the default sender and the assigned user's address with a
            ' semicolon.
            sEmailSender_CCTask = ICS_Security.clsUser.GetUser(typSupportTask.AssignedTo).Email

            ' A new mail client is built for each task from the configured server; SendMail's
            ' Boolean result becomes this function's result.
            blnResult = New CentralHandlerLibrary.clsMail(sMailServer).SendMail(sEmailSubject, sEmailBody, sSupportEmailSender, sSupportEmailAddress, sEmailSender_Default & ";" & sEmailSender_CCTask, "", True, Nothing)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Each pair's Key is the recipient and its Value is the body; all emails share one subject and
    ''' one sender. The function sends every pair even after a failure, and returns False for an
    ''' empty list, a declined sender prompt, any failed or recipient-less send, or an exception.
    ''' </summary>
    Public Shared Function SendIndividualEmails(ByVal sSupportNo As String,
                                                ByVal lstEmailsToSend As List(Of KeyValuePair(Of String, String)),
                                                typConnection As clsConnectionVars) As Boolean

        Try

            Dim lngEmailType As Long = 0
            Dim sMailServer As String = ""

            Dim sSubject As String = typConnection.chlHandler.GetMLMessage("frmSupport_9", New String() {sSupportNo})

            ' The subject is built first, but an empty list still returns False before any lookup
            ' or prompt.
            If lstEmailsToSend.Count < 1 Then Return False

            Dim typUserInfo As ICS_Security.cls_User
            typUserInfo = ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID)

            'Default to support email address
            lngEmailType = clsParamVar.GetID(typConnection, "EMAILING_TYPE", eEmailingType.SupportEmail, ManageParameters.ReturnTypes.NumField1, False)

            With typConnection.prmParameters.GetParamClass("EMAIL_SETUP", ManageParameters.SearchParam_SortByTypes.Code, lngEmailType)
                sMailServer = .TextField1
            End With


            Dim sFrom As String = typUserInfo.Email
            ' An empty user address leads to the default-sender prompt. If the user declines,
            ' nothing is sent.
            If sFrom = "" Then
                sFrom = ShouldSendFromDefaultEmailAddress(typUserInfo, typConnection)
                If sFrom = "" Then Return False
            End If

            Dim blnAllSent As Boolean = True
            With New CentralHandlerLibrary.clsMail(sMailServer)
                For Each kvpEmailData In lstEmailsToSend
                    Dim sTo As String = kvpEmailData.Key
                    ' Outside testing mode, each blank recipient triggers its own prompt, so three
                    ' blank keys ask three times.
                    If sTo = "" And clsTestingMode.TestingMode = False Then
                        sTo = ShouldSendToDefaultEmailAddress(typUserInfo, typConnection)
                    End If
                    If clsTestingMode.TestingMode = False Then
                        ' A failed send or an empty recipient makes the function return False.
                        If .SendMail(sSubject, kvpEmailData.Value, sFrom, sTo, "", "", True, Nothing) = False OrElse sTo = "" Then blnAllSent = False
                    Else
                        ' In testing mode the Key is ignored and every message goes to the testing
                        ' receiver. No default-address prompt appears in this mode.
                        If .SendMail(sSubject, kvpEmailData.Value, sFrom, clsTestingMode.Email.Receiver, "", "", True, Nothing) = False Then blnAllSent = False
                    End If
                Next
            End With


            Return blnAllSent

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asks with frmSupport_8 whether to use the configured default recipient. It returns that
    ''' address on Yes, and an empty string on No or on an exception.
    ''' </summary>
    Public Shared Function ShouldSendToDefaultEmailAddress(typUser As ICS_Security.cls_User, typConnection As clsConnectionVars) As String
        ShouldSendToDefaultEmailAddress = ""
        Try
            Dim sEmailAddress_Default As String = ""
            Dim lngEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", eEmailingType.SupportEmail, ManageParameters.ReturnTypes.NumField1, False)

            ' The default recipient is TextField2 of the EMAIL_SETUP row for the support emailing
            ' type, the same field SendTaskEmail passes on as the receiver default.
            sEmailAddress_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", ManageParameters.SearchParam_SortByTypes.Code, lngEmailType).TextField2
            Dim sUserEmailAddress As String = typUser.Email
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", New String() {sEmailAddress_Default}), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ShouldSendToDefaultEmailAddress = sEmailAddress_Default
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Asks with frmSupport_7 whether to send from the configured default sender. It returns that
    ''' address on Yes, and an empty string on No or on an exception, which callers treat as "do not
    ''' send".
    ''' </summary>
    Public Shared Function ShouldSendFromDefaultEmailAddress(typUser As ICS_Security.cls_User, typConnection As clsConnectionVars) As String
        ShouldSendFromDefaultEmailAddress = ""
        Try
            Dim sSupportMail_Default As String = ""
            Dim lngEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", eEmailingType.SupportEmail, ManageParameters.ReturnTypes.NumField1, False)

            ' The default sender is kept in the Description field of the EMAIL_SETUP row.
            sSupportMail_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", ManageParameters.SearchParam_SortByTypes.Code, lngEmailType).Description
            'Prompt user to send email from system default email address as intended sender email address is unavailable
            Dim sUserEmailAddress As String = typUser.Email
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", New String() {sSupportMail_Default}), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ShouldSendFromDefaultEmailAddress = sSupportMail_Default
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
