' Stores and reads support notes in the Support_Notes table and runs the work around them: status,
' follow-up and activity history, printing, RTF documents, and outgoing task or notification
' mails. Saving goes through InsertSupport_Notes or UpdateSupport_Notes. Each builds SQL text with
' a GetSQL_ builder, runs it together with the dependent lines, tasks, incident detail and history
' rows inside one connector transaction, and commits only if every step returned True. Reading
' goes through GetSQL_Support_Notes and Populate_Support_Notes, whose aliased Old date columns let
' a later update detect edited dates. Every method catches its exceptions, reports them through
' the connection's handler and does not rethrow, so callers must check the Boolean, empty or
' Nothing result.
Option Strict Off
Option Explicit On

Imports DBConnector
Imports System.Text
Imports ICS_Enums
Imports PrintPreview
Imports System.IO
Imports DevExpress.DocumentView.Rulers
Imports SystemPublicInterface
Imports CentralHandlerLibrary
Imports ManageParameters
Imports DevExpress.Utils.Deployment
Imports DevExpress.XtraEditors.Filtering.Templates
Imports System.Net.Mail
Imports System.Net
''' <summary>
''' Holds shared data helpers for support notes plus one instance member, GetDetails, which lets an
''' AdvancedTextBox look up notes by TxnNo through the iGetDetails interface.
''' </summary>
Public Class clsSupport_Notes
	Implements AdvancedTextBox.iGetDetails
		
	''' <summary>
	''' Shared reader of the SUPPORT default values. LoadProgressionCombo replaces it on every call,
	''' so all callers see the instance created most recently.
	''' </summary>
	Public Shared _typDefaultValueVar As clsDefaultValueVar

    Public Shared Function GetSupport_NotesNo(ByVal typConnection As clsConnectionVars) As String
        Dim sSupportNo As String = ""

        Try
            sSupportNo = clsCommonFunctions.GenerateNumber("SUPPORT_NOTES", typConnection, "", "", False, "", 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSupportNo
    End Function

    ''' <summary>
    ''' Records that one more reminder mail went out. The counter is incremented by the database
    ''' rather than copied from a loaded object, and LastReminderSent takes the server clock. Runs
    ''' outside any transaction and returns the connector's ExecSQL result, or False when an
    ''' exception was caught.
    ''' </summary>
    Public Shared Function UpdateSupportNotes_ReminderEmailSent(ByVal lSupportNoteID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim bTest As Boolean = False

        Try
            sSQL = "UPDATE [Support_Notes] " & vbNewLine
            ' Incrementing in SQL uses the row's current count, e.g. a row holding 2 becomes 3
            ' whatever an in-memory copy of the note says.
            sSQL = sSQL & "SET NumRemindersSent = NumRemindersSent + 1" & vbNewLine
            sSQL = sSQL & ", LastReminderSent = GETDATE() " & vbNewLine
            ' The ID is a Long, so the concatenated text is always a plain number.
            sSQL = sSQL & " WHERE ID = " & lSupportNoteID.ToString & vbNewLine
            bTest = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTest
    End Function

    ''' <summary>
    ''' Saves an existing note and its dependents in one transaction, in this order: header UPDATE,
    ''' support lines, status history, follow-up history, tasks, incident detail, commit. Each step
    ''' runs only while bTest is still True, so the first failure skips the rest, rolls back and
    ''' reports the connector's last error. Queued mails in lstEmailsToSend go out only after a
    ''' successful commit. Returns False on failure or on a caught exception.
    ''' </summary>
    Public Shared Function UpdateSupport_Notes(ByVal typSupport_Notes As DBStructure.cls_Support_Notes, ByVal bFollowUpChanged As Boolean, ByVal bStatusChanged As Boolean, ByVal lstEmailsToSend As List(Of KeyValuePair(Of String, String)), ByVal typConnection As clsConnectionVars, Optional ByVal lstTasksToUpdate As List(Of Long) = Nothing) As Boolean
        Dim sSQL As String = ""
        Dim bTest As Boolean

        Try
            '---if the follow-up or estimated completion date changed, reset reminders sent to 0.
            If typSupport_Notes._OldFollowupDate <> typSupport_Notes.FollowupDate OrElse typSupport_Notes._OldEstCompDate <> typSupport_Notes.EstCompDate Then
                ' The _Old dates hold what the row had when it was loaded through the aliased Old
                ' columns. Editing either date therefore restarts the reminder cycle, e.g. a note
                ' with 3 reminders sent is saved with 0 and no last-sent time by the UPDATE built
                ' below.
                typSupport_Notes.NumRemindersSent = 0
                typSupport_Notes.LastReminderSent = Nothing
            End If

            ' The header statement and the child saves below share this transaction. The success
            ' path ends in CommitTransaction and a False result ends in RollbackTransaction.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_Support_Notes(typSupport_Notes, True, typConnection)
            bTest = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bTest Then
                ' Support lines are saved only after the header statement succeeded; their result
                ' becomes the running flag.
                bTest = clsSupportLine.SaveSupportLines(typSupport_Notes, typConnection)
            End If

            ' Status and follow-up history rows are written only when the caller flags a change,
            ' so saving an unchanged note adds no history rows.
            If bTest And bStatusChanged Then
                bTest = InsertStatusHistory(typSupport_Notes, typConnection)
            End If

            If bTest And bFollowUpChanged Then
                bTest = InsertFollowUpHistory(typSupport_Notes, typConnection)
            End If

            If bTest Then
                With typSupport_Notes
                    ' Each task is stamped with the note's ID before SaveTask runs, so a task
                    ' added on the form is linked to this note. The dictionary keys are only used
                    ' to reach each task.
                    For Each lID As Long In .SupportTasks.Keys
                        .SupportTasks(lID).SupportNotesID = .ID
                    Next

                    ' lstTasksToUpdate is handed to SaveTask unchanged; when the caller omits it,
                    ' SaveTask receives Nothing.
                    bTest = clsSupportTask.SaveTask(typSupport_Notes.SupportTasks, typConnection, lstTasksToUpdate, True)
                End With
            End If

            If bTest Then
                ' An IncidentDetail ID above zero means the detail row was saved before and is
                ' updated. An ID of 0 or less takes the insert branch.
                If typSupport_Notes.IncidentDetail.ID > 0 Then
                    bTest = clsSupportIncidentDetail.UpdateSupportIncidentDetail(typSupport_Notes.IncidentDetail, typConnection, True)
                Else
                    bTest = clsSupportIncidentDetail.InsertSupportIncidentDetail(typSupport_Notes.IncidentDetail, typConnection, True)
                End If
            End If

            If bTest Then
                ' The commit's own result becomes the outcome, so a failed commit also reaches the
                ' rollback below.
                bTest = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bTest Then
                ' Rollback is requested for the whole transaction, child statements included. The
                ' error passed to the handler is whatever the connector recorded last.
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


            If bTest Then
                ' Mails go out only after the data is committed, so a save that rolled back never
                ' sends them. The note's TxnNo is passed along with the list.
                clsSupportEmail.SendIndividualEmails(typSupport_Notes.TxnNo, lstEmailsToSend, typConnection)

                ' The list object is the caller's own, since a reference type passed ByVal still
                ' refers to the same List. Clearing it stops the same mails going out again if the
                ' caller saves a second time.
                lstEmailsToSend.Clear()
            End If

            UpdateSupport_Notes = bTest

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Creates a note and its dependents in one transaction: header INSERT, read back the identity
    ''' and the generated TxnNo, support lines, tasks, incident detail, an initial Open status row,
    ''' a second status row if the note starts in another status, optional follow-up history, then
    ''' commit. The function name doubles as the running success flag, so the first False skips
    ''' every later step, rolls back and reports. On a False result, ID and TxnNo may still hold
    ''' values from the rolled-back insert, so callers should not rely on them.
    ''' </summary>
    Public Shared Function InsertSupport_Notes(ByVal typSupport_Notes As cls_Support_Notes, ByVal bFollowUpChanged As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim dtsTemp As DataSet
        Dim tfeTest As DBConnector.TrueFalseErrorType

        Try
            ' The SQL is built before the transaction opens. The TxnNo is produced inside the
            ' batch, so its value is unknown to the client until it is read back below.
            sSQL = GetSQL_Insert_Support_Notes(typSupport_Notes, typConnection)

            ' =================
            '== Begin a Transaction
            ' =================
            typConnection.dbcConnector.BeginTransaction()

            ' =================
            '== Execute the SQL
            ' =================
            InsertSupport_Notes = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' =================
            '== Get ID for the database records just inserted
            ' =================
            If InsertSupport_Notes Then
                ' The identity is read straight after the insert, before any child row is written,
                ' because tasks, incident detail and history rows all use this ID as their parent
                ' key.
                typSupport_Notes.ID = typConnection.dbcConnector.Identity
            End If

            If InsertSupport_Notes Then
                ' =================
                '== Get the TxnNo as saved in the database
                ' =================
                sSQL = "SELECT TxnNo FROM Support_Notes WHERE ID = " & typSupport_Notes.ID
                dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
                tfeTest = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                ' Only a dataset with data updates TxnNo. An empty or failed read leaves TxnNo as
                ' it was, and the save carries on.
                If tfeTest = TrueFalseErrorType.False Then
                    typSupport_Notes.TxnNo = dtsTemp.Tables(0).Rows(0).Item("TxnNo").ToString
                End If
            End If

            If InsertSupport_Notes Then
                ' =================
                '== Insert Support Lines History
                ' =================
                InsertSupport_Notes = clsSupportLine.SaveSupportLines(typSupport_Notes, typConnection)
            End If
            If InsertSupport_Notes Then
                ' =================
                '== Insert or Update a Task if it is added/updated
                ' =================
                With typSupport_Notes
                    ' Tasks can only be linked now, because the note's ID did not exist before the
                    ' insert.
                    For Each lID As Long In .SupportTasks.Keys
                        .SupportTasks(lID).SupportNotesID = .ID
                    Next

                    InsertSupport_Notes = clsSupportTask.SaveTask(typSupport_Notes.SupportTasks, typConnection, Nothing, True)
                End With
            End If
            If InsertSupport_Notes Then
                ' =================
                '== Insert SupportIncidentDetail
                ' =================
                typSupport_Notes.IncidentDetail.SupportNotesID = typSupport_Notes.ID
                InsertSupport_Notes = clsSupportIncidentDetail.InsertSupportIncidentDetail(typSupport_Notes.IncidentDetail, typConnection, True)
            End If

            If InsertSupport_Notes Then
                ' =================
                '== Insert Support Status History
                ' =================
                Dim typSupportStatusHistory As cls_SupportStatusHistory
                ' The first status history row always records Open, even when the note is saved in
                ' another status. It is stamped from the note's transaction date and time, not
                ' from the clock.
                typSupportStatusHistory = New cls_SupportStatusHistory
                With typSupportStatusHistory
                    .SupportNoteID = typSupport_Notes.ID
                    .StatusID = clsSupport_StatusVariables.lStatusID_Open
                    ' The stamp combines the date part of TxnDate with the hour, minute and second
                    ' of TxnTime. Fractions of a second are dropped and the date part of TxnTime
                    ' is ignored.
                    .StatusChangedDate = New Date(typSupport_Notes.TxnDate.Year, typSupport_Notes.TxnDate.Month, typSupport_Notes.TxnDate.Day, typSupport_Notes.TxnTime.Hour, typSupport_Notes.TxnTime.Minute, typSupport_Notes.TxnTime.Second)
                    .StatusChangedByID = typConnection.chlHandler.UserID
                End With
                InsertSupport_Notes = clsSupportStatusHistory.InsertSupportStatusHistory(typSupportStatusHistory, typConnection)
            End If
            ' If the note was created in a status other than Open, a second row records that
            ' status with the same timestamp, so its history reads Open and then the real status.
            ' A note created as Open gets the one row only.
            If InsertSupport_Notes And clsSupport_StatusVariables.lStatusID_Open <> typSupport_Notes.StatusID Then
                ' =================
                '== Insert StatusHistory
                ' =================
                InsertSupport_Notes = InsertStatusHistory(typSupport_Notes, typConnection)
            End If
            If InsertSupport_Notes Then
                ' =================
                '== Insert FollowUpHistory
                ' =================
                If bFollowUpChanged Then
                    InsertSupport_Notes = InsertFollowUpHistory(typSupport_Notes, typConnection)
                End If
            End If

            ' =================
            '== Commit the transaction
            ' =================
            If InsertSupport_Notes Then
                ' A failed commit turns the result False and sends control into the rollback
                ' branch.
                InsertSupport_Notes = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertSupport_Notes Then
                ' =================
                '== Some thing went wrong
                ' =================
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Try
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the TxnNo of one note ID. Returns an empty string when no data comes back, when the
    ''' dataset reports an error (also passed to the handler), or when an exception is caught.
    ''' </summary>
    Public Shared Function GetSupportNo(ByVal lSupportNotesID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        GetSupportNo = ""
        With typConnection
            Try
                sSQL = "SELECT TxnNo FROM Support_Notes WHERE ID = " & lSupportNotesID

                ' =================
                '== Execute the SQL to fill the dataset
                ' =================
                dtsDataset = .dbcConnector.GetDataSet(sSQL)

                ' =================
                '== Check if the Dataset is empty
                ' =================
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case False
                        ' Only the first row is read; TxnNo is converted with ToString, so a NULL
                        ' value gives an empty string.
                        GetSupportNo = dtsDataset.Tables(0).Rows(0).Item("TxnNo").ToString
                    Case TrueFalseErrorType.Error
                        ' error
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

            Catch ex As Exception
                .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Copies the note's current follow-up date, description, assignee, priority and status into a
    ''' new follow-up history row entered by the current user. The note must already have its ID,
    ''' which is why both save methods call it after the header statement. Returns the child
    ''' insert's result, or False on an exception.
    ''' </summary>
    Public Shared Function InsertFollowUpHistory(ByVal typSupport_Notes As cls_Support_Notes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim typSupportFollowUpHistory As cls_SupportFollowUpHistory
        Try
            ' ==== Insert history of the FollowUp Allocated To and FollowUp Date ==== '
            typSupportFollowUpHistory = New cls_SupportFollowUpHistory
            With typSupportFollowUpHistory
                .SupportNoteID = typSupport_Notes.ID
                .FollowUpDate = typSupport_Notes.FollowupDate
                .FollowUpDescription = typSupport_Notes.FollowUpDescription
                .FollowUpAllocateToID = typSupport_Notes.FollowUpByID
                .FollowUpPriorityID = typSupport_Notes.PriorityID
                .FollowUpStatusID = typSupport_Notes.StatusID
                .FollowUpEnteredByID = typConnection.chlHandler.UserID
            End With
            ' The result comes straight from the history insert and, inside the save methods,
            ' decides whether the transaction goes on.
            InsertFollowUpHistory = clsSupportFollowUpHistory.InsertSupportFollowUpHistory(typSupportFollowUpHistory, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes one status history row for the note's current StatusID, attributed to the current
    ''' user. The stamp comes from TxnDate plus TxnTime rather than the clock, so repeated status
    ''' changes share the note's transaction time unless TxnDate or TxnTime is edited. Returns the
    ''' insert's result, or False on an exception.
    ''' </summary>
    Public Shared Function InsertStatusHistory(ByVal typSupport_Notes As cls_Support_Notes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim typStatusHistory As cls_SupportStatusHistory
        Try
            ' ==== Insert history of the Status ==== '
            typStatusHistory = New cls_SupportStatusHistory
            With typStatusHistory
                .SupportNoteID = typSupport_Notes.ID
                .StatusID = typSupport_Notes.StatusID
                .StatusChangedDate = New Date(typSupport_Notes.TxnDate.Year, typSupport_Notes.TxnDate.Month, typSupport_Notes.TxnDate.Day, typSupport_Notes.TxnTime.Hour, typSupport_Notes.TxnTime.Minute, typSupport_Notes.TxnTime.Second)
                .StatusChangedByID = typConnection.chlHandler.UserID
            End With
            ' Within UpdateSupport_Notes and InsertSupport_Notes this result decides whether the
            ' transaction continues or is rolled back.
            InsertStatusHistory = clsSupportStatusHistory.InsertSupportStatusHistory(typStatusHistory, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_Support_Notes(ByVal typSupport_Notes As cls_Support_Notes, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = sSQL & " DECLARE @SUPPORT_NOTESNO AS NVARCHAR(50) "
            ' The numbering text is evaluated by the server when the batch runs, so the number is
            ' taken in the same batch as the insert that uses it.
            sSQL = sSQL & " SET @SUPPORT_NOTESNO = (" & GetSupport_NotesNo(typConnection) & ") " & vbNewLine

            With typSupport_Notes
                sSQL = sSQL & " INSERT INTO [Support_Notes] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [TxnNo] "
                sSQL = sSQL & ", [TxnDate] "
                sSQL = sSQL & ", [TxnTime] "
                sSQL = sSQL & ", [EnteredDate] "
                sSQL = sSQL & ", [EstCompDate] "
                sSQL = sSQL & ", [CompletedDate] "
                sSQL = sSQL & ", [DebtorID] "
                sSQL = sSQL & ", [AllocatedToID] "
                sSQL = sSQL & ", [FollowUpByID] "
                sSQL = sSQL & ", [Contact] "
                sSQL = sSQL & ", [SupplierContact] "
                sSQL = sSQL & ", [ReportedBy] "
                sSQL = sSQL & ", [CustReference] "
                sSQL = sSQL & ", [ModDescription] "
                sSQL = sSQL & ", [ModDetailDescription] "
                sSQL = sSQL & ", [NoteDescription] "
                sSQL = sSQL & ", [FollowUpDescription] "
                sSQL = sSQL & ", [CategoryID] "
                sSQL = sSQL & ", [PriorityID] "
                ' The CodeID column is paired with the ClassID member below;
                ' Populate_Support_Notes maps it back the same way.
                sSQL = sSQL & ", [CodeID] "
                sSQL = sSQL & ", [Detail] "
                sSQL = sSQL & ", [FixDetail] "
                sSQL = sSQL & ", [InvoiceDesc] "
                sSQL = sSQL & ", [InvoiceID] "
                sSQL = sSQL & ", [InvoiceTotal] "
                sSQL = sSQL & ", [InvoiceDate] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [FinStatusID] "
                sSQL = sSQL & ", [SpecificationDoc] "
                sSQL = sSQL & ", [TotalHrs] "
                sSQL = sSQL & ", [ChargeableFlag] "
                sSQL = sSQL & ", [EmailedToLP] "
                sSQL = sSQL & ", [ChargeByFlag] "
                sSQL = sSQL & ", [SingleUnitChargeFlag] "
                sSQL = sSQL & ", [EffectPeriodSupportFlag] "
                sSQL = sSQL & ", [ChargeHrs] "
                sSQL = sSQL & ", [ChargeRate] "
                sSQL = sSQL & ", [ChargeSub] "
                sSQL = sSQL & ", [ChargeGST] "
                sSQL = sSQL & ", [ChargeAmt] "
                sSQL = sSQL & ", [SupportIncAmount] "
                sSQL = sSQL & ", [FollowupDate] "
                sSQL = sSQL & ", [CreatedDateTime] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [CreatedByUserID] "
                sSQL = sSQL & ", [LastUpdatedByUserID] "
                sSQL = sSQL & ", [NumRemindersSent] "
                sSQL = sSQL & ", [LastReminderSent] "
                sSQL = sSQL & ", [ExternalSysLink] "
                sSQL = sSQL & ", [ExternalSysEmailLink] "
                sSQL = sSQL & ", [StatusNote] "
                sSQL = sSQL & ", [EmailedToTRL] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' The variable declared at the top of the batch supplies TxnNo, first in the
                ' VALUES list to match the first column.
                sSQL = sSQL & "  @SUPPORT_NOTESNO"
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.TxnTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EstCompDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.CompletedDate)
                sSQL = sSQL & ", " & .DebtorID
                sSQL = sSQL & ", " & .AllocatedToID
                sSQL = sSQL & ", " & .FollowUpByID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Contact)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReportedBy)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustReference)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ModDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ModDetailDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.NoteDescription)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.FollowUpDescription)
                sSQL = sSQL & ", " & .CategoryID
                sSQL = sSQL & ", " & .PriorityID
                ' ClassID goes into the CodeID slot, twentieth in both lists.
                sSQL = sSQL & ", " & .ClassID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Detail)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.FixDetail)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.InvoiceDesc)
                sSQL = sSQL & ", " & .InvoiceID
                sSQL = sSQL & ", " & .InvoiceTotal
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sSQL = sSQL & ", " & .StatusID
                sSQL = sSQL & ", " & .FinStatusID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SpecificationDoc)
                sSQL = sSQL & ", " & .TotalHrs
                sSQL = sSQL & ", " & .ChargeableFlag
                sSQL = sSQL & ", " & .EmailedToLP
                sSQL = sSQL & ", " & .ChargeByFlag
                sSQL = sSQL & ", " & .SingleUnitChargeFlag
                ' Column EffectPeriodSupportFlag is fed from the member EffectPeriodicSupportFlag.
                ' The names differ, but the positions match.
                sSQL = sSQL & ", " & .EffectPeriodicSupportFlag
                sSQL = sSQL & ", " & .ChargeHrs
                sSQL = sSQL & ", " & .ChargeRate
                sSQL = sSQL & ", " & .ChargeSub
                sSQL = sSQL & ", " & .ChargeGST
                sSQL = sSQL & ", " & .ChargeAmt
                sSQL = sSQL & ", " & .SupportIncAmount
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.FollowupDate)
                ' CreatedDateTime and LastUpdated both take the server clock, and the two user
                ' columns both take the current user, so a new row starts as created and last
                ' updated by the same person at the same moment.
                sSQL = sSQL & ", " & "getdate() "
                sSQL = sSQL & ", " & "getdate() "
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & .NumRemindersSent
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastReminderSent)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalSysLink)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalSysEmailLink)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.StatusNote)
                sSQL = sSQL & ", " & .EmailedToTRL
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On an exception the caller still gets runnable SQL: a call to LogCriticalError
            ' naming this method, which InsertSupport_Notes then runs in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        ' ==== Return the SQL ==== '
        GetSQL_Insert_Support_Notes = sSQL
    End Function

    ''' <summary>
    ''' Builds a single UPDATE for the row with the note's ID. TxnNo, EnteredDate, CreatedDateTime
    ''' and CreatedByUserID are left out of the SET list, so they keep their insert-time values.
    ''' LastUpdated takes the server clock and LastUpdatedByUserID the current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_Support_Notes(ByVal typSupport_Notes As DBStructure.cls_Support_Notes, ByVal bDeclarePtrVariable As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typSupport_Notes
                sSQL = sSQL & " UPDATE [Support_Notes] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL = sSQL & ", [TxnTime] = " & typConnection.dbcConnector.Date2SQL(.TxnTime)
                sSQL = sSQL & ", [EstCompDate] = " & typConnection.dbcConnector.Date2SQL(.EstCompDate)
                sSQL = sSQL & ", [CompletedDate] = " & typConnection.dbcConnector.Date2SQL(.CompletedDate)
                sSQL = sSQL & ", [DebtorID] = " & .DebtorID
                sSQL = sSQL & ", [AllocatedToID] = " & .AllocatedToID
                sSQL = sSQL & ", [FollowUpByID] = " & .FollowUpByID
                sSQL = sSQL & ", [Contact] = " & typConnection.dbcConnector.Str2SQL(.Contact)
                sSQL = sSQL & ", [SupplierContact] = " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQL = sSQL & ", [ReportedBy] = " & typConnection.dbcConnector.Str2SQL(.ReportedBy)
                sSQL = sSQL & ", [CustReference] = " & typConnection.dbcConnector.Str2SQL(.CustReference)
                sSQL = sSQL & ", [ModDescription] = " & typConnection.dbcConnector.Str2SQL(.ModDescription)
                sSQL = sSQL & ", [ModDetailDescription] = " & typConnection.dbcConnector.Str2SQL(.ModDetailDescription)
                sSQL = sSQL & ", [NoteDescription] = " & typConnection.dbcConnector.Str2SQL(.NoteDescription)
                sSQL = sSQL & ", [FollowUpDescription] = " & typConnection.dbcConnector.Str2SQL(.FollowUpDescription)
                sSQL = sSQL & ", [CategoryID] = " & .CategoryID
                sSQL = sSQL & ", [PriorityID] = " & .PriorityID
                ' ClassID is written to CodeID, matching the insert and the reader.
                sSQL = sSQL & ", [CodeID] = " & .ClassID
                sSQL = sSQL & ", [InvoiceDesc] = " & typConnection.dbcConnector.Str2SQL(.InvoiceDesc)
                sSQL = sSQL & ", [InvoiceID] = " & .InvoiceID
                sSQL = sSQL & ", [InvoiceTotal] = " & .InvoiceTotal
                sSQL = sSQL & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sSQL = sSQL & ", [StatusID] = " & .StatusID
                sSQL = sSQL & ", [FinStatusID] = " & .FinStatusID
                sSQL = sSQL & ", [SpecificationDoc] = " & typConnection.dbcConnector.Str2SQL(.SpecificationDoc)
                sSQL = sSQL & ", [TotalHrs] = " & .TotalHrs
                sSQL = sSQL & ", [ChargeableFlag] = " & .ChargeableFlag
                sSQL = sSQL & ", [EmailedToLP] = " & .EmailedToLP
                sSQL = sSQL & ", [ChargeByFlag] = " & .ChargeByFlag
                sSQL = sSQL & ", [SingleUnitChargeFlag] = " & .SingleUnitChargeFlag
                sSQL = sSQL & ", [EffectPeriodSupportFlag] = " & .EffectPeriodicSupportFlag
                sSQL = sSQL & ", [ChargeHrs] = " & .ChargeHrs
                sSQL = sSQL & ", [ChargeRate] = " & .ChargeRate
                sSQL = sSQL & ", [ChargeSub] = " & .ChargeSub
                sSQL = sSQL & ", [ChargeGST] = " & .ChargeGST
                sSQL = sSQL & ", [ChargeAmt] = " & .ChargeAmt
                sSQL = sSQL & ", [SupportIncAmount] = " & .SupportIncAmount
                sSQL = sSQL & ", [FollowupDate] = " & typConnection.dbcConnector.Date2SQL(.FollowupDate)
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [LastUpdatedByUserID] = " & typConnection.chlHandler.UserID
                ' These two values carry the reset that UpdateSupport_Notes applies when a tracked
                ' date changed; otherwise they write back what was loaded.
                sSQL = sSQL & ", [NumRemindersSent] = " & .NumRemindersSent
                sSQL = sSQL & ", [LastReminderSent] = " & typConnection.dbcConnector.Date2SQL(.LastReminderSent)
                sSQL = sSQL & ", [ExternalSysLink] = " & typConnection.dbcConnector.Str2SQL(.ExternalSysLink)
                sSQL = sSQL & ", [ExternalSysEmailLink] = " & typConnection.dbcConnector.Str2SQL(.ExternalSysEmailLink)
                sSQL = sSQL & ", [StatusNote] = " & typConnection.dbcConnector.Str2SQL(.StatusNote)
                sSQL = sSQL & ", [EmailedToTRL] = " & .EmailedToTRL
                sSQL = sSQL & ", [Detail] = " & typConnection.dbcConnector.Str2SQL(.Detail)
                sSQL = sSQL & ", [FixDetail] = " & typConnection.dbcConnector.Str2SQL(.FixDetail)

                sSQL = sSQL & " WHERE "
                ' An ID that matches no row makes the statement change nothing.
                sSQL = sSQL & " [ID] = " & .ID
            End With

        Catch ex As Exception
            ' The fallback text replaces the whole UPDATE, so on an exception the transaction runs
            ' only the logging call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' ==== Return the SQL ==== '
        GetSQL_Update_Support_Notes = sSQL
    End Function

    ''' <summary>
    ''' Returns, without running it, a DELETE for the single Support_Notes row with the note's ID.
    ''' It does not touch lines, tasks, incident detail or history rows.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Support_Notes(ByVal typSupport_Notes As cls_Support_Notes, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' ==== Build the SQL string to modify the data ==== '
            sSQL = " DELETE [Support_Notes] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typSupport_Notes.ID

        Catch ex As Exception
            ' On an exception the caller receives the logging call instead of the DELETE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' ==== Return the SQL ==== '
        GetSQL_Delete_Support_Notes = sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT used by the readers in this class. sCondition is appended right after
    ''' FROM [Support_Notes] and a line break, so it must carry its own keyword, e.g. "Where ID =
    ''' 42" gives ... FROM [Support_Notes] Where ID = 42. An empty condition selects every note.
    ''' </summary>
    Public Shared Function GetSQL_Support_Notes(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            ' ==== Build the SQL string to read the data ==== '
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] " & vbNewLine
            sSQL = sSQL & ", [TxnNo] " & vbNewLine
            sSQL = sSQL & ", [TxnDate] " & vbNewLine
            sSQL = sSQL & ", [TxnTime] " & vbNewLine
            sSQL = sSQL & ", [EnteredDate] " & vbNewLine
            sSQL = sSQL & ", [EstCompDate] " & vbNewLine
            sSQL = sSQL & ", [CompletedDate] " & vbNewLine
            sSQL = sSQL & ", [DebtorID] " & vbNewLine
            sSQL = sSQL & ", [AllocatedToID] " & vbNewLine
            sSQL = sSQL & ", [FollowUpByID] " & vbNewLine
            sSQL = sSQL & ", [Contact] " & vbNewLine
            sSQL = sSQL & ", [SupplierContact] " & vbNewLine
            sSQL = sSQL & ", [ReportedBy] " & vbNewLine
            sSQL = sSQL & ", [CustReference] " & vbNewLine
            sSQL = sSQL & ", [ModDescription] " & vbNewLine
            sSQL = sSQL & ", [ModDetailDescription] " & vbNewLine
            sSQL = sSQL & ", [NoteDescription] " & vbNewLine
            sSQL = sSQL & ", [FollowUpDescription] " & vbNewLine
            sSQL = sSQL & ", [CategoryID] " & vbNewLine
            sSQL = sSQL & ", [PriorityID] " & vbNewLine
            sSQL = sSQL & ", [CodeID] " & vbNewLine
            sSQL = sSQL & ", [Detail] " & vbNewLine
            sSQL = sSQL & ", [FixDetail] " & vbNewLine
            sSQL = sSQL & ", [InvoiceDesc] " & vbNewLine
            sSQL = sSQL & ", [InvoiceID] " & vbNewLine
            sSQL = sSQL & ", [InvoiceTotal] " & vbNewLine
            sSQL = sSQL & ", [InvoiceDate] " & vbNewLine
            sSQL = sSQL & ", [StatusID] " & vbNewLine
            sSQL = sSQL & ", [FinStatusID] " & vbNewLine
            sSQL = sSQL & ", [SpecificationDoc] " & vbNewLine
            sSQL = sSQL & ", [TotalHrs] " & vbNewLine
            sSQL = sSQL & ", [ChargeableFlag] " & vbNewLine
            sSQL = sSQL & ", [EmailedToLP] " & vbNewLine
            sSQL = sSQL & ", [ChargeByFlag] " & vbNewLine
            sSQL = sSQL & ", [SingleUnitChargeFlag] " & vbNewLine
            sSQL = sSQL & ", [EffectPeriodSupportFlag] " & vbNewLine
            sSQL = sSQL & ", [ChargeHrs] " & vbNewLine
            sSQL = sSQL & ", [ChargeRate] " & vbNewLine
            sSQL = sSQL & ", [ChargeSub] " & vbNewLine
            sSQL = sSQL & ", [ChargeGST] " & vbNewLine
            sSQL = sSQL & ", [ChargeAmt] " & vbNewLine
            sSQL = sSQL & ", [SupportIncAmount] " & vbNewLine
            sSQL = sSQL & ", [FollowupDate] " & vbNewLine
            sSQL = sSQL & ", [CreatedDateTime] " & vbNewLine
            sSQL = sSQL & ", [LastUpdated] " & vbNewLine
            sSQL = sSQL & ", [CreatedByUserID] " & vbNewLine
            sSQL = sSQL & ", [LastUpdatedByUserID] " & vbNewLine
            sSQL = sSQL & ", [NumRemindersSent] " & vbNewLine
            sSQL = sSQL & ", [LastReminderSent] " & vbNewLine
            ' EstCompDate and FollowupDate are read a second time under Old aliases.
            ' Populate_Support_Notes keeps these copies in _OldEstCompDate and _OldFollowupDate,
            ' so UpdateSupport_Notes can tell whether either date was edited since loading.
            sSQL = sSQL & ", [EstCompDate] AS OldEstCompDate " & vbNewLine
            sSQL = sSQL & ", [FollowupDate] AS OldFollowupDate " & vbNewLine
            sSQL = sSQL & ", [ExternalSysLink] " & vbNewLine
            sSQL = sSQL & ", [ExternalSysEmailLink] " & vbNewLine
            sSQL = sSQL & ", [StatusNote] " & vbNewLine
            sSQL = sSQL & ", [EmailedToTRL] " & vbNewLine
            sSQL = sSQL & ", [EmailedToJira] " & vbNewLine
            sSQL = sSQL & " FROM [Support_Notes] " & vbNewLine
            sSQL = sSQL & sCondition

        Catch ex As Exception
            ' The logging call replaces the SELECT, so a reader using it gets no note rows.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        ' ==== Return the SQL ==== '
        GetSQL_Support_Notes = sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets financial status, status, code and chargeable flag in one
    ''' statement. The SUPPORT_CODE parameter whose Code is MOD is looked up on each call, and when
    ''' lCodeID equals its ID the note is also marked single-unit charge. For any other code
    ''' SingleUnitChargeFlag keeps its stored value. The Boolean is written as the literal 1 or 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportNoteChangeStatus(ByVal lSupportNoteID As Long, ByVal lStatusID As Long, ByVal lFinStatusID As Long, ByVal lCodeID As Long, ByVal bChargeableFlag As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE Support_Notes "
            sSQL = sSQL & " SET FinStatusID = " & lFinStatusID
            sSQL = sSQL & ", StatusID = " & lStatusID
            sSQL = sSQL & ", CodeID = " & lCodeID
            ' Val turns the looked-up value into a number; text with no leading digits gives 0.
            If lCodeID = Val(typConnection.prmParameters.GetParamID("SUPPORT_CODE", ManageParameters.SearchParam_Types.Code, "MOD", ManageParameters.SearchParam_SortByTypes.NumField1)) Then
                sSQL = sSQL & ", SingleUnitChargeFlag = 1 "
            End If
            If bChargeableFlag Then
                sSQL = sSQL & ", chargeableflag = 1 "
            Else
                sSQL = sSQL & ", chargeableflag = 0 "
            End If

            sSQL = sSQL & " WHERE ID = " & lSupportNoteID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        ' ==== Return the SQL ==== '
        GetSQL_Update_SupportNoteChangeStatus = sSQL
    End Function

    ''' <summary>
    ''' Builds a guarded UPDATE that changes FinStatusID to lStatusID only while the row still holds
    ''' lExistStatusID, e.g. with lExistStatusID 3, a row that now holds 5 is left untouched.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportNoteFinStatus(ByVal lSupportNoteID As Long, ByVal lStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE Support_Notes "
            sSQL = sSQL & " SET FinStatusID = " & lStatusID
            sSQL = sSQL & " WHERE ID = " & lSupportNoteID
            sSQL = sSQL & " AND FinStatusID = " & lExistStatusID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        ' ==== Return the SQL ==== '
        GetSQL_Update_SupportNoteFinStatus = sSQL
    End Function

    ''' <summary>
    ''' Same guard as the financial status builder, applied to StatusID: the row changes only if its
    ''' StatusID still equals lExistStatusID.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportNoteStatus(ByVal lSupportNoteID As Long, ByVal lStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE Support_Notes "
            sSQL = sSQL & " SET StatusID = " & lStatusID
            sSQL = sSQL & " WHERE ID = " & lSupportNoteID
            sSQL = sSQL & " AND StatusID = " & lExistStatusID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        ' ==== Return the SQL ==== '
        GetSQL_Update_SupportNoteStatus = sSQL
    End Function

    ''' <summary>
    ''' Loads one note by ID together with its incident detail and its ACTUAL support lines. The
    ''' header comes from the string overload, the incident detail is fetched by SupportNotesID, and
    ''' each line row is turned into an object by index, so SupportLines keeps the dataset's order.
    ''' If no note matches, the fresh object's default ID is used for the detail and line queries.
    ''' </summary>
    Public Shared Function GetSupport_Notes(ByVal lSupport_NotesID As Long, ByVal typConnection As clsConnectionVars) As cls_Support_Notes
        GetSupport_Notes = New cls_Support_Notes
        Try

            ' The Long ID is turned into a WHERE clause and the string overload does the reading.
            GetSupport_Notes = clsSupport_Notes.GetSupport_Notes(" WHERE [ID] = " & lSupport_NotesID, typConnection)

            With GetSupport_Notes
                .IncidentDetail = clsSupportIncidentDetail.GetSupportIncidentDetail(" WHERE SupportNotesID = " & .ID, typConnection)
                Dim dtsLines As DataSet = clsSupportLine.GetSupportLines(.ID, eSupportLineType.ACTUAL, typConnection)
                ' Enumerable.Range yields the row indexes 0 to Count - 1, e.g. three rows give
                ' indexes 0, 1 and 2 and an array of three lines. No rows give an empty array.
                .SupportLines = Enumerable.Range(0, dtsLines.Tables(0).Rows.Count).Select(Function(i) clsSupportLine.Populate_SupportLine(dtsLines, eSupportLineType.ACTUAL, typConnection, i)).ToArray()
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads the note in the first row matched by a raw search clause. The clause goes straight to
    ''' GetSQL_Support_Notes, so it needs its own WHERE keyword. Only row 0 is used even if several
    ''' rows match.
    ''' </summary>
    Public Shared Function GetSupport_Notes(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_Support_Notes
        GetSupport_Notes = New cls_Support_Notes
        Try

            Dim sSQL As String = ""

            sSQL = clsSupport_Notes.GetSQL_Support_Notes(typConnection, sSearchClause)
            GetSupport_Notes = clsSupport_Notes.Populate_Support_Notes(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Copies one row of a GetSQL_Support_Notes result into a new cls_Support_Notes, with lRow
    ''' picking the row, e.g. 2 reads the third row. When the dataset has no data the object keeps
    ''' its defaults, and an error result is also reported. Date columns and the Old aliases are
    ''' guarded with IsDBNull and keep their defaults when NULL. Text read with ToString becomes
    ''' empty when NULL, while numeric columns and the text columns without ToString are assigned
    ''' directly and rely on non-NULL values.
    ''' </summary>
    Public Shared Function Populate_Support_Notes(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Support_Notes
        Populate_Support_Notes = New cls_Support_Notes
        With typConnection
            Try
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case False
                        With dtsDataset.Tables(0).Rows(lRow)
                            ' An lRow beyond the last row raises an exception, which the handler
                            ' below reports; the object is returned empty.
                            Populate_Support_Notes.ID = .Item("ID")
                            Populate_Support_Notes.TxnNo = .Item("TxnNo").ToString
                            If Not IsDBNull(.Item("TxnDate")) Then Populate_Support_Notes.TxnDate = .Item("TxnDate")
                            If Not IsDBNull(.Item("TxnTime")) Then Populate_Support_Notes.TxnTime = .Item("TxnTime")
                            If Not IsDBNull(.Item("EnteredDate")) Then Populate_Support_Notes.EnteredDate = .Item("EnteredDate")
                            If Not IsDBNull(.Item("EstCompDate")) Then Populate_Support_Notes.EstCompDate = .Item("EstCompDate")
                            If Not IsDBNull(.Item("CompletedDate")) Then Populate_Support_Notes.CompletedDate = .Item("CompletedDate")
                            Populate_Support_Notes.DebtorID = .Item("DebtorID")
                            Populate_Support_Notes.AllocatedToID = .Item("AllocatedToID")
                            Populate_Support_Notes.FollowUpByID = .Item("FollowUpByID")
                            Populate_Support_Notes.Contact = .Item("Contact").ToString
                            Populate_Support_Notes.SupplierContact = .Item("SupplierContact").ToString
                            Populate_Support_Notes.ReportedBy = .Item("ReportedBy").ToString
                            Populate_Support_Notes.CustReference = .Item("CustReference").ToString
                            Populate_Support_Notes.ModDescription = .Item("ModDescription").ToString
                            Populate_Support_Notes.ModDetailDescription = .Item("ModDetailDescription").ToString
                            Populate_Support_Notes.NoteDescription = .Item("NoteDescription").ToString
                            Populate_Support_Notes.FollowUpDescription = .Item("FollowUpDescription").ToString
                            Populate_Support_Notes.CategoryID = .Item("CategoryID")
                            Populate_Support_Notes.PriorityID = .Item("PriorityID")
                            ' CodeID is read into ClassID, the reverse of both writers.
                            Populate_Support_Notes.ClassID = .Item("CodeID")
                            Populate_Support_Notes.Detail = .Item("Detail").ToString
                            Populate_Support_Notes.FixDetail = .Item("FixDetail").ToString
                            Populate_Support_Notes.InvoiceDesc = .Item("InvoiceDesc").ToString
                            Populate_Support_Notes.InvoiceID = .Item("InvoiceID")
                            Populate_Support_Notes.InvoiceTotal = .Item("InvoiceTotal")
                            If Not IsDBNull(.Item("InvoiceDate")) Then Populate_Support_Notes.InvoiceDate = .Item("InvoiceDate")
                            Populate_Support_Notes.StatusID = .Item("StatusID")
                            Populate_Support_Notes.FinStatusID = .Item("FinStatusID")
                            Populate_Support_Notes.SpecificationDoc = .Item("SpecificationDoc").ToString
                            Populate_Support_Notes.TotalHrs = .Item("TotalHrs")
                            Populate_Support_Notes.ChargeableFlag = .Item("ChargeableFlag")
                            Populate_Support_Notes.EmailedToLP = .Item("EmailedToLP")
                            Populate_Support_Notes.ChargeByFlag = .Item("ChargeByFlag")
                            Populate_Support_Notes.SingleUnitChargeFlag = .Item("SingleUnitChargeFlag")
                            Populate_Support_Notes.EffectPeriodicSupportFlag = .Item("EffectPeriodSupportFlag")
                            Populate_Support_Notes.ChargeHrs = .Item("ChargeHrs")
                            Populate_Support_Notes.ChargeRate = .Item("ChargeRate")
                            Populate_Support_Notes.ChargeSub = .Item("ChargeSub")
                            Populate_Support_Notes.ChargeGST = .Item("ChargeGST")
                            Populate_Support_Notes.ChargeAmt = .Item("ChargeAmt")
                            Populate_Support_Notes.SupportIncAmount = .Item("SupportIncAmount")
                            If Not IsDBNull(.Item("FollowupDate")) Then Populate_Support_Notes.FollowupDate = .Item("FollowupDate")
                            If Not IsDBNull(.Item("CreatedDateTime")) Then Populate_Support_Notes.CreatedDateTime = .Item("CreatedDateTime")
                            If Not IsDBNull(.Item("LastUpdated")) Then Populate_Support_Notes.LastUpdated = .Item("LastUpdated")
                            Populate_Support_Notes.CreatedByUserID = .Item("CreatedByUserID")
                            Populate_Support_Notes.LastUpdatedByUserID = .Item("LastUpdatedByUserID")
                            Populate_Support_Notes.NumRemindersSent = .Item("NumRemindersSent")
                            If Not IsDBNull(.Item("LastReminderSent")) Then Populate_Support_Notes.LastReminderSent = .Item("LastReminderSent")
                            ' These four columns are assigned without ToString, unlike the other
                            ' text columns.
                            Populate_Support_Notes.ExternalSysLink = .Item("ExternalSysLink")
                            Populate_Support_Notes.ExternalSysEmailLink = .Item("ExternalSysEmailLink")
                            Populate_Support_Notes.StatusNote = .Item("StatusNote")
                            Populate_Support_Notes.EmailedToTRL = .Item("EmailedToTRL")
                            ' The Old values come only from the aliased columns. An object built
                            ' any other way keeps default Old dates, so the reminder reset in
                            ' UpdateSupport_Notes treats its real dates as changed whenever they
                            ' differ from those defaults.
                            If Not IsDBNull(.Item("OldEstCompDate")) Then Populate_Support_Notes._OldEstCompDate = .Item("OldEstCompDate")
                            If Not IsDBNull(.Item("OldFollowupDate")) Then Populate_Support_Notes._OldFollowupDate = .Item("OldFollowupDate")
                        End With

                    Case TrueFalseErrorType.Error
                        ' error
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

            Catch ex As Exception
                .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Resolves a note for the lookup text box by searching Support_Notes with TxnNo as both the
    ''' code field and the description field. lID, sCode and sDescription are passed by reference to
    ''' the common helper, which fills them.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "Support_Notes", "TxnNo", "TxnNo", False, "", chlHandler, "")

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only when the call above threw, so an exception gives False.
        GetDetails = False
    End Function
    ''' <summary>
    ''' Returns the activity periods of a note, with the user who recorded each one and TimeSpent in
    ''' minutes. A positive lActivityHistoryID narrows the result to that one period.
    ''' gcmlFunction.SetDefault is applied with String.Empty before the dataset is returned. A
    ''' dataset error is reported and Nothing is returned.
    ''' </summary>
    Public Shared Function GetActivityHistory(ByVal lSupportNoteID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lActivityHistoryID As Long = 0) As DataSet
        Dim sSQL As String = ""
        Dim tfeTest As DBConnector.TrueFalseErrorType
        Dim dtsTemp As DataSet

        Try
            sSQL = "Select "
            ' DATEDIFF(minute, ...) counts minute boundaries crossed, e.g. 09:00:50 to 09:01:10
            ' gives 1 though only 20 seconds passed. A period with no EndDate gives NULL.
            sSQL = sSQL & " N.id as id,SupportNoteID,EndDate,StartDate,StatusChangedByID,ChangedBy.Name as ChangedBy,DATEDIFF(minute, StartDate, EndDate) as TimeSpent  "
            sSQL = sSQL & " from SupportActivityHistory as N "
            ' The LEFT JOIN keeps periods whose StatusChangedByID has no user row; ChangedBy is
            ' then NULL.
            sSQL = sSQL & " LEFT JOIN [User] AS [ChangedBy] ON N.StatusChangedByID = ChangedBy.ID "
            sSQL = sSQL & " WHERE [SupportNoteID] = " & lSupportNoteID
            ' An ID of 0, the default, or less lists every period of the note.
            If lActivityHistoryID > 0 Then
                sSQL = sSQL & " and N.ID = " & lActivityHistoryID
            End If
            ' =================
            '== Execute the SQL to fill the dataset
            ' =================
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            ' =================
            '== Check if the Dataset is empty
            ' =================
            tfeTest = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
            ' Only an error result stops here. An empty result is still returned, so callers get a
            ' dataset with no rows.
            If tfeTest = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Try

            End If
            gcmlFunction.SetDefault(dtsTemp, String.Empty)
            Return dtsTemp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Edits the end of one period. It reloads that period through GetActivityHistory filtered by
    ''' both note and period ID, puts sEndDate into EndDate, and saves the object. The text is
    ''' handed to EndDate as given, so its conversion follows that member's type. Returns the save
    ''' result, or False on an exception.
    ''' </summary>
    Public Shared Function UpdateActivityHistory(ByVal lNoteID As Long, ByVal lActivityHistoryID As Long, ByVal sEndDate As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim bTest As Boolean = False

        Try
            Dim typSupportActivityHistory As cls_SupportActivityHistory

            ' Row 0 is read because the period filter leaves at most one row.
            typSupportActivityHistory = clsSupportActivityHistory.Populate_SupportActivityHistory(GetActivityHistory(lNoteID, typConnection, lActivityHistoryID), typConnection, 0)
            typSupportActivityHistory.EndDate = sEndDate
            bTest = clsSupportActivityHistory.UpdateSupportActivityHistory(typSupportActivityHistory, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTest
    End Function
    ''' <summary>
    ''' Prints the Support_Report report for one note; the hashtable maps the %NotesID% token to the
    ''' note's ID for clsPrinting.
    ''' </summary>
    Public Shared Sub Print(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim htbStringToReplace As Hashtable = New Hashtable

            ' ==== Add the ID to the find and replace hastable ==== '
            htbStringToReplace("%NotesID%") = lNoteID

            ' ==== Print ==== '
            clsPrinting.Print("Support_Report", typConnection, htbStringToReplace, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Works like Print but uses the Support_Specification report definition.
    ''' </summary>
    Public Shared Sub PrintSpecification(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim htbStringToReplace As Hashtable = New Hashtable

            ' ==== Add the ID to the find and replace hastable ==== '
            htbStringToReplace("%NotesID%") = lNoteID

            clsPrinting.Print("Support_Specification", typConnection, htbStringToReplace, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a quote report for one note. Any non-empty sQuoteType is used as the report name
    ''' itself, and an empty one falls back to Support_Quote.
    ''' </summary>
    Public Shared Sub PrintQuote(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sQuoteType As String = "")
        Try
            Dim sReport As String = ""
            Dim htbStringToReplace As Hashtable = New Hashtable
            If sQuoteType <> "" Then
                sReport = sQuoteType
            Else
                sReport = "Support_Quote"
            End If
            ' ==== Add the ID to the find and replace hastable ==== '
            htbStringToReplace("%NotesID%") = lNoteID

            clsPrinting.Print(sReport, typConnection, htbStringToReplace, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Opens an unsent Outlook mail describing one note for the user to review; nothing is written
    ''' to the database. The note row supplies TxnNo without leading zeros, description, reporter
    ''' and priority, and the priority's description and NumField1 come from the SUPPORT_PRIORITY
    ''' parameter. bIsMod selects the subject word, a fixed CC mailbox and the message template, and
    ''' bIsQuote matters only when bIsMod is True.
    ''' </summary>
    Public Shared Sub GenerateSupportOrModEmail(ByVal lNoteID As Long, ByVal bIsMod As Boolean, ByVal typConnection As clsConnectionVars, Optional bIsQuote As Boolean = False)
        Try
            Dim htbStringToReplace As Hashtable = New Hashtable

            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            Dim sTxnNo As String = ""
            Dim sNoteDesc As String = ""
            Dim sReportedBy As String = ""
            Dim lPriorityID As Long
            Dim sPriority As String = ""
            Dim lImportance As Long
            Dim sSubject As String = "Support Call"
            ' The subject word starts as Support Call and becomes Modification for mods; its
            ' lower-case form is also passed to the template.
            If bIsMod = True Then
                sSubject = "Modification"
            End If

            sSQL = GetSQL_Support_Notes(typConnection, "Where ID = " & lNoteID)
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case False
                    ' TrimStart("0") drops leading zeros, e.g. "000457" becomes "457"; a TxnNo
                    ' made only of zeros becomes empty.
                    sTxnNo = dtsTemp.Tables(0).Rows(0).Item("TxnNo").ToString.TrimStart("0")
                    ' NoteDescription and ReportedBy are assigned without ToString, so they rely
                    ' on those columns being non-NULL.
                    sNoteDesc = dtsTemp.Tables(0).Rows(0).Item("NoteDescription")
                    sReportedBy = dtsTemp.Tables(0).Rows(0).Item("ReportedBy")
                    lPriorityID = dtsTemp.Tables(0).Rows(0).Item("PriorityID")
                    sPriority = clsParamVar.GetValue(typConnection, "SUPPORT_PRIORITY", ReturnTypes.ID, lPriorityID, ReturnTypes.Description, False, False)
                    ' lImportance is NumField1 of the same priority parameter and goes to the
                    ' template next to the priority description.
                    lImportance = clsParamVar.GetValue(typConnection, "SUPPORT_PRIORITY", ReturnTypes.ID, lPriorityID, ReturnTypes.NumField1, False, False)

                ' Any result other than the data case reports the connector's last error and skips
                ' the mail.
                Case Else

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

            ' Outlook is reached through late-bound COM calls, which Option Strict Off allows; the
            ' Nothing check skips the mail if no application object comes back.
            Dim Application As Object = CreateObject("Outlook.Application")
            If Not Application Is Nothing Then

                Dim NewMail As Object = Application.CreateItem(0) ' 0 indicates the type of item mail

                NewMail.IsBodyHtml = True
                ' Mods and support calls are copied to different fixed mailboxes.
                If bIsMod = True Then
                    NewMail.CC = "mods@helpdesk.example"
                Else
                    NewMail.CC = "support@helpdesk.example"
                End If

                NewMail.Subject = sSubject & " " & sTxnNo & ": " & sNoteDesc
                If bIsMod = False Then
                    ' The values are passed to the named template in this order: reporter, subject
                    ' word, its lower-case form, TxnNo, description, priority text and importance.
                    NewMail.HTMLBody = typConnection.chlHandler.GetMLMessage("EmailSupport_1", sReportedBy, sSubject, sSubject.ToLower, sTxnNo, sNoteDesc, sPriority, lImportance)
                Else
                    ' For mods, bIsQuote picks the quote template; otherwise the plain mod
                    ' template is used.
                    If bIsQuote Then
                        NewMail.HTMLBody = typConnection.chlHandler.GetMLMessage("EmailSupportModQuote_1", sReportedBy, sSubject, sSubject.ToLower, sTxnNo, sNoteDesc, sPriority, lImportance)
                    Else
                        NewMail.HTMLBody = typConnection.chlHandler.GetMLMessage("EmailSupportMod_1", sReportedBy, sSubject, sSubject.ToLower, sTxnNo, sNoteDesc, sPriority, lImportance)
                    End If
                End If

                '-show the email so the user can review and send it.
                NewMail.Display(True)

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Opens an Outlook mail to the task inbox whose address is TextField1 of the
    ''' SUPPORT_TASK_LINKS parameter with Code LIQPLN, or a fixed fallback when that is empty. The
    ''' subject packs TxnNo, debtor number, description, category code and charge hours, separated
    ''' as shown below. After the mail is displayed, the note's EmailedToLP flag is set to 1.
    ''' </summary>
    Public Shared Sub GenerateLiquidPlannerTask(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            Dim sTxnNo As String = ""
            Dim sNoteDesc As String = ""
            Dim slpUser As String = ""
            Dim sCategory As String = ""
            Dim dChargeHrs As Double = 0
            Dim sDebtorCode As String = ""
            Dim typDebtor As New cls_Debtor
            Dim sEmailTo As String = "LIQUIDPLANNER_INBOX_ID@in.liquidplanner.com"    '-we have to find the user id for the allocatedto person. 
            Dim sEmailToConfig As String = ""
            ' A non-empty configured address overrides the built-in default; an empty TextField1
            ' keeps the default.
            sEmailToConfig = typConnection.prmParameters.GetParamClass("SUPPORT_TASK_LINKS", SearchParam_SortByTypes.Code, "LIQPLN").TextField1
            If sEmailToConfig <> "" Then
                sEmailTo = sEmailToConfig
            End If
            sSQL = GetSQL_Support_Notes(typConnection, "Where ID = " & lNoteID)
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eVariable As TrueFalseErrorType
            eVariable = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
            Select Case eVariable
                Case False
                    ' Leading zeros are dropped from the number exactly as in the support mail.
                    sTxnNo = dtsTemp.Tables(0).Rows(0).Item("TxnNo").ToString.TrimStart("0")
                    sNoteDesc = dtsTemp.Tables(0).Rows(0).Item("NoteDescription").ToString
                    sCategory = dtsTemp.Tables(0).Rows(0).Item("CategoryID").ToString
                    ' CDbl needs ChargeHrs to be non-NULL.
                    dChargeHrs = CDbl(dtsTemp.Tables(0).Rows(0).Item("ChargeHrs"))
                    ' The debtor is loaded only for its DebtorNo, which goes into the subject.
                    typDebtor = clsDebtor.GetDebtor(dtsTemp.Tables(0).Rows(0).Item("DebtorID"), typConnection)
                    sDebtorCode = typDebtor.DebtorNo

                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            Dim slpCode As String
            ' The category code is found by matching the note's CategoryID against the ID of
            ' SUPPORT_CATEGORY.
            slpCode = typConnection.prmParameters.GetParamClass("SUPPORT_CATEGORY", SearchParam_SortByTypes.ID, sCategory).Code
            ' The category code is expected to contain an en dash, and the word after it is used.
            ' E.g. "Web – ABC Team" splits into "Web " and " ABC Team", trims to "ABC Team", and
            ' its first word gives "ABC". An ordinary hyphen does not count; a code with no en
            ' dash gives an empty code, and with several en dashes only the second piece is used.
            If slpCode.Contains("–") Then
                slpCode = slpCode.Split("–")(1).Trim
                ' IndexOf above 0 means a space after the first character; a leading space cannot
                ' remain because of the Trim above.
                If slpCode.IndexOf(" ") > 0 Then
                    slpCode = slpCode.Split(" ")(0).Trim
                End If
            Else
                slpCode = ""
            End If
            Dim Application As Object = CreateObject("Outlook.Application")
            If Not Application Is Nothing Then

                Dim NewMail As Object = Application.CreateItem(0) ' 0 indicates the type of item mail

                NewMail.TO = sEmailTo

                NewMail.Body = "***Liquid Planner Task generated from ICS***"

                ' Example: TxnNo 457, debtor D100, description Printer down, code ABC and 2.5
                ' hours give "457 - D100 - Printer down,ABC,2.5"; the hours follow the current
                ' culture's number format.
                NewMail.Subject = sTxnNo & " - " & sDebtorCode & " - " & sNoteDesc & "," & slpCode & "," & dChargeHrs

                ' Display(True) shows the mail modally, so the code below runs only after the user
                ' closes it.
                NewMail.Display(True)

            End If

            ' The flag is set once control reaches this line, whether or not the user sends the
            ' displayed mail.
            SetEmailedToLP(lNoteID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Works like GenerateLiquidPlannerTask but sends to the board address configured under Code
    ''' TRELLO. The subject is TxnNo, debtor number and description, and the body adds the summed
    ''' hours, the status code from SUPPORT_STATUS, and the category code prefixed with @.
    ''' EmailedToTRL is set afterwards.
    ''' </summary>
    Public Shared Sub GenerateTrelloTask(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            Dim sTxnNo As String = ""
            Dim sNoteDesc As String = ""
            Dim slpUser As String = ""
            Dim sCategory As String = ""
            Dim sStatus As String = ""
            Dim dChargeHrs As Double = 0
            Dim sDebtorCode As String = ""
            Dim typDebtor As New cls_Debtor
            Dim sEmailTo As String = "TRELLO_BOARD_EMAIL@boards.trello.com"    '-we have to find the user id for the allocatedto person. 
            Dim sEmailToConfig As String = ""
            Dim sEsthrs As String = ""
            Dim sFullStatus As String = ""
            sEmailToConfig = typConnection.prmParameters.GetParamClass("SUPPORT_TASK_LINKS", SearchParam_SortByTypes.Code, "TRELLO").TextField1
            If sEmailToConfig <> "" Then
                sEmailTo = sEmailToConfig
            End If
            ' Sums Hours over the note's SupportLine rows whose LineType is 0.
            sSQL = " Select SUM(SL.Hours) AS EstHrs FROM SupportLine SL where SL.SupportNoteID = " & lNoteID & " AND SL.LineType = 0 "
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = TrueFalseErrorType.False Then
                ' "#,##0.##" keeps up to two decimals and drops trailing zeros, e.g. 1234.5
                ' becomes "1,234.5" and 8 becomes "8" in a culture using comma grouping.
                sEsthrs = Format(dtsTemp.Tables(0).Rows(0).Item(0), "#,##0.##")
            End If

            sSQL = GetSQL_Support_Notes(typConnection, "Where ID = " & lNoteID)
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eVariable As TrueFalseErrorType
            eVariable = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
            Select Case eVariable
                Case False
                    sTxnNo = dtsTemp.Tables(0).Rows(0).Item("TxnNo").ToString.TrimStart("0")
                    sNoteDesc = dtsTemp.Tables(0).Rows(0).Item("NoteDescription").ToString
                    sCategory = dtsTemp.Tables(0).Rows(0).Item("CategoryID").ToString
                    sFullStatus = dtsTemp.Tables(0).Rows(0).Item("StatusID").ToString
                    dChargeHrs = CDbl(dtsTemp.Tables(0).Rows(0).Item("ChargeHrs"))
                    typDebtor = clsDebtor.GetDebtor(dtsTemp.Tables(0).Rows(0).Item("DebtorID"), typConnection)
                    sDebtorCode = typDebtor.DebtorNo

                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            Dim slpCode As String
            Dim sStatusCode As String
            slpCode = typConnection.prmParameters.GetParamClass("SUPPORT_CATEGORY", SearchParam_SortByTypes.ID, sCategory).Code
            ' The status code is found by matching the note's StatusID against the ID of
            ' SUPPORT_STATUS.
            sStatusCode = typConnection.prmParameters.GetParamClass("SUPPORT_STATUS", SearchParam_SortByTypes.ID, sFullStatus).Code
            ' Same en dash rule as the LiquidPlanner mail: the first word after the dash, or empty
            ' when there is no dash.
            If slpCode.Contains("–") Then
                slpCode = slpCode.Split("–")(1).Trim
                If slpCode.IndexOf(" ") > 0 Then
                    slpCode = slpCode.Split(" ")(0).Trim
                End If
            Else
                slpCode = ""
            End If
            Dim Application As Object = CreateObject("Outlook.Application")
            If Not Application Is Nothing Then

                Dim NewMail As Object = Application.CreateItem(0) ' 0 indicates the type of item mail

                NewMail.TO = sEmailTo
                NewMail.Subject = sTxnNo & " - " & sDebtorCode & " - " & sNoteDesc
                ' The body is built in pieces, e.g. description Printer down, 3 hours, status OPEN
                ' and code ABC give "Printer down, , 3hrs. , OPEN @ABC".
                NewMail.Body = sNoteDesc & ", "
                With NewMail
                    .body = .body & ", " & sEsthrs & "hrs. "
                    ' A string compares greater than a single space unless it is empty or exactly
                    ' that space, so a missing code adds nothing.
                    If sStatusCode > " " Then
                        .body = .body & ", " & sStatusCode
                    End If
                    If slpCode > " " Then
                        .body = .body & " @" & slpCode     '- we put the @ in front to make this bold and contrast better
                    End If
                End With
                NewMail.Display(True)

            End If

            ' EmailedToTRL is set after the modal mail closes, whether or not it was sent.
            SetEmailedToTRL(lNoteID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a mail built with System.Net.Mail, without showing it, to the task address configured
    ''' under Code JIRA or a fixed fallback; that address is also used as sender and recipient. The
    ''' subject ends in (SUPPORT) or (NEW FEATURE) according to typIssueType, and the body is the
    ''' description followed by the Detail column. Delivery uses SMTP with TLS and credentials read
    ''' from a configuration setting, and EmailedToJira is set only if Send returns without an
    ''' exception.
    ''' </summary>
    Public Shared Sub GenerateJiraTask(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars, ByVal typIssueType As ICS_Enums.eSupportType)
        ' Declared outside Try so the Finally block can dispose the message on every path.
        Dim objOutlookMsg As MailMessage = Nothing
        Try
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            Dim sTxnNo As String = ""
            Dim sNoteDesc As String = ""
            Dim slpUser As String = ""
            Dim sCategory As String = ""
            Dim sStatus As String = ""
            Dim dChargeHrs As Double = 0
            Dim sDebtorCode As String = ""
            Dim typDebtor As New cls_Debtor
            Dim sEmailTo As String = "jira@helpdesk.example"    '-we have to find the user id for the allocatedto person. 
            Dim sEmailToConfig As String = ""
            Dim sEsthrs As String = ""
            Dim sFullStatus As String = ""
            Dim sDescription As String = ""
            sEmailToConfig = typConnection.prmParameters.GetParamClass("SUPPORT_TASK_LINKS", SearchParam_SortByTypes.Code, "JIRA").TextField1
            If sEmailToConfig <> "" Then
                sEmailTo = sEmailToConfig
            End If
            sSQL = " Select SUM(SL.Hours) AS EstHrs FROM SupportLine SL where SL.SupportNoteID = " & lNoteID & " AND SL.LineType = 0 "
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = TrueFalseErrorType.False Then
                sEsthrs = Format(dtsTemp.Tables(0).Rows(0).Item(0), "#,##0.##")
            End If


            sSQL = GetSQL_Support_Notes(typConnection, "Where ID = " & lNoteID)
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eVariable As TrueFalseErrorType
            Dim NetworkCred As NetworkCredential
            eVariable = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
            Select Case eVariable
                Case False
                    sTxnNo = dtsTemp.Tables(0).Rows(0).Item("TxnNo").ToString.TrimStart("0")
                    sNoteDesc = dtsTemp.Tables(0).Rows(0).Item("NoteDescription").ToString
                    sCategory = dtsTemp.Tables(0).Rows(0).Item("CategoryID").ToString
                    sFullStatus = dtsTemp.Tables(0).Rows(0).Item("StatusID").ToString
                    dChargeHrs = CDbl(dtsTemp.Tables(0).Rows(0).Item("ChargeHrs"))
                    typDebtor = clsDebtor.GetDebtor(dtsTemp.Tables(0).Rows(0).Item("DebtorID"), typConnection)
                    Dim sFromEMail As String = clsUser.GetUserEmail(CLng(dtsTemp.Tables(0).Rows(0).Item("AllocatedToID")), typConnection)
                    sDebtorCode = typDebtor.DebtorNo
                    ' Detail is assigned without ToString, so it must be non-NULL.
                    sDescription = dtsTemp.Tables(0).Rows(0).Item("Detail")

                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            Dim slpCode As String
            Dim sStatusCode As String
            slpCode = typConnection.prmParameters.GetParamClass("SUPPORT_CATEGORY", SearchParam_SortByTypes.ID, sCategory).Code
            sStatusCode = typConnection.prmParameters.GetParamClass("SUPPORT_STATUS", SearchParam_SortByTypes.ID, sFullStatus).Code
            If slpCode.Contains("–") Then
                slpCode = slpCode.Split("–")(1).Trim
                If slpCode.IndexOf(" ") > 0 Then
                    slpCode = slpCode.Split(" ")(0).Trim
                End If
            Else
                slpCode = ""
            End If

            objOutlookMsg = New MailMessage()

            ' From, Sender and To all use the same configured task address.
            objOutlookMsg.From = New MailAddress(sEmailTo)

            ' Set the e-mail sender
            objOutlookMsg.Sender = New MailAddress(sEmailTo)

            ' Add recipients
            objOutlookMsg.To.Add(New MailAddress(sEmailTo))

            ' Set the e-mail subject
            Select Case typIssueType
                ' Only SupportCall and Modification set a subject; any other issue type leaves it
                ' empty.
                Case eSupportType.SupportCall
                    objOutlookMsg.Subject = sTxnNo & " - " & sDebtorCode & " - " & sNoteDesc & " - (SUPPORT)"
                Case eSupportType.Modification
                    objOutlookMsg.Subject = sTxnNo & " - " & sDebtorCode & " - " & sNoteDesc & " - (NEW FEATURE)"

            End Select
            ' vbNewLine separates the description from the Detail text in the plain-text body.
            objOutlookMsg.Body = sNoteDesc & vbNewLine & sDescription

            ' The mailbox's password is the JIRA_EMAIL_PASSWORD setting of the program's configuration.
            NetworkCred = New NetworkCredential("jira@helpdesk.example", clsEmailServer.GetConfig("JIRA_EMAIL_PASSWORD", typConnection))
            ' The client uses explicit credentials and TLS on port 587, and Using disposes it
            ' after Send. A refused login or an unreachable host throws, which skips the flag
            ' update below.
            Using smtp As SmtpClient = New SmtpClient() With {.UseDefaultCredentials = False, .Credentials = NetworkCred, .Host = "smtp.office365.com", .Port = 587, .EnableSsl = True}
                smtp.Send(objOutlookMsg)
            End Using

            ' Reached only after a successful Send, so the flag marks notes whose mail was
            ' actually handed to the server.
            SetEmailedToJira(lNoteID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Disposal happens on success and on failure, since the message may already exist when
            ' an exception occurs.
            If objOutlookMsg IsNot Nothing Then objOutlookMsg.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Starts an activity period for the note at the local clock time, recorded against the current
    ''' user, with no EndDate; CloseActivityHistory or UpdateActivityHistory fills that in later.
    ''' Returns the insert result, or False on an exception.
    ''' </summary>
    Public Shared Function InsertActivityHistory(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim typSupportActivityHistory As cls_SupportActivityHistory
        Dim bTest As Boolean = False
        Try
            ' ==== Insert Activity History ==== '
            typSupportActivityHistory = New cls_SupportActivityHistory
            With typSupportActivityHistory
                .SupportNoteID = lNoteID
                .StartDate = System.DateTime.Now()
                .StatusChangedByID = typConnection.chlHandler.UserID
            End With
            bTest = clsSupportActivityHistory.InsertSupportActivityHistory(typSupportActivityHistory, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTest
    End Function

    ''' <summary>
    ''' Builds and inserts the same start-of-period row as InsertActivityHistory: note ID, local
    ''' start time and current user, with EndDate left unset.
    ''' </summary>
    Public Shared Function OpenActivityHistory(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim typSupportActivityHistory As cls_SupportActivityHistory
        Dim bTest As Boolean = False
        Try
            ' ==== Open & Insert Activity History ==== '
            typSupportActivityHistory = New cls_SupportActivityHistory
            With typSupportActivityHistory
                .SupportNoteID = lNoteID
                .StartDate = System.DateTime.Now()
                .StatusChangedByID = typConnection.chlHandler.UserID
            End With
            bTest = clsSupportActivityHistory.InsertSupportActivityHistory(typSupportActivityHistory, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTest
    End Function

    ''' <summary>
    ''' Stamps EndDate with the local clock on the object the caller passes and saves it. The
    ''' caller's object is changed in place even if the save then fails. Returns the update result,
    ''' or False on an exception.
    ''' </summary>
    Public Shared Function CloseActivityHistory(ByVal typSupportActivityHistory As cls_SupportActivityHistory, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTest As Boolean = False
        Try
            ' ==== Close & Update Activity History ==== '
            With typSupportActivityHistory
                ' DateTime.Now is the same local clock used for StartDate, so the minute
                ' difference in GetActivityHistory compares like with like.
                .EndDate = System.DateTime.Now()
            End With
            bTest = clsSupportActivityHistory.UpdateSupportActivityHistory(typSupportActivityHistory, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTest
    End Function

    ''' <summary>
    ''' bLive chooses between the Support_Notification_Live and Support_Notification_Test report
    ''' definitions; both receive the note ID through %NotesID%.
    ''' </summary>
    Public Shared Sub PrintNotification(ByVal lNoteID As Long, ByVal bLive As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim htbStringToReplace As Hashtable = New Hashtable

            ' ==== Add the ID to the find and replace hastable ==== '
            htbStringToReplace("%NotesID%") = lNoteID

            ' ==== Print ==== '
            If bLive Then
                clsPrinting.Print("Support_Notification_Live", typConnection, htbStringToReplace, Nothing)
            Else
                clsPrinting.Print("Support_Notification_Test", typConnection, htbStringToReplace, Nothing)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an UPDATE that links a note to an invoice: invoice ID, total, the invoice's
    ''' DateField1 as InvoiceDate, and the InvoicedCompleted financial status.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceDetails(ByVal lSupportNoteID As Long,
                                                       ByVal typInvoice As cls_FMS_InvoiceHeader,
                                                       ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Both status sets are loaded before the SQL is built, because
            ' lStatusID_InvoicedCompleted is read from the shared financial status variables
            ' below.
            clsSupport_StatusVariables.LoadData(typConnection)
            clsSupport_FinStatusVariables.LoadData(typConnection)

            sSQL = " UPDATE Support_Notes"
            sSQL = sSQL & " SET InvoiceID = " & typInvoice.ID
            sSQL = sSQL & ", InvoiceTotal = " & typInvoice.TotalAmount
            sSQL = sSQL & ", InvoiceDate = " & typConnection.dbcConnector.Date2SQL(typInvoice.DateField1)
            sSQL = sSQL & ", FinStatusID = " & clsSupport_FinStatusVariables.lStatusID_InvoicedCompleted
            sSQL = sSQL & " WHERE ID = " & lSupportNoteID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' ==== Return the SQL ==== '
        GetSQL_UpdateInvoiceDetails = sSQL
    End Function

    ''' <summary>
    ''' Checks, in order, that the status is neither Cancelled nor OnHold, that the financial status
    ''' is neither Invoiced_Completed nor Support, and that the invoice or mod description is
    ''' non-empty. The first failed check shows its message and returns False, so a note failing
    ''' several checks reports only the first, e.g. an OnHold note with no descriptions shows only
    ''' clsSupportNote_1. Returns True when all checks pass.
    ''' </summary>
    Public Shared Function Validate_MakeReadyInvoice(ByVal sInvDesc As String, ByVal sModDesc As String, ByVal eStatus As ICS_Enums.eSupportStatus, ByVal eFinStatus As ICS_Enums.eSupportFinancialStatus, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTest As Boolean
        Try
            If eStatus = eSupportStatus.Cancelled Or eStatus = eSupportStatus.OnHold Then
                typConnection.chlHandler.MLMsg_Handler("clsSupportNote_1", MsgBoxStyle.Exclamation)

                Return False
            End If
            If eFinStatus = eSupportFinancialStatus.Invoiced_Completed Or eFinStatus = eSupportFinancialStatus.Support Then
                typConnection.chlHandler.MLMsg_Handler("clsSupportNote_2", MsgBoxStyle.Exclamation)

                Return False
            End If
            ' Only both empty fails; one filled description is enough, and text of spaces counts
            ' as filled.
            If sInvDesc = "" And sModDesc = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsSupportNote_3", MsgBoxStyle.Exclamation)

                Return False
            End If
            bTest = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

            ' bTest is still False here, so an exception returns False.
            Return bTest
        End Try

        Return bTest
    End Function

    ''' <summary>
    ''' Reads a file from the server into a memory stream. sPath is appended directly to the base
    ''' folder taken from TextField1 of the SUPPORT_LOCATION parameter found by searching TextField1
    ''' for Default, so sPath must carry any separator itself. The returned stream is never Nothing:
    ''' it is empty when the server gives no content or an exception occurs.
    ''' </summary>
    Public Shared Function LoadRTF(ByVal sPath As String, ByVal typConnection As clsConnectionVars) As IO.MemoryStream
        Dim FileStream As New IO.MemoryStream

        Try
            sPath = typConnection.prmParameters.GetParamClass("SUPPORT_LOCATION", SearchParam_SortByTypes.TextField1, "Default").TextField1 & sPath
            Dim typFile As SystemPublicInterface.cls_FileStructure = typConnection.chlHandler.ServerInterface.GetFile(sPath)

            ' The empty branch leaves the initial empty stream in place when FileContent is
            ' Nothing.
            If typFile.FileContent Is Nothing Then
            Else
                FileStream = New IO.MemoryStream(typFile.FileContent)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return FileStream
    End Function

    ''' <summary>
    ''' Saves the rich edit control's document as RTF to the server under sFileName. The target
    ''' directory is TextField1 of the SUPPORT_LOCATION parameter found by searching TextField1 for
    ''' sServerFullPath. Returns SaveFile's result, or False on an exception.
    ''' </summary>
    Public Shared Function SaveRTFToServer_ioStream(ByVal sFileName As String, ByVal sServerFullPath As String, ByVal recRichEdit As DevExpress.XtraRichEdit.RichEditControl, ByVal typConnection As clsConnectionVars) As Boolean
        Dim SaveStream As New IO.MemoryStream
        Dim typFile As New cls_FileStructure
        Dim bTest As Boolean = False

        Try
            recRichEdit.SaveDocument(SaveStream, DevExpress.XtraRichEdit.DocumentFormat.Rtf)
            typFile.DirectoryFullPath = typConnection.prmParameters.GetParamClass("SUPPORT_LOCATION", SearchParam_SortByTypes.TextField1, sServerFullPath).TextField1
            ' ToArray copies the whole stream whatever its position after SaveDocument.
            typFile.FileContent = SaveStream.ToArray
            typFile.Filename = sFileName
            bTest = typConnection.chlHandler.ServerInterface.SaveFile(typFile)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTest
    End Function

    ''' <summary>
    ''' Runs a stored query for printing. The SQL text is fetched by name from SQL_Statements, with
    ''' single quotes in the name doubled so it stays one literal. A WHERE on [N].[ID] is appended
    ''' and the result is returned as a DataView. The stored statement must therefore expose the
    ''' note table under alias N and end where a WHERE clause can follow.
    ''' </summary>
    Public Shared Function GetSupportFields(ByVal sFieldsGetFrom As String, ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim sSQL As String = ""
        Dim dvwTemp As DataView = Nothing
        Dim dvwStatement As DataView
        Dim tfeTest As DBConnector.TrueFalseErrorType

        Try
            ' *******************************************
            '== Control Section 1 - Validate The Data
            ' *******************************************
            If Len(sFieldsGetFrom) = 0 Then

                ' no data just return null        
                GetSupportFields = Nothing

                ' An empty name returns Nothing without touching the database.
                Exit Try
            End If

            ' =================
            '== Build the SQL string to get SQL Statement ID Field.
            ' =================
            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = '" & Replace(sFieldsGetFrom, "'", "''") & "'"

            ' =================
            '== Execute the SQL to fill the dataset
            ' =================
            dvwStatement = typConnection.dbcConnector.GetDataView(sSQL)

            ' =================
            '== Check if the Dataset is empty
            ' =================
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dvwStatement.Table.DataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GetSupportFields = dvwTemp

                    Exit Try

                ' An empty result means no statement has that name; it is reported with a fixed
                ' message and Nothing is returned.
                Case TrueFalseErrorType.True
                    ' If Dataset is empty then error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "SQL Statement for Support Note Printing not found.", MsgBoxStyle.Critical)
                    GetSupportFields = dvwTemp
                    Exit Try

                Case TrueFalseErrorType.False
                    ' if SQL Statement found then get it
                    sSQL = dvwStatement(0).Item("SQL_Statement").ToString
            End Select

            ' =================
            ' ====== Add the support note ID as the condition
            ' =================
            Dim sbBuilder As StringBuilder
            ' Example: stored text "SELECT ... FROM Support_Notes N" with note 42 becomes that
            ' text, a line break, and " WHERE [N].[ID] = 42".
            sbBuilder = New System.Text.StringBuilder(sSQL)
            sbBuilder.Append(vbNewLine)
            sbBuilder.Append(" WHERE [N].[ID] = ")
            sbBuilder.Append(lNoteID)

            ' =================
            '== Obtain the SQL Statement
            ' =================
            sSQL = sbBuilder.ToString

            ' =================
            '== Execute the SQL to fill the dataview created in the function
            ' =================
            dvwTemp = typConnection.dbcConnector.GetDataView(sSQL)

            ' ===============
            '== Check if the Dataset is empty
            ' =================
            If dvwTemp.Table Is Nothing Then
                ' A view without a Table is taken as a failed query. The connector's error is
                ' reported, and that view is still returned below.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Every path ends here, so the final value is dvwTemp: Nothing for the early exits and the
        ' query's view otherwise.
        GetSupportFields = dvwTemp

    End Function

    ''' <summary>
    ''' Binds the combo to the rows of a parameter list, SUPPORT_PROGRESSION_STATUS unless another
    ''' name is given, showing Description and storing ID. An empty list shows a message and returns
    ''' False. Otherwise the DEFAULT_SUPPORT_PROGRESSION default value, when above zero, is
    ''' preselected. The shared _typDefaultValueVar is recreated on each call.
    ''' </summary>
    Public Shared Function LoadProgressionCombo(ByRef cboProgression As AdvancedTextBox.StdComboBox, ByVal typConnection As clsConnectionVars, Optional ByVal sParamName As String = "SUPPORT_PROGRESSION_STATUS") As Boolean
        Dim dvwWork As DataView
        Dim bTest As Boolean = False
        Dim lDefaultStatus As Long = 0
        Try
            dvwWork = typConnection.prmParameters.GetParamDataView(sParamName, True, True)

            dvwWork.Sort = "NumField1 ASC"
            ' ==== Add combo box ==== '
            With cboProgression
                .DisplayMember = "Description"
                .ValueMember = "ID"
                .DataSource = dvwWork.Table
                ' The count is checked after binding, so it reflects the rows of the bound table.
                If .Items.Count < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("frmCRMNotes_1", MsgBoxStyle.Critical)
                    Return False
                End If
                ' ==== Give the Default setting ==== '
                _typDefaultValueVar = New clsDefaultValueVar(typConnection, "SUPPORT")
                ' Val turns the stored default into a number; empty or non-numeric text gives 0
                ' and leaves the selection that the binding made.
                lDefaultStatus = Val(_typDefaultValueVar.GetValue("DEFAULT_SUPPORT_PROGRESSION", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                If lDefaultStatus > 0 Then
                    .SelectedValue = lDefaultStatus
                End If
            End With

            bTest = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

            Return bTest
        End Try
        Return bTest
    End Function
    ''' <summary>
    ''' Handles CheckedChanged for three mutually exclusive boxes (select all, unselect all,
    ''' default) that drive a checked list. _bIsLoading is the caller's re-entrancy flag: setting
    ''' Checked on the other boxes raises their own CheckedChanged, and those nested calls return at
    ''' once because the flag is True. Only a box becoming checked does anything; unchecking a box
    ''' changes nothing.
    ''' </summary>
    Public Shared Sub chkSelectandUnSelectAll_CheckedChanged(ByVal chkSelectAll As CheckBox, ByVal chkUnSelectAll As CheckBox, ByVal chkDefault As CheckBox, ByVal lstList As CheckedListBox, ByVal sender As CheckBox, ByVal sParamName As String, ByRef _bIsLoading As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal sFindField As ReturnTypes = ReturnTypes.Code, Optional ByVal sDefaultField As ReturnTypes = ReturnTypes.Description)
        Try
            If _bIsLoading = True Then Exit Sub
            _bIsLoading = True
            If sender.Checked Then

                chkUnSelectAll.Checked = False
                ' All three boxes are cleared and the sender re-checked, so exactly one ends
                ' checked, e.g. ticking Default after Select All unticks Select All.
                chkSelectAll.Checked = False
                chkDefault.Checked = False
                sender.Checked = True
                ' Only the select-all and unselect-all boxes are passed on; when neither is
                ' checked, the sender was the default box.
                ChangeCheckStatus(chkSelectAll, chkUnSelectAll, lstList, sParamName, typConnection, sFindField:=sFindField, sDefaultField:=sDefaultField)
            End If
            _bIsLoading = False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Applies the chosen mode to every item of the list: all checked, all unchecked, or each
    ''' item's default from the parameter table through DefaultStatus. Select All wins if both boxes
    ''' are checked.
    ''' </summary>
    Private Shared Sub ChangeCheckStatus(ByVal chkSelectAll As CheckBox, ByVal chkUnSelectAll As CheckBox, ByVal chkCheckedListbox As CheckedListBox, ByVal sParamName As String, ByVal typConnection As clsConnectionVars, Optional ByVal sFindField As ReturnTypes = ReturnTypes.Code, Optional ByVal sDefaultField As ReturnTypes = ReturnTypes.Description)
        Try
            ' ==== Initialise Variables ====
            Dim i As Integer
            With chkCheckedListbox
                If chkSelectAll.Checked = True Then
                    For i = 0 To .Items.Count - 1
                        .SetItemChecked(i, True)
                    Next
                ElseIf chkUnSelectAll.Checked = True Then
                    For i = 0 To .Items.Count - 1
                        .SetItemChecked(i, False)
                    Next
                Else
                    DefaultStatus(chkCheckedListbox, sParamName, typConnection, eFindField:=sFindField, eDefaultField:=sDefaultField)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' For each item, reads the field named by eFindField (Code unless given) from the item and
    ''' looks that value up in parameter sParamName. It then takes the field named by eDefaultField
    ''' (Description unless given) and checks the item only when Val of it is exactly 1. E.g. "1" or
    ''' "1.0" checks the item, while "0", "2", "Yes" or an empty value leaves it unchecked.
    ''' </summary>
    Public Shared Sub DefaultStatus(ByVal lstCheckedListBox As CheckedListBox, ByVal sParamName As String, ByVal typConnection As clsConnectionVars, Optional ByVal eFindField As ManageParameters.ReturnTypes = ReturnTypes.Code, Optional ByVal eDefaultField As ManageParameters.ReturnTypes = ReturnTypes.Description)
        Dim i As Integer
        Dim sFieldValue As String
        Dim iValue As Integer
        Try
            With lstCheckedListBox
                For i = 0 To .Items.Count - 1
                    ' eFindField.ToString gives the enum member's name, which must match a column
                    ' of the bound item.
                    sFieldValue = .Items(i)(eFindField.ToString)
                    iValue = Val(clsParamVar.GetValue(typConnection, sParamName, eFindField, sFieldValue, eDefaultField, False, False))

                    .SetItemChecked(i, iValue = 1)
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Marks the note as mailed to the LiquidPlanner inbox by setting EmailedToLP to 1, outside any
    ''' transaction. A failed statement is reported to the handler but not returned to the caller.
    ''' </summary>
    Public Shared Sub SetEmailedToLP(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE Support_Notes "
            sSQL = sSQL & " SET EmailedToLP = " & 1
            sSQL = sSQL & " WHERE ID = " & lNoteID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets EmailedToTRL to 1 for the note in its own statement, with no transaction. A failure is
    ''' reported to the handler only, since this Sub returns nothing.
    ''' </summary>
    Public Shared Sub SetEmailedToTRL(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE Support_Notes "
            sSQL = sSQL & " SET EmailedToTRL = " & 1
            sSQL = sSQL & " WHERE ID = " & lNoteID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets EmailedToJIRA to 1 in its own statement, reporting a failed ExecSQL to the handler.
    ''' GenerateJiraTask calls it only after the mail was sent.
    ''' </summary>
    Public Shared Sub SetEmailedToJira(ByVal lNoteID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE Support_Notes "
            sSQL = sSQL & " SET EmailedToJIRA = " & 1
            sSQL = sSQL & " WHERE ID = " & lNoteID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
