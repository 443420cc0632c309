' Maps rows of the FML_BatchCardPackage table, which has columns ID, BatchCardID, PackageID and
' PackageNumberID, to and from cls_FML_BatchCardPackage objects. The structure matches the
' over-completion log class: SQL text is built by concatenation, run through the dbcConnector in
' clsConnectionVars, and read back via Populate. Errors are sent to chlHandler.Err_Handler instead
' of being thrown.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsBatchCardPackage

	''' <summary>
	''' Fills a new object from row lRow of the first table, or row 0 by default. An empty result
	''' matches neither Case and yields a default object. A failure partway through still returns
	''' the object with the fields assigned so far. None of the four columns is checked for DBNull.
	''' </summary>
	Public Shared Function Populate_FML_BatchCardPackage(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardPackage
		Dim salFML_BatchCardPackage As cls_FML_BatchCardPackage = New cls_FML_BatchCardPackage
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)
						salFML_BatchCardPackage.ID = .Item("ID")
						salFML_BatchCardPackage.BatchCardID = .Item("BatchCardID")
						salFML_BatchCardPackage.PackageID = .Item("PackageID")
						salFML_BatchCardPackage.PackageNumberID = .Item("PackageNumberID")
					End With
				' Reports the connector's own stored exception, then returns the default object.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return salFML_BatchCardPackage
	End Function

	''' <summary>
	''' Starts as False and becomes ExecSQL's result, with a False result reported through the
	''' connector's last error. The row is matched by the object's ID.
	''' </summary>
	Public Shared Function UpdateFML_BatchCardPackage(typFML_BatchCardPackage As cls_FML_BatchCardPackage, typConnection As clsConnectionVars) As Boolean
		UpdateFML_BatchCardPackage = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_FML_BatchCardPackage(typFML_BatchCardPackage, typConnection)

			' A failed SQL build yields the LogCriticalError fallback text, and executing that can
			' still return True.
			UpdateFML_BatchCardPackage = typConnection.dbcConnector.ExecSQL(sSQL)
			If (UpdateFML_BatchCardPackage = False) Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Same flow as Update. The ID column is not sent, so the insert relies on the database to
	''' supply it.
	''' </summary>
	Public Shared Function InsertFML_BatchCardPackage(typFML_BatchCardPackage As cls_FML_BatchCardPackage, typConnection As clsConnectionVars) As Boolean
		InsertFML_BatchCardPackage = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_FML_BatchCardPackage(typFML_BatchCardPackage, typConnection)

			InsertFML_BatchCardPackage = typConnection.dbcConnector.ExecSQL(sSQL)
			If (InsertFML_BatchCardPackage = False) Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' All three values are numeric and are concatenated without quoting. The column list and
	''' VALUES list must stay in the same order.
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_BatchCardPackage(typFML_BatchCardPackage As cls_FML_BatchCardPackage, typConnection As clsConnectionVars) As String
		GetSQL_Insert_FML_BatchCardPackage = ""
		Try
			With typFML_BatchCardPackage
				GetSQL_Insert_FML_BatchCardPackage = " INSERT INTO [FML_BatchCardPackage] "
				GetSQL_Insert_FML_BatchCardPackage &= " ( "
				GetSQL_Insert_FML_BatchCardPackage &= "  [BatchCardID] "
				GetSQL_Insert_FML_BatchCardPackage &= ", [PackageID] "
				GetSQL_Insert_FML_BatchCardPackage &= ", [PackageNumberID] "
				GetSQL_Insert_FML_BatchCardPackage &= " ) "
				GetSQL_Insert_FML_BatchCardPackage &= " VALUES "
				GetSQL_Insert_FML_BatchCardPackage &= " ( "
				GetSQL_Insert_FML_BatchCardPackage &= "  " & .BatchCardID
				GetSQL_Insert_FML_BatchCardPackage &= ", " & .PackageID
				GetSQL_Insert_FML_BatchCardPackage &= ", " & .PackageNumberID
				GetSQL_Insert_FML_BatchCardPackage &= " ) "
			End With
		Catch ex As Exception
			' The fallback is executable SQL that calls LogCriticalError with this method's name,
			' replacing the intended statement.
			GetSQL_Insert_FML_BatchCardPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Rewrites all three data columns for the row whose ID matches the object. For ID 42 the
	''' statement ends " WHERE  [ID]  = 42".
	''' </summary>
	Public Shared Function GetSQL_Update_FML_BatchCardPackage(typFML_BatchCardPackage As cls_FML_BatchCardPackage, typConnection As clsConnectionVars) As String
		GetSQL_Update_FML_BatchCardPackage = ""
		Try
			With typFML_BatchCardPackage
				GetSQL_Update_FML_BatchCardPackage = " UPDATE [FML_BatchCardPackage] "
				GetSQL_Update_FML_BatchCardPackage &= " SET "
				GetSQL_Update_FML_BatchCardPackage &= "  [BatchCardID] = " & .BatchCardID
				GetSQL_Update_FML_BatchCardPackage &= ", [PackageID] = " & .PackageID
				GetSQL_Update_FML_BatchCardPackage &= ", [PackageNumberID] = " & .PackageNumberID
				GetSQL_Update_FML_BatchCardPackage &= " WHERE "
				GetSQL_Update_FML_BatchCardPackage &= " [ID] "
				GetSQL_Update_FML_BatchCardPackage &= " = "
				GetSQL_Update_FML_BatchCardPackage &= .ID
			End With
		Catch ex As Exception
			GetSQL_Update_FML_BatchCardPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Only the ID is used. ID 7 gives " DELETE [FML_BatchCardPackage]  WHERE  [ID] = 7". Callers
	''' execute the text themselves.
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_BatchCardPackage(typFML_BatchCardPackage As cls_FML_BatchCardPackage, typConnection As clsConnectionVars) As String
		GetSQL_Delete_FML_BatchCardPackage = ""
		Try
			GetSQL_Delete_FML_BatchCardPackage = " DELETE [FML_BatchCardPackage] "
			GetSQL_Delete_FML_BatchCardPackage &= " WHERE "
			GetSQL_Delete_FML_BatchCardPackage &= " [ID] = " & typFML_BatchCardPackage.ID

		Catch ex As Exception
			GetSQL_Delete_FML_BatchCardPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' sCondition is appended verbatim, so it must be a complete clause such as "WHERE ...". An
	''' empty condition selects every row. The selected columns must match what Populate reads.
	''' </summary>
	Public Shared Function GetSQL_FML_BatchCardPackage(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		GetSQL_FML_BatchCardPackage = ""
		Try
			GetSQL_FML_BatchCardPackage = " SELECT "
			GetSQL_FML_BatchCardPackage &= "  [ID] "
			GetSQL_FML_BatchCardPackage &= ", [BatchCardID] "
			GetSQL_FML_BatchCardPackage &= ", [PackageID] "
			GetSQL_FML_BatchCardPackage &= ", [PackageNumberID] "
			GetSQL_FML_BatchCardPackage &= " FROM [FML_BatchCardPackage] "
			GetSQL_FML_BatchCardPackage &= sCondition

		Catch ex As Exception
			GetSQL_FML_BatchCardPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Wraps the ID as " WHERE [ID] = n" and passes the String argument to the search-clause
	''' overload. A missing ID returns a default object, not Nothing.
	''' </summary>
	Public Shared Function GetFML_BatchCardPackage(ByVal lFML_BatchCardPackageID As Long, typConnection As clsConnectionVars) As cls_FML_BatchCardPackage
		GetFML_BatchCardPackage = New cls_FML_BatchCardPackage
		Try
			GetFML_BatchCardPackage = GetFML_BatchCardPackage(" WHERE [ID] = " & lFML_BatchCardPackageID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Populate reads only the first row, and the query has no ORDER BY. A clause matching several
	''' rows therefore returns whichever row the server lists first.
	''' </summary>
	Public Shared Function GetFML_BatchCardPackage(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_BatchCardPackage
		GetFML_BatchCardPackage = New cls_FML_BatchCardPackage
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FML_BatchCardPackage(typConnection, sSearchClause)
			GetFML_BatchCardPackage = Populate_FML_BatchCardPackage(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

End Class
