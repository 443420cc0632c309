''' <summary>
''' Maps rows of the FML_ProcedureHistory table to cls_FML_ProcedureHistory objects and builds the
''' SQL text that selects, inserts, updates and deletes them. Reads go from GetFML_ProcedureHistory
''' to GetSQL_FML_ProcedureHistory for the query, then through dbcConnector.GetDataSet into
''' Populate_FML_ProcedureHistory. Inserts are built by GetSQL_Insert_FML_ProcedureHistory and run
''' by InsertFML_ProcedureHistory through ExecSQL, while the update and delete builders only return
''' text. Each method passes exceptions to typConnection.chlHandler.Err_Handler instead of
''' rethrowing, so callers get a blank object, False or a fallback SQL string rather than an
''' exception.
''' </summary>
Public Class clsProcedureHistory
	Public Shared Function Populate_FML_ProcedureHistory(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
				Optional ByVal lRow As Long = 0) As cls_FML_ProcedureHistory

		Dim typFML_ProcedureHistory As New cls_FML_ProcedureHistory
		Try
			' DatasetIsEmpty gives a three-way result; the True (empty) branch does nothing, so
			' the freshly created blank object is returned.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.True
				Case DBConnector.TrueFalseErrorType.False
					' lRow picks the row of the first table and defaults to 0; an index past the
					' last row throws, which the Catch reports, and the blank object is still
					' returned.
					With dtsDataset.Tables(0).Rows(lRow)
						typFML_ProcedureHistory.ID = .Item("ID")
						' LogWhen is the only column checked for DBNull; a null in any other
						' column throws on assignment and leaves the object partly filled.
						If Not IsDBNull(.Item("LogWhen")) Then typFML_ProcedureHistory.LogWhen = .Item("LogWhen")
						typFML_ProcedureHistory.Action = .Item("Action")
						typFML_ProcedureHistory.UserID = .Item("UserID")
						typFML_ProcedureHistory.ProcedureID = .Item("ProcedureID")
					End With
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFML_ProcedureHistory
	End Function


	''' <summary>
	''' Returns True only when ExecSQL reports success; the ID column is not part of the insert, so
	''' the object's ID is ignored here.
	''' </summary>
	Public Shared Function InsertFML_ProcedureHistory(ByVal typFML_ProcedureHistory As cls_FML_ProcedureHistory, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturnValue As Boolean = False
		Try
			Dim sSQL As String = ""

			' If the builder failed, sSQL holds the LogCriticalError command, and that is what
			' gets executed.
			sSQL = GetSQL_Insert_FML_ProcedureHistory(typFML_ProcedureHistory, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				bReturnValue = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturnValue
	End Function


	''' <summary>
	''' Action, UserID and ProcedureID are appended without quotes, as bare literals, and only
	''' LogWhen goes through Date2SQL; for example Action 3, UserID 7 and ProcedureID 12 give
	''' "VALUES ( &lt;date&gt;, 3, 7, 12 )".
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_ProcedureHistory(ByVal typFML_ProcedureHistory As cls_FML_ProcedureHistory, ByVal typConnection As clsConnectionVars) As String
		Dim sReturnValue As String = ""
		Try
			With typFML_ProcedureHistory
				sReturnValue = " INSERT INTO [FML_ProcedureHistory] "
				sReturnValue &= " ( "
				sReturnValue &= "  [LogWhen] "
				sReturnValue &= ", [Action] "
				sReturnValue &= ", [UserID] "
				sReturnValue &= ", [ProcedureID] "
				sReturnValue &= " ) "
				sReturnValue &= " VALUES "
				sReturnValue &= " ( "
				sReturnValue &= "  " & typConnection.dbcConnector.Date2SQL(.LogWhen)
				sReturnValue &= ", " & .Action
				sReturnValue &= ", " & .UserID
				sReturnValue &= ", " & .ProcedureID
				sReturnValue &= " ) "
			End With
		Catch ex As Exception
			' On failure the caller still receives runnable text, a call to LogCriticalError
			' naming this method, instead of a half-built INSERT.
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturnValue
	End Function


	''' <summary>
	''' Overwrites all four data columns of the single row whose ID matches the object's ID.
	''' </summary>
	Public Shared Function GetSQL_Update_FML_ProcedureHistory(ByVal typFML_ProcedureHistory As cls_FML_ProcedureHistory, ByVal typConnection As clsConnectionVars) As String
		Dim sReturnValue As String = ""
		Try
			With typFML_ProcedureHistory
				sReturnValue = " UPDATE [FML_ProcedureHistory] "
				sReturnValue &= " SET "
				sReturnValue &= "  [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
				sReturnValue &= ", [Action] = " & .Action
				sReturnValue &= ", [UserID] = " & .UserID
				sReturnValue &= ", [ProcedureID] = " & .ProcedureID
				sReturnValue &= " WHERE "
				sReturnValue &= " [ID] "
				sReturnValue &= " = "
				sReturnValue &= .ID
			End With
		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturnValue
	End Function


	''' <summary>
	''' Only the object's ID is used; its other fields are not read.
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_ProcedureHistory(ByVal typFML_ProcedureHistory As cls_FML_ProcedureHistory, ByVal typConnection As clsConnectionVars) As String
		Dim sReturnValue As String = ""
		Try
			sReturnValue = " DELETE [FML_ProcedureHistory] "
			sReturnValue &= " WHERE "
			sReturnValue &= " [ID] = " & typFML_ProcedureHistory.ID
		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturnValue
	End Function


	''' <summary>
	''' sCondition is appended directly after the FROM clause, so it needs its own leading space and
	''' keyword such as WHERE; when empty, the query selects every row.
	''' </summary>
	Public Shared Function GetSQL_FML_ProcedureHistory(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sReturnValue As String = ""
		Try
			sReturnValue = " SELECT "
			sReturnValue &= "  [ID] "
			sReturnValue &= ", [LogWhen] "
			sReturnValue &= ", [Action] "
			sReturnValue &= ", [UserID] "
			sReturnValue &= ", [ProcedureID] "
			sReturnValue &= " FROM [FML_ProcedureHistory] "
			sReturnValue &= sCondition
		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturnValue
	End Function


	''' <summary>
	''' Turns the ID into a search clause, e.g. 42 gives " WHERE [ID] = 42", and delegates to the
	''' clause overload.
	''' </summary>
	Public Shared Function GetFML_ProcedureHistory(ByVal lFML_ProcedureHistoryID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_ProcedureHistory
		Dim typFML_ProcedureHistory As New cls_FML_ProcedureHistory
		Try
			typFML_ProcedureHistory = GetFML_ProcedureHistory(" WHERE [ID] = " & lFML_ProcedureHistoryID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFML_ProcedureHistory
	End Function


	Public Shared Function GetFML_ProcedureHistory(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_ProcedureHistory
		Dim typFML_ProcedureHistory As New cls_FML_ProcedureHistory
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FML_ProcedureHistory(typConnection, sSearchClause)
			' Populate is called with the default row 0, so when the clause matches several rows
			' only the first one returned is mapped.
			typFML_ProcedureHistory = Populate_FML_ProcedureHistory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFML_ProcedureHistory
	End Function
End Class
