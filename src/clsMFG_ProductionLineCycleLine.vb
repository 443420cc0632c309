''' <summary>
''' Maps rows of the MFG_ProductionLineCycleLines table to cls_MFG_ProductionLineCycleLine objects
''' and builds the SELECT, INSERT, UPDATE and DELETE text for that table. Reads go from
''' GetSQL_MFG_ProductionLineCycleLines to the connector's GetDataSet and then to
''' Populate_MFG_ProductionLineCycleLinesList, which turns the first table's rows into objects.
''' Inserts and updates begin a transaction on the shared connector, build their statement, execute
''' it and commit only if execution succeeded, rolling back otherwise. Every method takes a
''' clsConnectionVars for its connector and error handler, and reports failures through Err_Handler
''' instead of throwing, so callers see an empty list, a blank object, Nothing or False.
''' </summary>
Public Class clsMFG_ProductionLineCycleLine
	''' <summary>
	''' Only Tables(0) is read. If a cast throws partway through the rows, the Catch reports it and
	''' the rows already added are still returned, so the list can be partial.
	''' </summary>
	Public Shared Function Populate_MFG_ProductionLineCycleLinesList(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, ByVal Optional iRow As Int32 = 0) As List(Of cls_MFG_ProductionLineCycleLine)
		Dim typMFG_ProductionLineCycleLineList As New List(Of cls_MFG_ProductionLineCycleLine)
		Try
			' DatasetIsEmpty has three outcomes: Error reports the connector's stored exception,
			' True (no rows) leaves the list empty, and False maps each row.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.True
					'Nothing
				Case DBConnector.TrueFalseErrorType.False
					For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
						Dim typMFG_ProductionLineCycleLine As New cls_MFG_ProductionLineCycleLine
						With typMFG_ProductionLineCycleLine
							.ID = CType(dtrRow.Item("ID"), Int32)
							.ProductLineCycleID = CType(dtrRow.Item("ProductLineCycleID"), Int32)
							.ProductionLineID = CType(dtrRow.Item("ProductionLineID"), Int32)
							.ProductGroupID = CType(dtrRow.Item("ProductGroupID"), Int32)
							' Qty is the only column tested for DBNull; a null there leaves the
							' property at the new object's starting value. A null in any other
							' column makes CType throw and ends the loop in the Catch.
							If Not IsDBNull(dtrRow.Item("Qty")) Then .Qty = CType(dtrRow.Item("Qty"), Int32)
							.Position = CType(dtrRow.Item("Position"), Int32)
						End With
						typMFG_ProductionLineCycleLineList.Add(typMFG_ProductionLineCycleLine)
					Next
				Case Else
					'Nothing
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typMFG_ProductionLineCycleLineList
	End Function

	''' <summary>
	''' Same mapping as the list version but for one DataRowView. A Nothing row reports the
	''' connector's last stored exception and returns a blank object, not Nothing.
	''' </summary>
	Public Shared Function Populate_MFG_ProductionLineCycleLine(ByVal drvLine As DataRowView, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycleLine
		Dim typMFG_ProductionLineCycleLine As New cls_MFG_ProductionLineCycleLine
		Try
			If drvLine Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			Else
				With drvLine
					typMFG_ProductionLineCycleLine.ID = CType(.Item("ID"), Int32)
					typMFG_ProductionLineCycleLine.ProductLineCycleID = CType(.Item("ProductLineCycleID"), Int32)
					typMFG_ProductionLineCycleLine.ProductionLineID = CType(.Item("ProductionLineID"), Int32)
					typMFG_ProductionLineCycleLine.ProductGroupID = CType(.Item("ProductGroupID"), Int32)
					If Not IsDBNull(.Item("Qty")) Then typMFG_ProductionLineCycleLine.Qty = CType(.Item("Qty"), Int32)
					typMFG_ProductionLineCycleLine.Position = CType(.Item("Position"), Int32)
				End With
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typMFG_ProductionLineCycleLine
	End Function


	Public Shared Function UpdateMFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, typConnection As clsConnectionVars) As Boolean
		' Starts as False so any exit before a successful commit returns False.
		UpdateMFG_ProductionLineCycleLines = False
		Try
			typConnection.dbcConnector.BeginTransaction()
			Dim sSQLCmd As String = GetSQL_Update_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines, typConnection)
			UpdateMFG_ProductionLineCycleLines = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
			If UpdateMFG_ProductionLineCycleLines = True Then
				' The commit result replaces the execution result, so a failed commit also reaches
				' the rollback below.
				UpdateMFG_ProductionLineCycleLines = typConnection.dbcConnector.CommitTransaction
			End If
			' Covers both a failed execution and a failed commit; the connector's stored exception
			' is what gets reported.
			If UpdateMFG_ProductionLineCycleLines = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	Public Shared Function InsertMFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, typConnection As clsConnectionVars) As Boolean
		' Follows the same begin, execute, commit or rollback order as the update, returning False
		' unless the commit succeeds.
		InsertMFG_ProductionLineCycleLines = False
		Try
			typConnection.dbcConnector.BeginTransaction()
			Dim sSQLCmd As String = GetSQL_Insert_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines, typConnection)
			InsertMFG_ProductionLineCycleLines = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
			If InsertMFG_ProductionLineCycleLines = True Then
				InsertMFG_ProductionLineCycleLines = typConnection.dbcConnector.CommitTransaction
			End If
			If InsertMFG_ProductionLineCycleLines = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' After reporting, the connector's stored error is cleared so a later failure
				' check does not report it again.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function
	''' <summary>
	''' ID is left out of the column list, so its value comes from the table's own definition.
	''' Values are joined in the same order as the columns. With ProductLineCycleID 5,
	''' ProductionLineID 2, ProductGroupID 7, Qty 10 and Position 1 the text ends in VALUES ( 5, 2,
	''' 7, 10, 1 ).
	''' </summary>
	Public Shared Function GetSQL_Insert_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, typConnection As clsConnectionVars) As String
		GetSQL_Insert_MFG_ProductionLineCycleLines = ""
		Try
			With typMFG_ProductionLineCycleLines
				GetSQL_Insert_MFG_ProductionLineCycleLines = " INSERT INTO [MFG_ProductionLineCycleLines] "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= " ( "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= "  [ProductLineCycleID] "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", [ProductionLineID] "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", [ProductGroupID] "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", [Qty] "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", [Position] "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= " ) "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= " VALUES "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= " ( "
				GetSQL_Insert_MFG_ProductionLineCycleLines &= "  " & .ProductLineCycleID
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", " & .ProductionLineID
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", " & .ProductGroupID
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", " & .Qty
				GetSQL_Insert_MFG_ProductionLineCycleLines &= ", " & .Position
				GetSQL_Insert_MFG_ProductionLineCycleLines &= " ) "
			End With
		Catch ex As Exception
			' On failure the result is an EXEC LogCriticalError statement carrying this method's
			' name instead of an empty string, so whatever executes the returned text still runs a
			' statement.
			GetSQL_Insert_MFG_ProductionLineCycleLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Every column except ID is written, and ID is the only key. For ID 42 the statement ends in
	''' WHERE [ID] = 42, so exactly that row is targeted.
	''' </summary>
	Public Shared Function GetSQL_Update_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, typConnection As clsConnectionVars) As String
		GetSQL_Update_MFG_ProductionLineCycleLines = ""
		Try
			With typMFG_ProductionLineCycleLines
				GetSQL_Update_MFG_ProductionLineCycleLines = " UPDATE [MFG_ProductionLineCycleLines] "
				GetSQL_Update_MFG_ProductionLineCycleLines &= " SET "
				GetSQL_Update_MFG_ProductionLineCycleLines &= "  [ProductLineCycleID] = " & .ProductLineCycleID
				GetSQL_Update_MFG_ProductionLineCycleLines &= ", [ProductGroupID] = " & .ProductGroupID
				GetSQL_Update_MFG_ProductionLineCycleLines &= ", [ProductionLineID] = " & .ProductionLineID
				GetSQL_Update_MFG_ProductionLineCycleLines &= ", [Qty] = " & .Qty
				GetSQL_Update_MFG_ProductionLineCycleLines &= ", [Position] = " & .Position
				GetSQL_Update_MFG_ProductionLineCycleLines &= " WHERE "
				GetSQL_Update_MFG_ProductionLineCycleLines &= " [ID] "
				GetSQL_Update_MFG_ProductionLineCycleLines &= " = "
				GetSQL_Update_MFG_ProductionLineCycleLines &= typMFG_ProductionLineCycleLines.ID
			End With
		Catch ex As Exception
			' Same fallback as the insert builder: a LogCriticalError call naming this method
			' replaces the half-built statement.
			GetSQL_Update_MFG_ProductionLineCycleLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Only the ID of the passed object is used; its other fields have no effect. This method only
	''' builds the text, so the caller must execute it.
	''' </summary>
	Public Shared Function GetSQL_Delete_MFG_ProductionLineCycleLines(ByVal typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, typConnection As clsConnectionVars) As String
		GetSQL_Delete_MFG_ProductionLineCycleLines = ""
		Try

			' The row is matched solely by [ID], so an object whose ID was never filled from the
			' database matches whatever row has that unset value.
			GetSQL_Delete_MFG_ProductionLineCycleLines = " DELETE [MFG_ProductionLineCycleLines] "
			GetSQL_Delete_MFG_ProductionLineCycleLines &= " WHERE "
			GetSQL_Delete_MFG_ProductionLineCycleLines &= " [ID] = " & typMFG_ProductionLineCycleLines.ID

		Catch ex As Exception
			GetSQL_Delete_MFG_ProductionLineCycleLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' The column names selected here must match the names the Populate methods read, or those
	''' reads throw.
	''' </summary>
	Public Shared Function GetSQL_MFG_ProductionLineCycleLines(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		GetSQL_MFG_ProductionLineCycleLines = ""
		Try
			GetSQL_MFG_ProductionLineCycleLines = " SELECT "
			GetSQL_MFG_ProductionLineCycleLines &= "  [ID] "
			GetSQL_MFG_ProductionLineCycleLines &= ", [ProductLineCycleID] "
			GetSQL_MFG_ProductionLineCycleLines &= ", [ProductionLineID] "
			GetSQL_MFG_ProductionLineCycleLines &= ", [ProductGroupID] "
			GetSQL_MFG_ProductionLineCycleLines &= ", [Qty] "
			GetSQL_MFG_ProductionLineCycleLines &= ", [Position] "
			GetSQL_MFG_ProductionLineCycleLines &= " FROM [MFG_ProductionLineCycleLines] "
			' sCondition is appended verbatim after the FROM clause, which already ends in a
			' space, so it can be a WHERE or ORDER BY clause. An empty condition selects every
			' row.
			GetSQL_MFG_ProductionLineCycleLines &= sCondition
		Catch ex As Exception
			GetSQL_MFG_ProductionLineCycleLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Returns only the first mapped row, so which row comes first depends on any ORDER BY in
	''' sSearchClause. No match gives a new blank object. An exception leaves the function result
	''' unassigned, so Nothing is returned.
	''' </summary>
	Public Shared Function GetMFG_ProductionLineCycleLines(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycleLine
		Dim typMFG_ProductionLineCycleLineList As New List(Of cls_MFG_ProductionLineCycleLine)
		Try
			Dim sSQLCmd As String = GetSQL_MFG_ProductionLineCycleLines(typConnection, sSearchClause)
			typMFG_ProductionLineCycleLineList = Populate_MFG_ProductionLineCycleLinesList(typConnection.dbcConnector.GetDataSet(sSQLCmd), typConnection)
			If typMFG_ProductionLineCycleLineList.Count > 0 Then
				GetMFG_ProductionLineCycleLines = CType(typMFG_ProductionLineCycleLineList(0), cls_MFG_ProductionLineCycleLine)
			Else
				GetMFG_ProductionLineCycleLines = New cls_MFG_ProductionLineCycleLine
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Runs the same SELECT and mapping as the single-row lookup but returns every row. The list is
	''' empty when nothing matches or when an error was reported.
	''' </summary>
	Public Shared Function GetMFG_ProductionLineCycleLinesList(ByVal sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionLineCycleLine)
		Dim typMFG_ProductionLineCycleLineList As New List(Of cls_MFG_ProductionLineCycleLine)
		Try
			Dim sSQLCmd As String = GetSQL_MFG_ProductionLineCycleLines(typConnection, sSearchClause)
			typMFG_ProductionLineCycleLineList = Populate_MFG_ProductionLineCycleLinesList(typConnection.dbcConnector.GetDataSet(sSQLCmd), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typMFG_ProductionLineCycleLineList
	End Function

End Class
