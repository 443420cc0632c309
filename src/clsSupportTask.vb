' Maps rows of the SupportTask table to cls_SupportTask objects and builds and runs the SQL that
' reads, inserts, updates and deletes them. Reads run GetSupportTask, then GetSQL_SupportTask,
' then the connector's GetDataSet, then the DataSet and DataRow overloads of Populate_SupportTask.
' Writes run SaveTask, then UpdateSupportTask or InsertSupportTask, then a GetSQL builder, then
' ExecTransaction, either inside the caller's transaction or in their own. The SELECT returns
' FollowUpDate and CompletionDate_Estimation a second time into the _Old fields, so an update can
' tell whether those dates were edited. Failures go to chlHandler.Err_Handler instead of being
' thrown, so callers get a default object, replacement SQL or False.
Option Strict On
Option Explicit On

Public Class clsSupportTask

	''' <summary>
	''' DatasetIsEmpty has three outcomes. Only False (not empty) reads a row, so an empty dataset
	''' gives a new cls_SupportTask with ID 0, and an Error result is reported first. lRow picks a
	''' row of the first table, e.g. lRow = 2 reads Rows(2); an index past the end raises an
	''' exception that the Catch reports.
	''' </summary>
	Public Shared Function Populate_SupportTask(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SupportTask

		Dim typSupportTask As New cls_SupportTask

		Try
			' True, meaning empty, matches no Case and falls through to return the default object.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.False
					typSupportTask = Populate_SupportTask(dtsDataset.Tables(0).Rows(CInt(lRow)), typConnection)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSupportTask

	End Function

	''' <summary>
	''' The row must contain every column read here, including the two Old aliases that
	''' GetSQL_SupportTask adds. If a column is missing, or a CLng field holds DBNull, the exception
	''' is reported and the partly filled object is still returned. A Nothing row returns the new
	''' object untouched.
	''' </summary>
	Public Shared Function Populate_SupportTask(ByVal row As DataRow, ByVal typConnection As clsConnectionVars) As cls_SupportTask
		Dim typSupportTask As New cls_SupportTask

		Try
			If Not (row Is Nothing) Then
				With row
					typSupportTask.ID = CLng(.Item("ID"))
					typSupportTask.SupportNotesID = CLng(.Item("SupportNotesID"))
					typSupportTask.CodeID = CLng(.Item("CodeID"))
					typSupportTask.ProgressionID = CLng(.Item("ProgressionID"))
					typSupportTask.StatusID = CLng(.Item("StatusID"))
					typSupportTask.AssignedTo = CLng(.Item("AssignedTo"))
					typSupportTask.EnteredBy = CLng(.Item("EnteredBy"))
					typSupportTask.UpdatedBy = CLng(.Item("UpdatedBy"))
					' Nullable dates are assigned only when present; a DBNull leaves the field at
					' the Date default (DateTime.MinValue).
					If Not IsDBNull(.Item("FollowUpDate")) Then typSupportTask.FollowUpDate = CDate(.Item("FollowUpDate"))
					If Not IsDBNull(.Item("CompletionDate")) Then typSupportTask.CompletionDate = CDate(.Item("CompletionDate"))
					If Not IsDBNull(.Item("CompletionDate_Estimation")) Then typSupportTask.CompletionDate_Estimation = CDate(.Item("CompletionDate_Estimation"))
					' ToString turns DBNull into an empty string, which GetSQL_Update_SupportTask
					' later refuses.
					typSupportTask.Detail = .Item("Detail").ToString
					If Not IsDBNull(.Item("EnteredDate")) Then typSupportTask.EnteredDate = CDate(.Item("EnteredDate"))
					If Not IsDBNull(.Item("LastUpdated")) Then typSupportTask.LastUpdated = CDate(.Item("LastUpdated"))
					' Val over the text turns a DBNull (empty text) into 0 instead of failing,
					' e.g. "3" gives 3 and "" gives 0.
					typSupportTask.NumRemindersSent = CLng(Val(.Item("NumRemindersSent").ToString))
					If Not IsDBNull(.Item("LastReminderSent")) Then typSupportTask.LastReminderSent = CDate(.Item("LastReminderSent"))

          'UCS-579
          If Not IsDBNull(.Item("OldFollowUpDate")) Then typSupportTask._OldFollowUpDate = CDate(.Item("OldFollowUpDate"))
          ' These fields keep the dates as they were loaded, for the comparison in
          ' UpdateSupportTask.
          If Not IsDBNull(.Item("OldCompletionDate_Estimation")) Then typSupportTask._OldCompletionDate_Estimation = CDate(.Item("OldCompletionDate_Estimation"))

        End With
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSupportTask

	End Function

	''' <summary>
	''' If bWithinTxn is False, this opens, commits or rolls back its own transaction. If it is
	''' True, it only executes, and the caller decides whether to commit. Returns True only when the
	''' statement ran and, if this call owns the transaction, the commit succeeded.
	''' </summary>
	Public Shared Function UpdateSupportTask(ByVal typSupportTask As cls_SupportTask, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

		Dim sSQL As String
		Dim bResult As Boolean = False

		sSQL = ""
		Try
      'UCS-579
      If typSupportTask._OldFollowUpDate <> typSupportTask.FollowUpDate _
			OrElse typSupportTask._OldCompletionDate_Estimation <> typSupportTask.CompletionDate_Estimation Then
        ' The reset changes the caller's object itself. A task built in code rather than loaded
        ' has both _Old fields at the Date default, so any set date counts as a change and clears
        ' the counters.
        typSupportTask.NumRemindersSent = 0
        typSupportTask.LastReminderSent = Nothing
      End If

      ' An empty Detail makes the builder report it and return an empty string, which is still
      ' passed on to ExecTransaction.
      sSQL = GetSQL_Update_SupportTask(typSupportTask, typConnection)

      If Not bWithinTxn Then

        If typConnection.dbcConnector.BeginTransaction() = False Then
          ' Leaving here keeps bResult False. No rollback is needed because no transaction began.
          Exit Try
        End If

      End If


      Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

      If Not bWithinTxn Then
        If bSuccess = True Then
          bSuccess = typConnection.dbcConnector.CommitTransaction()
        End If

        ' This covers a failed statement and a failed commit alike. Inside a caller's transaction
        ' nothing is rolled back or reported here; the caller gets False instead.
        If bSuccess = False Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If

      End If

      bResult = bSuccess

    Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Uses the same transaction handling as UpdateSupportTask, but has no reminder reset and no
	''' Detail check. The new row's ID is not read back, so typSupportTask.ID keeps whatever value
	''' it had.
	''' </summary>
	Public Shared Function InsertSupportTask(ByVal typSupportTask As cls_SupportTask, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

		Dim sSQL As String
		Dim bResult As Boolean = False

		sSQL = ""
		Try
			sSQL = GetSQL_Insert_SupportTask(typSupportTask, typConnection)

      If Not bWithinTxn Then

        If typConnection.dbcConnector.BeginTransaction() = False Then
          Exit Try
        End If

      End If

      Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

      If Not bWithinTxn Then
        If bSuccess = True Then
          bSuccess = typConnection.dbcConnector.CommitTransaction()
        End If

        If bSuccess = False Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If

      End If

      bResult = bSuccess

    Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Increments the counter and stamps the server time directly in the database with ExecSQL,
	''' with no transaction handling here. No cls_SupportTask in memory is changed, so a task loaded
	''' earlier still shows the old counts.
	''' </summary>
	Public Shared Function UpdateSupportTask_ReminderEmailSent(ByVal lSupportTaskID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String
		Dim bResult As Boolean = False

		sSQL = ""
		Try
			sSQL = "UPDATE [SupportTask] " & vbNewLine
			sSQL += "SET NumRemindersSent = NumRemindersSent + 1" & vbNewLine
			sSQL += ", LastReminderSent = GETDATE() " & vbNewLine
			sSQL += " WHERE ID = " & lSupportTaskID.ToString & vbNewLine
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' ID is left out so the database supplies it. The fifteen columns and fifteen values must stay
	''' in the same order. If an exception occurs, an EXEC LogCriticalError call naming this method
	''' replaces the INSERT, so the caller runs that call instead.
	''' </summary>
	Public Shared Function GetSQL_Insert_SupportTask(ByVal typSupportTask As cls_SupportTask, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typSupportTask
				sSQL = " INSERT INTO [SupportTask] "
				sSQL += " ( "
				sSQL += "  [SupportNotesID] "
				sSQL += ", [CodeID] "
				sSQL += ", [ProgressionID] "
				sSQL += ", [StatusID] "
				sSQL += ", [AssignedTo] "
				sSQL += ", [EnteredBy] "
				sSQL += ", [UpdatedBy] "
				sSQL += ", [FollowUpDate] "
				sSQL += ", [CompletionDate] "
				sSQL += ", [CompletionDate_Estimation] "
				sSQL += ", [Detail] "
				sSQL += ", [EnteredDate] "
				sSQL += ", [LastUpdated] "
				sSQL += ", [NumRemindersSent] "
				sSQL += ", [LastReminderSent] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				sSQL += "  " & .SupportNotesID
				sSQL += ", " & .CodeID
				sSQL += ", " & .ProgressionID
				sSQL += ", " & .StatusID
				sSQL += ", " & .AssignedTo
				sSQL += ", " & .EnteredBy
				sSQL += ", " & .UpdatedBy
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate_Estimation)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Detail)
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
				' LastUpdated always gets the server time, whatever the object's field holds.
				sSQL += ", getdate() "
        sSQL += ", " & .NumRemindersSent
        sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastReminderSent)
        sSQL += " ) "
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Every column is written, so any field left at its default overwrites the stored value.
	''' EnteredBy and EnteredDate therefore need to come from a loaded task.
	''' </summary>
	Public Shared Function GetSQL_Update_SupportTask(ByVal typSupportTask As cls_SupportTask, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typSupportTask
				If .Detail = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Detail] cannot be empty.", MsgBoxStyle.Critical)
					' The empty string is the signal that Detail was refused.
					Return sSQL
				End If

				sSQL = " UPDATE [SupportTask] "
				sSQL += " SET "
				sSQL += "  [SupportNotesID] = " & .SupportNotesID
				sSQL += ", [CodeID] = " & .CodeID
				sSQL += ", [ProgressionID] = " & .ProgressionID
				sSQL += ", [StatusID] = " & .StatusID
				sSQL += ", [AssignedTo] = " & .AssignedTo
				sSQL += ", [EnteredBy] = " & .EnteredBy
				sSQL += ", [UpdatedBy] = " & .UpdatedBy
				sSQL += ", [FollowUpDate] = " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
				sSQL += ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
				sSQL += ", [CompletionDate_Estimation] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate_Estimation)
				sSQL += ", [Detail] = " & typConnection.dbcConnector.Str2SQL(.Detail)
				sSQL += ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
				sSQL += ", [LastUpdated] = getdate() "
				sSQL += ", [NumRemindersSent] = " & .NumRemindersSent
				sSQL += ", [LastReminderSent] = " & typConnection.dbcConnector.Date2SQL(.LastReminderSent)
				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL += CStr(typSupportTask.ID)
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Only builds the statement; the caller has to execute it.
	''' </summary>
	Public Shared Function GetSQL_Delete_SupportTask(ByVal typSupportTask As cls_SupportTask, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [SupportTask] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typSupportTask.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended straight after FROM, so it must begin with a space, e.g. " WHERE [ID]
	''' = 5". Leaving it empty selects every row.
	''' </summary>
	Public Shared Function GetSQL_SupportTask(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [SupportNotesID] "
			sSQL += ", [CodeID] "
			sSQL += ", [ProgressionID] "
			sSQL += ", [StatusID] "
			sSQL += ", [AssignedTo] "
			sSQL += ", [EnteredBy] "
			sSQL += ", [UpdatedBy] "
			sSQL += ", [FollowUpDate] "
			sSQL += ", [CompletionDate] "
			sSQL += ", [CompletionDate_Estimation] "
			sSQL += ", [Detail] "
			sSQL += ", [EnteredDate] "
			sSQL += ", [LastUpdated] "
			sSQL += ", [NumRemindersSent] "
			sSQL += ", [LastReminderSent] "
      ' These duplicate columns feed Populate_SupportTask's _Old fields. Without them, populating
      ' a row fails at the missing column.
      sSQL += ", [FollowUpDate] AS OldFollowUpDate "
      sSQL += ", [CompletionDate_Estimation] AS OldCompletionDate_Estimation "
      sSQL += " FROM [SupportTask] "

			sSQL += sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' For example, ID 42 becomes the clause " WHERE [ID] = 42".
	''' </summary>
	Public Shared Function GetSupportTask(ByVal lSupportTaskID As Long, ByVal typConnection As clsConnectionVars) As cls_SupportTask
		Dim typSupportTask As New cls_SupportTask

		Try
			typSupportTask = GetSupportTask(" WHERE [ID] = " & lSupportTaskID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSupportTask

	End Function

	''' <summary>
	''' Only the first matching row is returned, because lRow defaults to 0. When nothing matches,
	''' the result is a new object with ID 0.
	''' </summary>
	Public Shared Function GetSupportTask(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SupportTask
		Dim typSupportTask As New cls_SupportTask


		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_SupportTask(typConnection, sSearchClause)
			typSupportTask = Populate_SupportTask(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSupportTask
	End Function

	''' <summary>
	''' A key above 0 means update and 0 or below means insert. lstTasksToUpdate filters updates by
	''' the task's ID, not its key, and inserts always run. For keys {5, -1, 7} and a list {7}, the
	''' call updates 7, inserts -1 and skips 5. Processing stops at the first failure. An empty
	''' dictionary returns True without touching the database.
	''' </summary>
	Public Shared Function SaveTask(ByVal typSupportTasks As Dictionary(Of Long, cls_SupportTask), ByVal typConnection As clsConnectionVars, Optional ByVal lstTasksToUpdate As List(Of Long) = Nothing, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bResult As Boolean = False
		Dim bStartedTxn As Boolean = False
		Dim bSaved As Boolean
		Try
			bSaved = True
			If typSupportTasks.Count > 0 Then
				If bWithinTxn = False Then
					bStartedTxn = typConnection.dbcConnector.BeginTransaction()
					bSaved = bStartedTxn
					' A failed begin skips the assignment to bResult, so the call returns False.
					If bStartedTxn = False Then Exit Try
				End If
				For Each key As Long In typSupportTasks.Keys
					If (lstTasksToUpdate Is Nothing) OrElse (key <= 0) OrElse (lstTasksToUpdate.Contains(typSupportTasks(key).ID)) Then
						If key > 0 Then
							bSaved = UpdateSupportTask(typSupportTasks(key), typConnection, True)
						Else
							bSaved = InsertSupportTask(typSupportTasks(key), typConnection, True)
						End If
						If bSaved = False Then Exit For
					End If
				Next
				If bWithinTxn = False Then
					If bSaved Then
						bSaved = typConnection.dbcConnector.CommitTransaction()
					Else
						typConnection.dbcConnector.RollbackTransaction()
					End If
					' Clearing the flag stops the Catch from rolling back a transaction that is
					' already finished.
					bStartedTxn = False
				End If
			End If
			bResult = bSaved
		Catch ex As Exception
			' Only a transaction opened by this call is rolled back.
			If bStartedTxn Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

End Class
