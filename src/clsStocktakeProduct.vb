Imports System.Reflection

''' <summary>
''' Shared helpers that build and run SQL for the StocktakeProduct table, which links a stocktake to
''' each product chosen for counting.
''' </summary>
Public Class clsStocktakeProduct
	
	''' <summary>
	''' Populates a class from the 1st row of a provided dataset
	''' </summary>
	''' <param name="dtsDataset">Dataset to be used to populate the class</param>
	''' <param name="typConnection">Connection Variables</param>
	''' <param name="iRow">Row of the dataset to use (default = 0)</param>
	Public Shared Function Populate_StocktakeProduct(ByVal dtsDataset As DataSet, _
			ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StocktakeProduct

		Dim typStocktakeProduct As New cls_StocktakeProduct
		Dim dtrRow As DataRow

		Try

			' DatasetIsEmpty gives 1 for no rows, 0 for rows and -1 for an error. On 1 or -1 the
			' caller gets a new, unfilled object with ID 0.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case 1
					'No records, do nothing
				Case 0
					' iRow must lie within the row count. An out-of-range row or a DBNull column
					' throws and is caught below. Any fields already set stay filled in the
					' returned object.
					dtrRow = dtsDataset.Tables(0).Rows(iRow)
					'ID
					typStocktakeProduct.ID = CLng(dtrRow("ID"))
					'StocktakeID
					typStocktakeProduct.StocktakeID = CLng(dtrRow("StocktakeID"))
					'ProductID
					typStocktakeProduct.ProductID = CLng(dtrRow("ProductID"))
					dtrRow = Nothing
				Case -1
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return typStocktakeProduct
	End Function

	''' <summary>
	''' Updates a record from the class that is passed in
	''' </summary>
	''' <param name="typStocktakeProduct">The Record to be Updated</param>
	''' <param name="typConnection">Connection Variables</param>
	Public Shared Function UpdateStocktakeProduct(ByVal typStocktakeProduct As cls_StocktakeProduct, _
	  ByVal typConnection As clsConnectionVars) As Boolean

		Dim blnSuccess As Boolean = False
		Try

			Dim strSQL As String = ""

			' The transaction is opened before the SQL is built. Any later failure, including a
			' failed commit, ends in the rollback below.
			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Update_StocktakeProduct(typStocktakeProduct, typConnection)
			blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

			' Commit is only attempted when the statement succeeded. A commit that fails also
			' rolls back and is reported.
			If blnSuccess = True Then
				blnSuccess = typConnection.dbcConnector.CommitTransaction
			End If
			If blnSuccess = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return blnSuccess
	End Function

	''' <summary>
	''' Inserts a record from the class that is passed in
	''' </summary>
	''' <param name="typStocktakeProduct">The record to be inserted</param>
	''' <param name="typConnection">Connection Variables</param>
	Public Shared Function InsertStocktakeProduct(ByVal typStocktakeProduct As cls_StocktakeProduct, _
	  ByVal typConnection As clsConnectionVars) As Boolean

		Dim blnSuccess As Boolean = False
		Try

			Dim strSQL As String = ""
			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Insert_StocktakeProduct(typStocktakeProduct, typConnection)
			blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

			If blnSuccess = True Then
				blnSuccess = typConnection.dbcConnector.CommitTransaction
			End If
			If blnSuccess = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				' The connector's stored error is cleared once it has been reported. The update
				' path leaves it set.
				typConnection.dbcConnector.ClearErrorException()
			End If

		Catch ex As Exception

			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		Return blnSuccess
	End Function

	''' <summary>
	''' Gets the SQL necessary to insert the passed in object
	''' </summary>
	''' <param name="typStocktakeProduct">The object to be inserted</param>
	''' <param name="typConnection">Security and Connection Variables</param>
	Public Shared Function GetSQL_Insert_StocktakeProduct(ByVal typStocktakeProduct As cls_StocktakeProduct, _
	  ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			With typStocktakeProduct
				' Values go in as bare numeric literals with no quoting. ID is not listed, so its
				' value comes from the table itself.
				strSQL = " INSERT INTO [StocktakeProduct] "
				strSQL &= " ( "
				'StocktakeID 
				strSQL &= "  [StocktakeID] "
				'ProductID 
				strSQL &= ", [ProductID] "
				strSQL &= " ) "
				strSQL &= " VALUES "
				strSQL &= " ( "
				'StocktakeID 
				strSQL &= "  " & .StocktakeID & ""
				'ProductID 
				strSQL &= ", " & .ProductID & ""
				strSQL &= " ) "

			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
			' On failure an empty string is returned. UpdateStocktakeProduct and
			' InsertStocktakeProduct pass it to ExecTransaction without checking.
			strSQL = ""
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Gets the SQL necessary to update the passed in object
	''' </summary>
	''' <param name="typStocktakeProduct">The object to be updated</param>
	''' <param name="typConnection">Security and Connection Variables</param>
	Public Shared Function GetSQL_Update_StocktakeProduct(ByVal typStocktakeProduct As cls_StocktakeProduct, _
	  ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			With typStocktakeProduct

				strSQL = " UPDATE [StocktakeProduct] "
				strSQL &= " SET "


				'StocktakeID 
				strSQL &= "  [StocktakeID] = " & .StocktakeID & ""
				'ProductID 
				strSQL &= ", [ProductID] = " & .ProductID & ""

				strSQL &= " WHERE "
				strSQL &= " [ID] "
				strSQL &= " = "
				strSQL &= .ID
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
			strSQL = ""
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Gets the SQL necessary to Delete the passed in object
	''' </summary>
	''' <param name="typStocktakeProduct">The object to be deleted</param>
	''' <param name="typConnection">Security and Connection Variables</param>
	Public Shared Function GetSQL_Delete_StocktakeProduct(ByVal typStocktakeProduct As cls_StocktakeProduct, _
	  ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try
			' SQL Server accepts DELETE without FROM.
			strSQL = " DELETE [StocktakeProduct] "
			strSQL &= " WHERE "
			strSQL &= " [ID] = " & typStocktakeProduct.ID
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
			strSQL = ""
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Get a list of all the cls_StocktakeProduct in the DB
	''' </summary>
	''' <param name="typConnection">Security and Connection Variables</param>
	''' <param name="sCondition">SQL condition to be used in a where clause</param>
	Public Shared Function GetSQL_StocktakeProduct(ByVal typConnection As clsConnectionVars, _
		Optional ByVal sCondition As String = "") As String

		Dim strSQL As String = ""
		Try

			strSQL = " SELECT "
			'ID
			strSQL &= "  [ID] "
			'StocktakeID
			strSQL &= ", [StocktakeID] "
			'ProductID
			strSQL &= ", [ProductID] "
			strSQL &= " FROM [StocktakeProduct] "
			' sCondition is appended as given, so it must carry its own keyword, e.g. "WHERE
			' StocktakeID = 5". An empty string selects every row.
			strSQL &= sCondition

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
			strSQL = ""
		End Try

		Return strSQL
	End Function

	''' <summary>
	''' Gets the Products that have been selected to be stocktaken for the specified Stocktake.
	''' </summary>
	''' <param name="typStocktake">Reference to the Stocktake to get the products for.</param>
	''' <param name="typConnection">Connection Variables.</param>
	Public Shared Sub GetStocktakeProducts(ByVal typStocktake As cls_Stocktake, _
		ByVal typConnection As clsConnectionVars)

		Try
			Dim strSQL As String = ""

			'Get the StocktakeProduct records for the specified Stocktake 
			strSQL = GetSQL_StocktakeProduct(typConnection, "WHERE StocktakeID = " & typStocktake.ID)
			Dim dstRecords As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstRecords)
				Case 1
					'DO NOTHING
				Case 0
					' This appends to whatever ProductSelections already holds. The list is not
					' cleared here.
					For Each dtrRow As DataRow In dstRecords.Tables(0).Rows
						typStocktake.ProductSelections.Add(CLng(dtrRow("ProductID")))
					Next
				Case -1
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
						typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Saves the Products selected for stocktaking to the StocktakeProduct table
	''' </summary>
	''' <param name="typStocktake">The Stocktake record containing the data to be saved</param>
	''' <param name="typConnection">Connection Variables</param>
	Public Shared Function SaveStocktakeProducts(ByVal typStocktake As cls_Stocktake, _
		 ByVal typConnection As clsConnectionVars) As Boolean

		Try
			Dim strSQL As String = ""

			' This neither begins nor commits a transaction, unlike InsertStocktakeProduct; that
			' is left to the caller. The loop stops at the first failed insert without rolling
			' back earlier ones.
			For Each lngProductID As Long In typStocktake.ProductSelections
				strSQL = GetSQL_Insert_StocktakeProduct(New cls_StocktakeProduct With {.StocktakeID = typStocktake.ID, .ProductID = lngProductID}, typConnection)
				If typConnection.dbcConnector.ExecTransaction(strSQL) = False Then
					Return False
				End If
			Next

			' An empty ProductSelections returns True with nothing written.
			Return True

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
					ex, MsgBoxStyle.Critical)
		End Try

		' This is reached only after an exception.
		Return False

	End Function

End Class
