' Finds open or in-progress support issues and tasks whose estimated completion or follow-up date
' has passed. Each one is passed to a SupportNote email log's EmailSupportReminder, and the
' reminders that succeed are collected into a readable list returned through a ByRef string. The
' SQL builder returns one row per combination of note, task and incident, so the scan makes two
' passes over the same view and removes duplicates by note ID and by task ID. Separate helpers
' send task emails and one-off emails through clsMail, taking the mail server and default
' addresses from the EMAIL_SETUP parameter that EMAILING_TYPE selects. They prompt the user
' whenever a sender or receiver address is empty.
Imports CentralHandlerLibrary.Handler
Imports System.Reflection
Imports ICS_Security
Imports ICS_Security.clsUser
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsIssuesEmail
    ''' <summary>
    ''' One overdue item. Issue entries leave TaskID at 0 and TaskDetail and TaskCode unset, while
    ''' task entries leave NoteDesc unset.
    ''' </summary>
    Private Class clsNoteTasks
        Public NoteID As Long
        Public TaskID As Long
        Public TxnNo As String
        Public NoteDesc As String
        Public TaskDetail As String
        Public OwnerOfIssueOrTask As String
        Public TaskCode As String
        Public IncidentNumber As String

    End Class
    ''' <summary>
    ''' Returns False when the query reports an error. Any DatasetIsEmpty result other than Error or
    ''' False returns True without sending anything, and sListOfIssueNumbers is reset only when rows
    ''' are present. Otherwise the caller's string is left as it was.
    ''' </summary>
    Public Shared Function FindIssuesAndTasksThatAreOverdue(ByRef sListOfIssueNumbers As String, ByVal typConnection As clsConnectionVars) As Boolean
        FindIssuesAndTasksThatAreOverdue = False

        Try
            Dim sSQL As String = String.Empty
            Dim dtsIssueTaskEmails As DataSet
            Dim sCurrentDateTime As String = ""
            Dim dtmToday As Date = Now
            Dim lstOverdueIssueNotes As New List(Of clsNoteTasks)
            Dim lstNoteIDsAlreadyLoaded As New List(Of Long)()
            Dim lstTaskIDsAlreadyLoaded As New List(Of Long)()
            Dim lstOverdueIssueTasks As New List(Of clsNoteTasks)

            'Get the sql
            sSQL = Get_SQL_OverdueIssuesAndTasks(typConnection)
            ' The SQL builder may return a LogCriticalError call instead of the query, and that
            ' text is run here the same way.
            dtsIssueTaskEmails = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty has three results: Error means the query failed, False means rows are
            ' present, and anything else falls to Case Else.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsIssueTaskEmails)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Dim dvwIssuesAndTasks As DataView = dtsIssueTaskEmails.Tables(0).DefaultView

                    ' The ByRef list and both working lists start empty, so each line in
                    ' sListOfIssueNumbers comes from this run only.
                    sListOfIssueNumbers = String.Empty
                    lstOverdueIssueNotes.Clear()
                    lstNoteIDsAlreadyLoaded.Clear()

                    ' A note with two tasks, for example note 10 with tasks 1 and 2, arrives as
                    ' two rows. Only the first row passes the ID check, giving one issue entry.
                    ' Rows that the SQL kept only because a task is overdue fail the note-overdue
                    ' test and are not treated as issues.
                    For Each drw_Notes As DataRowView In dvwIssuesAndTasks
                        'Joint Leading to there may duplicate Issue. 
                        'So, Need to Filtering out duplicate issues.

                        'actual business logic happens here
                        If Not (lstNoteIDsAlreadyLoaded.Contains(drw_Notes("SupportNotesID"))) AndAlso drw_Notes("SupportNoteEstCompleteOverDueDays") > 0 Then
                            ' add data to the structure
                            Dim objIssue As New clsNoteTasks
                            ' An issue with no allocated user or no incident row gets an empty name
                            ' or incident number from the outer joins.
                            objIssue.TxnNo = drw_Notes("TxnNo")
                            ' NoteID is recorded so that later rows for the same note are skipped
                            ' by the Contains check.
                            objIssue.NoteID = drw_Notes("SupportNotesID")
                            objIssue.NoteDesc = drw_Notes("NoteDescription")
                            objIssue.OwnerOfIssueOrTask = drw_Notes("AllocatedToIssueName").ToString
                            objIssue.IncidentNumber = drw_Notes("IncidentNumber").ToString
                            lstOverdueIssueNotes.Add(objIssue)
                            lstNoteIDsAlreadyLoaded.Add(objIssue.NoteID)
                        End If

                    Next


                    'Search overdue process on issue tasks.
                    lstOverdueIssueTasks.Clear()
                    lstTaskIDsAlreadyLoaded.Clear()

                    ' Second pass over the same view. A row for a note with no task has a NULL
                    ' SupportTaskID, and Val of its empty ToString gives 0, which marks the row as
                    ' having no task.
                    For Each drw_Task As DataRowView In dvwIssuesAndTasks

                        'Filtering out duplicate issues.

                        'actual business logic happens here
                        Dim iSupportTaskID As Long = CLng(Val(drw_Task("SupportTaskID").ToString))

                        ' Requires a real task ID that has not been seen yet and at least one
                        ' overdue day. Because the SQL turns a NULL follow-up date into 0, a task
                        ' without a follow-up date never counts here.
                        If iSupportTaskID <> 0 AndAlso Not (lstTaskIDsAlreadyLoaded.Contains(iSupportTaskID)) AndAlso drw_Task("SupportTaskFollowUpOverDueDays") > 0 Then
                            ' add data to the structure
                            Dim objIssue As New clsNoteTasks
                            objIssue.TxnNo = drw_Task("TxnNo")
                            ' The parent note ID goes with the task so that the reminder can be
                            ' tied to both records.
                            objIssue.NoteID = drw_Task("SupportNotesID")
                            objIssue.TaskID = iSupportTaskID
                            ' The same holds for a task with no assignee, code or incident row.
                            objIssue.TaskDetail = drw_Task("SupportTaskDetail")
                            objIssue.OwnerOfIssueOrTask = drw_Task("AssignedToTaskName").ToString
                            objIssue.TaskCode = drw_Task("TaskCode").ToString
                            objIssue.IncidentNumber = drw_Task("IncidentNumber").ToString
                            lstOverdueIssueTasks.Add(objIssue)
                            lstTaskIDsAlreadyLoaded.Add(objIssue.TaskID)
                        End If

                    Next

                    'We should not have to create a new log for every email. If you create a class property of ew cls_Log, then a new cls_LogDetail will be auto-created
                    'Implemented "SupportNote" Log type.
                    Using clsSupportEmailLogs As clsEmailLog.SupportNote = New clsEmailLog.SupportNote(typConnection)

                        ' Each issue gets an HTML body built with <br> separators, and a TaskID of
                        ' 0 is passed to EmailSupportReminder so that the reminder refers to the
                        ' issue itself.
                        For Each drOverdueIssueNote In lstOverdueIssueNotes
                            Dim structOverdueEmailBody = ""

                            structOverdueEmailBody &= "<br>***Overdue Issue***"
                            structOverdueEmailBody &= "<br>" & "Issue No: " & drOverdueIssueNote.TxnNo
                            structOverdueEmailBody &= "<br>" & "Incident Number: " & drOverdueIssueNote.IncidentNumber
                            structOverdueEmailBody &= "<br>" & "Allocated To: " & drOverdueIssueNote.OwnerOfIssueOrTask
                            structOverdueEmailBody &= "<br>" + "Description of Issue,"
                            structOverdueEmailBody &= "<br>---------------------------------------------------------------"
                            structOverdueEmailBody &= "<br>" & drOverdueIssueNote.NoteDesc
                            structOverdueEmailBody &= "<br>---------------------------------------------------------------"

                            ' The result of each send only decides whether the issue is added to
                            ' sListOfIssueNumbers. Entries are separated by CRLF, with none placed
                            ' before the first entry.
                            FindIssuesAndTasksThatAreOverdue = clsSupportEmailLogs.EmailSupportReminder(drOverdueIssueNote.NoteID, 0, drOverdueIssueNote.TxnNo, structOverdueEmailBody)
                            If (FindIssuesAndTasksThatAreOverdue = True) Then
                                If sListOfIssueNumbers <> "" Then
                                    sListOfIssueNumbers &= vbCrLf
                                End If
                                sListOfIssueNumbers &= "Issue Note: " & drOverdueIssueNote.TxnNo & " Issue Description: " & drOverdueIssueNote.NoteDesc
                            End If
                        Next

                        ' Task reminders pass both the parent NoteID and the TaskID, and their
                        ' body adds the assignee and task code in place of the issue owner.
                        For Each drOverdueIssueTask In lstOverdueIssueTasks
                            Dim structOverdueEmailBody = ""

                            structOverdueEmailBody &= "<br>***Overdue Task***"
                            structOverdueEmailBody &= "<br>" & "Issue No: " & drOverdueIssueTask.TxnNo
                            structOverdueEmailBody &= "<br>" & "Incident Number: " & drOverdueIssueTask.IncidentNumber
                            structOverdueEmailBody &= "<br>" & "Assigned To: " & drOverdueIssueTask.OwnerOfIssueOrTask
                            structOverdueEmailBody &= "<br>" & "Task Code: " & drOverdueIssueTask.TaskCode
                            structOverdueEmailBody &= "<br>" + "Detail of Task,"
                            structOverdueEmailBody &= "<br>---------------------------------------------------------------"
                            structOverdueEmailBody &= "<br>" & drOverdueIssueTask.TaskDetail
                            structOverdueEmailBody &= "<br>---------------------------------------------------------------"

                            FindIssuesAndTasksThatAreOverdue = clsSupportEmailLogs.EmailSupportReminder(drOverdueIssueTask.NoteID, drOverdueIssueTask.TaskID, drOverdueIssueTask.TxnNo, structOverdueEmailBody)
                            If (FindIssuesAndTasksThatAreOverdue = True) Then
                                If sListOfIssueNumbers <> "" Then
                                    sListOfIssueNumbers &= vbCrLf
                                End If
                                ' Task lines name the task detail rather than the issue
                                ' description. For example: "Issue Note: 42 Task Detail: Call
                                ' back".
                                sListOfIssueNumbers &= "Issue Note: " & drOverdueIssueTask.TxnNo & " Task Detail: " & drOverdueIssueTask.TaskDetail.ToString()
                            End If
                        Next

                    End Using

                    ' Returns True once every item has been tried, even if every send returned
                    ' False. Callers learn which items succeeded only through sListOfIssueNumbers.
                    Return True

                Case Else
                    Return True

            End Select

        Catch ex As Exception
            ' After an exception the function returns its current value: False if no send has run
            ' yet, otherwise the result of the last send.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds one T-SQL batch. It first looks up the IDs of the Open and In Progress SUPPORT_STATUS
    ''' parameters. It then selects each note joined to its tasks, status parameters, users, task
    ''' code and incident detail, and finally keeps only the rows where the note or the task is
    ''' overdue.
    ''' </summary>
    Private Shared Function Get_SQL_OverdueIssuesAndTasks(ByVal typConnection As clsConnectionVars) As String
        Get_SQL_OverdueIssuesAndTasks = String.Empty
        Try

            Get_SQL_OverdueIssuesAndTasks = "DECLARE @StatusOpen INT " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " DECLARE @StatusInProgress INT " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= "" & vbCrLf
            ' If no parameter row matches, the variable stays NULL, and the later IN test never
            ' matches it.
            Get_SQL_OverdueIssuesAndTasks &= " SET @StatusOpen = (Select ID FROM PARAM WHERE PARAM = 'SUPPORT_STATUS' AND Code = 'Open') " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " SET @StatusInProgress = (Select ID FROM PARAM WHERE PARAM = 'SUPPORT_STATUS' AND Code = 'In Progress') " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= "" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= "" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " SELECT * FROM " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ( " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " SELECT" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " SN.[TxnNo] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[Detail] AS SupportNoteDetail " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ST.Detail AS SupportTaskDetail " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ST.FollowUpDate AS SupportTaskFollowupDate " & vbCrLf
            ' DATEDIFF in days from the stored date to today. For example, a follow-up date three
            ' days ago gives 3, and a future date gives a negative number. ISNULL turns a missing
            ' date into 0, so a missing date is never counted as overdue.
            Get_SQL_OverdueIssuesAndTasks &= " ,ISNULL(DATEDIFF(d,ST.[FollowUpDate],GETDATE()),0) AS SupportTaskFollowUpOverDueDays " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ISNULL(DATEDIFF(d,SN.[EstCompDate],GETDATE()),0) AS SupportNoteEstCompleteOverDueDays " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[ID] AS SupportNotesID " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ST.ID AS SupportTaskID " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,PNOTESTATUS.Code AS SupportNotesStatusCode " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,PNOTESTATUS.Description AS SupportNotesStatusDesc " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,PNOTESTATUS.NumField1 AS SupportNotesStatusEnum " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,PTASKSTATUS.Code AS SupportTaskStatusCode " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,PTASKSTATUS.Description AS SupportTaskStatusDesc " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,PTASKSTATUS.NumField1 AS SupportTaskStatusEnum" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[TxnDate] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[TxnTime] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[EnteredDate] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[EstCompDate] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[CompletedDate] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[DebtorID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[AllocatedToID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[FollowUpByID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[Contact] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[ReportedBy] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[NoteDescription] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[FollowUpDescription] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[CategoryID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[PriorityID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[CodeID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[FixDetail] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[StatusID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[FinStatusID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[FollowupDate] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[CreatedDateTime] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[LastUpdated] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[CreatedByUserID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[LastUpdatedByUserID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[ProgressionStatusID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[SupplierID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[ClassID] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.[SupplierContact] " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.NumRemindersSent AS NoteNumRemindersSent " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,SN.LastReminderSent AS NoteLastReminderSent " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ISNULL(DATEDIFF(d,SN.LastReminderSent,GETDATE()),0) AS DaysSinceNoteLastReminderSent " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ST.NumRemindersSent AS TaskNumRemindersSent " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ST.LastReminderSent AS TaskLastReminderSent " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,ISNULL(DATEDIFF(d,ST.LastReminderSent,GETDATE()),0) AS DaysSinceTaskLastReminderSent " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,AssignedTo.Name AS AssignedToTaskName " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,AllocatedTo.Name AS AllocatedToIssueName" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,TaskCode.Code AS TaskCode" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ,IncidentDetail.IncidentNumber" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " FROM [Support_Notes] SN " & vbCrLf
            ' Every join is a LEFT JOIN, so a note with no task still gives one row with NULL task
            ' columns. Several tasks or incident rows multiply the rows for the same note.
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN SupportTask ST ON ST.SupportNotesID = SN.ID " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN Param PNOTESTATUS ON PNOTESTATUS.Param = 'SUPPORT_STATUS' AND PNOTESTATUS.ID = SN.StatusID" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN Param PTASKSTATUS ON PTASKSTATUS.Param = 'SUPPORT_TASK_STATUS' AND PTASKSTATUS.ID = ST.StatusID" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN [USER] AssignedTo ON AssignedTo.ID = ST.AssignedTo" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN [USER] AllocatedTo ON AllocatedTo.ID = SN.[AllocatedToID]" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN Param TaskCode ON TaskCode.ID = ST.CodeID" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " LEFT JOIN [SupportIncidentDetail] IncidentDetail ON IncidentDetail.[SupportNotesID] = SN.ID" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " WHERE" & vbCrLf
            ' Although PNOTESTATUS is left-joined, this test drops notes whose status is not one
            ' of the two looked-up IDs. The text after "--" is a SQL comment that ends at the
            ' vbCrLf, so it adds no filter.
            Get_SQL_OverdueIssuesAndTasks &= " PNOTESTATUS.ID IN (@StatusOpen,@StatusInProgress) --AND SN.CodeID IN (6744) /* Open Or In Progress */ " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ) AS CurrentSupportTasks " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= "WHERE" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ( " & vbCrLf
            ' The outer query can filter on the computed aliases only because they are columns of
            ' the derived table.
            Get_SQL_OverdueIssuesAndTasks &= " SupportNoteEstCompleteOverDueDays > 0" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ) " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " OR" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ( " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " SupportTaskFollowUpOverDueDays > 0 " & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " ) " & vbCrLf
            ' Ordering keeps each note's rows together and decides which duplicate row supplies
            ' the values the caller keeps.
            Get_SQL_OverdueIssuesAndTasks &= "ORDER BY SupportNotesID, SupportTaskID" & vbCrLf
            Get_SQL_OverdueIssuesAndTasks &= " "

        Catch ex As Exception
            ' On failure the caller receives a statement that runs LogCriticalError with this
            ' method's name, in place of the query.
            Get_SQL_OverdueIssuesAndTasks = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Reads the mail settings once and then sends one email per dictionary entry. A failed send
    ''' does not stop the loop: the result is True only when every send succeeds, so an empty
    ''' dictionary gives True. An exception gives False.
    ''' </summary>
    Private Shared Function SendTaskEmail(ByVal sSupportNo As String, ByVal sSupportDescription As String, ByVal dicSupportTasks As Dictionary(Of Long, cls_SupportTask), ByVal typConnection As clsConnectionVars) As Boolean

        SendTaskEmail = False
        Try
            Dim bEmailsSent As Boolean = True
            Dim sEmailServer As String = ""
            Dim sEmailSender_Default As String = ""
            Dim sEmailReceiver_Default As String = ""
            Dim lEmailingTypeID As Long
            Dim typEmailingType As cls_Param = Nothing

            'Which Email Server Should Be Used
            lEmailingTypeID = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            typEmailingType = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lEmailingTypeID)

            sEmailSender_Default = typEmailingType.Description
            sEmailServer = typEmailingType.TextField1
            sEmailReceiver_Default = typEmailingType.TextField2

            'Send Emails
            For Each lID In dicSupportTasks.Keys
                If SendIndividualTaskEmail(dicSupportTasks(lID), sSupportNo, sSupportDescription, sEmailServer, sEmailSender_Default, sEmailReceiver_Default, typConnection) = False Then
                    bEmailsSent = False
                End If
            Next

            SendTaskEmail = bEmailsSent

        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' The receiver is the task assignee's email and the sender is the current user's email. When
    ''' either is blank, the user is asked whether to use the default, and answering No returns
    ''' False without sending. Otherwise the result is whatever SendMail returns.
    ''' </summary>
    Private Shared Function SendIndividualTaskEmail(ByVal typSupportTask As cls_SupportTask, ByVal sSupportNo As String, ByVal sSupportDescription As String, ByVal sMailServer As String, ByVal sEmailSender_Default As String, ByVal sEmailReceiver_Default As String, ByVal typConnection As clsConnectionVars) As Boolean
        SendIndividualTaskEmail = False
        Try
            Dim typAssignedBy As New cls_User
            Dim sSender As String = ""
            Dim sReceiver As String = ""
            Dim sSubject As String = ""
            Dim sMessage As String = ""
            Dim sAssignedTo_Email As String = ""
            ' The sending user is the one whose ID the handler holds.
            Dim typUser As ICS_Security.cls_User = ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID)
            Dim objSearch As New cls_SearchUser_OptionTypes

            With objSearch
                .SearchKey = typSupportTask.AssignedTo
                .SearchType = SearchUser_Types.ID
            End With
            ' LoadUserDetail fills typAssignedBy from the assignee's user ID, which the search
            ' object supplies.
            LoadUserDetail(typAssignedBy, objSearch)
            sReceiver = typAssignedBy.Email


            sSender = typUser.Email

            'Where no sender is presented, ask whether the email should be sent from a default address
            If sSender.Trim() = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", sEmailSender_Default), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    sSender = sEmailSender_Default
                Else
                    ' Exit Function leaves the result at its initial False, so a declined prompt
                    ' counts as a failed email for SendTaskEmail.
                    Exit Function
                End If
            End If

            'Where the assignee has no email address, ask whether the email should be sent to a default address
            If sReceiver.Trim() = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", sEmailReceiver_Default), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    sReceiver = sEmailReceiver_Default
                Else
                    Exit Function
                End If
            End If

            '1st email
            sSubject = typConnection.chlHandler.GetMLMessage("frmSupport_9", sSupportNo)

            ' The subject and opening line are localized messages that take the support number as
            ' an argument.
            sMessage = typConnection.chlHandler.GetMLMessage("frmSupport_10", sSupportNo) & vbCrLf & sSupportDescription
            With typSupportTask
                sMessage &= "<br><br>" & "Task Code: " & ._TaskCode_Code
                sMessage &= "<br>" & "Progression: " & ._ProgressionDescription
                sMessage &= "<br>" & "Assigned To: " & ICS_Security.clsUser.GetUser(.AssignedTo).Name
                sMessage &= "<br>" & "Status: " & ._StatusCode
                sMessage &= "<br>Detail:"
                sMessage &= "<br>---------------------------------------------------------------"
                ' CRLF in the task detail becomes <br> so that its line breaks appear in the HTML
                ' body.
                sMessage &= "<br>" & typSupportTask.Detail.Replace(vbCrLf, "<br>")
                sMessage &= "<br>---------------------------------------------------------------"
                ' Each date line appears only when gcmlFunction.ValidDate accepts the value, and
                ' dates are formatted day/month/year. For example, 5 March 2024 prints as
                ' 05/03/2024.
                If gcmlFunction.ValidDate(.FollowUpDate) Then
                    sMessage &= "<br>" & "Follow Up Date: " & .FollowUpDate.ToString("dd/MM/yyyy")
                End If
                If gcmlFunction.ValidDate(.CompletionDate_Estimation) Then
                    sMessage &= "<br>" & "Est. Completion Date: " & .CompletionDate_Estimation.ToString("dd/MM/yyyy")
                End If
                If gcmlFunction.ValidDate(.CompletionDate) Then
                    sMessage &= "<br>" & "Completion Date: " & .CompletionDate.ToString("dd/MM/yyyy")
                End If
            End With

            ' The assignee's own address is looked up again here, separately from sReceiver, which
            ' may have been replaced by the default receiver.
            sAssignedTo_Email = ICS_Security.clsUser.GetUser(typSupportTask.AssignedTo).Email

            ' The fifth argument joins the default sender and the assignee's address with a
            ' semicolon. A new clsMail is created for the chosen server for this one message.
            SendIndividualTaskEmail = New CentralHandlerLibrary.clsMail(sMailServer).SendMail(sSubject, sMessage, sSender, sReceiver, sEmailSender_Default & ";" & sAssignedTo_Email, "", True, Nothing)

        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Each pair holds a receiver address as its Key and a message body as its Value, and every
    ''' email shares one subject. Returns False for an empty list, when the sender is blank and the
    ''' user declines the default, on an exception, or when any send fails.
    ''' </summary>
    Public Shared Function SendIndividualEmails(ByVal sSupportNo As String, ByVal lstEmailsToSend As List(Of KeyValuePair(Of String, String)), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lEmailingTypeID As Long
            Dim sEmailServer As String = ""
            Dim sSubject As String = typConnection.chlHandler.GetMLMessage("frmSupport_9", sSupportNo)
            Dim typUser As ICS_Security.cls_User

            ' Exit Try jumps past the End Try to the final Return False, so an empty list reports
            ' False.
            If lstEmailsToSend.Count < 1 Then Exit Try

            typUser = ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID)
            ' Only the mail server, TextField1, is taken from the EMAIL_SETUP entry here.
            lEmailingTypeID = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            'Which Email Server Should Be Used
            sEmailServer = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lEmailingTypeID).TextField1

            'Send from email address
            Dim sSender As String = typUser.Email
            If sSender = "" Then
                sSender = clsSupportEmail.ShouldSendFromDefaultEmailAddress(typUser, typConnection)
                If sSender = "" Then Exit Try  'User does not have email address, and does not wish to use the default
            End If

            ' One clsMail instance is reused for every message in the list.
            Dim clsEmail = New CentralHandlerLibrary.clsMail(sEmailServer)
            Dim blnAllSent As Boolean = True

            'Send Emails
            For Each individualEmail As KeyValuePair(Of String, String) In lstEmailsToSend
                'Send to email address
                Dim sReceiver = individualEmail.Key
                ' The prompt is repeated for each pair with an empty key. A declined prompt leaves
                ' the receiver empty, and the send is still attempted.
                If sReceiver = "" Then sReceiver = ShouldSendToDefaultEmailAddress(typUser, typConnection)

                ' No second address is passed here, unlike SendIndividualTaskEmail, which passes
                ' the default sender and the assignee.
                If clsEmail.SendMail(sSubject, individualEmail.Value, sSender, sReceiver, "", "", True, Nothing) = False Then blnAllSent = False
            Next

            clsEmail = Nothing

            ' False when any send failed, such as one to an empty receiver the user declined.
            Return blnAllSent

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Prompts the user to send the email to the default email address, if the supplied user does not have one.
    ''' If the user answers yes, then the defualt email address is returned.
    ''' </summary>
    ''' <param name="typUser">The user we are attempting to send the email to</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns>Empty string if we should not send, else the email address</returns>
    ''' <remarks>This DOES NOT automatically send the email to the default address</remarks>
    Public Shared Function ShouldSendToDefaultEmailAddress(ByVal typUser As ICS_Security.cls_User, ByVal typConnection As clsConnectionVars) As String
        ShouldSendToDefaultEmailAddress = ""
        Try
            Dim sEmailReceiver_Default As String = ""
            Dim lEmailingTypeID As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)

            'Default receiver email address
            sEmailReceiver_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lEmailingTypeID).TextField2

            Dim sReceiver As String = typUser.Email

            'Where the assignee has no email address, ask whether the email should be sent to a default address
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", sEmailReceiver_Default), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then ShouldSendToDefaultEmailAddress = sEmailReceiver_Default

        Catch ex As Exception
            ' On an exception the result stays empty, which callers treat as declined.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prompts the user to send the email to from the default email address, if the supplied user does not have one.
    ''' If the user answers yes, then the defualt email address is returned.
    ''' </summary>
    ''' <param name="typUser">The user we are attempting to send the email from</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns>Empty string if we should not send, else the email address</returns>
    ''' <remarks>This DOES NOT automatically send the email from the default address</remarks>
    Public Shared Function ShouldSendFromDefaultEmailAddress(ByVal typUser As ICS_Security.cls_User, ByVal typConnection As clsConnectionVars) As String
        ShouldSendFromDefaultEmailAddress = ""
        Try
            Dim sEmailSender_Default As String = ""
            Dim lEmailingTypeID As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)

            'Default sender email address
            sEmailSender_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lEmailingTypeID).Description

            Dim sFrom As String = typUser.Email
            'Where no sender is presented, ask whether the email should be sent from a default address
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", sEmailSender_Default), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then ShouldSendFromDefaultEmailAddress = sEmailSender_Default

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
