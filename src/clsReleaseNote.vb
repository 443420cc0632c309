' Reads, inserts, updates and deletes rows of the ReleaseNotes table by building SQL text and
' running it through the connector held in a clsConnectionVars, mapping each row to and from
' cls_ReleaseNote. Reads go from GetReleaseNote to GetSQL_ReleaseNote, then the connector's
' GetDataSet, then Populate_ReleaseNote. Writes wrap one GetSQL_ builder in a Begin/Exec/Commit
' transaction and roll back on any failure. Errors are not thrown to the caller: they go to the
' connection's Err_Handler, and the caller sees a default cls_ReleaseNote or False.
Imports CentralHandlerLibrary

Public Class clsReleaseNote

	''' <summary>
	''' Maps row iRow of the first table onto a new cls_ReleaseNote, so the column names must match
	''' those selected by GetSQL_ReleaseNote. When the dataset is empty or the connector reports an
	''' error, the returned object keeps its defaults, so ID stays 0.
	''' </summary>
	Public Shared Function Populate_ReleaseNote(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ReleaseNote
		Dim typReleaseNote As New cls_ReleaseNote

		Try
			' DatasetIsEmpty answers with a three-way value, so the False branch is the one where
			' rows exist.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(iRow)
						' ID, TFSChangeSetID and Bug are assigned without a DBNull check, so a
						' null in any of them raises an exception that lands in the Catch below.
						' The text columns use ToString, which turns DBNull into an empty string.
						typReleaseNote.ID = .Item("ID")
						typReleaseNote.TFSChangeSetID = .Item("TFSChangeSetID")
						typReleaseNote.DeveloperText = .Item("DeveloperText").ToString
						typReleaseNote.ClientText = .Item("ClientText").ToString
						typReleaseNote.ClientPrefs = .Item("clientprefs").ToString
						' A null date leaves ChangeDate at Date.MinValue, which is the same value
						' the insert builder treats as unset.
						If Not IsDBNull(.Item("ChangeDate")) Then typReleaseNote.ChangeDate = .Item("ChangeDate")
						typReleaseNote.VersionNo = .Item("VersionNo").ToString
						typReleaseNote.ModuleName = .Item("ModuleName").ToString
						typReleaseNote.UserName = .Item("UserName").ToString
						typReleaseNote.Screen = .Item("Screen").ToString
						typReleaseNote.Bug = .Item("Bug")
						typReleaseNote.QANotes = .Item("QANotes").ToString
						typReleaseNote.LPTaskURL = .Item("LPTaskURL").ToString
						typReleaseNote.ICSSupportNo = .Item("ICSSupportNo").ToString
					End With
				Case DBConnector.TrueFalseErrorType.True
					' Manage no rows returned
				Case DBConnector.TrueFalseErrorType.Error
					' Manage Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typReleaseNote

	End Function

	''' <summary>
	''' Runs the UPDATE from GetSQL_Update_ReleaseNote in its own transaction and returns True only
	''' when both the execute and the commit succeed.
	''' </summary>
	Public Shared Function UpdateReleaseNote(ByVal typReleaseNote As cls_ReleaseNote, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Update_ReleaseNote(typReleaseNote, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			' The commit is tried only after a successful execute, and a False from either step
			' falls into the rollback branch below.
			If bSuccess = True Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If bSuccess = False Then
				typConnection.dbcConnector.RollbackTransaction()
				' The connector keeps the failure as its stored exception, which is what gets
				' reported here.
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Follows the same transaction steps as UpdateReleaseNote, using the INSERT builder.
	''' </summary>
	Public Shared Function InsertReleaseNote(ByVal typReleaseNote As cls_ReleaseNote, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Insert_ReleaseNote(typReleaseNote, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bSuccess = True Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If bSuccess = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				' The stored exception is cleared after reporting, so a later GetErrorException
				' call does not return this failure again.
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Builds the INSERT text from the object's fields, and ID is not in the column list. Text
	''' values pass through Str2SQL and the date through Date2SQL, while TFSChangeSetID is
	''' concatenated as a bare number.
	''' </summary>
	Public Shared Function GetSQL_Insert_ReleaseNote(ByVal typReleaseNote As cls_ReleaseNote, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typReleaseNote
				sSQL = " INSERT INTO [ReleaseNotes] "
				sSQL &= " ( "
				sSQL &= "  [TFSChangeSetID] "
				sSQL &= ", [DeveloperText] "
				sSQL &= ", [ClientText] "
				sSQL &= ", [clientprefs] "
				sSQL &= ", [ChangeDate] "
				sSQL &= ", [VersionNo] "
				sSQL &= ", [ModuleName] "
				sSQL &= ", [UserName] "
				sSQL &= ", [Screen] "
				sSQL &= ", [Bug] "
				sSQL &= ", [QANotes] "
				sSQL &= ", [LPTaskURL] "
				sSQL &= ", [ICSSupportNo] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .TFSChangeSetID
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DeveloperText)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ClientText)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ClientPrefs)
				' Date.MinValue means no date was set, so it is replaced with the current time.
				' Because cls_ReleaseNote is a class, this assignment also changes the caller's
				' object.
				If .ChangeDate = Date.MinValue Then
					.ChangeDate = Now()
				End If
				sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ChangeDate)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VersionNo)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ModuleName)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserName)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Screen)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Bug)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.QANotes)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LPTaskURL)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ICSSupportNo)
				sSQL &= " ) "

			End With

		Catch ex As Exception
			' On failure the method returns a call to LogCriticalError naming this method instead
			' of the INSERT, so whoever executes the result runs that statement in its place.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds an UPDATE that overwrites every column except ID for the row whose ID matches, so an
	''' ID of 42 ends the text with "WHERE [ID] = 42". Unlike the insert builder, this one writes a
	''' Date.MinValue ChangeDate as it stands.
	''' </summary>
	Public Shared Function GetSQL_Update_ReleaseNote(ByVal typReleaseNote As cls_ReleaseNote, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typReleaseNote
				sSQL = " UPDATE [ReleaseNotes] "
				sSQL &= " SET "
				sSQL &= "  [TFSChangeSetID] = " & .TFSChangeSetID
				sSQL &= ", [DeveloperText] = " & typConnection.dbcConnector.Str2SQL(.DeveloperText)
				sSQL &= ", [ClientText] = " & typConnection.dbcConnector.Str2SQL(.ClientText)
				sSQL &= ", [clientprefs] = " & typConnection.dbcConnector.Str2SQL(.ClientPrefs)
				sSQL &= ", [ChangeDate] = " & typConnection.dbcConnector.Date2SQL(.ChangeDate)
				sSQL &= ", [VersionNo] = " & typConnection.dbcConnector.Str2SQL(.VersionNo)
				sSQL &= ", [ModuleName] = " & typConnection.dbcConnector.Str2SQL(.ModuleName)
				sSQL &= ", [UserName] = " & typConnection.dbcConnector.Str2SQL(.UserName)
				sSQL &= ", [Screen] = " & typConnection.dbcConnector.Str2SQL(.Screen)
				sSQL &= ", [Bug] = " & typConnection.dbcConnector.Str2SQL(.Bug)
				sSQL &= ", [QANotes] = " & typConnection.dbcConnector.Str2SQL(.QANotes)
				sSQL &= ", [LPTaskURL] = " & typConnection.dbcConnector.Str2SQL(.LPTaskURL)
				sSQL &= ", [ICSSupportNo] = " & typConnection.dbcConnector.Str2SQL(.ICSSupportNo)
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Deletes by the ID of a cls_ReleaseNote. If building fails, this returns whatever text was
	''' built so far rather than a LogCriticalError call.
	''' </summary>
	Public Shared Function GetSQL_Delete_ReleaseNote(ByVal typReleaseNote As cls_ReleaseNote, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [ReleaseNotes] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typReleaseNote.ID

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' This overload takes the ID directly, and DeleteReleaseNote uses it.
	''' </summary>
	Public Shared Function GetSQL_Delete_ReleaseNote(lReleaseNoteID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [ReleaseNotes] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & lReleaseNoteID

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
	''' space and keyword, such as " WHERE [ID] = 42". The empty default selects every row.
	''' </summary>
	Public Shared Function GetSQL_ReleaseNote(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [TFSChangeSetID] "
			sSQL &= ", [DeveloperText] "
			sSQL &= ", [ClientText] "
			sSQL &= ", [clientprefs] "
			sSQL &= ", [ChangeDate] "
			sSQL &= ", [VersionNo] "
			sSQL &= ", [ModuleName] "
			sSQL &= ", [UserName] "
			sSQL &= ", [Screen] "
			sSQL &= ", [Bug] "
			sSQL &= ", [QANotes] "
			sSQL &= ", [LPTaskURL] "
			sSQL &= ", [ICSSupportNo] "
			sSQL &= " FROM [ReleaseNotes] "
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Turns the ID into a WHERE clause, so 42 becomes " WHERE [ID] = 42", and hands it to the
	''' string overload.
	''' </summary>
	Public Shared Function GetReleaseNote(ByVal lReleaseNoteID As Long, ByVal typConnection As clsConnectionVars) As cls_ReleaseNote
		Dim typReleaseNote As New cls_ReleaseNote

		Try
			typReleaseNote = GetReleaseNote(" WHERE [ID] = " & lReleaseNoteID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typReleaseNote
	End Function

	''' <summary>
	''' Only row 0 of the result is mapped, so a clause matching several rows returns just one of
	''' them, and one matching none returns a default object.
	''' </summary>
	Public Shared Function GetReleaseNote(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ReleaseNote
		Dim typReleaseNote As New cls_ReleaseNote

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_ReleaseNote(typConnection, sSearchClause)

			typReleaseNote = Populate_ReleaseNote(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typReleaseNote

	End Function

	''' <summary>
	''' Follows the same transaction steps as UpdateReleaseNote, executing the DELETE built by the
	''' overload that takes an ID.
	''' </summary>
	Public Shared Function DeleteReleaseNote(ByVal lReleaseNoteID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Delete_ReleaseNote(lReleaseNoteID, typConnection)
			bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bSuccess Then
				bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If
			If Not bSuccess Then
				' manage error
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

End Class

''' <summary>
''' Holds one ReleaseNotes row; Populate_ReleaseNote fills it and the SQL builders read it.
''' </summary>
Public Class cls_ReleaseNote
	Public ID As Long
	Public TFSChangeSetID As Integer
	Public DeveloperText As String = ""
	Public ClientPrefs As String = ""
	Public ClientText As String = ""
	''' <summary>
	''' Stays at Date.MinValue until set, and the insert builder replaces that value with the
	''' current time.
	''' </summary>
	Public ChangeDate As Date
	Public VersionNo As String = ""
	Public ModuleName As String = ""
	Public UserName As String = ""
	Public Screen As String = ""
	''' <summary>
	''' Defaults to True, so a new object carries True unless it is changed.
	''' </summary>
	Public Bug As Boolean = True
	Public QANotes As String = ""
	Public LPTaskURL As String = ""
	Public ICSSupportNo As String = ""
	Sub New()
	End Sub
End Class
