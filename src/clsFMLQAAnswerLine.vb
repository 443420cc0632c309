' Reads, inserts, updates and deletes rows of the [FML_QAAnswerLine] table, moving data between
' cls_FML_QAAnswerLine objects and SQL text. The GetSQL_ functions only build statements.
' UpdateFML_QAAnswerLine and InsertFML_QAAnswerLine run those statements through
' typConnection.dbcConnector and then stamp the change with clsUserUpdateLog. The Get functions
' run the SELECT and pass the resulting DataSet to Populate_FML_QAAnswerLine one row at a time.
' Every method catches its own exceptions and passes them to typConnection.chlHandler.Err_Handler,
' so callers get False, a string or a default object back.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsFMLQAAnswerLine

#Region " Database Functions "

	'PURPOSE: Populate a object filtered on the primary key.
	Public Shared Function Populate_FML_QAAnswerLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_QAAnswerLine
		' Created before the Try so that an empty dataset or a failure still returns an object,
		' holding any fields set before the failure and defaults for the rest, such as ID 0.
		Dim typFML_QAAnswerLine As New cls_FML_QAAnswerLine
		Dim drwSingleRow As DataRow
		Try
			Dim retVal As DBConnector.TrueFalseErrorType
			' DatasetIsEmpty has three outcomes: Error goes to the handler, True leaves the
			' default object, and only False reads row lRow.
			retVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If retVal <> TrueFalseErrorType.Error Then
				' Nothing to read when the dataset is empty.
				If retVal = TrueFalseErrorType.False Then
					' lRow is zero-based; GetFML_QAAnswerLines passes each index in turn, while
					' other callers read row 0. An lRow past the last row throws and is reported
					' by the Catch.
					drwSingleRow = dtsDataset.Tables(0).Rows(lRow)
					' Val on the text form turns DBNull into 0, because DBNull.ToString gives an
					' empty string and Val("") is 0. Option Strict Off lets the Double from Val go
					' into the Long and Integer fields.
					typFML_QAAnswerLine.ID = Val(drwSingleRow("ID").ToString)
					typFML_QAAnswerLine.FML_QAAnswerID = Val(drwSingleRow("FML_QAAnswerID").ToString)
					' CLng and CInt convert the raw value without the ToString step, so a DBNull
					' in QuestionSetLineID, QuestionID or AnswerType raises an exception for the
					' Catch, and the object returned keeps only the fields set before it.
					typFML_QAAnswerLine.QuestionSetLineID = CLng(drwSingleRow("QuestionSetLineID"))
					typFML_QAAnswerLine.QuestionSetLineNo = Val(drwSingleRow("QuestionSetLineNo").ToString)
					typFML_QAAnswerLine.QuestionID = CLng(drwSingleRow("QuestionID"))
					typFML_QAAnswerLine.Question = drwSingleRow("Question").ToString
					typFML_QAAnswerLine.AnswerType = CInt(drwSingleRow("AnswerType"))
					typFML_QAAnswerLine.AnswerText = drwSingleRow("AnswerText").ToString
					typFML_QAAnswerLine.AnswerNumber = Val(drwSingleRow("AnswerNumber").ToString)
					typFML_QAAnswerLine.SpawnedFromQuestionID = Val(drwSingleRow("SpawnedFromQuestionID").ToString)
					typFML_QAAnswerLine.DisplayOrder = Val(drwSingleRow("DisplayOrder").ToString)
					typFML_QAAnswerLine.EnteredByID = Val(drwSingleRow("EnteredByID").ToString)
					' A null date is skipped, so the field keeps its Date default.
					If Not IsDBNull(drwSingleRow("EnteredDate")) Then
						typFML_QAAnswerLine.EnteredDate = CDate(drwSingleRow("EnteredDate"))
					End If
					typFML_QAAnswerLine.LastUpdatedByID = Val(drwSingleRow("LastUpdatedByID").ToString)
					If Not IsDBNull(drwSingleRow("LastUpdated")) Then
						typFML_QAAnswerLine.LastUpdated = CDate(drwSingleRow("LastUpdated"))
					End If
					' IsChanged is not in the SELECT built by GetSQL_FML_QAAnswerLine, so objects
					' loaded through the Get functions keep _IsChanged at No; it is read only when
					' the caller's own dataset has that column.
					If dtsDataset.Tables(0).Columns.Contains("IsChanged") Then
						typFML_QAAnswerLine._IsChanged = Val(drwSingleRow("IsChanged").ToString)
					End If
					drwSingleRow = Nothing
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFML_QAAnswerLine
	End Function

	'PURPOSE: Updates a record in the [FML_QAAnswerLine] table.
	'RETURNS: boolean value to indicate success/failure.
	Public Shared Function UpdateFML_QAAnswerLine(ByVal typFML_QAAnswerLine As cls_FML_QAAnswerLine, ByVal dtUpdated As Date?, ByVal typConnection As clsConnectionVars) As Boolean
		UpdateFML_QAAnswerLine = False

		Try
			Dim sSQL As String = ""
			' dtUpdated must have a value: reading .Value of an empty Date? throws, the Catch
			' reports it, and the result stays False.
			sSQL = GetSQL_Update_FML_QAAnswerLine(typFML_QAAnswerLine, dtUpdated.Value, typConnection)
			UpdateFML_QAAnswerLine = typConnection.dbcConnector.ExecSQL(sSQL)
			' When _IsChanged is Yes the result becomes StampUserUpdate's result, so a failed
			' stamp returns False even though the row has already been updated. When it is No, no
			' stamp is written and the ExecSQL result stands.
			If UpdateFML_QAAnswerLine Then
				If typFML_QAAnswerLine._IsChanged = YesNoType.Yes Then
					Dim clsUserUpdateLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QA_AnswersLine, typConnection)
					UpdateFML_QAAnswerLine = clsUserUpdateLog.StampUserUpdate(eUserUpdateType.UpdateSaved, typFML_QAAnswerLine.ID, dtUpdated)
				End If
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: Insert a record in the [FML_QAAnswerLine] table.
	'RETURNS: boolean value to indicate success/failure.
	Public Shared Function InsertFML_QAAnswerLine(ByVal typFML_QAAnswerLine As cls_FML_QAAnswerLine, ByVal typConnection As clsConnectionVars, Optional ByVal eUpdateType As eUserUpdateType = eUserUpdateType.Created) As Boolean
		InsertFML_QAAnswerLine = False

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_FML_QAAnswerLine(typFML_QAAnswerLine, typConnection)
			InsertFML_QAAnswerLine = typConnection.dbcConnector.ExecSQL(sSQL)
			If InsertFML_QAAnswerLine Then
				' Identity is read straight after the insert, so the new key is copied back into
				' the caller's object; the stamp below uses it.
				typFML_QAAnswerLine.ID = typConnection.dbcConnector.Identity
				Dim clsUserUpdateLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QA_AnswersLine, typConnection)
				' Created always stamps and UpdateSaved stamps only changed lines. Any other
				' eUpdateType writes no stamp and returns the ExecSQL result.
				Select Case eUpdateType
					Case eUserUpdateType.Created
						InsertFML_QAAnswerLine = clsUserUpdateLog.StampUserUpdate(eUpdateType, typFML_QAAnswerLine.ID)
					Case eUserUpdateType.UpdateSaved
						If typFML_QAAnswerLine._IsChanged = YesNoType.Yes Then InsertFML_QAAnswerLine = clsUserUpdateLog.StampUserUpdate(eUpdateType, typFML_QAAnswerLine.ID)
				End Select
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: Delete a record in the [FML_QAAnswerLine] table.
	'RETURNS: boolean value to indicate success/failure.
	Public Shared Function DeleteFML_QAAnswerLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As Boolean
		DeleteFML_QAAnswerLine = False

		Try
			Dim sSQL As String = ""
			' sSearchClause goes after WHERE as it stands, so it must be a bare condition such as
			' "[FML_QAAnswerID] = 7". The clause for GetFML_QAAnswerLine(String), by contrast,
			' carries its own WHERE.
			sSQL = " DELETE [FML_QAAnswerLine] "
			sSQL &= " WHERE " & sSearchClause
			DeleteFML_QAAnswerLine = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not DeleteFML_QAAnswerLine Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: Generate sql code to insert a record.
	'RETURNS: A valid sql INSERT String; an empty string if a mandatory field is missing.
	Public Shared Function GetSQL_Insert_FML_QAAnswerLine(ByVal typFML_QAAnswerLine As cls_FML_QAAnswerLine, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			' Validate Mandatory fields.
			With typFML_QAAnswerLine
				' An empty Question is reported and ends the function with an empty string.
				If .Question = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Question] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If
				' [ID] is left out of the column list, so the database assigns it;
				' InsertFML_QAAnswerLine reads it back through Identity.
				strSQL = " INSERT INTO [FML_QAAnswerLine] "
				strSQL &= " ( "
				strSQL &= "  [FML_QAAnswerID] "
				strSQL &= ", [QuestionSetLineID] "
				strSQL &= ", [QuestionSetLineNo] "
				strSQL &= ", [QuestionID] "
				strSQL &= ", [Question] "
				strSQL &= ", [AnswerType] "
				strSQL &= ", [AnswerText] "
				strSQL &= ", [AnswerNumber] "
				strSQL &= ", [SpawnedFromQuestionID] "
				strSQL &= ", [DisplayOrder] "
				strSQL &= ", [EnteredByID] "
				strSQL &= ", [EnteredDate] "
				strSQL &= ", [LastUpdatedByID] "
				strSQL &= ", [LastUpdated] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				' Numeric fields are appended as they stand; text fields go through Str2SQL.
				strSQL &= "  " & .FML_QAAnswerID
				strSQL &= ", " & .QuestionSetLineID
				strSQL &= ", " & .QuestionSetLineNo
				strSQL &= ", " & .QuestionID
				strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Question)
				strSQL &= ", " & .AnswerType
				strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AnswerText)
				strSQL &= ", " & .AnswerNumber
				strSQL &= ", " & .SpawnedFromQuestionID
				strSQL &= ", " & .DisplayOrder
				' The four audit columns are written as fixed 0 and NULL, not taken from the
				' object. The insert and update functions record the user change with
				' StampUserUpdate.
				strSQL &= ", 0 " ' EnteredByID, Int
				strSQL &= ", NULL " ' EnteredDate, DateTime
				strSQL &= ", 0 " ' LastUpdatedByID, Int
				strSQL &= ", NULL " ' LastUpdated, DateTime
				strSQL &= " ) "
			End With
		Catch ex As Exception
			' On an exception the caller gets a call to LogCriticalError naming this method in
			' place of the INSERT.
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		GetSQL_Insert_FML_QAAnswerLine = strSQL
	End Function

	'PURPOSE: Generate sql code to update a record.
	'RETURNS: A valid sql UPDATE String; an empty string if a mandatory field is missing.
	Public Shared Function GetSQL_Update_FML_QAAnswerLine(ByVal typFML_QAAnswerLine As cls_FML_QAAnswerLine, ByVal dtUpdated As Date, ByVal typConnection As clsConnectionVars) As String
		Dim strSQL As String = ""
		Try
			' Validate Mandatory fields.
			With typFML_QAAnswerLine
				If .Question = "" Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Question] cannot be empty.", MsgBoxStyle.Critical)
					Return strSQL
				End If
				' Every column except [ID] is overwritten, so the object must be fully loaded. The
				' audit columns are reset to 0 and NULL on each update, and dtUpdated does not
				' appear in the text.
				strSQL = " UPDATE [FML_QAAnswerLine] "
				strSQL &= " SET "
				strSQL &= "  [FML_QAAnswerID] = " & .FML_QAAnswerID
				strSQL &= ", [QuestionSetLineID] = " & .QuestionSetLineID
				strSQL &= ", [QuestionSetLineNo] = " & .QuestionSetLineNo
				strSQL &= ", [QuestionID] = " & .QuestionID
				strSQL &= ", [Question] = " & typConnection.dbcConnector.Str2SQL(.Question)
				strSQL &= ", [AnswerType] = " & .AnswerType
				strSQL &= ", [AnswerText] = " & typConnection.dbcConnector.Str2SQL(.AnswerText)
				strSQL &= ", [AnswerNumber] = " & .AnswerNumber
				strSQL &= ", [SpawnedFromQuestionID] = " & .SpawnedFromQuestionID
				strSQL &= ", [DisplayOrder] = " & .DisplayOrder
				strSQL &= ", [EnteredByID] = 0 " ' EnteredByID, Int
				strSQL &= ", [EnteredDate] = NULL " ' EnteredDate, DateTime
				strSQL &= ", [LastUpdatedByID] = 0 " ' LastUpdatedByID, Int
				strSQL &= ", [LastUpdated] = NULL " ' LastUpdated, DateTime
				' The row is chosen by .ID alone, so an object still at ID 0 updates nothing
				' unless a row has that key.
				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= .ID
			End With
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		GetSQL_Update_FML_QAAnswerLine = strSQL
	End Function

	'PURPOSE: To delete the active record.
	'RETURNS: A valid sql DELETE string.
	Public Shared Function GetSQL_Delete_FML_QAAnswerLine(ByVal typFML_QAAnswerLine As cls_FML_QAAnswerLine, ByVal typConnection As clsConnectionVars) As String
		GetSQL_Delete_FML_QAAnswerLine = ""

		Try
			GetSQL_Delete_FML_QAAnswerLine = " DELETE [FML_QAAnswerLine] "
			GetSQL_Delete_FML_QAAnswerLine &= " WHERE "
			' Only the ID is used, and the statement is returned, not run.
			GetSQL_Delete_FML_QAAnswerLine &= " [ID] = " & typFML_QAAnswerLine.ID
		Catch ex As Exception
			GetSQL_Delete_FML_QAAnswerLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: To return sql to get record(s) in the table.
	Public Shared Function GetSQL_FML_QAAnswerLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		GetSQL_FML_QAAnswerLine = ""
		Try
			GetSQL_FML_QAAnswerLine = " SELECT "
			GetSQL_FML_QAAnswerLine &= "  [ID] "
			GetSQL_FML_QAAnswerLine &= ", [FML_QAAnswerID] "
			GetSQL_FML_QAAnswerLine &= ", [QuestionSetLineID] "
			GetSQL_FML_QAAnswerLine &= ", [QuestionSetLineNo] "
			GetSQL_FML_QAAnswerLine &= ", [QuestionID] "
			GetSQL_FML_QAAnswerLine &= ", [Question] "
			GetSQL_FML_QAAnswerLine &= ", [AnswerType] "
			GetSQL_FML_QAAnswerLine &= ", [AnswerText] "
			GetSQL_FML_QAAnswerLine &= ", [AnswerNumber] "
			GetSQL_FML_QAAnswerLine &= ", [SpawnedFromQuestionID] "
			GetSQL_FML_QAAnswerLine &= ", [DisplayOrder] "
			GetSQL_FML_QAAnswerLine &= ", [EnteredByID] "
			GetSQL_FML_QAAnswerLine &= ", [EnteredDate] "
			GetSQL_FML_QAAnswerLine &= ", [LastUpdatedByID] "
			GetSQL_FML_QAAnswerLine &= ", [LastUpdated] "
			GetSQL_FML_QAAnswerLine &= " FROM [FML_QAAnswerLine] "
			' sCondition follows the table name directly, so it must supply its own WHERE or ORDER
			' BY, for example " WHERE [FML_QAAnswerID] = 7". The default empty string selects
			' every row.
			GetSQL_FML_QAAnswerLine &= sCondition
		Catch ex As Exception
			GetSQL_FML_QAAnswerLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: To return an object filtered on primary key.
	Public Shared Function GetFML_QAAnswerLine(ByVal lFML_QAAnswerLineID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_QAAnswerLine
		GetFML_QAAnswerLine = New cls_FML_QAAnswerLine
		Try
			' For ID 42 the clause is " WHERE [ID] = 42", which is passed to the String overload
			' below.
			GetFML_QAAnswerLine = GetFML_QAAnswerLine(" WHERE [ID] = " & lFML_QAAnswerLineID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: To return an object filtered on the given search clause.
	Public Shared Function GetFML_QAAnswerLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_QAAnswerLine
		GetFML_QAAnswerLine = New cls_FML_QAAnswerLine
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FML_QAAnswerLine(typConnection, sSearchClause)
			' Only row 0 is read because lRow keeps its default. No match returns a default object
			' with ID 0, and several matches return whichever row the database lists first.
			GetFML_QAAnswerLine = Populate_FML_QAAnswerLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	'PURPOSE: To return a collection of objects filtered on the given search clause.
	Public Shared Function GetFML_QAAnswerLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_FML_QAAnswerLine)
		GetFML_QAAnswerLines = New List(Of cls_FML_QAAnswerLine)
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FML_QAAnswerLine(typConnection, sSearchClause)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Dim iRowCount As Integer
			' Each row is populated separately from the same DataSet. An empty result gives an
			' empty list, and an exception partway through leaves the rows already added.
			For iRowCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
				GetFML_QAAnswerLines.Add(Populate_FML_QAAnswerLine(dtsDataset, typConnection, iRowCount))
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region

End Class
