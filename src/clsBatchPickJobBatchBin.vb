''' <summary>
''' Loads rows of the FML_BatchPickJobBatchBin table into cls_FML_BatchPickJobBatchBin objects and
''' builds the SQL that inserts, updates, deletes and selects them and moves reserved quantities on
''' WMS_ProdWHBatchBin. The GetSQL_ functions only return text; Update, Insert and
''' SaveBatchPickJobBatchBins run their SQL through dbcConnector themselves. The search-clause Get
''' reads one row through Populate_FML_BatchPickJobBatchBin, and the job Get reruns the job select
''' and then recomputes AvailQty per warehouse batch bin. GetSQL_UpdateReservations writes the
''' converted reserved amount into each line's SOHQuantity, and GetSQL_RollbackReservations later
''' subtracts those stored amounts again, so both depend on the same stored value. Errors go to
''' chlHandler.Err_Handler and are not rethrown; SQL builders then return an EXEC LogCriticalError
''' statement in place of their text.
''' </summary>
Public Class clsBatchPickJobBatchBin
	''' <summary>
	''' Always returns a new object. When the view or its table is missing, or iRow is not below the
	''' view's row count, the object keeps its default property values. A DBNull or bad value in a
	''' directly assigned column throws, is reported, and leaves the object partly filled.
	''' </summary>
	Public Shared Function Populate_FML_BatchPickJobBatchBin(ByVal dtvView As _
	 DataView, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars _
	 ) As cls_FML_BatchPickJobBatchBin
		Dim FML_BatchPickJobBatchBin As New cls_FML_BatchPickJobBatchBin
		With FML_BatchPickJobBatchBin
			Try
				If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
					'No rows returned
					typConnection.chlHandler.Err_Handler( _
					 System.Reflection.MethodBase.GetCurrentMethod.Name, _
					 typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Else
					' An iRow past the end is not reported; the caller just gets a default object.
					If iRow < dtvView.Count Then
						Dim DR As System.Data.DataRowView
						DR = dtvView.Item(iRow)
						.ID = DR("ID")
						.BatchPickJobID = DR("BatchPickJobID")
						.BatchPickJobLineID = DR("BatchPickJobLineID")
						' ToString turns a DBNull serial or batch into an empty string instead of
						' throwing.
						.SerialBatch = DR("SerialBatch").ToString
						.GradeID = DR("GradeID")
						' Null dates are skipped, so UseByDate and MfgDate keep whatever default
						' the object starts with.
						If Not IsDBNull(DR("UseByDate")) Then
							.UseByDate = DR("UseByDate")
						End If

						If Not IsDBNull(DR("MfgDate")) Then
							.MfgDate = DR("MfgDate")
						End If

						.BinLocationID = DR("BinLocationID")
						.Quantity = DR("Quantity")
						.SOHQuantity = DR("SOHQuantity")
						.ProdWHBatchBinID = DR("ProdWHBatchBinID")
						.PendingQty = DR("PendingQty")
						' The search-clause Get selects 0 AS ProductID, so rows loaded that way
						' always get "0" here.
						._ProductID = DR("ProductID").ToString
						DR = Nothing
					End If
				End If
			Catch exError As Exception
				typConnection.chlHandler.Err_Handler( _
				 System.Reflection.MethodBase.GetCurrentMethod.Name, _
				 exError, MsgBoxStyle.Critical)
			End Try
		End With
		Return FML_BatchPickJobBatchBin
	End Function

	''' <summary>
	''' Builds one IncreaseAmounts statement per batch bin line of the job line and joins them into
	''' one batch. Each line's Quantity is converted by multiplying it by the line's _UOMConvQty:
	''' Quantity 3 with a conversion of 12 gives 36. An empty BatchBinLines list returns an empty
	''' string.
	''' </summary>
	Public Shared Function GetSQL_UpdateReservations(ByVal typBatchPickJobLine As cls_FML_BatchPickJobLine, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			Dim lProdWHBatchBinID As Long
			Dim cQty As Decimal
			Dim iLoop As Integer

			For iLoop = 0 To typBatchPickJobLine.BatchBinLines.Count - 1 Step 1
				With typBatchPickJobLine.BatchBinLines(iLoop)
					lProdWHBatchBinID = .ProdWHBatchBinID
					' CDec keeps the product decimal, so fractional conversion factors are not
					' rounded to an integer.
					cQty = CDec(.Quantity) * typBatchPickJobLine._UOMConvQty
					' The converted amount is written back onto the line, so a later insert of
					' that line stores 36 in SOHQuantity, and GetSQL_RollbackReservations
					' subtracts exactly that amount from ReservedQty.
					.SOHQuantity = cQty
					sSQL &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(cQty, 0, lProdWHBatchBinID, typConnection)
				End With
			Next iLoop

		Catch exError As Exception
			' Any partly built text is dropped, so a caller running the result executes only the
			' log call and never applies half of the reservations.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Builds the update statement with GetSQL_Update_FML_BatchPickJobBatchBin and runs it with
	''' ExecSQL. A False result is reported with the connector's own error exception; an exception
	''' is reported and leaves the result False.
	''' </summary>
	Public Shared Function UpdateFML_BatchPickJobBatchBin(ByVal typFML_BatchPickJobBatchBin As cls_FML_BatchPickJobBatchBin, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Update_FML_BatchPickJobBatchBin(typFML_BatchPickJobBatchBin, typConnection)
			bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

			If Not bSuccess Then
				typConnection.chlHandler.Err_Handler( _
				 System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try

		UpdateFML_BatchPickJobBatchBin = bSuccess

	End Function

	''' <summary>
	''' Same pattern as the update, but with the insert statement. The new identity is not read back
	''' here, so the object's ID is left unchanged; SaveBatchPickJobBatchBins does read it.
	''' </summary>
	Public Shared Function InsertFML_BatchPickJobBatchBin(ByVal typFML_BatchPickJobBatchBin As cls_FML_BatchPickJobBatchBin, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_FML_BatchPickJobBatchBin(typFML_BatchPickJobBatchBin, typConnection)
			bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

			If Not bSuccess Then
				typConnection.chlHandler.Err_Handler( _
				 System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch exError As Exception
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try

		InsertFML_BatchPickJobBatchBin = bSuccess

	End Function

	''' <summary>
	''' ID is left out of the column list, so the database supplies it. The values must stay in the
	''' same order as the column list above. Only SerialBatch and the two dates go through Str2SQL
	''' and Date2SQL; numbers are joined with Visual Basic's default string conversion.
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_BatchPickJobBatchBin(ByVal typFML_BatchPickJobBatchBin As _
	 cls_FML_BatchPickJobBatchBin, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFML_BatchPickJobBatchBin
				sSQL = " INSERT INTO [FML_BatchPickJobBatchBin] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [BatchPickJobID] "
				sSQL = sSQL & ", [BatchPickJobLineID] "
				sSQL = sSQL & ", [SerialBatch] "
				sSQL = sSQL & ", [GradeID] "
				sSQL = sSQL & ", [UseByDate] "
				sSQL = sSQL & ", [MfgDate] "
				sSQL = sSQL & ", [BinLocationID] "
				sSQL = sSQL & ", [Quantity] "
				sSQL = sSQL & ", [SOHQuantity] "
				sSQL = sSQL & ", [ProdWHBatchBinID] "
				sSQL = sSQL & ", [PendingQty] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .BatchPickJobID
				sSQL = sSQL & ", " & .BatchPickJobLineID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQL = sSQL & ", " & .GradeID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQL = sSQL & ", " & .BinLocationID
				sSQL = sSQL & ", " & .Quantity
				sSQL = sSQL & ", " & .SOHQuantity
				sSQL = sSQL & ", " & .ProdWHBatchBinID
				sSQL = sSQL & ", " & .PendingQty
				sSQL = sSQL & " ) "
			End With
		Catch exError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Sets every column except ID and picks the row by the object's ID, so the object must already
	''' hold the database ID, for example one set by SaveBatchPickJobBatchBins.
	''' </summary>
	Public Shared Function GetSQL_Update_FML_BatchPickJobBatchBin(ByVal typFML_BatchPickJobBatchBin As _
	 cls_FML_BatchPickJobBatchBin, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typFML_BatchPickJobBatchBin
				sSQL = " UPDATE [FML_BatchPickJobBatchBin] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [BatchPickJobID] = " & .BatchPickJobID
				sSQL = sSQL & ", [BatchPickJobLineID] = " & .BatchPickJobLineID
				sSQL = sSQL & ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQL = sSQL & ", [GradeID] = " & .GradeID
				sSQL = sSQL & ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQL = sSQL & ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQL = sSQL & ", [BinLocationID] = " & .BinLocationID
				sSQL = sSQL & ", [Quantity] = " & .Quantity
				sSQL = sSQL & ", [SOHQuantity] = " & .SOHQuantity
				sSQL = sSQL & ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID
				sSQL = sSQL & ", [PendingQty] = " & .PendingQty
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID
			End With
		Catch exError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Only builds the delete text; the caller runs it, often in a batch with other statements.
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_BatchPickJobBatchBin(ByVal typFML_BatchPickJobBatchBin As _
	 cls_FML_BatchPickJobBatchBin, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [FML_BatchPickJobBatchBin] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typFML_BatchPickJobBatchBin.ID
		Catch exError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Selects every batch bin row of one pick job with grade and bin location codes and
	''' descriptions in the current language, available stock, the line's product and UOM, and two
	''' helper columns that the job Get and its callers use.
	''' </summary>
	Public Shared Function GetSQL_FML_BatchPickJobBatchBin(ByVal lBatchPickJobID As _
	 Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL = sSQL & "  [FML_BatchPickJobBatchBin].[ID] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[BatchPickJobID] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[BatchPickJobLineID] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[SerialBatch] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[GradeID] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[UseByDate] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[MfgDate] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[BinLocationID] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[Quantity] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[SOHQuantity] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[ProdWHBatchBinID] "
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[PendingQty] "

			' When lStatusID matches the status value read from the BATCH_PICK_JOB_STATUS
			' parameter, the row's SOHQuantity is returned as PrevReservedQty, meaning this job
			' already holds that stock. For any other status PrevReservedQty is 0, so nothing is
			' added back to AvailQty later.
			If lStatusID = clsParamVar.GetID(typConnection, "BATCH_PICK_JOB_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False) Then
				sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[SOHQuantity] AS PrevReservedQty "
			Else
				sSQL = sSQL & ", CAST(0 AS Decimal(18,6)) AS PrevReservedQty "
			End If

			' A copy of the bin id, returned under another name so a caller can compare it with
			' ProdWHBatchBinID after the user changes the bin.
			sSQL = sSQL & ", [FML_BatchPickJobBatchBin].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] "

			sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", _
			 "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")

			sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", _
			 "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")

			sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", _
			 "P_Grade", "P_Grade_ML", "GradeCode")

			sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", _
			 "P_Grade", "P_Grade_ML", "GradeDesc")

			sSQL = sSQL & ", [WMS_BinLocation].[ID] AS [BinLocationID] "

			' Free stock in the warehouse batch bin before this job's own reservation is added
			' back by the job Get.
			sSQL = sSQL & ", [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] AS [AvailQty] "

			sSQL = sSQL & ", [WMS_ProdWHBatchBin].[LastReceiptDate] "

			sSQL = sSQL & ", [FML_BatchPickJobLine].[ProductUOMID] "

			sSQL = sSQL & ", [FML_BatchPickJobLine].[ProductID] "

			sSQL = sSQL & " FROM [FML_BatchPickJobBatchBin] "
			' All joins are LEFT JOINs, so a job row missing its line, grade or bin still comes
			' back, with nulls in the joined columns.
			sSQL = sSQL & " LEFT JOIN FML_BatchPickJobLine ON FML_BatchPickJobLine.ID = FML_BatchPickJobBatchBin.BatchPickJobLineID "
			sSQL = sSQL & " LEFT JOIN [Param] AS [P_Grade] ON [P_Grade].[ID] = [FML_BatchPickJobBatchBin].[GradeID] "

			sSQL = sSQL & " LEFT JOIN [Param_ML] AS [P_Grade_ML] ON [P_Grade_ML].[ParamID] = [P_Grade].[ID] "
			' The language filter sits in the join condition rather than the WHERE clause, so a
			' missing translation gives a null code instead of dropping the row.
			sSQL = sSQL & " AND [P_Grade_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

			sSQL = sSQL & " LEFT JOIN [WMS_ProdWHBatchBin] ON [WMS_ProdWHBatchBin].[ID] = [FML_BatchPickJobBatchBin].[ProdWHBatchBinID] "

			sSQL = sSQL & " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] "

			sSQL = sSQL & " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = "
			sSQL = sSQL & " [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

			sSQL = sSQL & "WHERE [FML_BatchPickJobBatchBin].[BatchPickJobID] = " & lBatchPickJobID
			sSQL = sSQL & "ORDER BY [FML_BatchPickJobBatchBin].ID "
		Catch exError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Returns the stock this job reserved and, unless bDoNotDelete is True, deletes the job's
	''' batch bin rows. The inner query sums SOHQuantity per ProdWHBatchBinID, so each warehouse
	''' batch bin is decremented once by its total: two job rows of 5 and 7 on the same bin lower
	''' ReservedQty by 12.
	''' </summary>
	Public Shared Function GetSQL_RollbackReservations(ByVal lBatchPickJobID As Long, ByVal bDoNotDelete As Boolean, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL &= "           UPDATE " & vbCrLf
			sSQL &= "              [WMS_ProdWHBatchBin] " & vbCrLf
			sSQL &= "           SET " & vbCrLf
			sSQL &= "              [ReservedQty] = [ReservedQty] - [FML_BatchPickJobBatchBin].[SOHQuantity] " & vbCrLf
			sSQL &= "           FROM " & vbCrLf
			sSQL &= "            ( " & vbCrLf
			sSQL &= "               [WMS_ProdWHBatchBin] " & vbCrLf
			sSQL &= "             " & vbTab & "INNER JOIN " & vbCrLf
			sSQL &= "                  ( SELECT " & vbCrLf
			sSQL &= "                      SUM([FML_BatchPickJobBatchBin].[SOHQuantity]) as SOHQuantity, " & vbCrLf
			sSQL &= "                      [FML_BatchPickJobBatchBin].[ProdWHBatchBinID] " & vbCrLf
			sSQL &= "                    FROM " & vbCrLf
			sSQL &= "                       [FML_BatchPickJobBatchBin] " & vbCrLf
			' Rows with a ProdWHBatchBinID of 0 or less are left out of the sum, so they never
			' change any warehouse batch bin.
			sSQL = sSQL & "             " & vbTab & "     WHERE  [FML_BatchPickJobBatchBin].[BatchPickJobID] = " & lBatchPickJobID & " AND ProdWHBatchBinID > 0 " & vbCrLf
			sSQL &= "             " & vbTab & "     GROUP BY [ProdWHBatchBinID] " & vbCrLf
			sSQL &= "             " & vbTab & "   ) AS FML_BatchPickJobBatchBin " & vbCrLf
			sSQL &= "              " & vbTab & "   ON " & vbCrLf
			sSQL &= "              " & vbTab & "   ( " & vbCrLf
			sSQL &= "                      [WMS_ProdWHBatchBin].[ID] = [FML_BatchPickJobBatchBin].[ProdWHBatchBinID] " & vbCrLf
			sSQL &= "                  ) " & vbCrLf
			sSQL &= "            ) " & vbCrLf
			' The DELETE is appended after the UPDATE because the UPDATE reads the SOHQuantity
			' values of the rows the DELETE removes; the two must run in this order. With
			' bDoNotDelete True the rows and their SOHQuantity remain.
			If bDoNotDelete = False Then
				sSQL = sSQL & " DELETE FROM [FML_BatchPickJobBatchBin] WHERE [BatchPickJobID] = " & lBatchPickJobID & vbNewLine
			End If
		Catch exError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' sSearchClause is appended straight after the table name, so it must be empty or start with
	''' its own WHERE or ORDER BY text. Only the first returned row is loaded; an empty result or an
	''' error gives a default object.
	''' </summary>
	Public Shared Function GetFML_BatchPickJobBatchBin(ByVal sSearchClause As _
	 String, ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJobBatchBin
		Dim FML_BatchPickJobBatchBin As New cls_FML_BatchPickJobBatchBin
		Try
			Dim sSQL As String = ""

			sSQL = " SELECT * "
			sSQL = sSQL & " ,0 AS ProductID "
			sSQL = sSQL & "  FROM "
			sSQL = sSQL & " FML_batchpickjobBatchBin "
			sSQL = sSQL & sSearchClause
			Dim DS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			' The connector returns three results: an error in the check, True for no rows, or
			' rows to read.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(DS)
				Case DBConnector.TrueFalseErrorType.Error
					'An error was encountered while trying the determine if the
					'  Dataset is Empty.
					typConnection.chlHandler.Err_Handler( _
					 System.Reflection.MethodBase.GetCurrentMethod.Name, _
					 typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.True
					'No rows returned
					gcmlFunction.SetDefault(DS, "")
				Case Else
					FML_BatchPickJobBatchBin = Populate_FML_BatchPickJobBatchBin(DS.Tables(0).DefaultView, 0, typConnection)
			End Select
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler( _
			 System.Reflection.MethodBase.GetCurrentMethod.Name, _
			 exError, MsgBoxStyle.Critical)
		End Try
		Return FML_BatchPickJobBatchBin
	End Function


	''' <summary>
	''' Runs the job select, then replaces each row's AvailQty with the free stock of its warehouse
	''' batch bin plus everything this job already reserved there, converted to the row's UOM.
	''' Returns the data set even when it is empty, and Nothing only after an exception.
	''' </summary>
	Public Shared Function GetFML_BatchPickJobBatchBin(ByVal lPickJobID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As DataSet
		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_FML_BatchPickJobBatchBin(lPickJobID, lStatusID, typConnection)

			Dim DS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(DS)
				Case DBConnector.TrueFalseErrorType.Error
					'An error was encountered while trying the determine if the
					'  Dataset is Empty.
					typConnection.chlHandler.Err_Handler( _
					 System.Reflection.MethodBase.GetCurrentMethod.Name, _
					 typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.True
					'No rows returned
					gcmlFunction.SetDefault(DS, "")
				Case Else
					' Sorting by ProductUOMID puts rows with the same UOM next to each other, so
					' the conversion below runs once per UOM instead of once per row.
					Dim dvProductUOM As New Data.DataView(DS.Tables(0))
					dvProductUOM.Sort = "ProductUOMID"

					' Sorting by bin groups the rows of each warehouse batch bin, so each bin is
					' handled once.
					Dim dvProdWHBatchBinID As New Data.DataView(DS.Tables(0))
					dvProdWHBatchBinID.Sort = "ProdWHBatchBinID"

					Dim lProdWHBatchBinID As Long
					Dim lCurrentProdWHBatchBinID As Long
					Dim lProductUOMID As Long
					Dim dAvailQty As Decimal
					Dim dStockOnHandQty As Decimal
					Dim iLoopA As Integer
					Dim iLoopC As Integer
					For iLoopA = 0 To dvProdWHBatchBinID.Count - 1 Step 1
						With dvProdWHBatchBinID.Item(iLoopA)
							lProdWHBatchBinID = CLng(.Item("ProdWHBatchBinID"))

							' lCurrentProdWHBatchBinID starts at 0, so rows with a
							' ProdWHBatchBinID of 0 are never processed and keep the AvailQty from
							' the select.
							If lProdWHBatchBinID <> lCurrentProdWHBatchBinID Then
								lCurrentProdWHBatchBinID = lProdWHBatchBinID

								' The UOM view now holds only the rows on this bin. Writing
								' AvailQty through it changes the same table rows the outer view
								' walks, and the outer order is unaffected because it sorts only
								' on ProdWHBatchBinID.
								dvProductUOM.RowFilter = "ProdWHBatchBinID = " & lProdWHBatchBinID

								' Every row on the same bin joins the same WMS_ProdWHBatchBin
								' record, so the current row's AvailQty holds the bin's free
								' stock.
								dAvailQty = gcmlFunction.GetValue(.Item("AvailQty").ToString, 6)

								For iLoopC = 0 To dvProductUOM.Count - 1 Step 1
									' Adds back this job's own earlier reservations: free stock 10
									' with two rows each holding 5 gives 20. When PrevReservedQty
									' is 0, nothing is added.
									dAvailQty += dvProductUOM.Item(iLoopC).Item("PrevReservedQty")
								Next iLoopC

								' Reset so the first row on the bin always triggers a conversion.
								lProductUOMID = 0

								For iLoopC = 0 To dvProductUOM.Count - 1 Step 1
									If lProductUOMID <> dvProductUOM.Item(iLoopC).Item("ProductUOMID") Then
										lProductUOMID = dvProductUOM.Item(iLoopC).Item("ProductUOMID")
										' dAvailQty is in stock units; this converts it into the
										' row's UOM, and the result is reused for the following
										' rows with the same ProductUOMID.
										dStockOnHandQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lProductUOMID, dAvailQty, typConnection)
									End If

									dvProductUOM.Item(iLoopC).Item("AvailQty") = dStockOnHandQty
								Next iLoopC
							End If
						End With
					Next iLoopA

					' Accepts the AvailQty edits so the rows are not marked as modified, and a
					' later update or save does not treat them as user changes.
					DS.AcceptChanges()

					gcmlFunction.SetDefault(DS, "")
			End Select

			Return DS
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' An empty list returns True without touching the database. Each row is inserted in its own
	''' ExecTransaction call, and its new ID is read back at once. The loop stops at the first
	''' failed insert and returns False; rows inserted before it already have their IDs.
	''' </summary>
	Public Shared Function SaveBatchPickJobBatchBins(ByVal typBatchBins As List(Of cls_FML_BatchPickJobBatchBin), ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean

		Try
			If typBatchBins.Count = 0 Then
				Return True
			End If

			Dim iBatchBinLoop As Integer

			Dim sSQL As String = ""

			For iBatchBinLoop = 0 To typBatchBins.Count - 1 Step 1
				sSQL = clsBatchPickJobBatchBin.GetSQL_Insert_FML_BatchPickJobBatchBin(typBatchBins.Item(iBatchBinLoop), typConnection) & vbNewLine
				bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
				If bSuccess = False Then
					Exit For
				End If

				' Identity must be read right after this row's insert and before the next one,
				' because it returns the most recently generated ID.
				typBatchBins.Item(iBatchBinLoop).ID = typConnection.dbcConnector.Identity()
				If bSuccess = False Then
					Exit For
				End If
			Next iBatchBinLoop
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
			bSuccess = False
		End Try

		Return bSuccess
	End Function

End Class
