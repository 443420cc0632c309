' Reads, writes and looks up rows of the POSTerminalGroupMachine table, mapping each row to a
' cls_POSTerminalGroupMachine whose Till is loaded through clsTill.GetTill. Lookups build a SELECT
' with GetSQL_POSTerminalGroupMachine plus a caller-supplied clause, run it through the
' connection's dbcConnector and hand the DataSet to the Populate methods. Insert, update and
' delete each open a transaction, run SQL from the matching GetSQL builder, commit when execution
' succeeds and roll back otherwise. Exceptions are caught and passed to chlHandler.Err_Handler,
' after which each method returns its default: a new object, an empty list, an empty string or
' False.
Imports CentralHandlerLibrary
Imports DBConnector
Imports AdvancedTextBox
Imports ICS_Enums


''' <summary>
''' Every method is Shared except GetDetails, which is an instance method because the iGetdetails
''' interface requires it.
''' </summary>
Public Class clsPOSTerminalGroupMachine
	Implements iGetdetails
#Region "Populate methods"
	''' <summary>
	''' populates a POSTerminalGroupMachine object
	''' </summary>
	''' <param name="dtsDataset">A dataset created using a GetSQL_POSTerminalGroupMachine method</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Populate_POSTerminalGroupMachine(ByVal dtsDataset As System.Data.DataSet, typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSTerminalGroupMachine
		' This object is returned as-is when the dataset is empty or reports an error, and partly
		' filled if a field conversion throws, so callers cannot tell "not found" from "failed" by
		' the return value alone.
		Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
		Try
			'****populate
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				' DatasetIsEmpty returns a three-way result, and on Error the connector's stored
				' exception is the one reported.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					' iRow picks the row to map; an index past the last row throws and is reported
					' by the Catch below.
					With dtsDataset.Tables(0).Rows(iRow)
						typPOSTerminalGroupMachine.ID = CLng(.Item("ID"))
						' The POSTerminalGroupID column is held in the POSScreenGroupID property,
						' and the insert and update builders write that property back to the same
						' column.
						typPOSTerminalGroupMachine.POSScreenGroupID = CLng(.Item("POSTerminalGroupID"))
						typPOSTerminalGroupMachine.MachineName = CStr(.Item("MachineName"))
						typPOSTerminalGroupMachine.FriendlyName = CStr(.Item("FriendlyName"))
						' Active is read and written as an integer, not a Boolean.
						typPOSTerminalGroupMachine.Active = CInt(.Item("Active"))
						' The raw TillID value is passed to GetTill, which runs its own lookup on
						' the same connection.
						typPOSTerminalGroupMachine.Till = clsTill.GetTill(.Item("TillID"), typConnection)
					End With

				' No rows: the default object is returned unchanged.
				Case TrueFalseErrorType.True
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return (typPOSTerminalGroupMachine)
	End Function
	''' <summary>
	''' populates a list of POSTerminalGroupMachine object
	''' </summary>
	''' <param name="dtsDataset">A dataset created using a GetSQL_POSTerminalGroupMachine method</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Populate_POSTerminalGroupMachines(ByVal dtsDataset As System.Data.DataSet, typConnection As clsConnectionVars) As System.Collections.Generic.List(Of cls_POSTerminalGroupMachine)
		' Stays empty on an empty or failed query; if a row throws mid-loop, the rows already
		' added are still returned.
		Dim iPOSTerminalGroupMachines As New System.Collections.Generic.List(Of cls_POSTerminalGroupMachine)
		Dim eResult As TrueFalseErrorType
		Try
			'****populate
			eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			Select Case eResult
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					' The column mapping repeats the single-row version, so a column change must
					' be made in both places.
					For Each dtpRow As System.Data.DataRow In dtsDataset.Tables(0).Rows
						With dtpRow
							Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine

							typPOSTerminalGroupMachine.ID = CLng(.Item("ID"))
							typPOSTerminalGroupMachine.POSScreenGroupID = CLng(.Item("POSTerminalGroupID"))
							typPOSTerminalGroupMachine.MachineName = CStr(.Item("MachineName"))
							typPOSTerminalGroupMachine.FriendlyName = CStr(.Item("FriendlyName"))
							typPOSTerminalGroupMachine.Active = CInt(.Item("Active"))
							' One GetTill call per row, so a result of N machines triggers N extra
							' till lookups.
							typPOSTerminalGroupMachine.Till = clsTill.GetTill(.Item("TillID"), typConnection)

							iPOSTerminalGroupMachines.Add(typPOSTerminalGroupMachine)
						End With
					Next dtpRow
				Case TrueFalseErrorType.True
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return iPOSTerminalGroupMachines
	End Function
#End Region

#Region "Update method"
	''' <summary>
	''' updates a POSTerminalGroupMachine
	''' </summary>
	''' <param name="typPOSTerminalGroupMachine">POSTerminalGroupMachine struct to be updated</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function UpdatePOSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, typConnection As clsConnectionVars) As Boolean
		' Stays False unless both the execution and the commit succeed.
		Dim bolReturn As Boolean = False
		Try
			Dim sSQL As String = ""

			'****method uses transactions
			typConnection.dbcConnector.BeginTransaction()


			'****update POSTerminalGroupMachine
			sSQL = GetSQL_Update_POSTerminalGroupMachine(typPOSTerminalGroupMachine, typConnection)
			' ExecTransaction reports success as a Boolean, and that result decides whether a
			' commit is attempted.
			bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

			'****commit transaction if all is well
			If bolReturn Then
				' A failed commit also falls through to the rollback branch below.
				bolReturn = typConnection.dbcConnector.CommitTransaction()
			End If

			' Covers both a failed statement and a failed commit.
			If Not bolReturn Then
				'error, stop everything and rollback
				typConnection.dbcConnector.RollbackTransaction()

				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			'error, stop everything and rollback
			typConnection.dbcConnector.RollbackTransaction()

			' An exception anywhere after BeginTransaction is rolled back here before it is
			' reported.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return bolReturn
	End Function
#End Region

#Region "Insert method"
	''' <summary>
	''' inserts a POSTerminalGroupMachine
	''' </summary>
	''' <param name="typPOSTerminalGroupMachine">POSTerminalGroupMachine struct to be inserted</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function InsertPOSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, typConnection As clsConnectionVars) As Boolean
		Dim bolReturn As Boolean = False
		Try
			Dim sSQL As String = ""

			'****method uses transactions
			typConnection.dbcConnector.BeginTransaction()

			'****insert POSTerminalGroupMachine
			sSQL = GetSQL_DeleteAll_POSTerminalGroupMachine(typPOSTerminalGroupMachine.MachineName, typConnection)
			' Removes every existing row with the same machine name first, so the insert acts as a
			' replace: a machine with two rows ends up with only the new one, provided both
			' statements and the commit succeed.
			bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

			' Built even when the delete failed; the AndAlso below skips running it in that case.
			sSQL = GetSQL_Insert_POSTerminalGroupMachine(typPOSTerminalGroupMachine, typConnection)
			' the insert runs only when the delete succeeded, so the commit depends on both.
			bolReturn = bolReturn AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)

			'****commit transaction if all is well
			If bolReturn Then
				bolReturn = typConnection.dbcConnector.CommitTransaction()
			End If

			If Not bolReturn Then
				'error, stop everything and rollback
				typConnection.dbcConnector.RollbackTransaction()

				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' Resets the connector's stored exception after it has been reported.
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			'error, stop everything and rollback
			typConnection.dbcConnector.RollbackTransaction()

			' Rolling back here also undoes the delete-by-name if the insert step threw.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return bolReturn
	End Function

#End Region

#Region "Delete method"
	''' <summary>
	''' delete a POSTerminalGroupMachine
	''' </summary>
	''' <param name="typPOSTerminalGroupMachine">POSTerminalGroupMachine struct to be deleted</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function DeletePOSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, typConnection As clsConnectionVars) As Boolean
		Dim bolReturn As Boolean = False
		Try
			Dim sSQL As String = ""

			'****method uses transactions
			typConnection.dbcConnector.BeginTransaction()

			'****delete POSTerminalGroupMachine
			sSQL = GetSQL_Delete_POSTerminalGroupMachine(typPOSTerminalGroupMachine, typConnection)
			' Removes the single row matching the object's ID; the other fields are not consulted.
			bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

			'****commit transaction if all is well
			If bolReturn Then
				bolReturn = typConnection.dbcConnector.CommitTransaction()
			End If

			If Not bolReturn Then
				'error, stop everything and rollback
				typConnection.dbcConnector.RollbackTransaction()

				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			End If
		Catch ex As Exception
			'error, stop everything and rollback
			typConnection.dbcConnector.RollbackTransaction()

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return bolReturn
	End Function


#End Region

#Region "Get SQL methods"

	''' <summary>
	''' returns the SQL for inserting a POSTerminalGroupMachine struct
	''' </summary>
	''' <param name="typPOSTerminalGroupMachine">cls_POSTerminalGroupMachine struct to be inserted</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_Insert_POSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, typConnection As clsConnectionVars) As String
		' Returns an empty string on failure, which is what ExecTransaction then receives.
		Dim sSQL As String = ""
		Try

			With typPOSTerminalGroupMachine
				' ID is not in the column list, so its value is left to the database.
				sSQL = " INSERT INTO [POSTerminalGroupMachine] "

				'****fields to insert
				sSQL += " ( "
				sSQL += "  [POSTerminalGroupID] "
				sSQL += ", [MachineName] "
				sSQL += ", [FriendlyName] "
				sSQL += ", [TillID] "
				sSQL += ", [Active] "
				sSQL += " ) "

				'****values to insert
				sSQL += " VALUES "
				sSQL += " ( "
				' Numeric fields are concatenated via CStr, while text fields go through Str2SQL
				' for quoting.
				sSQL += "  " & CStr(.POSScreenGroupID)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.MachineName)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FriendlyName)
				' A Nothing Till makes this line throw, and the method then returns an empty
				' string.
				sSQL += ", " & CStr(.Till.ID)
				sSQL += ", " & CStr(.Active)
				sSQL += " ) "
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			' An empty string is the failure signal for callers of this builder.
			sSQL = ""
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' returns the SQL for updating a POSTerminalGroupMachine
	''' </summary>
	''' <param name="typPOSTerminalGroupMachine">POSTerminalGroupMachine struct to be updated</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_Update_POSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, typConnection As clsConnectionVars) As String
		' Overwrites every column of the row with the object's current values; for ID 7 the
		' statement ends with "WHERE [ID] = 7".
		Dim sSQL As String = ""
		Try
			With typPOSTerminalGroupMachine
				sSQL = " UPDATE [POSTerminalGroupMachine] "

				'****set existing values
				sSQL += " SET "
				sSQL += "  [POSTerminalGroupID] = " & CStr(.POSScreenGroupID)
				' MachineName can be changed by an update, which the delete-before-insert step of
				' InsertPOSTerminalGroupMachine does not see.
				sSQL += ", [MachineName] = " & typConnection.dbcConnector.Str2SQL(.MachineName)
				sSQL += ", [FriendlyName] = " & typConnection.dbcConnector.Str2SQL(.FriendlyName)
				sSQL += ", [TillID] = " & CStr(.Till.ID)
				sSQL += ", [Active] = " & CStr(.Active)
				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL += CStr(.ID)
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			sSQL = ""
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' returns the SQL for deleting all POSTerminalGroupMachine records of a machine
	''' </summary>
	''' <param name="sMachineName">machine name whose records are to be deleted</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_DeleteAll_POSTerminalGroupMachine(sMachineName As String, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			' Matches by machine name, so it can remove several rows at once.
			sSQL = " DELETE [POSTerminalGroupMachine] "
			sSQL += " WHERE "
			sSQL += " MachineName = " & typConnection.dbcConnector.Str2SQL(sMachineName)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			sSQL = ""
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' returns the SQL for deleting a POSTerminalGroupMachine
	''' </summary>
	''' <param name="typPOSTerminalGroupMachine">POSTerminalGroupMachine struct to be deleted</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetSQL_Delete_POSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try

			' Keyed only on ID, unlike the delete-by-name builder above.
			sSQL = " DELETE [POSTerminalGroupMachine] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & CStr(typPOSTerminalGroupMachine.ID)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			sSQL = ""
		End Try
		Return sSQL
	End Function
	''' <summary>
	''' Builds the base SELECT used by every lookup in this class, and its column list supplies the
	''' names the Populate methods read.
	''' </summary>
	Public Shared Function GetSQL_POSTerminalGroupMachine(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
		Try

			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [POSTerminalGroupID] "
			sSQL += ", [MachineName] "
			sSQL += ", [FriendlyName] "
			sSQL += ", [TillID] "
			sSQL += ", [Active] "
			sSQL += " FROM [POSTerminalGroupMachine] "

			' Appended verbatim after FROM, so the condition must begin with a space and its
			' keyword, e.g. " WHERE [ID] = 5"; values inside it are not escaped here and must
			' already be quoted with Str2SQL.
			sSQL += sCondition
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
			sSQL = ""
		End Try
		Return sSQL
	End Function

#End Region

#Region "Get struct methods"

	''' <summary>
	''' returns a POSTerminalGroupMachine struct
	''' </summary>
	''' <param name="lPOSTerminalGroupMachineID">POSTerminalGroupMachineid to search for</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPOSTerminalGroupMachine(ByVal lPOSTerminalGroupMachineID As Long, typConnection As clsConnectionVars) As cls_POSTerminalGroupMachine
		Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
		Try
			' Calls the String overload with a WHERE clause on ID; overload resolution follows the
			' argument type, Long here versus String there.
			typPOSTerminalGroupMachine = clsPOSTerminalGroupMachine.GetPOSTerminalGroupMachine(" WHERE [ID] = " & CStr(lPOSTerminalGroupMachineID), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return typPOSTerminalGroupMachine
	End Function

	''' <summary>
	''' returns a POSTerminalGroupMachine struct
	''' </summary>
	''' <param name="sSearchClause">search cluase</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPOSTerminalGroupMachine(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_POSTerminalGroupMachine
		Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
		Try
			Dim sSQL As String = ""

			'****get sql for POSTerminalGroupMachine
			sSQL = GetSQL_POSTerminalGroupMachine(typConnection, sSearchClause)

			' Only the first row (iRow defaults to 0) is mapped, so a clause matching several rows
			' silently yields the first.
			typPOSTerminalGroupMachine = clsPOSTerminalGroupMachine.Populate_POSTerminalGroupMachine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return typPOSTerminalGroupMachine
	End Function

#End Region

#Region "Get list methods"
	''' <summary>
	''' returns a list of POSTerminalGroupMachine struct
	''' </summary>
	''' <param name="sSearchClause">search cluase</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPOSTerminalGroupMachines(ByVal sSearchClause As String, typConnection As clsConnectionVars) As System.Collections.Generic.List(Of cls_POSTerminalGroupMachine)
		Dim iPOSTerminalGroupMachines As New System.Collections.Generic.List(Of cls_POSTerminalGroupMachine)
		Try
			Dim sSQL As String = ""
			'****get sql for POSTerminalGroupMachine
			sSQL = GetSQL_POSTerminalGroupMachine(typConnection, sSearchClause)
			' An empty list means no match or a failed query, and both are reported the same way.
			iPOSTerminalGroupMachines = clsPOSTerminalGroupMachine.Populate_POSTerminalGroupMachines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		Return iPOSTerminalGroupMachines
	End Function
#End Region

#Region "IsExist methods"
	''' <summary>
	''' returns a whether a machine exists
	''' </summary>
	''' <param name="sMachineName">machine name to look for</param>
	''' <param name="lExceptID">optional id to be excluded from search</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function IsExist_POSMachine(sMachineName As String, typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
		' lExceptID lets an edit check for duplicates without matching its own row; the default of
		' 0 excludes only a row whose ID is 0.
		Dim bolReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim dtsDataset As DataSet

			'****existing POSTerminalGroupMachine records
			sSQL = GetSQL_POSTerminalGroupMachine(typConnection, " WHERE [MachineName] = " & typConnection.dbcConnector.Str2SQL(sMachineName) & " AND [ID] <> " & CStr(lExceptID))

			' Any row left after the name match and the ID exclusion counts as a duplicate.
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' A query error returns False, the same answer as "not found", after reporting it.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return (False)
				Case TrueFalseErrorType.False
					' At least one other row already uses this machine name.
					Return (True)  'machine exists
				Case TrueFalseErrorType.True
					Return (False)  'machine does not exist
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		' Reached only after a caught exception, and then returns False.
		Return bolReturn
	End Function

#End Region

#Region "Interface"

	''' <summary>
	''' Looks up one machine either by exact ID or by name; on success it writes ID, code and
	''' description back through the ByRef parameters and returns True, and otherwise leaves them
	''' untouched and returns False.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetdetails.GetDetails
		Try
			Dim sSQL As String = ""
			Dim dtsDataset As System.Data.DataSet

			' For name searches the query is wrapped so TOP 2 can reveal an ambiguous name without
			' fetching every match.
			If eSearch <> eSearchField.ID Then
				sSQL += " SELECT TOP 2 * FROM ("
			End If

			sSQL += " SELECT "
			sSQL += "  [POSTerminalGroupMachine].[ID], "
			sSQL += "  [POSTerminalGroupMachine].[MachineName] "
			sSQL += " FROM [POSTerminalGroupMachine] "

			If eSearch = eSearchField.ID Then
				' An ID search needs no wrapper, since ID selects at most one row in the update
				' and delete builders too.
				sSQL += " WHERE [POSTerminalGroupMachine].[ID] = " & CStr(lID)
			Else
				' Aliasing the subquery with the table name lets the outer WHERE refer to
				' MachineName directly.
				sSQL += " ) As [POSTerminalGroupMachine] "
				sSQL += " WHERE "

				Select Case eSearch
					Case eSearchField.Code
						' Code and description searches both match against MachineName, since this
						' table has no separate code column.
						sSQL += " MachineName = " & chlHandler.DatabaseObject.Str2SQL(sCode)
					Case eSearchField.Description
						sSQL += " MachineName = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
				End Select
			End If

			' Queries through the Handler's DatabaseObject rather than a clsConnectionVars,
			' because the interface supplies only the Handler.
			dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
					Return (False)
				Case TrueFalseErrorType.True
					Return (False)
				Case TrueFalseErrorType.False
					' Two rows mean the name is ambiguous, so it is treated as no match.
					If dtsDataset.Tables(0).Rows.Count > 1 Then
						Return (False)
					Else
						' Code and description both receive the machine name.
						sCode = dtsDataset.Tables(0).Rows(0).Item("MachineName")
						sDescription = dtsDataset.Tables(0).Rows(0).Item("MachineName")
						' The database value is converted implicitly to Long on assignment.
						lID = dtsDataset.Tables(0).Rows(0).Item("ID")
						Return (True)
					End If
			End Select

		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
		End Try
		' Reached after a caught exception; a lookup failure always ends in False.
		Return (False)
	End Function

#End Region
End Class
