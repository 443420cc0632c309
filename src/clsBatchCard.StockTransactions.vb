' Builds and posts the stock movements and cost updates for completing a batch card.
' CreateTransactions collects finished-goods receipts from PopulateCompletionTrans and WIP
' book-outs from GetLineTransactions into one list. It rejects the list through
' CheckTransactionsInStocktake if any matching batch-bin is flagged in stocktake, then saves the
' transactions, updates stock levels and writes a history row. UpdateProductCosts separately
' totals material, packaging, labour and overhead cost, then stores per-unit values on the batch
' card and product. Failures go to the connection's handler and come back as False or Nothing.
Imports System
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICSGrid
Imports AdvancedSearch
Imports ICS_Enums
Imports clsCustomerOrder
Imports ManageParameters
Imports clsProductionValidation
Imports Pricing
Imports ICS_Security
Imports AdvancedTextBox

Partial Public Class clsBatchCard
	Implements iGetDetails

#Region "Properties & Variables"

#End Region '====================================================  End Properties & Variables

#Region "Functions"
#Region "Setup Tables"
	Public Shared Function GetBatchCommittments(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As DataView
		Try
			Dim strSQL As String = ""
			strSQL &= " SELECT * FROM ( "
			strSQL &= "   SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID" & vbNewLine
			strSQL &= "   FROM ("
			strSQL &= "       SELECT " & vbNewLine
			strSQL &= "             [FML_BatchCardLine].[SOHStdQuantity] AS SOHQuantity"
			strSQL &= "           , [FML_BatchCardLine].[ProductID]" & vbNewLine
			strSQL &= "       FROM " & vbNewLine
			strSQL &= "           [FML_BatchCardLine] " & vbNewLine
			strSQL &= " 		WHERE [FML_BatchCardLine].[BatchCardID] = " & lBatchCardID & vbNewLine
			strSQL &= "       UNION ALL " & vbNewLine
			strSQL &= "       SELECT " & vbNewLine
			strSQL &= "             [FML_BatchCardMaterial].[SOHQuantity] AS SOHQuantity "
			strSQL &= "           , [FML_BatchCardMaterial].[ProductID]" & vbNewLine
			strSQL &= "       FROM " & vbNewLine
			strSQL &= "           [FML_BatchCardMaterial] " & vbNewLine
			strSQL &= " 		WHERE [FML_BatchCardMaterial].[BatchCardID] = " & lBatchCardID
			strSQL &= "       UNION ALL " & vbNewLine
			strSQL &= "       SELECT " & vbNewLine
			strSQL &= "           PickedQty * -1 AS SOHQuantity, ProductID "
			strSQL &= "       FROM FML_BatchCardPartsUsed "
			strSQL &= "       WHERE FML_BatchCardPartsUsed.BatchCardID = " & lBatchCardID
			strSQL &= " 	) AS [FML_BatchCardLine] " & vbNewLine
			strSQL &= "   GROUP BY ProductID " & vbNewLine
			strSQL &= " ) AS Lines WHERE SOHQuantity > 0 " & vbNewLine

			Dim dsTables As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			' True (empty) and False both give a view, so a card with no outstanding quantity
			' returns an empty view; Nothing means an error was reported.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTables)
			Case TrueFalseErrorType.True, TrueFalseErrorType.False
				Return New DataView(dsTables.Tables(0))
			Case TrueFalseErrorType.Error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Return Nothing
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return Nothing
		End Try

	End Function

	Private Shared Function CreateTransactions(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bResult As Boolean
		' Starts at the default date and is raised by PopulateCompletionTrans to the latest
		' completion date of the lines it posts; GetLineTransactions then uses it as the WIP
		' document date, so completion lines must be processed first.
		Dim dteTransLastCompletionDate As DateTime
		Try
			Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
			Dim strSQL As String = ""
			Dim typHistory As New cls_FML_BatchCardHistory
			'Create "to FG" transactions
			If PopulateCompletionTrans(typBatchCard, lstTransactions, dteTransLastCompletionDate, typConnection) = False Then
				Return False
			End If


			'Create "from WIP" transactions
			bResult = GetLineTransactions(typBatchCard, lstTransactions, dteTransLastCompletionDate, typConnection)

			' When no line changed, the list is empty and nothing is saved, but a history row is
			' still written.
			If bResult = True AndAlso lstTransactions.Count > 0 Then
				'If TR-452 then if the bin location is in stocktake an error message is displayed if trying to complete stock into that bin location.
				If CheckTransactionsInStocktake(lstTransactions, typConnection) = False Then
					Return False
				End If

				' All transactions are saved in one database transaction; stock levels are updated
				' only if that save succeeded.
				strSQL = clsStockTransaction.SaveStocktransactions(lstTransactions, typConnection)
				bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

				If bResult = True Then
					bResult = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, True, False)
				End If
			End If

			'history
			If bResult = True Then
				typHistory.BatchCardID = typBatchCard.ID
				' A partial completion and a full completion are logged as different history
				' actions.
				If typBatchCard._IsPartialCompletion = True Then
					typHistory.ActionType = eBatchCardHistoryAction.PartialCompletion
				Else
					typHistory.ActionType = eBatchCardHistoryAction.Completed
				End If
				typHistory.UserID = typConnection.chlHandler.UserID
				typHistory.LogWhen = Now
				strSQL = clsBatchCardHistory.GetSQL_Insert_FML_BatchCardHistory(typHistory, typConnection)
				bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
			End If

			Return bResult

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Validates all of the batches that are being transacted and if in stocktake and the change to the stock level would put the stock level less than the stocktake level 
	''' then an error message is displayed.
	''' </summary>
	''' <param name="lstTransactions">List of transactions that are to take place as part of the completion process.</param>
	''' <returns>Returns the result of the validation.</returns>
	''' <remarks></remarks>
	Friend Overloads Shared Function CheckTransactionsInStocktake(ByVal lstTransactions As List(Of cls_WMS_StockTransaction), ByVal typConnection As clsConnectionVars) As Boolean

		' Builds one query with a SELECT per transaction, joined by UNION ALL. Each SELECT matches
		' product, batch, dates, bin and warehouse, and the outer filter keeps rows whose
		' InStocktake flag is 1. For example, two transactions give two SELECTs and one UNION ALL.
		' CreateTransactions calls this only with a non-empty list.
		Try

			Dim strSQL As String = ""
			' Get the delivery records of each of the book-outs for the batch card and if in stocktake then display and warning message and exit.
			strSQL = "SELECT TOP 1 ID FROM (" & vbNewLine
			For i As Integer = 0 To lstTransactions.Count - 1
				Dim typTrans As cls_WMS_StockTransaction
				typTrans = lstTransactions(i)
				If i > 0 Then
					strSQL = strSQL & " UNION ALL " & vbNewLine
				End If
				strSQL = strSQL & " SELECT ID, InStockTake FROM WMS_ProdWHBatchBin " & vbNewLine
				strSQL = strSQL & " WHERE ProductID = " & typTrans.ProductID & vbNewLine
				strSQL = strSQL & " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(typTrans.Serial_Batch) & vbNewLine
				' A date whose year is 1 is an unset DateTime and is matched against NULL rather
				' than compared.
				If typTrans.MfgDate.Year > 1 Then
					strSQL = strSQL & " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typTrans.MfgDate) & vbNewLine
				Else
					strSQL = strSQL & " AND MfgDate IS NULL" & vbNewLine
				End If
				If typTrans.UseByDate.Year > 1 Then
					strSQL = strSQL & " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(typTrans.UseByDate) & vbNewLine
				Else
					strSQL = strSQL & " AND UseByDate IS NULL" & vbNewLine
				End If
				strSQL = strSQL & "  AND BinLocationID = " & typTrans.BinLocationID & vbNewLine
				strSQL = strSQL & "  AND WarehouseID = " & typTrans.WarehouseID & vbNewLine
			Next
			strSQL = strSQL & " ) AS Stock WHERE InStocktake = 1 " & vbNewLine

			'Run the check
			Dim dsTables As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			' An empty result means no targeted batch-bin is in stocktake. Any row shows message
			' clsBatchCard_11 and blocks the completion.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTables)
			Case TrueFalseErrorType.True
				Exit Select
			Case TrueFalseErrorType.False
				typConnection.chlHandler.MLMsg_Handler("clsBatchCard_11", MsgBoxStyle.Exclamation)
				Return False
			Case TrueFalseErrorType.Error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Return False
			End Select

			Return True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		' Reached only after an exception, so exceptions also give False.
		Return False
	End Function


	''' <summary>
	''' Creates one receipt per completion line whose quantity or grade has changed since it was
	''' loaded. The product and its traceability rule are fetched from the first such line and
	''' reused for every later line. dteLastCompleted is passed ByRef and is raised to the latest
	''' completion date among the lines posted.
	''' </summary>
	Private Shared Function PopulateCompletionTrans(ByVal typBatchCard As cls_FML_BatchCard, ByVal _
	  lstCompTrans As List(Of cls_WMS_StockTransaction), ByRef dteLastCompleted As Date, ByVal typConnection As clsConnectionVars) As Boolean

		Try
			Dim intLines As Integer
			Dim typTrans As New cls_WMS_StockTransaction
			Dim typProdWareHouse As cls_WMS_ProdWH
			Dim strWhere As String = ""
			Dim typAltUOM As cls_ProdAltUOM
			Dim lProductTraceabilityID As Long = -1
			Dim typProductTraceRule As cls_ProductTraceability = Nothing
			Dim typProduct As cls_Product = Nothing
			Dim typDefDefault As clsDefaultValueVar = Nothing
			Dim dteUseByDate As DateTime

			With typBatchCard
				For intLines = 0 To .CompletionLines.Length - 1
					With .CompletionLines(intLines)
						' Lines with zero actual quantity produce no transaction.
						If .ActualQty = 0 Then
							Continue For
						End If

						' A line whose quantity and grade both equal their original values
						' produces no transaction.
						If .ActualQty = ._OrigActualQty AndAlso .GradeID = ._OrigGradeID Then
							Continue For
						End If

						If IsNothing(typProduct) = True Then
							typProduct = clsProduct.GetProduct(typConnection, .ProductID, False, True)
						End If

						If IsNothing(typProductTraceRule) = True Then
							typProductTraceRule = clsProductTraceability.GetProductTraceabilityRule(._TraceabilityID, typConnection)
						End If

						If dteLastCompleted < .CompletionDate Then
							dteLastCompleted = .CompletionDate
						End If

						'Create the transactions
						typTrans = New cls_WMS_StockTransaction
						strWhere = " WHERE WarehouseID = " & .WarehouseID
						strWhere &= " AND ProductID = " & .ProductID
						typProdWareHouse = clsProductWarehouse.GetWMS_ProdWH(typConnection, strWhere, True)
						' An ID of 0 means the product has no record in this warehouse. The method
						' returns False, so CreateTransactions saves nothing.
						If typProdWareHouse.ID = 0 Then
							ShowProdWHError(.WarehouseID, .ProductID, typConnection)
							Return False
						End If

						'Work out if this is to be the base UOM or a conversion
						typAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lProductTraceabilityID, .ProductID, .UOMID)

						typTrans.PrincipalID = -1
						typTrans.ProductID = .ProductID
						typTrans.WarehouseID = .WarehouseID
						typTrans.BinLocationID = typProdWareHouse.BinLocationID
						' Batch, manufacture date and use-by date are set only when the
						' traceability rule allows them to be entered.
						If typProductTraceRule.BatchSerialEnterable = True Then
							typTrans.Serial_Batch = .SerialBatch
						End If
						If typProductTraceRule.ManufactureDateEnterable = True Then
							' _typDefault is a shared cache of the BATCH_CARD defaults, created
							' the first time a line needs it.
							If _typDefault Is Nothing Then
								_typDefault = New clsDefaultValueVar(typConnection, "BATCH_CARD")
							End If
							' The manufacture date is the completion date without its time. It is
							' set when the POPULATE_MFG_DATE default equals the Yes parameter ID,
							' or when the rule requires a manufacture date.
							If CLng(Val(_typDefault.GetValue("POPULATE_MFG_DATE", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) _
							  Or typProductTraceRule.ManufactureDateRequired = True Then
								typTrans.MfgDate = .CompletionDate.Date
							End If
						End If
						If typProductTraceRule.UseByDateEnterable = True Then
							' The line's own use-by date wins. Otherwise it is calculated from the
							' product and the completion date. A calculated date equal to the
							' completion date is rejected with clsBatchCard_10 only when a use-by
							' date is required.
							If .UseByDate.Year > 1 Then
								dteUseByDate = .UseByDate
							Else
								dteUseByDate = clsProduct.GetUseByDate(.ProductID, .CompletionDate.Date, typConnection, Nothing)
								If dteUseByDate = .CompletionDate.Date AndAlso typProductTraceRule.UseByDateRequired = True Then
									typConnection.chlHandler.MLMsg_Handler("clsBatchCard_10", MsgBoxStyle.Exclamation)
									Return False
								End If
							End If
							typTrans.UseByDate = dteUseByDate
						End If
						' The line's grade is used if positive. Otherwise, products needing
						' mandatory QA release take a QA default grade: FINISHED_PRODUCT_QAGRADE
						' when the product group's enum value is 1, else BATCH_QAGRADE. Other
						' products leave the grade unset.
						If .GradeID > 0 Then
							typTrans.GradeID = .GradeID
						ElseIf typProduct.MandQARelease = YesNoType.Yes Then
							If typDefDefault Is Nothing Then
								typDefDefault = New clsDefaultValueVar(typConnection, "QA")
							End If
							If clsParamVar.GetEnum(typConnection, "PRODUCT_GROUP", typProduct.ProductGroupID, ManageParameters.ReturnTypes.ID, False) = 1 Then
								typTrans.GradeID = CLng(Val(typDefDefault.GetValue("FINISHED_PRODUCT_QAGRADE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
							Else
								typTrans.GradeID = CLng(Val(typDefDefault.GetValue("BATCH_QAGRADE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
							End If
						End If



						' Qty is in base units and TransactionQty in the line's UOM. For example,
						' 4 boxes with a conversion of 12 give Qty 48 and TransactionQty 4.
						typTrans.Qty = .ActualQty * typAltUOM.ConversionQty

						typTrans.TransactionDate = Now
						typTrans.DocumentDate = .CompletionDate
						typTrans.TransactionType = StockTransType.BATCHCARDCOMPLETION
						typTrans.ReferenceID = typBatchCard.ID
						typTrans.UserID = typConnection.chlHandler.UserID
						typTrans.UOMID = typAltUOM.ID
						typTrans.TransactionQty = .ActualQty
						If .PackageNumberID > 0 Then
							typTrans.PackageID = ._PackageID
						End If
						' The reversal is made only when the quantity is unchanged. It is added
						' before the new transaction, so a grade change from A to B on 10 units
						' posts -10 at A, then +10 at B.
						If .GradeID <> ._OrigGradeID And .ActualQty = ._OrigActualQty Then
							'If ony the grade is changed on the line then create a reversing transaction for the original grade ID 
							'as the cls_WMS_ProdWHBatchBin table has a unique constraint to include GradeID.
							Dim typTransR As cls_WMS_StockTransaction = typTrans.Clone(typConnection)
							typTransR = typTrans.Clone(typConnection)
							typTransR.Qty *= -1
							typTransR.TransactionQty *= -1
							typTransR.GradeID = ._OrigGradeID
							lstCompTrans.Add(typTransR)
						End If
						lstCompTrans.Add(typTrans)
					End With
				Next
			End With


			' If an exception is caught, the function falls through and returns the default False.
			Return True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Looks up the product and warehouse display names by ID and passes them, product first, as
	''' the parameters of message clsBatchCard_1.
	''' </summary>
	Private Shared Sub ShowProdWHError(ByVal lWarehouseID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars)
		Try
			Dim wh As New clsWarehouse
			Dim prd As New clsProduct
			Dim strWarehouse As String = ""
			Dim strProduct As String = ""
			wh.GetDetails(lWarehouseID, strWarehouse, "", "", "", eSearchField.ID, typConnection.chlHandler)
			prd.GetDetails(lProductID, strProduct, "", "", "", eSearchField.ID, typConnection.chlHandler)
			typConnection.chlHandler.MLMsg_Handler("clsBatchCard_1", MsgBoxStyle.Exclamation, New String(1) {strProduct, strWarehouse})
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' This function will prepare the information to be submitted to the database to update the 
	''' Stock transaction table
	''' </summary>
	''' <param name="typBatchCard">the card used for finding details</param>
	''' <returns>Returns True if the transactions were added to the list</returns>
	''' <remarks></remarks>
	Friend Overloads Shared Function GetLineTransactions(ByVal typBatchCard As cls_FML_BatchCard, ByVal _
	   lstTrans As List(Of cls_WMS_StockTransaction), ByVal dteLastCompleted _
	   As DateTime, ByVal typConnection As clsConnectionVars) As Boolean

		' Every parts-used row with a positive ProductID is booked out of the WIP bin of the batch
		' card's warehouse. Rows with ProductID of 0 or less are skipped. Returns True once all
		' rows are added; an exception returns the default False.
		Try
			Dim intLines As Integer
			Dim strWhere As String = ""
			Dim lSpecificGradeID As Long
			Dim lUOMID As Long
			Dim typTrans As cls_WMS_StockTransaction
			Dim typProdWareHouse As cls_WMS_ProdWH
			Dim typAltUOM As cls_ProdAltUOM

			' The WIP bin comes from the batch card's warehouse, not from each part row.
			Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, typBatchCard.WarehouseID, True, False)

			lSpecificGradeID = -1  'if the selected grade is less than zero then use whatever grade is available

			For intLines = 0 To typBatchCard.CompletionPartsUsed.Count - 1
				With typBatchCard.CompletionPartsUsed.Item(intLines)
					If .ProductID > 0 Then
						strWhere = " WHERE WarehouseID = " & typBatchCard.WarehouseID
						strWhere &= " AND ProductID = " & .ProductID
						typProdWareHouse = clsProductWarehouse.GetWMS_ProdWH(typConnection, strWhere, True)
						'If the product no longer exists in the warehouse cancel the operation
						If typProdWareHouse.ID = 0 Then
							ShowProdWHError(typBatchCard.WarehouseID, .ProductID, typConnection)
							Return False
						End If
						'Work out if this is to be the base UOM or a conversion
						lUOMID = .UOMID
						typAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lSpecificGradeID, .ProductID, lUOMID)

						typTrans = New cls_WMS_StockTransaction
						typTrans.WarehouseID = typBatchCard.WarehouseID
						typTrans.PrincipalID = -1
						typTrans.ProductID = .ProductID
						' Every book-out goes to the WIP location, which is also marked on the
						' transaction through _IsWIPLocation.
						typTrans.BinLocationID = typWarehouse.WIPBinLocationID
						typTrans.Serial_Batch = .SerialBatch.ToString
						typTrans.GradeID = .GradeID

						' Both quantities are the negated used quantity with no conversion. For
						' example, UsedQty 5 gives -5 for each.
						typTrans.Qty = .UsedQty * (-1)
						typTrans.TransactionQty = .UsedQty * (-1)
						typTrans.TransactionType = StockTransType.BATCHCARDCOMPLETION
						typTrans.ReferenceID = typBatchCard.ID
						typTrans.UserID = typConnection.chlHandler.UserID
						typTrans.UOMID = .UOMID
						' All book-outs carry the latest completion date found while building the
						' receipts.
						typTrans.DocumentDate = dteLastCompleted
						' Dates are copied only when the row holds a value; otherwise they stay
						' unset and later match NULL in the stocktake check.
						If Not IsDBNull(.UseByDate) Then typTrans.UseByDate = .UseByDate
						If Not IsDBNull(.MfgDate) Then typTrans.MfgDate = .MfgDate
						typTrans._IsWIPLocation = True
						lstTrans.Add(typTrans)
					End If
				End With
			Next

			Return True
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

#End Region 'Setup Tables
#Region "Update Tables"
	''' <summary>
	''' Child batch cards must already have their costs updated, otherwise nothing is done. Labour
	''' and overhead start from the card's hours times the work centre's hourly rates. Material and
	''' packaging come from cost prices at the completion date, or from sub-batch totals. The totals
	''' go to time cards, and per-unit values go to the batch card and the product, with a history
	''' row last.
	''' </summary>
	Private Shared Function UpdateProductCosts(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
		Try
			Dim strSQL As String = ""
			Dim dvParts As DataView
			Dim dvSubBatch As DataView
			Dim ProdCosts() As Pricing.cls_ProductCost

			If ChildBatchesNotUpdated(typBatchCard, typConnection) = True Then
				Return False
			End If
			dvParts = GetProductsUsed(typBatchCard.ID, typConnection)
			If dvParts Is Nothing OrElse dvParts.Table Is Nothing Then
				'error
				Return False
			End If
			dvSubBatch = GetSubBatchCardCosts(typBatchCard.ID, typConnection)
			If dvSubBatch Is Nothing OrElse dvSubBatch.Table Is Nothing Then
				'error
				Return False
			End If

			Dim typWorkCen As cls_MFG_WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typBatchCard.FMWorkCentre.WorkCentreID, typConnection)
			Dim curHourlyRate As Decimal = CDec(typWorkCen.DirectHour)
			Dim curOverheadRate As Decimal
			' With no positive overhead rate, the overhead rate stays 0, so overhead hours add no
			' cost.
			If typWorkCen.OverheadHour > 0 Then
				curOverheadRate = CDec(typWorkCen.OverheadHour)
			End If
			ProdCosts = Pricing.clsProductCost.GetBatchProductCosts(typConnection.dbcConnector, typConnection.chlHandler, dvParts, typBatchCard.CompletionDate)

			' The shared precision is loaded once (-1 means not yet loaded), and a stored value of
			' 0 falls back to 2 decimal places.
			If _iNumDigitsRounding = -1 Then
				Dim typDefault As New clsDefaultValueVar(typConnection, "PRODUCT_COST")
				_iNumDigitsRounding = CInt(Val(typDefault.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
				If _iNumDigitsRounding = 0 Then
					_iNumDigitsRounding = 2
				End If
			End If

			' For example, 3.5 hours at a rate of 40 gives 140.00 labour before any sub-batch
			' costs are added.
			Dim curCompTotalLabourCost As Decimal = gcmlFunction.RoundNumber(typBatchCard.Hours * curHourlyRate, _iNumDigitsRounding)
			Dim curCompTotalOverheadCost As Decimal = gcmlFunction.RoundNumber(typBatchCard.OverheadHours * curOverheadRate, _iNumDigitsRounding)
			Dim curCompTotalMaterialCost As Decimal
			Dim curCompTotalPackageCost As Decimal
			Dim curTotalQty As Decimal
			Dim i, j As Integer

			' Both views are filtered to the current product. If a sub batch card supplies it,
			' that card's stored totals are used instead of quantity times cost price.
			For i = 0 To ProdCosts.Length - 1
				dvSubBatch.RowFilter = "ProductID = " & ProdCosts(i).ProductID
				dvParts.RowFilter = "ProductID = " & ProdCosts(i).ProductID
				If dvSubBatch.Count > 0 Then
					' A packaging sub-batch puts all four of its totals into packaging. Otherwise,
					' each total goes to its own category, and a product absent from the parts
					' view counts as non-packaging.
					If dvParts.Count > 0 AndAlso dvParts.Item(0).Item("IsPackaging") = YesNoType.Yes Then
						curCompTotalPackageCost += dvSubBatch.Item(0).Item("TotalMaterialCost")
						curCompTotalPackageCost += dvSubBatch.Item(0).Item("TotalLabourCost")
						curCompTotalPackageCost += dvSubBatch.Item(0).Item("TotalOverheadCost")
						curCompTotalPackageCost += dvSubBatch.Item(0).Item("TotalPackagingCost")
					End If
					If dvParts.Count = 0 OrElse dvParts.Item(0).Item("IsPackaging") <> YesNoType.Yes Then
						curCompTotalMaterialCost += dvSubBatch.Item(0).Item("TotalMaterialCost")
						curCompTotalLabourCost += dvSubBatch.Item(0).Item("TotalLabourCost")
						curCompTotalOverheadCost += dvSubBatch.Item(0).Item("TotalOverheadCost")
						curCompTotalPackageCost += dvSubBatch.Item(0).Item("TotalPackagingCost")
					End If
				Else
					' A product can appear twice, once as packaging and once not, so each row adds
					' quantity times cost price to its own total. For example, 2.5 at 4.00 adds
					' 10.00.
					For j = 0 To dvParts.Count - 1
						curTotalQty = gcmlFunction.GetValue(dvParts.Item(j).Item("Qty").ToString, 6)
						If dvParts.Item(j).Item("IsPackaging") = YesNoType.Yes Then
							curCompTotalPackageCost += curTotalQty * ProdCosts(i).CostPrice
						Else
							curCompTotalMaterialCost += curTotalQty * ProdCosts(i).CostPrice
						End If
					Next
				End If

			Next

			'Update stock cost to timecard table.
			If clsTimeCard.SetTotalLabourCost(0, typBatchCard.ID, curCompTotalLabourCost, curCompTotalOverheadCost, typConnection) = False Then
				Return False
			End If

			'Update stock cost
			curCompTotalMaterialCost = gcmlFunction.RoundNumber(curCompTotalMaterialCost / typBatchCard.QtyCompleted, _iNumDigitsRounding)
			curCompTotalLabourCost = gcmlFunction.RoundNumber(curCompTotalLabourCost / typBatchCard.QtyCompleted, _iNumDigitsRounding)
			curCompTotalOverheadCost = gcmlFunction.RoundNumber(curCompTotalOverheadCost / typBatchCard.QtyCompleted, _iNumDigitsRounding)
			curCompTotalPackageCost = gcmlFunction.RoundNumber(curCompTotalPackageCost / typBatchCard.QtyCompleted, _iNumDigitsRounding)

			strSQL &= " UPDATE FML_BatchCard "
			strSQL &= " SET TotalLabourCost = " & curCompTotalLabourCost
			strSQL &= ", TotalMaterialCost = " & curCompTotalMaterialCost
			strSQL &= ", TotalOverheadCost = " & curCompTotalOverheadCost
			strSQL &= ", TotalPackagingCost = " & curCompTotalPackageCost
			strSQL &= " WHERE ID = " & typBatchCard.ID

			'Update timecards: status to updated.
			strSQL &= " UPDATE MFG_TimeCard "
			strSQL &= " SET UpdatedFlag = " & 1
			strSQL &= " WHERE BatchCardID = " & typBatchCard.ID & vbNewLine

			Dim blnResult As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)

			If blnResult Then

				'Get UOM convertion from base to the completion process UOM.
				Dim curMatUOM As Decimal
				curMatUOM = curCompTotalMaterialCost
				Dim curLabUOM As Decimal
				curLabUOM = curCompTotalLabourCost
				Dim curOverUOM As Decimal
				curOverUOM = curCompTotalOverheadCost
				Dim curPackUOM As Decimal
				curPackUOM = curCompTotalPackageCost
				' When the card's UOM has a positive conversion quantity, each per-unit cost is
				' divided by it. For example, 12.00 with a conversion of 12 stores 1.00; otherwise
				' the values are stored unchanged.
				Dim typAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, typBatchCard.ProductID,
																																																							typBatchCard.UOMID)
				If typAltUOM.ConversionQty > 0 Then
					curMatUOM = CDec(curCompTotalMaterialCost / typAltUOM.ConversionQty)
					curLabUOM = CDec(curCompTotalLabourCost / typAltUOM.ConversionQty)
					curOverUOM = CDec(curCompTotalOverheadCost / typAltUOM.ConversionQty)
					curPackUOM = CDec(curCompTotalPackageCost / typAltUOM.ConversionQty)
				End If

				strSQL = " UPDATE Product SET LastLabourCost = " & curLabUOM
				strSQL &= ", LastOverheadCost = " & curOverUOM
				strSQL &= ", LastMaterialCost = " & curMatUOM
				' External processing cost is reset to 0, and the last production date becomes the
				' completion date without its time.
				strSQL &= ", LastExternalProcCost = 0 "
				strSQL &= ", LastPackagingCost = " & curPackUOM
				strSQL &= ", LastProductionDate = " & typConnection.dbcConnector.Date2SQL(typBatchCard.CompletionDate.Date)
				strSQL &= " WHERE ID = " & typBatchCard.ProductID
				blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)

				If blnResult Then
					'write to history log.
					blnResult = clsBatchCardHistory.InsertBatchCardHistory(typBatchCard.ID, eBatchCardHistoryAction.CostUpdate, True, typConnection)

				End If
			End If

			Return blnResult

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Sums actual line quantities and material quantities per product and packaging flag.
	''' Materials always count as non-packaging, so one product can give two rows. On error the
	''' returned view has no Table, which UpdateProductCosts treats as failure.
	''' </summary>
	Private Shared Function GetProductsUsed(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As DataView
		Dim dvData As New DataView
		Try
			Dim strSQL As String = ""
			strSQL = "SELECT SUM(Qty) AS Qty, ProductID, IsPackaging FROM (" & vbNewLine
			strSQL &= " SELECT SOHActualQty AS Qty, ProductID, IsPackaging "
			strSQL &= " FROM FML_BatchCardLine" & vbNewLine
			strSQL &= " WHERE BatchCardID = " & lBatchCardID & vbNewLine
			strSQL &= " UNION ALL " & vbNewLine
			strSQL &= " SELECT SOHQuantity AS Qty, ProductID, 0 AS IsPackaging "
			strSQL &= " FROM FML_BatchCardMaterial " & vbNewLine
			strSQL &= " WHERE BatchCardID = " & lBatchCardID
			strSQL &= ") AS Lines GROUP BY ProductID, IsPackaging "

			Dim dsTables As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTables)
			Case TrueFalseErrorType.True, TrueFalseErrorType.False
				dvData = New DataView(dsTables.Tables(0))
			Case TrueFalseErrorType.Error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return dvData
	End Function

#End Region 'Update Tables

#End Region 'Functions
End Class
