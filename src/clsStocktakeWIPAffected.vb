Imports System.Reflection

''' <summary>
''' Shared helpers that build and run SQL for StocktakeWIPAffected rows, the work-in-progress
''' quantity changes a stocktake line causes.
''' </summary>
Public Class clsStocktakeWIPAffected

	''' <summary>
	''' Populates a class from the 1st row of a provided dataset
	''' </summary>
	''' <param name="dtsDataset">Dataset to be used to populate the class</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <param name="lRow">Row of the dataset to use (default = 0)</param>
	Public Shared Function Populate_StocktakeWIPAffected(ByVal dtsDataset As DataSet, _
			ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = Nothing) As cls_StocktakeWIPAffected
		Dim typStocktakeWIPAffected As New cls_StocktakeWIPAffected

		Dim dtrRow As DataRow
		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case 1
					'No records, do nothing
				Case 0
					' lRow defaults to Nothing, which for Long is 0, the first row. CInt throws
					' above Integer.MaxValue, and that is caught below.
					dtrRow = dtsDataset.Tables(0).Rows(CInt(lRow))
					'ID
					typStocktakeWIPAffected.ID = CLng(dtrRow("ID"))
					'StocktakeID 
					typStocktakeWIPAffected.StocktakeID = CLng(dtrRow("StocktakeID"))
					'StocktakeLineID
					typStocktakeWIPAffected.StocktakeLineID = CLng(dtrRow("StocktakeLineID"))
					'BatchCardID 
					typStocktakeWIPAffected.BatchCardID = CLng(dtrRow("BatchCardID"))
					'JobID 
					typStocktakeWIPAffected.JobID = CLng(dtrRow("JobID"))
					'AlterQty 
					typStocktakeWIPAffected.AlterQty = CDbl(dtrRow("AlterQty"))
					dtrRow = Nothing
				Case -1
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return typStocktakeWIPAffected
	End Function

	''' <summary>
	''' Updates a record from the class that is passed in
	''' </summary>
	''' <param name="typStocktakeWIPAffected">The Record to be Updated</param>
	''' <param name="typConnection">Connection Variables</param>
	Public Shared Function UpdateStocktakeWIPAffected(ByVal typStocktakeWIPAffected As cls_StocktakeWIPAffected, _
	  ByVal typConnection As clsConnectionVars) As Boolean

		Dim blnSuccess As Boolean = False
		Try
			Dim strSQL As String = ""
			' No transaction is used here. The statement runs on its own through ExecSQL.
			strSQL = GetSQL_Update_StocktakeWIPAffected(typStocktakeWIPAffected, typConnection)
			blnSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

			If blnSuccess = False Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return blnSuccess
	End Function

	''' <summary>
	''' Inserts a record from the class that is passed in
	''' </summary>
	''' <param name="typStocktakeWIPAffected">The record to be inserted</param>
	''' <param name="typConnection">Connection Variables</param>
	Public Shared Function InsertStocktakeWIPAffected(ByVal typStocktakeWIPAffected As cls_StocktakeWIPAffected, _
	  ByVal typConnection As clsConnectionVars) As Boolean
		Dim blnSuccess As Boolean = False
		Try

			Dim strSQL As String = ""
			strSQL = GetSQL_Insert_StocktakeWIPAffected(typStocktakeWIPAffected, typConnection)
			blnSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

			If blnSuccess = False Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return blnSuccess
	End Function

	''' <summary>
	''' Gets the SQL necessary to insert the passed in object
	''' </summary>
	''' <param name="typStocktakeWIPAffected">The object to be inserted</param>
	''' <param name="typConnection">Security and Connection Variables</param>
	Public Shared Function GetSQL_Insert_StocktakeWIPAffected(ByVal typStocktakeWIPAffected As cls_StocktakeWIPAffected, _
	  ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""
		Try

			With typStocktakeWIPAffected
				strSQL = " INSERT INTO [StocktakeWIPAffected] "
				strSQL &= " ( "
				'StocktakeID 
				strSQL &= "  [StocktakeID] "
				'StocktakeLineID
				strSQL &= ", [StocktakeLineID] "
				'BatchCardID 
				strSQL &= ", [BatchCardID] "
				'JobID 
				strSQL &= ", [JobID] "
				'AlterQty 
				strSQL &= ", [AlterQty] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				'StocktakeID 
				strSQL &= "  " & .StocktakeID & ""
				'StocktakeLineID
				strSQL &= ", " & .StocktakeLineID & ""
				'BatchCardID 
				strSQL &= ", " & .BatchCardID & ""
				'JobID 
				strSQL &= ", " & .JobID & ""
				'AlterQty
				strSQL &= ", " & .AlterQty.ToString(System.Globalization.CultureInfo.InvariantCulture) & ""
				strSQL &= " ) "
			End With

		Catch ex As Exception
			' On failure the returned SQL is a call to LogCriticalError naming this method, not an
			' empty string. A caller that executes it runs that procedure.
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Gets the SQL necessary to update the passed in object
	''' </summary>
	''' <param name="typStocktakeWIPAffected">The object to be updated</param>
	''' <param name="typConnection">Security and Connection Variables</param>
	Public Shared Function GetSQL_Update_StocktakeWIPAffected(ByVal typStocktakeWIPAffected As cls_StocktakeWIPAffected, _
		 ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""
		Try
			With typStocktakeWIPAffected
				strSQL = " UPDATE [StocktakeWIPAffected] "
				strSQL &= " SET "

				'StocktakeID 
				strSQL &= "  [StocktakeID] = " & .StocktakeID & ""
				'StocktakeLineID
				strSQL &= ", [StocktakeLineID] = " & .StocktakeLineID & ""
				'BatchCardID 
				strSQL &= ", [BatchCardID] = " & .BatchCardID & ""
				'JobID 
				strSQL &= ", [JobID] = " & .JobID & ""
				'AlterQty 
				strSQL &= ", [AlterQty] = " & .AlterQty.ToString(System.Globalization.CultureInfo.InvariantCulture) & ""

				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= .ID
			End With

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Gets the SQL necessary to Delete the passed in object
	''' </summary>
	''' <param name="typStocktakeWIPAffected">The object to be deleted</param>
	''' <param name="typConnection">Security and Connection Variables</param>
	Public Shared Function GetSQL_Delete_StocktakeWIPAffected(ByVal typStocktakeWIPAffected As cls_StocktakeWIPAffected, _
		ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""
		Try
			strSQL = " DELETE [StocktakeWIPAffected] "
			strSQL &= " WHERE "
			strSQL &= " [ID] = " & typStocktakeWIPAffected.ID
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Get a list of all the cls_StocktakeWIPAffected in the DB
	''' </summary>
	''' <param name="typConnection">Security and Connection Variables</param>
	''' <param name="sCondition">SQL condition to be used in a where clause</param>
	Public Shared Function GetSQL_StocktakeWIPAffected(ByVal typConnection As clsConnectionVars, _
		Optional ByVal sCondition As String = "") As String

		Dim strSQL As String = ""
		Try
			strSQL = " SELECT "
			'ID
			strSQL &= "  [ID] "
			'StocktakeID
			strSQL &= ", [StocktakeID] "
			'StocktakeLineID
			strSQL &= ", [StocktakeLineID] "
			'BatchCardID 
			strSQL &= ", [BatchCardID] "
			'JobID 
			strSQL &= ", [JobID] "
			'AlterQty 
			strSQL &= ", [AlterQty] "
			strSQL &= " FROM [StocktakeWIPAffected] "
			' sCondition is appended as given and must include its own WHERE. An empty string
			' selects every row.
			strSQL &= sCondition

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Gets a single list of stocktakeWIPAffected records that meet the specified search criteria.
	''' </summary>
	''' <param name="lStocktakeWIPAffectedID">ID of the specific StocktakeWIPAffected to be returned.</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>A StocktakeWIPAffected object</returns>
	Public Shared Function GetStocktakeWIPAffected(ByVal lStocktakeWIPAffectedID As Long, _
		 ByVal typConnection As clsConnectionVars) As cls_StocktakeWIPAffected

		Dim typStocktakeWIPAffected As New cls_StocktakeWIPAffected
		Try

			' A Long argument picks this overload and a String picks the search-clause one.
			typStocktakeWIPAffected = GetStocktakeWIPAffected(" WHERE [ID] = " & lStocktakeWIPAffectedID, typConnection)

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return typStocktakeWIPAffected
	End Function
	'-----------------------------------------------------------------------------------------
	''' <summary>
	''' Gets a single list of stocktakeWIPAffected records that meet the specified search criteria.
	''' </summary>
	''' <param name="sSearchClause">Any search cluases that will be passed into the where clause</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <returns>A StocktakeWIPAffected object</returns>
	Public Shared Function GetStocktakeWIPAffected(ByVal sSearchClause As String, _
		 ByVal typConnection As clsConnectionVars) As cls_StocktakeWIPAffected

		Dim typStocktakeWIPAffected As New cls_StocktakeWIPAffected
		Try
			Dim strSQL As String = ""
			strSQL = GetSQL_StocktakeWIPAffected(typConnection, sSearchClause)
			'populate the class
			typStocktakeWIPAffected = Populate_StocktakeWIPAffected(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return typStocktakeWIPAffected
	End Function

	''' <summary>
	''' Checks is there are any StocktakeWIPAffected for the specified Stocktake
	''' </summary>
	''' <param name="lStocktakeID">Stocktake ID that the StocktakeWIPAffected reference</param>
	''' <param name="typConnection">Connection Variables</param>
	Public Shared Function RecordsExistForStocktake(ByVal lStocktakeID As Long, ByVal typConnection As clsConnectionVars) As Boolean

		Try
			Dim strSQL As String = ""

			' TOP 1 is enough because only existence matters.
			strSQL = "SELECT TOP 1 ID FROM StocktakeWIPAffected WHERE StocktakeID = " & lStocktakeID
			Dim dstRecords As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstRecords)
				' An error is reported and then treated as no records. So False means either none
				' exist or the check failed.
				Case -1
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case 0
					Return True
				Case 1
					Return False
			End Select

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function

End Class
