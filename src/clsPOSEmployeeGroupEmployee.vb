' Reads and writes rows of the POSEmployeeGroupEmployee table, each linking an employee ID to a
' POS employee group ID, through a shared connection object that carries both the database
' connector and the error handler. Reads go from GetPOSEmployeeGroupEmployee to
' GetSQL_POSEmployeeGroupEmployee for the SELECT text, then to the connector's GetDataSet, and
' finally to Populate_POSEmployeeGroupEmployee, which maps rows to objects. Each write opens a
' transaction on the connector, builds one statement with a GetSQL_ helper, executes it, and
' commits on success or rolls back and reports otherwise. Failures are passed to the handler
' rather than thrown, so callers see False or an empty list.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsPOSEmployeeGroupEmployee

#Region "Populate Functions"

	''' <summary>
	''' Maps the first table of the dataset to a new list with one object per row, in row order; the
	''' list is empty when the dataset is empty, when the emptiness check errors, or when the first
	''' row fails.
	''' </summary>
	Public Shared Function Populate_POSEmployeeGroupEmployee(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_POSEmployeeGroupEmployee)

		Dim typPOSEmployeeGroupEmployeeTemp As cls_POSEmployeeGroupEmployee
		Dim typReturnPOSEmployeeGroupEmployee As New List(Of cls_POSEmployeeGroupEmployee)
		Dim trfError As TrueFalseErrorType

		Try

			' DatasetIsEmpty gives three outcomes: Error reports the connector's stored exception,
			' and True means there is nothing to map; both leave the loop unrun and the empty list
			' as the result.
			trfError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

			Select Case trfError
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					Exit Try
				Case TrueFalseErrorType.True
					Exit Try
			End Select

			For Each dbrRow As DataRow In dtsDataset.Tables(0).Rows

				typPOSEmployeeGroupEmployeeTemp = New cls_POSEmployeeGroupEmployee
				' Any row whose values fail conversion jumps to the catch, so the returned list
				' then holds only the rows mapped before that one.
				typPOSEmployeeGroupEmployeeTemp.ID = dbrRow.Item("ID")
				typPOSEmployeeGroupEmployeeTemp.POSEmployeeGroupID = dbrRow.Item("POSEmployeeGroupID").ToString
				typPOSEmployeeGroupEmployeeTemp.EmployeeID = dbrRow.Item("EmployeeID").ToString
				typReturnPOSEmployeeGroupEmployee.Add(typPOSEmployeeGroupEmployeeTemp)
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typReturnPOSEmployeeGroupEmployee

	End Function

#End Region

#Region "Update Functions"

	''' <summary>
	''' Overwrites both link columns of the row whose ID equals the object's ID, and returns True
	''' only when the statement runs and the commit succeeds.
	''' </summary>
	Public Shared Function UpdatePOSEmployeeGroupEmployee(ByVal typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, ByVal typConnection As clsConnectionVars) As Boolean

		UpdatePOSEmployeeGroupEmployee = False

		Try
			Dim sSQL As String = ""

			' The transaction is opened before the SQL is built, so an exception at any later step
			' reaches the catch with a transaction to roll back.
			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Update_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee, typConnection)

			UpdatePOSEmployeeGroupEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

			' Commit runs only after a successful execute, and its result replaces the return
			' value, so a failed commit also leads into the rollback branch below.
			If UpdatePOSEmployeeGroupEmployee = True Then
				UpdatePOSEmployeeGroupEmployee = typConnection.dbcConnector.CommitTransaction()
			End If


			' Reached with False from either the execute or the commit; the connector's stored
			' error is reported and then cleared after the rollback.
			If UpdatePOSEmployeeGroupEmployee = False Then

				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			' The return value is still False here because an exception skips the remaining
			' assignments.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function

#End Region

#Region "Insert Functions"

	''' <summary>
	''' Adds one link row using only the group and employee IDs; the object's ID is not written, and
	''' the same commit-or-rollback sequence as the update applies.
	''' </summary>
	Public Shared Function InsertPOSEmployeeGroupEmployee(ByVal typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, ByVal typConnection As clsConnectionVars) As Boolean

		InsertPOSEmployeeGroupEmployee = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Insert_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee, typConnection)

			InsertPOSEmployeeGroupEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

			If InsertPOSEmployeeGroupEmployee = True Then
				InsertPOSEmployeeGroupEmployee = typConnection.dbcConnector.CommitTransaction()
			End If


			If InsertPOSEmployeeGroupEmployee = False Then

				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function

#End Region

#Region "Delete Functions"
	''' <summary>
	''' Removes every link row for the employee, taking them out of all groups in one transaction,
	''' and returns True when the execute and commit both succeed.
	''' </summary>
	Public Shared Function DeletePOSEmployeeGroupsEmployee(ByVal lEmployeeID As Integer, ByVal typConnection As clsConnectionVars) As Boolean

		DeletePOSEmployeeGroupsEmployee = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Delete_POSEmployeeGroupsForEmployee(lEmployeeID, typConnection)

			DeletePOSEmployeeGroupsEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

			If DeletePOSEmployeeGroupsEmployee = True Then
				DeletePOSEmployeeGroupsEmployee = typConnection.dbcConnector.CommitTransaction()
			End If

			If DeletePOSEmployeeGroupsEmployee = False Then

				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function
	''' <summary>
	''' Removes the single link row matched by the object's ID; its group and employee values play
	''' no part in the match.
	''' </summary>
	Public Shared Function DeletePOSEmployeeGroupEmployee(ByVal typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, ByVal typConnection As clsConnectionVars) As Boolean

		DeletePOSEmployeeGroupEmployee = False

		Try
			Dim sSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Delete_POSEmployeeGroupEmployee(typPOSEmployeeGroupEmployee, typConnection)

			DeletePOSEmployeeGroupEmployee = typConnection.dbcConnector.ExecTransaction(sSQL)

			If DeletePOSEmployeeGroupEmployee = True Then
				DeletePOSEmployeeGroupEmployee = typConnection.dbcConnector.CommitTransaction()
			End If

			If DeletePOSEmployeeGroupEmployee = False Then

				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function

#End Region

#Region "SQL Functions"

	''' <summary>
	''' Values are appended without quotes, so both IDs must render as numbers; for example, group 3
	''' and employee 12 produce INSERT INTO [POSEmployeeGroupEmployee] ( [POSEmployeeGroupID] ,
	''' [EmployeeID] ) VALUES ( 3, 12 ) with extra spacing.
	''' </summary>
	Public Shared Function GetSQL_Insert_POSEmployeeGroupEmployee(ByVal typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, ByVal typConnection As clsConnectionVars) As String

		GetSQL_Insert_POSEmployeeGroupEmployee = ""

		Try
			Dim typPOSEmployeeGroupEmployeeTemp As cls_POSEmployeeGroupEmployee
			' The local variable is a second reference to the caller's object, not a copy.
			typPOSEmployeeGroupEmployeeTemp = typPOSEmployeeGroupEmployee

			GetSQL_Insert_POSEmployeeGroupEmployee = " INSERT INTO [POSEmployeeGroupEmployee] "
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ( "
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & "  [POSEmployeeGroupID] "
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & ", [EmployeeID] "
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ) "
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " VALUES "
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ( "

			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & "  " & typPOSEmployeeGroupEmployeeTemp.POSEmployeeGroupID
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & ", " & typPOSEmployeeGroupEmployeeTemp.EmployeeID
			GetSQL_Insert_POSEmployeeGroupEmployee = GetSQL_Insert_POSEmployeeGroupEmployee & " ) "

			' Clearing the local reference leaves the caller's object unchanged.
			typPOSEmployeeGroupEmployeeTemp = Nothing

		Catch ex As Exception
			' On failure the returned text becomes an EXEC of LogCriticalError naming this method,
			' so a caller that runs it executes that procedure instead of a partial statement.
			GetSQL_Insert_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function
	''' <summary>
	''' For example, ID 7, group 3 and employee 12 give UPDATE [POSEmployeeGroupEmployee] SET
	''' [POSEmployeeGroupID] = 3, [EmployeeID] = 12 WHERE [ID] = 7, so only that row changes.
	''' </summary>
	Public Shared Function GetSQL_Update_POSEmployeeGroupEmployee(ByVal typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, ByVal typConnection As clsConnectionVars) As String

		GetSQL_Update_POSEmployeeGroupEmployee = ""

		Try
			Dim typPOSEmployeeGroupEmployeeTemp As cls_POSEmployeeGroupEmployee
			typPOSEmployeeGroupEmployeeTemp = typPOSEmployeeGroupEmployee

			GetSQL_Update_POSEmployeeGroupEmployee = " UPDATE [POSEmployeeGroupEmployee] "
			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " SET "

			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & "  [POSEmployeeGroupID] = " & typPOSEmployeeGroupEmployeeTemp.POSEmployeeGroupID
			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & ", [EmployeeID] = " & typPOSEmployeeGroupEmployeeTemp.EmployeeID

			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " WHERE "
			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " [ID] "
			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & " = "
			GetSQL_Update_POSEmployeeGroupEmployee = GetSQL_Update_POSEmployeeGroupEmployee & typPOSEmployeeGroupEmployeeTemp.ID

			typPOSEmployeeGroupEmployeeTemp = Nothing

		Catch ex As Exception
			GetSQL_Update_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function
	''' <summary>
	''' The statement omits the optional FROM keyword, a form T-SQL accepts, and matches on ID
	''' alone.
	''' </summary>
	Public Shared Function GetSQL_Delete_POSEmployeeGroupEmployee(ByVal typPOSEmployeeGroupEmployee As cls_POSEmployeeGroupEmployee, ByVal typConnection As clsConnectionVars) As String

		GetSQL_Delete_POSEmployeeGroupEmployee = ""

		Try
			GetSQL_Delete_POSEmployeeGroupEmployee = " DELETE [POSEmployeeGroupEmployee] "
			GetSQL_Delete_POSEmployeeGroupEmployee = GetSQL_Delete_POSEmployeeGroupEmployee & " WHERE "
			GetSQL_Delete_POSEmployeeGroupEmployee = GetSQL_Delete_POSEmployeeGroupEmployee & " [ID] = " & typPOSEmployeeGroupEmployee.ID

		Catch ex As Exception
			GetSQL_Delete_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function
	''' <summary>
	''' Filters on EmployeeID rather than ID, so one statement can delete many rows; because the
	''' parameter is an Integer, the appended text is always a plain number.
	''' </summary>
	Public Shared Function GetSQL_Delete_POSEmployeeGroupsForEmployee(ByVal lEmployeeID As Integer, ByVal typConnection As clsConnectionVars) As String

		GetSQL_Delete_POSEmployeeGroupsForEmployee = ""

		Try
			GetSQL_Delete_POSEmployeeGroupsForEmployee = " DELETE [POSEmployeeGroupEmployee] "
			GetSQL_Delete_POSEmployeeGroupsForEmployee = GetSQL_Delete_POSEmployeeGroupsForEmployee & " WHERE "
			GetSQL_Delete_POSEmployeeGroupsForEmployee = GetSQL_Delete_POSEmployeeGroupsForEmployee & " [EmployeeID] = " & lEmployeeID

		Catch ex As Exception
			GetSQL_Delete_POSEmployeeGroupsForEmployee = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function

#End Region

#Region "Get Functions"

	''' <summary>
	''' sCondition is appended verbatim right after the table name, so it must begin with a space
	''' and a clause such as WHERE; an empty value selects every row.
	''' </summary>
	Public Shared Function GetSQL_POSEmployeeGroupEmployee(ByVal typConnection As clsConnectionVars, Optional sCondition As String = "") As String

		GetSQL_POSEmployeeGroupEmployee = ""

		Try
			GetSQL_POSEmployeeGroupEmployee = " SELECT "
			GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & "  [ID] "
			GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & ", [POSEmployeeGroupID] "
			GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & ", [EmployeeID] "
			GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & " FROM [POSEmployeeGroupEmployee] "
			GetSQL_POSEmployeeGroupEmployee = GetSQL_POSEmployeeGroupEmployee & sCondition
		Catch ex As Exception
			GetSQL_POSEmployeeGroupEmployee = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function

	''' <summary>
	''' Looks up a row by its numeric ID by turning the ID into a WHERE clause and passing it to the
	''' string overload; the result is a list that is empty when no row matches or an error occurs.
	''' </summary>
	Public Shared Function GetPOSEmployeeGroupEmployee(ByVal lPOSEmployeeGroupEmployeeID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_POSEmployeeGroupEmployee)

		GetPOSEmployeeGroupEmployee = New List(Of cls_POSEmployeeGroupEmployee)

		Try
			' The first argument is a String, so this call resolves to the search-clause overload
			' rather than recursing into this one.
			GetPOSEmployeeGroupEmployee = GetPOSEmployeeGroupEmployee(" WHERE [ID] = " & lPOSEmployeeGroupEmployeeID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' Runs the SELECT with the given clause and returns the mapped rows, or an empty list if
	''' building the query or fetching the data throws.
	''' </summary>
	Public Shared Function GetPOSEmployeeGroupEmployee(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSEmployeeGroupEmployee)

		GetPOSEmployeeGroupEmployee = New List(Of cls_POSEmployeeGroupEmployee)

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_POSEmployeeGroupEmployee(typConnection, sSearchClause)

			' The dataset goes straight to the mapper, which performs the empty and error checks,
			' so no separate check is needed here.
			GetPOSEmployeeGroupEmployee = Populate_POSEmployeeGroupEmployee(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try


	End Function

#End Region


End Class
