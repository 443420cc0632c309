Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Data access for the link table between CRM categories and function groups. Every method
''' reports failures to the central handler and returns a value instead of throwing.
''' </summary>
Public Class clsCRM_Category_FunctionGroup


#Region "CRUD Functions"

	''---------------------------------------------------------------------------
	' Fill the typStructure with a Dataset
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns a typStructure with the values of a dataset row
	'''</summary>
	'''<param name="dtsDataset"> Dataset to use </param>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>Structure filled with values</returns>
	Public Shared Function Populate_CRM_Category_FunctionGroup(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_CRM_Category_FunctionGroup
		' Created before the Try so that the caller gets an object with default values, never
		' Nothing, when the dataset is empty or reading it fails.
		Dim typCRM_Category_FunctionGroup As New cls_CRM_Category_FunctionGroup
		Try
			' Check if the dataset is empty
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

				' An empty result leaves every field at its default, so the caller cannot tell
				' "not found" from a record of defaults.
				Case TrueFalseErrorType.True
					' skip

				Case TrueFalseErrorType.False
					' Only the first table is read. An lRow past the last row throws, and that
					' is handled by the Catch below.
					With dtsDataset.Tables(0).Rows(lRow)
						' The fields are filled in order. If a later column is DBNull or fails
						' to convert, the exception is caught below, and the object keeps the
						' fields already set.
						typCRM_Category_FunctionGroup.ID = .Item("ID")
						typCRM_Category_FunctionGroup.CRM_CategoryID = .Item("CRM_CategoryID")
						typCRM_Category_FunctionGroup.FunctionGroupID = .Item("FunctionGroupID")
					End With
			End Select

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typCRM_Category_FunctionGroup
	End Function

	''---------------------------------------------------------------------------
	''''<summary>
	'''''  Update the record of the DB
	'''''</summary>
	'''''<remarks>
	'''''</remarks>
	'''''<param name="typCRM_Category_FunctionGroup"> Structure with the values to update </param>
	'''''<param name="typConnection"> Connection to DB</param>
	'''''<returns>Boolean True if successful</returns>
	Public Shared Function UpdateCRM_Category_FunctionGroup(typCRM_Category_FunctionGroup As cls_CRM_Category_FunctionGroup, typConnection As clsConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Update_CRM_Category_FunctionGroup(typCRM_Category_FunctionGroup, typConnection)
			' ExecSQL reports failure through its return value. The exception details are then
			' fetched from the connector rather than caught here.
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)

			' Check if the execution was successful
			If Not bResult Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		' False both when execution reports failure and when an exception is caught. True only
		' when ExecSQL succeeded.
		Return bResult
	End Function

	''---------------------------------------------------------------------------
	''''<summary>
	'''''  Insert the record into the DB
	'''''</summary>
	'''''<remarks>
	'''''</remarks>
	'''''<param name="typCRM_Category_FunctionGroup"> Structure with the values to insert </param>
	'''''<param name="typConnection"> Connection to DB</param>
	'''''<returns>Boolean True if successful</returns>
	Public Shared Function InsertCRM_Category_FunctionGroup(typCRM_Category_FunctionGroup As cls_CRM_Category_FunctionGroup, typConnection As clsConnectionVars) As Boolean
		Dim bResult As Boolean = False
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_CRM_Category_FunctionGroup(typCRM_Category_FunctionGroup, typConnection)
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)

			' Check if the execution was successful
			If Not bResult Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		' Same result rules as the update: False on a failed execution or on a caught
		' exception.
		Return bResult
	End Function

	''---------------------------------------------------------------------------
	''''<summary>
	'''''  Returns the SQL to insert the record in the DB
	'''''</summary>
	'''''<remarks>
	'''''</remarks>
	'''''<param name="typCRM_Category_FunctionGroup"> Structure with the values to insert </param>
	'''''<param name="typConnection"> Connection to DB</param>
	'''''<returns>String including SQL Code</returns>
	Public Shared Function GetSQL_Insert_CRM_Category_FunctionGroup(typCRM_Category_FunctionGroup As cls_CRM_Category_FunctionGroup, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			' Build the SQL String
			With typCRM_Category_FunctionGroup
				' ID is not in the column list, so the object's ID value is never sent on
				' insert.
				sSQL = " INSERT INTO [CRM_Category_FunctionGroup] "
				sSQL += " ( "
				sSQL += "  [CRM_CategoryID] "
				sSQL += ", [FunctionGroupID] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				' Values are joined as text. CRM_CategoryID 5 and FunctionGroupID 12 give "(
				' 5, 12 )".
				sSQL += "  " & .CRM_CategoryID
				sSQL += ", " & .FunctionGroupID
				sSQL += " ) "
			End With


		Catch excError As Exception
			' On failure the caller gets this logging call instead of an empty string. A
			' caller that executes the result then records the error rather than running
			' nothing.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''---------------------------------------------------------------------------
	' Returns the SQL to updates the record of the DB
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns the SQL to updates the record of the DB
	'''</summary>
	'''<param name="typCRM_Category_FunctionGroup"> Structure with the values to update </param>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>String including SQL Code</returns>
	Public Shared Function GetSQL_Update_CRM_Category_FunctionGroup(typCRM_Category_FunctionGroup As cls_CRM_Category_FunctionGroup, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			' Build the SQL String
			With typCRM_Category_FunctionGroup
				sSQL = " UPDATE [CRM_Category_FunctionGroup] "
				sSQL += " SET "
				' Both link columns are always written, even if only one of them changed.
				sSQL += "  [CRM_CategoryID] = " & .CRM_CategoryID
				sSQL += ", [FunctionGroupID] = " & .FunctionGroupID
				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL &= .ID
			End With

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''---------------------------------------------------------------------------
	' Returns the SQL to delete the record of the DB
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns the SQL to delete the record of the DB
	'''</summary>
	'''<param name="typCRM_Category_FunctionGroup"> Structure of the record to delete </param>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>String including SQL Code</returns>
	Public Shared Function GetSQL_Delete_CRM_Category_FunctionGroup(typCRM_Category_FunctionGroup As cls_CRM_Category_FunctionGroup, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			' Removes only the single row whose ID matches the given object.
			sSQL = " DELETE [CRM_Category_FunctionGroup] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typCRM_Category_FunctionGroup.ID
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''---------------------------------------------------------------------------
	' Returns the SQL to delete the records of a category
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns the SQL to delete the records of a category
	'''</summary>
	'''<param name="lCRM_CategoryID"> ID of the category whose records are deleted </param>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>String including SQL Code</returns>
	Public Shared Function GetSQL_Delete_CRM_Category_FunctionGroup(lCRM_CategoryID As Long, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			' Removes every function-group link of the category, for example before its links
			' are written again.
			sSQL = " DELETE [CRM_Category_FunctionGroup] "
			sSQL += " WHERE "
			sSQL += " [CRM_CategoryID] = " & lCRM_CategoryID
		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	''---------------------------------------------------------------------------
	' Returns the SQL of the Base Select Command
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns the base of the select script
	'''</summary>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>String including SQL Code</returns>
	Public Shared Function GetSQL_CRM_Category_FunctionGroup(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [CRM_CategoryID] "
			sSQL += ", [FunctionGroupID] "
			sSQL += " FROM [CRM_Category_FunctionGroup] "
			' The condition is appended straight after the table name with no separator. It
			' must start with a space and its own keyword, for example " WHERE
			' [CRM_CategoryID] = 3". An empty condition selects every row.
			sSQL += sCondition

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''---------------------------------------------------------------------------
	' Returns the object
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns an instance the structure 
	'''</summary>
	'''<param name="lCRM_Category_FunctionGroupID"> ID of the structure to return</param>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>Structure</returns>
	Public Shared Function GetCRM_Category_FunctionGroup(lCRM_Category_FunctionGroupID As Long, typConnection As clsConnectionVars) As cls_CRM_Category_FunctionGroup
		' Created up front so that a failure in the search overload still leaves a default
		' object to return.
		Dim typCRM_Category_FunctionGroup As New cls_CRM_Category_FunctionGroup

		Try
			' An ID of 7 gives the clause " WHERE [ID] = 7". If no row matches, a default
			' object is returned.
			typCRM_Category_FunctionGroup = GetCRM_Category_FunctionGroup(" WHERE [ID] = " & lCRM_Category_FunctionGroupID, typConnection)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typCRM_Category_FunctionGroup
	End Function

	''---------------------------------------------------------------------------
	' Returns the object
	''---------------------------------------------------------------------------
	'''<summary>
	'''  Returns an instance the structure 
	'''</summary>
	'''<param name="sSearchClause"> Searchclause for the data </param>
	'''<param name="typConnection"> Connection to DB</param>
	'''<returns>Structure</returns>
	Public Shared Function GetCRM_Category_FunctionGroup(sSearchClause As String, typConnection As clsConnectionVars) As cls_CRM_Category_FunctionGroup
		Dim typCRM_Category_FunctionGroup As New cls_CRM_Category_FunctionGroup

		Try
			Dim sSQLSelect As String = ""
			Dim dtsDataset As DataSet

			' Get SQL String
			sSQLSelect = GetSQL_CRM_Category_FunctionGroup(typConnection, sSearchClause)

			' Execute the command
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLSelect)

			' Populate is called without lRow, so only the first row is used when the clause
			' matches several. A caller who needs a specific row has to put an ORDER BY in the
			' search clause.
			typCRM_Category_FunctionGroup = Populate_CRM_Category_FunctionGroup(dtsDataset, typConnection)

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typCRM_Category_FunctionGroup
	End Function
#End Region


End Class
