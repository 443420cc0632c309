' Reads and writes rows of the SalesOrderBulkSlipDelivRun table, which links a sales order bulk
' slip to delivery runs. The GetSQL_ functions build INSERT, UPDATE, DELETE and SELECT text by
' concatenating values. The Insert, Update, Get and Save functions pass that text to the connector
' in typConnection and map result rows back through Populate_SalesOrderBulkSlipDelivRun. Failures
' are routed to typConnection.chlHandler.Err_Handler instead of being thrown, so callers see a
' default object, an empty list or False. SaveDeliveryRuns replaces a slip's whole set of runs by
' deleting them by slip ID and then inserting each run.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsSalesOrderBulkSlipDelivRun
	''' <summary>
	''' Copies one row of the first table into a new object, and lRow picks which row, so a caller
	''' reading many rows passes each index in turn. Data is read only when DatasetIsEmpty returns
	''' 0. The error result is reported, and any other result returns the object with its default
	''' values.
	''' </summary>
	Public Shared Function Populate_SalesOrderBulkSlipDelivRun(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderBulkSlipDelivRun
		Dim typResults As New cls_SalesOrderBulkSlipDelivRun
		Dim drDataRow As DataRow

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case 0
					drDataRow = dtsDataset.Tables(0).Rows(lRow)
					' If a column value cannot be assigned to its property, the exception is
					' reported and the object is returned with only the fields set so far.
					typResults.ID = drDataRow("ID")
							typResults.SalesOrderBulkSlipID = drDataRow("SalesOrderBulkSlipID")
							typResults.DeliveryRunID = drDataRow("DeliveryRunID")
					drDataRow = Nothing
				Case TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typResults
	End Function

	''' <summary>
	''' Updates the row whose [ID] matches the object's ID, and the ID itself is never changed. When
	''' ExecSQL returns False, the connector's last error is reported and False is returned.
	''' </summary>
	Public Shared Function UpdateSalesOrderBulkSlipDelivRun(ByVal typSalesOrderBulkSlipDelivRun As cls_SalesOrderBulkSlipDelivRun, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bResults As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_SalesOrderBulkSlipDelivRun(typSalesOrderBulkSlipDelivRun, typConnection)
			bResults = typConnection.dbcConnector.ExecSQL(sSQL)

			If Not bResults Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResults
	End Function

	Public Shared Function InsertSalesOrderBulkSlipDelivRun(ByVal typSalesOrderBulkSlipDelivRun As cls_SalesOrderBulkSlipDelivRun, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bResults As Boolean = False
		Try
			Dim sSQL As String = ""
			' ID is left out of the column list, so the database supplies it, and the object's ID
			' is not set after the insert.
			sSQL = GetSQL_Insert_SalesOrderBulkSlipDelivRun(typSalesOrderBulkSlipDelivRun, typConnection)
			bResults = typConnection.dbcConnector.ExecSQL(sSQL)

			If Not bResults Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResults
	End Function

	''' <summary>
	''' For slip 42 and run 7 this produces INSERT INTO [SalesOrderBulkSlipDelivRun] (
	''' [SalesOrderBulkSlipID], [DeliveryRunID] ) VALUES ( 42, 7 ), with the values appended
	''' unquoted as numbers.
	''' </summary>
	Public Shared Function GetSQL_Insert_SalesOrderBulkSlipDelivRun(ByVal typSalesOrderBulkSlipDelivRun As cls_SalesOrderBulkSlipDelivRun, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typSalesOrderBulkSlipDelivRun
							sSQL = " INSERT INTO [SalesOrderBulkSlipDelivRun] "
				sSQL &= " ( "
							sSQL &= "  [SalesOrderBulkSlipID] "
							sSQL &= ", [DeliveryRunID] "
					sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
							sSQL &= "  " & .SalesOrderBulkSlipID
							sSQL &= ", " & .DeliveryRunID
					sSQL &= " ) "
			End With
		Catch ex As Exception
			' On failure the text becomes a call to LogCriticalError naming this function, so a
			' caller that executes the result runs that call instead of a half-built statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	Public Shared Function GetSQL_Update_SalesOrderBulkSlipDelivRun(ByVal typSalesOrderBulkSlipDelivRun As cls_SalesOrderBulkSlipDelivRun, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typSalesOrderBulkSlipDelivRun
							sSQL = " UPDATE [SalesOrderBulkSlipDelivRun] "
				sSQL &= " SET "

							sSQL &= "  [SalesOrderBulkSlipID] = " & .SalesOrderBulkSlipID
							sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
					sSQL &= " WHERE "
					sSQL &= " [ID] "
					sSQL &= " = "
					' For ID 5 the statement ends WHERE [ID] = 5, so only rows with that key are
					' changed.
					sSQL &= .ID

			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Matches on SalesOrderBulkSlipID, not ID, so it removes every run linked to the slip, and
	''' SaveDeliveryRuns relies on this to clear the old set.
	''' </summary>
	Public Shared Function GetSQL_Delete_SalesOrderBulkSlipDelivRun(ByVal lBulkSlipID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [SalesOrderBulkSlipDelivRun] "
					sSQL &= " WHERE "
			sSQL &= " [SalesOrderBulkSlipID] = " & lBulkSlipID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended as-is after the FROM clause, so it must carry its own WHERE or ORDER
	''' BY keyword, and the empty default selects every row.
	''' </summary>
	Public Shared Function GetSQL_SalesOrderBulkSlipDelivRun(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "

					sSQL &= "  [ID] "
							sSQL &= ", [SalesOrderBulkSlipID] "
							sSQL &= ", [DeliveryRunID] "
					sSQL &= " FROM [SalesOrderBulkSlipDelivRun] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	Public Shared Function GetSalesOrderBulkSlipDelivRun(ByVal lSalesOrderBulkSlipDelivRunID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderBulkSlipDelivRun
		Dim typReturn As New cls_SalesOrderBulkSlipDelivRun

		Try
			' Builds the WHERE clause from the ID and delegates to the string overload.
			typReturn = GetSalesOrderBulkSlipDelivRun(" WHERE [ID] = " & lSalesOrderBulkSlipDelivRunID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typReturn
	End Function

	Public Shared Function GetSalesOrderBulkSlipDelivRun(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderBulkSlipDelivRun
		Dim typResults As New cls_SalesOrderBulkSlipDelivRun
		Dim sSQL As String = ""

		Try
			sSQL = GetSQL_SalesOrderBulkSlipDelivRun(typConnection, sSearchClause)
			' Populate is called with its default row 0, so when the clause matches several rows
			' only the first is used. When none match, the result is a new object with default
			' values.
			typResults = Populate_SalesOrderBulkSlipDelivRun(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typResults
	End Function

	''' <summary>
	''' Returns one object per row for the slip, in the order the query returns them. An empty or
	''' failed query gives an empty list, never Nothing.
	''' </summary>
	Public Shared Function GetSalesBulkSlipDeliveryRuns(ByVal lBulkPickSlipID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesOrderBulkSlipDelivRun)
		Dim typResult As New List(Of cls_SalesOrderBulkSlipDelivRun)
		Dim sSQL As String = ""

		Try
			sSQL = GetSQL_SalesOrderBulkSlipDelivRun(typConnection, "WHERE SalesOrderBulkSlipID = " & lBulkPickSlipID)

			Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)

				Case 0
					For iLoop As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
						' Populate repeats the DatasetIsEmpty check for each row index before
						' reading it.
						Dim typSalesBulkSlipDeliveryRun As cls_SalesOrderBulkSlipDelivRun = Populate_SalesOrderBulkSlipDelivRun(dtsResults, typConnection, iLoop)
						typResult.Add(typSalesBulkSlipDeliveryRun)
					Next iLoop

				Case TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typResult
	End Function


	''' <summary>
	''' Replaces the stored runs of a slip with typSalesBulkSlip.DeliveryRuns. For slip 42 with
	''' three runs it executes one DELETE ... WHERE [SalesOrderBulkSlipID] = 42 and then three
	''' INSERTs. Results are reported only through the handler, since there is no return value.
	''' </summary>
	Public Shared Sub SaveDeliveryRuns(ByVal typSalesBulkSlip As cls_SalesOrderBulkSlip, ByVal typConnection As clsConnectionVars)
		Dim sSQL As String

		Try
			sSQL = ""

			sSQL = GetSQL_Delete_SalesOrderBulkSlipDelivRun(typSalesBulkSlip.ID, typConnection)

			' Nothing is inserted when the delete fails.
			If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Exit Sub
			End If

			Dim iDeliveryRunCount As Integer = typSalesBulkSlip.DeliveryRuns.Count

			For Each deliveryRun As cls_SalesOrderBulkSlipDelivRun In typSalesBulkSlip.DeliveryRuns
				' Stamps each run with the slip's ID before building its INSERT. The caller's
				' objects are changed in place, and a run carrying another slip ID is stored under
				' this one.
				deliveryRun.SalesOrderBulkSlipID = typSalesBulkSlip.ID
				sSQL = GetSQL_Insert_SalesOrderBulkSlipDelivRun(deliveryRun, typConnection)
				' Inserting stops at the first failure. Runs inserted before it stay, and the
				' failure is reported.
				If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
					Exit For
				End If
			Next deliveryRun

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Adds the slip's runs without deleting any first, so rows already stored for the slip remain
	''' alongside the new ones.
	''' </summary>
	Public Shared Function InsertDeliveryRuns(ByVal typSalesBulkSlip As cls_SalesOrderBulkSlip, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String
		Dim bResults As Boolean

		Try
			sSQL = ""
			' An empty list counts as success. Otherwise the result is that of the last insert
			' attempted, which is True only when every insert succeeded, because the loop stops at
			' the first False.
			If typSalesBulkSlip.DeliveryRuns.Count = 0 Then bResults = True

			For Each deliveryRun As cls_SalesOrderBulkSlipDelivRun In typSalesBulkSlip.DeliveryRuns
				deliveryRun.SalesOrderBulkSlipID = typSalesBulkSlip.ID
				sSQL = GetSQL_Insert_SalesOrderBulkSlipDelivRun(deliveryRun, typConnection)
				bResults = typConnection.dbcConnector.ExecTransaction(sSQL)
				If Not bResults Then Exit For
			Next deliveryRun


			Return bResults
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		' Reached only after an exception, so any thrown error yields False.
		Return False
	End Function
End Class
