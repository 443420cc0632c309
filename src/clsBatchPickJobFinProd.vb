''' <summary>
''' Maps rows of the FML_BatchPickJobFinProd table to cls_FML_BatchPickJobFinProd objects and back,
''' building SELECT, INSERT, UPDATE and DELETE text by string concatenation and running it through
''' typConnection.dbcConnector. Reads go from GetFML_BatchPickJobFinProd through
''' GetSQL_FML_BatchPickJobFinProd and GetDataSet into Populate_FML_BatchPickJobFinProd. Writes pass
''' a GetSQL_ builder's text to ExecSQL or ExecTransaction. SaveFinProducts replaces a pick job's
''' whole set of finished products by deleting every row carrying that job's ID and then inserting
''' each item in list order. Errors are reported to typConnection.chlHandler instead of being
''' thrown, so callers receive an empty object, False, or a logging statement.
''' </summary>
Public Class clsBatchPickJobFinProd
	''' <summary>
	''' Reads row lRow of the first table, which defaults to 0. An out-of-range lRow throws, and the
	''' Catch reports it, so the caller still receives a new, unfilled object.
	''' </summary>
	Public Shared Function Populate_FML_BatchPickJobFinProd( _
				dtsDataset As DataSet, _
				typConnection As clsConnectionVars, _
				Optional lRow As Long = 0 _
				) As cls_FML_BatchPickJobFinProd
		Dim typFML_BatchPickJobFinProd As New cls_FML_BatchPickJobFinProd
		
		Dim drwTablerow As DataRow
		
		Try
			
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				' An empty dataset is not an error here: nothing is reported and the new object is
				' returned with its default values.
				Case DBConnector.TrueFalseErrorType.True
				Case DBConnector.TrueFalseErrorType.False
					drwTablerow = dtsDataset.Tables(0).Rows(lRow)
					With drwTablerow
						' ID is filled from the row, and GetSQL_Update_FML_BatchPickJobFinProd
						' uses it as the only match in its WHERE clause.
						typFML_BatchPickJobFinProd.ID = .Item("ID")
						typFML_BatchPickJobFinProd.BatchPickJobID = .Item("BatchPickJobID")
						typFML_BatchPickJobFinProd.ProductID = .Item("ProductID")
						typFML_BatchPickJobFinProd.ProdAltUOMID = .Item("ProdAltUOMID")
						typFML_BatchPickJobFinProd.PickQty = .Item("PickQty")
						typFML_BatchPickJobFinProd.SOHPickQty = .Item("SOHPickQty")
					End With
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return typFML_BatchPickJobFinProd
	End Function
	Public Shared Function UpdateFML_BatchPickJobFinProd( _
				typFML_BatchPickJobFinProd As cls_FML_BatchPickJobFinProd, _
				typConnection As clsConnectionVars _
				) As Boolean
		' Assigning Nothing to a Boolean gives False, so an exception before ExecSQL returns makes
		' the method return False.
		Dim blnFunctionResult As Boolean = Nothing
		Dim strSQL As String = ""
		
		Try
			
			' If the builder failed, strSQL holds the EXEC LogCriticalError statement, and that
			' statement is what ExecSQL runs.
			strSQL = GetSQL_Update_FML_BatchPickJobFinProd(typFML_BatchPickJobFinProd, typConnection)
			blnFunctionResult = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not blnFunctionResult Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return blnFunctionResult
	End Function
	Public Shared Function InsertFML_BatchPickJobFinProd( _
				typFML_BatchPickJobFinProd As cls_FML_BatchPickJobFinProd, _
				typConnection As clsConnectionVars _
				) As Boolean
		Dim blnFunctionResult As Boolean = Nothing
		Dim strSQL As String = ""
		
		Try
			
			' Like the update, this runs whatever the builder returned, including the logging
			' statement after a builder error.
			strSQL = GetSQL_Insert_FML_BatchPickJobFinProd(typFML_BatchPickJobFinProd, typConnection)
			blnFunctionResult = typConnection.dbcConnector.ExecSQL(strSQL)
			If Not blnFunctionResult Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return blnFunctionResult
	End Function
	''' <summary>
	''' ID is left out of the column list, so the object's ID is never sent. Values are appended
	''' without quotes, so each must render as a numeric literal. For example, 12, 5, 3, 10, 2 gives
	''' "VALUES (  12, 5, 3, 10, 2 )".
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_BatchPickJobFinProd( _
				typFML_BatchPickJobFinProd As cls_FML_BatchPickJobFinProd, _
				typConnection As clsConnectionVars _
				) As String
		Dim strSQL As String = ""
			
		Try
			
			With typFML_BatchPickJobFinProd
				strSQL = " INSERT INTO [FML_BatchPickJobFinProd] "
				strSQL &= " ( "
				strSQL &= "  [BatchPickJobID] "
				strSQL &= ", [ProductID] "
				strSQL &= ", [ProdAltUOMID] "
				strSQL &= ", [PickQty] "
				strSQL &= ", [SOHPickQty] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				strSQL &= "  " & .BatchPickJobID
				strSQL &= ", " & .ProductID
				strSQL &= ", " & .ProdAltUOMID
				strSQL &= ", " & .PickQty
				strSQL &= ", " & .SOHPickQty
				strSQL &= " ) "
			End With
			
		Catch ex As Exception
			' On failure the returned text becomes a call to LogCriticalError with the method
			' name, so a caller that executes it logs the error instead of running half-built SQL.
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return strSQL
	End Function
	''' <summary>
	''' All five data columns are overwritten, matching on ID alone. For example, an object with ID
	''' 7 ends in "WHERE  [ID]  = 7".
	''' </summary>
	Public Shared Function GetSQL_Update_FML_BatchPickJobFinProd( _
				typFML_BatchPickJobFinProd As cls_FML_BatchPickJobFinProd, _
				typConnection As clsConnectionVars _
				) As String
		Dim strSQL As String = ""
			
		Try
			
			With typFML_BatchPickJobFinProd
				strSQL = " UPDATE [FML_BatchPickJobFinProd] "
				strSQL &= " SET "
				strSQL &= "  [BatchPickJobID] = " & .BatchPickJobID
				strSQL &= ", [ProductID] = " & .ProductID
				strSQL &= ", [ProdAltUOMID] = " & .ProdAltUOMID
				strSQL &= ", [PickQty] = " & .PickQty
				strSQL &= ", [SOHPickQty] = " & .SOHPickQty
				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= .ID
			End With
			
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return strSQL
	End Function
	''' <summary>
	''' Matches on BatchPickJobID rather than ID, so one call removes every finished-product row of
	''' a pick job.
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_BatchPickJobFinProd( _
				lBatchPickJobID As Long, _
				typConnection As clsConnectionVars _
				) As String
		Dim strSQL As String = ""
		
		Try
			
			strSQL = " DELETE [FML_BatchPickJobFinProd] "
			strSQL &= " WHERE "
			strSQL &= " [BatchPickJobID] = " & lBatchPickJobID
			
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return strSQL
	End Function
	''' <summary>
	''' sCondition is appended verbatim right after the table name, so it needs its own keyword,
	''' such as " WHERE ...". An empty condition selects every row.
	''' </summary>
	Public Shared Function GetSQL_FML_BatchPickJobFinProd( _
				typConnection As clsConnectionVars, _
				Optional sCondition As String = "" _
				) As String
		Dim strSQL As String = ""
		
		Try
			
			strSQL = " SELECT "
			strSQL &= "  [ID] "
			strSQL &= ", [BatchPickJobID] "
			strSQL &= ", [ProductID] "
			strSQL &= ", [ProdAltUOMID] "
			strSQL &= ", [PickQty] "
			strSQL &= ", [SOHPickQty] "
			strSQL &= " FROM [FML_BatchPickJobFinProd] "
			strSQL &= sCondition
			
		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return strSQL
	End Function
	Public Shared Function GetFML_BatchPickJobFinProd( _
				lFML_BatchPickJobFinProdID As Long, _
				typConnection As clsConnectionVars _
				) As cls_FML_BatchPickJobFinProd
		Dim typFML_BatchPickJobFinProd As New cls_FML_BatchPickJobFinProd
		Try
			' Builds a condition from the ID and delegates to the string overload. For example, 42
			' becomes " WHERE [ID] = 42".
			typFML_BatchPickJobFinProd = clsBatchPickJobFinProd.GetFML_BatchPickJobFinProd(" WHERE [ID] = " & lFML_BatchPickJobFinProdID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typFML_BatchPickJobFinProd
	End Function
	Public Shared Function GetFML_BatchPickJobFinProd _
				(sSearchClause As String, _
				typConnection As clsConnectionVars) As cls_FML_BatchPickJobFinProd
		Dim typFML_BatchPickJobFinProd As New cls_FML_BatchPickJobFinProd
		
		Try
			
			Dim strSQL As String = ""
			
			strSQL = GetSQL_FML_BatchPickJobFinProd(typConnection, sSearchClause)
			' Populate is called with its default row 0, so when the condition matches several
			' rows, only the first one returned is used.
			typFML_BatchPickJobFinProd = Populate_FML_BatchPickJobFinProd(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return typFML_BatchPickJobFinProd
	End Function
	
    Public Shared Function SaveFinProducts( _
				typPickJob As cls_FML_BatchPickJob, _
                typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		
		Try
			
			' Deleting first means items dropped from FinishedProducts disappear from the table,
			' and items saved again are not duplicated.
			sSQL = GetSQL_Delete_FML_BatchPickJobFinProd(typPickJob.ID, typConnection)
			If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
			
			For iCount As Integer = 0 To typPickJob.FinishedProducts.Count - 1
				' Each item is stamped with the parent job's ID before its insert is built,
				' overwriting any earlier value, so every row is linked to this job.
				typPickJob.FinishedProducts.Item(iCount).BatchPickJobID = typPickJob.ID
				sSQL = GetSQL_Insert_FML_BatchPickJobFinProd(typPickJob.FinishedProducts.Item(iCount), typConnection)
				' Stops at the first statement that fails and returns False. Later items are not
				' inserted.
				If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
			Next

			Return True
			
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
		
	End Function
	
End Class
