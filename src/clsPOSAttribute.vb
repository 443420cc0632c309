''' <summary>
''' Maps rows of the POSAttribute table to cls_POSAttribute objects and back, through shared
''' functions that each take a clsConnectionVars for its connector and error handler. Reads build a
''' SELECT with GetSQL_POSAttribute, fetch a DataSet through the connector, then pass it to
''' Populate_POSAttribute for one row or Populate_POSAttributes for all rows. Writes build SQL text
''' with the GetSQL_ functions and run it inside a connector transaction, committing on success and
''' rolling back on failure. Errors go to the handler instead of reaching callers, so a failure
''' shows up as False, an empty string, an empty list or a blank object.
''' </summary>
Public Class clsPOSAttribute

#Region " Populate POSAttribute "

	''' <summary>
	''' Fills one object from row iRow of the first table. When DatasetIsEmpty reports True, no case
	''' matches and the blank object is returned. An out-of-range iRow or a missing column falls
	''' into the Catch, which returns whatever fields were set before the failure.
	''' </summary>
	Public Shared Function Populate_POSAttribute(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSAttribute
		Populate_POSAttribute = New cls_POSAttribute
		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error

					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.[False]
					With dtsDataset.Tables(0).Rows(iRow)
						' ID and the two reference columns rely on implicit conversion of the
						' column value, so a DBNull there raises and is reported by the Catch. The
						' two text columns use ToString, which turns DBNull into an empty string.
						Populate_POSAttribute.ID = .Item("ID")
						Populate_POSAttribute.ReferenceID = .Item("ReferenceID")
						Populate_POSAttribute.ReferenceTypeID = .Item("ReferenceTypeID")
						Populate_POSAttribute.AttributeName = .Item("AttributeName").ToString
						Populate_POSAttribute.AttributeValue = .Item("AttributeValue").ToString
					End With
			End Select
		Catch Exception As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Builds one object per row of the first table, in row order. An empty dataset gives an empty
	''' list. An exception partway through still returns the objects added before the failing row.
	''' </summary>
	Public Shared Function Populate_POSAttributes(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSAttribute)
		Dim list_POSAttributes As New List(Of cls_POSAttribute)
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error

					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.[False]
					For Each line As DataRow In dtsDataset.Tables(0).Rows
						Dim new_POSAttribute As New cls_POSAttribute With {
							.ID = line.Item("ID"),
							.ReferenceID = line.Item("ReferenceID"),
							.ReferenceTypeID = line.Item("ReferenceTypeID"),
							.AttributeName = line.Item("AttributeName").ToString,
							.AttributeValue = line.Item("AttributeValue").ToString
						}
						list_POSAttributes.Add(new_POSAttribute)
					Next
			End Select
		Catch Exception As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
		Return list_POSAttributes
	End Function

#End Region

#Region " Update POSAttribute "

	''' <summary>
	''' Writes every column of the object back to the row with the same ID. It calls
	''' BeginTransaction without checking IsInTransaction, unlike InsertPOSAttribute. A failed exec
	''' or commit is rolled back and reported, and the method returns False.
	''' </summary>
	Public Shared Function UpdatePOSAttribute(ByVal typPOSAttribute As cls_POSAttribute, ByVal typConnection As clsConnectionVars) As Boolean
		UpdatePOSAttribute = False
		Try
			Dim sQuery As String = ""
			With typConnection
				.dbcConnector.BeginTransaction()
				sQuery = GetSQL_Update_POSAttribute(typPOSAttribute, typConnection)
				UpdatePOSAttribute = .dbcConnector.ExecTransaction(sQuery)
				' Commit runs only if the statement succeeded. The commit's own result then
				' becomes the return value, so a failed commit also reaches the rollback below.
				If UpdatePOSAttribute = True Then UpdatePOSAttribute = .dbcConnector.CommitTransaction()
				If UpdatePOSAttribute <> True Then
					.dbcConnector.RollbackTransaction()
					.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				End If
			End With
		Catch Exception As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region

#Region " Add POSAttribute "

	Public Shared Function InsertPOSAttribute(ByVal typPOSAttribute As cls_POSAttribute, ByVal typConnection As clsConnectionVars) As Boolean
		InsertPOSAttribute = False
		Dim TransStartedHere As Boolean = False
		Try
			' True here means a transaction is already open. In that case this method neither
			' begins, commits nor rolls back, and returns only the exec result, leaving the
			' outcome to whoever opened the transaction.
			TransStartedHere = typConnection.dbcConnector.IsInTransaction
			Dim sQuery As String = ""
			' An AttributeValue equal to Chr(0) writes nothing and returns True before any
			' transaction is touched.
			If typPOSAttribute.AttributeValue = Chr(0) Then
				Return True
			End If
			With typConnection
				If Not TransStartedHere Then .dbcConnector.BeginTransaction()
				sQuery = GetSQL_Insert_POSAttribute(typPOSAttribute, typConnection)
				InsertPOSAttribute = .dbcConnector.ExecTransaction(sQuery)
				If Not TransStartedHere Then
					If InsertPOSAttribute = True Then InsertPOSAttribute = .dbcConnector.CommitTransaction()
					If InsertPOSAttribute <> True Then
						.dbcConnector.RollbackTransaction()
						.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
						' The error is passed to the handler before ClearErrorException runs, so
						' the handler still sees it.
						.dbcConnector.ClearErrorException()
					End If
				End If
			End With
		Catch Exception As Exception
			' Rollback is skipped when the transaction was already open on entry.
			If Not TransStartedHere Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region

#Region " Delete POSAttribute "

	''' <summary>
	''' Runs no DELETE. It zeroes ReferenceTypeID and ReferenceID on the passed object and saves it
	''' with the UPDATE statement, so the row stays in the table with both references at 0. The
	''' caller's object keeps the zeroed values even if the save fails.
	''' </summary>
	Public Shared Function DeletePOSAttribute(ByVal typPOSAttribute As cls_POSAttribute, ByVal typConnection As clsConnectionVars) As Boolean
		DeletePOSAttribute = False
		Try
			Dim sQuery As String = ""
			With typConnection
				.dbcConnector.BeginTransaction()
				typPOSAttribute.ReferenceTypeID = 0
				typPOSAttribute.ReferenceID = 0
				sQuery = GetSQL_Update_POSAttribute(typPOSAttribute, typConnection)
				DeletePOSAttribute = .dbcConnector.ExecTransaction(sQuery)
				If DeletePOSAttribute = True Then DeletePOSAttribute = .dbcConnector.CommitTransaction()
				If DeletePOSAttribute <> True Then
					.dbcConnector.RollbackTransaction()
					.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					.dbcConnector.ClearErrorException()
				End If
			End With
		Catch Exception As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region

#Region " Get POSAttribute SQL "

	''' <summary>
	''' ID is not in the column list. The two numbers are concatenated as bare text, while name and
	''' value pass through Str2SQL. Example: ReferenceID 12 and ReferenceTypeID 3 give VALUES ( 12,
	''' 3, name, value ), with name and value as Str2SQL returned them.
	''' </summary>
	Public Shared Function GetSQL_Insert_POSAttribute(ByVal typPOSAttribute As cls_POSAttribute, ByVal typConnection As clsConnectionVars) As String
		GetSQL_Insert_POSAttribute = ""
		Try
			With typPOSAttribute
				GetSQL_Insert_POSAttribute = " INSERT INTO [POSAttribute] "
				GetSQL_Insert_POSAttribute &= " ( "
				GetSQL_Insert_POSAttribute &= "  [ReferenceID] "
				GetSQL_Insert_POSAttribute &= ", [ReferenceTypeID] "
				GetSQL_Insert_POSAttribute &= ", [AttributeName] "
				GetSQL_Insert_POSAttribute &= ", [AttributeValue] "
				GetSQL_Insert_POSAttribute &= " ) "
				GetSQL_Insert_POSAttribute &= " VALUES "
				GetSQL_Insert_POSAttribute &= " ( "
				GetSQL_Insert_POSAttribute &= "  " & .ReferenceID
				GetSQL_Insert_POSAttribute &= ", " & .ReferenceTypeID
				GetSQL_Insert_POSAttribute &= ", " & typConnection.dbcConnector.Str2SQL(.AttributeName)
				GetSQL_Insert_POSAttribute &= ", " & typConnection.dbcConnector.Str2SQL(.AttributeValue)
				GetSQL_Insert_POSAttribute &= " ) "
			End With
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Overwrites all four data columns and stamps LastUpdated with the current time through
	''' Date2SQL. Example: ID 5, ReferenceID 12, ReferenceTypeID 3 gives SET [ReferenceID] = 12,
	''' [ReferenceTypeID] = 3, ... WHERE [ID] = 5.
	''' </summary>
	Public Shared Function GetSQL_Update_POSAttribute(ByVal typPOSAttribute As cls_POSAttribute, ByVal typConnection As clsConnectionVars) As String
		GetSQL_Update_POSAttribute = ""
		Try
			With typPOSAttribute
				GetSQL_Update_POSAttribute = " UPDATE [POSAttribute] "
				GetSQL_Update_POSAttribute &= " SET "
				GetSQL_Update_POSAttribute &= "  [ReferenceID] = " & .ReferenceID
				GetSQL_Update_POSAttribute &= ", [ReferenceTypeID] = " & .ReferenceTypeID
				GetSQL_Update_POSAttribute &= ", [AttributeName] = " & typConnection.dbcConnector.Str2SQL(.AttributeName)
				GetSQL_Update_POSAttribute &= ", [AttributeValue] = " & typConnection.dbcConnector.Str2SQL(.AttributeValue)
				GetSQL_Update_POSAttribute &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now)
				GetSQL_Update_POSAttribute &= " WHERE "
				GetSQL_Update_POSAttribute &= " [ID] "
				GetSQL_Update_POSAttribute &= " = "
				GetSQL_Update_POSAttribute &= .ID
			End With
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Keys the DELETE on ID alone; for example, ID 7 gives DELETE [POSAttribute] WHERE [ID] = 7.
	''' </summary>
	Public Shared Function GetSQL_Delete_POSAttribute(ByVal typPOSAttribute As cls_POSAttribute, ByVal typConnection As clsConnectionVars) As String
		Try
			GetSQL_Delete_POSAttribute = " DELETE [POSAttribute] "
			GetSQL_Delete_POSAttribute &= " WHERE "
			GetSQL_Delete_POSAttribute &= " [ID] = " & typPOSAttribute.ID
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
			Return ""
		End Try
	End Function


	''' <summary>
	''' sCondition is appended exactly as given after the FROM clause, so it must bring its own
	''' leading space and keyword, such as WHERE. The default empty string selects every row.
	''' </summary>
	Public Shared Function GetSQL_POSAttribute(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Try
			GetSQL_POSAttribute = " SELECT "
			GetSQL_POSAttribute &= "  [ID] "
			GetSQL_POSAttribute &= ", [ReferenceID] "
			GetSQL_POSAttribute &= ", [ReferenceTypeID] "
			GetSQL_POSAttribute &= ", [AttributeName] "
			GetSQL_POSAttribute &= ", [AttributeValue] "
			GetSQL_POSAttribute &= " FROM [POSAttribute] "
			GetSQL_POSAttribute &= sCondition
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
			Return ""
		End Try
	End Function

#End Region

#Region " Get POSAttribute "

	''' <summary>
	''' Wraps the ID in a WHERE clause and delegates to the string overload; for example, 42 becomes
	''' " WHERE [ID] = 42".
	''' </summary>
	Public Shared Function GetPOSAttribute(ByVal lPOSAttributeID As Long, ByVal typConnection As clsConnectionVars) As cls_POSAttribute
		GetPOSAttribute = New cls_POSAttribute
		Try
			GetPOSAttribute = GetPOSAttribute(" WHERE [ID] = " & lPOSAttributeID, typConnection)
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Only the first returned row is used. A clause that matches nothing yields a new blank object
	''' rather than Nothing.
	''' </summary>
	Public Shared Function GetPOSAttribute(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSAttribute
		GetPOSAttribute = New cls_POSAttribute
		Try
			Dim sQuery As String = ""
			sQuery = GetSQL_POSAttribute(typConnection, sSearchClause)
			GetPOSAttribute = Populate_POSAttribute(typConnection.dbcConnector.GetDataSet(sQuery), typConnection)
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Follows the same query path as GetPOSAttribute, but every matching row becomes a list entry;
	''' no match gives an empty list.
	''' </summary>
	Public Shared Function GetPOSAttributes(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSAttribute)
		GetPOSAttributes = New List(Of cls_POSAttribute)
		Try
			Dim sQuery As String = ""
			sQuery = GetSQL_POSAttribute(typConnection, sSearchClause)
			GetPOSAttributes = Populate_POSAttributes(typConnection.dbcConnector.GetDataSet(sQuery), typConnection)
		Catch Exception As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exception, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region

End Class
