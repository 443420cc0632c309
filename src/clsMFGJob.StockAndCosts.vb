#Region "Imports"

Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA_Enums
Imports DBConnector
Imports Pricing

#End Region

Partial Public Class clsMFGJob
	Implements AdvancedTextBox.iGetDetails

#Region "Global Variables"

#End Region

#Region "Processing"


	''' <summary>
	''' This function will update the produtc whse quantities allocated to jobs
	''' </summary>
	''' <remarks></remarks>
	Public Sub ProdWH_Totals_AllJobs()
		Dim lJobPorcessStageQtyID As Long
		Dim lJobReadytoStockQtyID As Long
		Dim lJobCompleteQtyID As Long
		Dim lJobForecastQtyID As Long
		Dim lLineIDs As Long
		Dim sSqlCmd As String = ""
		Dim sSqlComma As String = ""


		lJobForecastQtyID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False)

		lJobPorcessStageQtyID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False)
		lJobReadytoStockQtyID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
		lJobCompleteQtyID = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)

		lLineIDs = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
		sSqlComma = ""

		' Only jobs in the statuses with Numfield1 2, 3 and 4 feed the committed and on-order
		' totals below. Forecast jobs (6) are totalled separately into the FCST columns.
		sSqlComma = lJobPorcessStageQtyID & ", " & lJobReadytoStockQtyID & ", " & lJobCompleteQtyID & " "


		'******* COMMIT QTY IS NEXT *******
		' PRODUCT PROCESSES LINES
		sSqlCmd = " UPDATE WMS_ProdWH"
		' Committed qty per product and warehouse is the sum of four parts. Process lines give
		' SOHQuantity times the job's outstanding qty, so 2 per unit times 10 outstanding commits
		' 20. Variances give the unallocated balance. Parts used give picked minus used, negated,
		' so picked 8 and used 3 gives -5.
		sSqlCmd &= " SET MFGCommittedQty = ISNULL(ALLLines.TotalQty, 0)"
		sSqlCmd &= " FROM WMS_ProdWH"
		' The LEFT JOIN with ISNULL sets rows with no matching jobs back to zero instead of
		' leaving an old total.
		sSqlCmd &= " LEFT JOIN ( SELECT SUM(TotalQty) As TotalQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " (SELECT "
		sSqlCmd &= " Sum(TotalJobProcessQty) As TotalQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " (SELECT (JP.SOHQuantity * J.OutstandingQuantity) AS TotalJobProcessQty , JP.ProductID, J.WarehouseID "
		sSqlCmd &= " FROM MFG_JobProcess JP"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JP.JobID	"
		sSqlCmd &= " AND J.StatusID IN (" & sSqlComma & ")"
		sSqlCmd &= " WHERE (JP.TopLevel = 0)"
		sSqlCmd &= " ) As TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"

		' ALL VARIANCES
		sSqlCmd &= " UNION ALL"
		sSqlCmd &= " 	SELECT 	"
		sSqlCmd &= "  Sum(TotalJobVarianceQty) As TotalJobVarianceQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " (SELECT "
		' Type 2 variances add their unallocated qty to the original product. Every other type
		' subtracts it.
		sSqlCmd &= " 	CASE WHEN JV.VariationType = 2 THEN "
		sSqlCmd &= " 	(JV.Quantity - JV.AmountAllocated) "
		sSqlCmd &= " 	ELSE "
		sSqlCmd &= " 	(JV.Quantity - JV.AmountAllocated) * -1 "
		sSqlCmd &= " End"
		sSqlCmd &= " 	As TotalJobVarianceQty, JV.ProductID, J.WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " MFG_JobVariance JV"
		sSqlCmd &= " 	INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
		sSqlCmd &= " 	AND J.StatusID IN (" & sSqlComma & ")"

		sSqlCmd &= " ) As TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"

		sSqlCmd &= " UNION ALL"
		sSqlCmd &= " SELECT 	"
		sSqlCmd &= "  Sum(TotalJobVarianceQty) As TotalJobVarianceQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " 	(SELECT "
		' Type 1 variances also add the same unallocated qty to NewProductID. Quantity 5 with 2
		' allocated moves 3 off ProductID and onto NewProductID.
		sSqlCmd &= " 	(JV.Quantity - JV.AmountAllocated) As TotalJobVarianceQty, JV.NewProductID As ProductID"
		sSqlCmd &= " 			, J.WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " MFG_JobVariance JV"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
		sSqlCmd &= " 	AND J.StatusID IN (" & sSqlComma & ")"

		sSqlCmd &= " WHERE(JV.VariationType = 1)"
		sSqlCmd &= " 	) As TmpTable"
		sSqlCmd &= " 	GROUP BY ProductID, WarehouseID"


		'---------------------------------
		sSqlCmd &= " UNION ALL"
		sSqlCmd &= " SELECT "
		sSqlCmd &= " Sum(TotalPartUsedQty) As TotalPartUsedQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " ( SELECT "
		sSqlCmd &= " (JPU.PickedQty - JPU.UsedQty) * -1 As TotalPartUsedQty, JPU.ProductID, J.WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " MFG_JobPartsUsed JPU"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JPU.JobID	"
		sSqlCmd &= " 	AND J.StatusID IN (" & sSqlComma & ")"
		sSqlCmd &= " 	) As TmpTable"
		sSqlCmd &= " 	GROUP BY ProductID, WarehouseID"
		sSqlCmd &= " ) AS TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"
		sSqlCmd &= " ) As AllLines ON AllLines.ProductID = WMS_ProdWH.ProductID AND WMS_ProdWH.WarehouseID = AllLines.WarehouseID"
		sSqlCmd &= " LEFT JOIN Product P ON WMS_ProdWH.ProductID = P.ID"
		' Only rows whose total actually changes are written.
		sSqlCmd &= " WHERE(ISNULL(ALLLines.TotalQty, 0) <> ISNULL(WMS_ProdWH.MFGCommittedQty, 0))"

		If _dbcConnector.ExecSQL(sSqlCmd) = False Then
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
		End If


		'******* FORECAST COMMIT QTY IS NEXT *******
		sSqlCmd = " DECLARE @JobStatus_Forecast AS BIGINT"
		' If no active MFG_JOB_STATUS row has Numfield1 = 6, the variable stays NULL. IN (NULL)
		' then matches no job, so every FCST committed qty becomes zero.
		sSqlCmd &= " SET @JobStatus_Forecast = (SELECT ID FROM [Param] WHERE [Param] = 'MFG_JOB_STATUS' AND Numfield1 = 6 AND Active = 1)"
		' PRODUCT PROCESSES LINES
		sSqlCmd &= " UPDATE 	WMS_ProdWH SET FCSTMFGCommittedQty = ISNULL(ALLLines.TotalQty, 0)"
		sSqlCmd &= " FROM WMS_ProdWH"
		sSqlCmd &= " LEFT JOIN (SELECT "
		sSqlCmd &= " SUM(TotalQty) As TotalQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM ("
		sSqlCmd &= " SELECT Sum(TotalJobProcessQty) As TotalQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= "	 (SELECT (JP.SOHQuantity * J.OutstandingQuantity) AS TotalJobProcessQty , JP.ProductID, J.WarehouseID "
		sSqlCmd &= " FROM MFG_JobProcess JP"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JP.JobID	"
		sSqlCmd &= " AND J.StatusID IN (@JobStatus_Forecast)"
		sSqlCmd &= " WHERE(JP.TopLevel = 0)"
		sSqlCmd &= ") As TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"

		' ALL VARIANCES
		sSqlCmd &= " UNION ALL"
		sSqlCmd &= "		SELECT 	"
		sSqlCmd &= "	  Sum(TotalJobVarianceQty) As TotalJobVarianceQty"
		sSqlCmd &= ", ProductID"
		sSqlCmd &= ", WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " (SELECT "
		sSqlCmd &= " CASE WHEN JV.VariationType = 2 THEN "
		sSqlCmd &= " (JV.Quantity - JV.AmountAllocated) "
		sSqlCmd &= " ELSE "
		sSqlCmd &= " (JV.Quantity - JV.AmountAllocated) * -1 "
		sSqlCmd &= " End"
		sSqlCmd &= "	As TotalJobVarianceQty, JV.ProductID, J.WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " MFG_JobVariance JV"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
		sSqlCmd &= " AND J.StatusID IN (@JobStatus_Forecast)"
		sSqlCmd &= ") As TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"

		sSqlCmd &= " UNION ALL"
		sSqlCmd &= " SELECT 	"
		sSqlCmd &= " Sum(TotalJobVarianceQty) As TotalJobVarianceQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM "
		sSqlCmd &= " (SELECT "
		sSqlCmd &= " (JV.Quantity - JV.AmountAllocated) As TotalJobVarianceQty"
		sSqlCmd &= ", JV.NewProductID As ProductID, J.WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " MFG_JobVariance JV"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
		sSqlCmd &= " AND J.StatusID IN (@JobStatus_Forecast)"
		sSqlCmd &= " WHERE(JV.VariationType = 1)"
		sSqlCmd &= ") As TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"

		sSqlCmd &= " UNION ALL"
		sSqlCmd &= " SELECT "
		sSqlCmd &= " Sum(TotalPartUsedQty) As TotalPartUsedQty, ProductID, WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " (SELECT "
		sSqlCmd &= "	(JPU.PickedQty - JPU.UsedQty) * -1 As TotalPartUsedQty, JPU.ProductID, J.WarehouseID"
		sSqlCmd &= " FROM"
		sSqlCmd &= " MFG_JobPartsUsed JPU"
		sSqlCmd &= " INNER JOIN MFG_Job J ON J.ID = JPU.JobID	"
		sSqlCmd &= "	AND J.StatusID IN (@JobStatus_Forecast)"
		sSqlCmd &= ") As TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"
		sSqlCmd &= ") AS TmpTable"
		sSqlCmd &= " GROUP BY ProductID, WarehouseID"
		sSqlCmd &= ") As AllLines "
		sSqlCmd &= " ON AllLines.ProductID = WMS_ProdWH.ProductID AND WMS_ProdWH.WarehouseID = AllLines.WarehouseID"
		sSqlCmd &= " WHERE(ISNULL(ALLLines.TotalQty, 0) <> ISNULL(WMS_ProdWH.FCSTMFGCommittedQty, 0))"
		If _dbcConnector.ExecSQL(sSqlCmd) = False Then
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
		End If

		'******* MFG ON ORDER IS NEXT *******
		sSqlCmd = " UPDATE WMS_ProdWH"
		' On order is the sum of outstanding qty of the product's own jobs. Jobs with nothing
		' outstanding are left out.
		sSqlCmd &= " SET MFGOnOrderQty = ISNULL(Lines.SOHQuantity, 0)"
		sSqlCmd &= "  FROM WMS_ProdwH"
		sSqlCmd &= " LEFT JOIN ("
		sSqlCmd &= " 	SELECT SUM(MFG_Job.OutstandingQuantity) AS SOHQuantity, MFG_Job.ProductID, MFG_Job.WarehouseID"
		sSqlCmd &= " FROM MFG_Job"
		sSqlCmd &= " WHERE (MFG_Job.OutstandingQuantity > 0)"
		sSqlCmd &= "  AND MFG_Job.StatusID IN (" & sSqlComma & ")"
		sSqlCmd &= "  GROUP BY MFG_Job.ProductID, MFG_Job.WarehouseID"
		sSqlCmd &= " ) AS Lines ON Lines.ProductID = WMS_ProdWH.ProductID"
		sSqlCmd &= " AND Lines.WarehouseID=  WMS_ProdWH.WarehouseID"
		' Rows where MfgOnOrderQty is NULL are compared as zero. The committed update
		' wraps both sides in ISNULL.
		sSqlCmd &= " WHERE (ISNULL(WMS_ProdWH.MfgOnOrderQty, 0) <> ISNULL(Lines.SOHQuantity, 0))"

		If _dbcConnector.ExecSQL(sSqlCmd) = False Then
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
		End If


		'******* FCST MFG ON ORDER IS NEXT *******
		sSqlCmd = " DECLARE @Forecast AS BIGINT"
		' Same lookup as the forecast commit step. If no active status row is found, every FCST
		' on-order qty is set to zero.
		sSqlCmd &= " SET @Forecast = (SELECT ID FROM [Param] WHERE [Param] = 'MFG_JOB_STATUS' AND Numfield1 = 6 AND Active = 1)"
		sSqlCmd &= " UPDATE WMS_ProdWH"
		sSqlCmd &= " SET FCSTMFGOnOrderQty = ISNULL(Lines.SOHQuantity, 0)"
		sSqlCmd &= " FROM WMS_ProdwH"
		sSqlCmd &= " LEFT JOIN ("
		sSqlCmd &= " SELECT SUM(MFG_Job.OutstandingQuantity) AS SOHQuantity, MFG_Job.ProductID, MFG_Job.WarehouseID"
		sSqlCmd &= " FROM MFG_Job"
		sSqlCmd &= " WHERE(MFG_Job.OutstandingQuantity > 0)"
		sSqlCmd &= " AND MFG_Job.StatusID IN (@Forecast) "
		sSqlCmd &= " GROUP BY MFG_Job.ProductID, MFG_Job.WarehouseID"
		sSqlCmd &= " ) AS Lines ON Lines.ProductID = WMS_ProdWH.ProductID"
		sSqlCmd &= "  AND Lines.WarehouseID=  WMS_ProdWH.WarehouseID"
		sSqlCmd &= "  left join Product on product.ID = wms_prodwh.productid"
		sSqlCmd &= "  WHERE(ISNULL(WMS_ProdWH.FCSTMFGOnOrderQty, 0) <> ISNULL(Lines.SOHQuantity, 0))"

		If _dbcConnector.ExecSQL(sSqlCmd) = False Then
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
		End If


	End Sub


	''' <summary>
	''' This function will adjust the stock levels of the product being made based on the amount of the 
	'''     job process that is now complete.  Also, it will adjust the stock levels of the stock levels
	'''     based on the amount of the parts used in the job.
	'''     This order is important!
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function UpdateStockLevels( _
			ByVal typMFGJob As cls_MFG_Job,
			ByVal bAllowNegativeStock As Boolean,
			ByVal dtsVarAllocate As DataSet,
			ByVal dtvParts As DataView, _
			ByVal dtvCompleteJob As DataView, _
			ByVal bIsComplete As Boolean) _
		As Boolean

		Dim lFinGoodsBinID As Long
		Dim bOK As Boolean = True
		Dim dblTotalQty As Decimal
		Dim lLineCnt As Integer
		Dim lArrSTIdx As Integer
		'NOTE:  When stock is transfered from one bin to antoher in the same warehouse only one stock transaction is created,
		'but when stock is taken from a warehouse and placed in another warehouse
		'two stock transactions are created because in the first resource to a non-resource location is considered a purchase.
		Dim arrSTrans As New Generic.List(Of cls_WMS_StockTransaction)
		Dim typWhseProd As cls_WMS_ProdWH
		Dim arrWhseProd As New Hashtable
		Dim arrWMS_Bins As New Hashtable
		Dim sSerBatch As String = ""
		Dim sSQL As String = ""
		Dim sSQLComplete As String = ""
		Dim arrPrimaryPack As New cls_ProdAltUOM
		Dim lLabourCostCodeID As Long
		Dim lPartCostCodeID As Long
		Dim lTypeID As Long
		Dim lPrincipalID As Long
		Dim lWarehouseID As Long
		Dim lNewBinID As Long
		Dim arrWarehouses As New Dictionary(Of Long, cls_WMS_Warehouse)
		Dim typWorkCentre As New cls_MFG_WorkCentre

		' Any exception is reported through the handler and the function returns False.
		Try
			typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(typMFGJob.WorkCentreID, _typConnection)
			lPrincipalID = -1
			' The job's own warehouse is loaded first because its WIP bin is the source of all
			' part transactions. Other warehouses are cached on first use.
			arrWarehouses.Add(typMFGJob.WarehouseID, clsWarehouse.GetWarehouse(_typConnection, typMFGJob.WarehouseID, True, False))

			'Get the WIP Bin ID
			lFinGoodsBinID = arrWarehouses(typMFGJob.WarehouseID).WIPBinLocationID

			' The packaging UOM is looked up only when both completion lines and processes exist.
			' Otherwise the stock transactions carry the ID of an empty cls_ProdAltUOM.
			If typMFGJob.CompletionLines.Length > 0 And typMFGJob.Processes.Length > 0 Then
				arrPrimaryPack = clsProdAltUOM.GetProdAltUOM(_typConnection, lPrincipalID, typMFGJob.ProductID, typMFGJob.Processes(0).UOMID)
			End If
			'New Warehouse transactions
			'principal = -1 UOM = product base
			For lLineCnt = 0 To typMFGJob.CompletionLines.Length - 1
				' Only completion lines not yet saved (ID = 0) create transactions, so lines
				' booked earlier are not booked again.
				If typMFGJob.CompletionLines(lLineCnt).ID = 0 Then
					' Reduce total commital Qty
					dblTotalQty += typMFGJob.CompletionLines(lLineCnt).Quantity
					' The index is taken before Add so it points at the transaction just added.
					lArrSTIdx = arrSTrans.Count
					arrSTrans.Add(New cls_WMS_StockTransaction)
					With typMFGJob.CompletionLines(lLineCnt)
						' Validate the warehouse
						If Not arrWarehouses.ContainsKey(.WarehouseID) Then
							arrWarehouses.Add(.WarehouseID, clsWarehouse.GetWarehouse(_typConnection, .WarehouseID, True, False))
						End If
						'Indicate if the warehouse is bin inventory management or not
						If arrWarehouses(.WarehouseID).SingleBinProduct = DBConnector.YesNoType.Yes Then
							'Need the bin id
							If arrWMS_Bins(.WarehouseID) Is Nothing Then
								sSQL = " WHERE WarehouseID = " & .WarehouseID
								sSQL &= " AND ProductID = " & typMFGJob.ProductID
								typWhseProd = clsProductWarehouse.GetWMS_ProdWH(_typConnection, sSQL, True)
								If typWhseProd.ID = 0 Then
									' Returning here happens before anything is saved, so no stock
									' transaction is written for any line.
									Call RaiseError("clsMFGJob_3", .WarehouseID, typMFGJob.ProductID)
									Return False

								Else
									arrWMS_Bins(.WarehouseID) = typWhseProd
								End If
							Else
								typWhseProd = CType(arrWMS_Bins(.WarehouseID), cls_WMS_ProdWH)
							End If
							lNewBinID = typWhseProd.BinLocationID
							' A work centre finished goods bin overrides the default bin only when
							' it belongs to this line's warehouse.
							If typWorkCentre.FinGoodsBinID > 0 And typWorkCentre.FinGoodsWhsID = .WarehouseID Then
								lNewBinID = typWorkCentre.FinGoodsBinID
							End If
							If lNewBinID = 0 Then
								'The default bin is not set up
								' Too hard to guess which input or the current out put bin. that customer might want to put the completed goods
								' Need to go manually put it where they need it to.
								' Bug 15495 -> from an error message to a Warning what is not gonna stop standard work flow
								_chlHandler.MLMsg_Handler("clsMFGJob_6", MsgBoxStyle.Exclamation)
								' Returning here happens before any save, so the whole completion
								' books nothing until a bin is set.
								Return False
							End If

						Else
							lNewBinID = arrWarehouses(.WarehouseID).FGBinLocationID
							If typWorkCentre.FinGoodsBinID > 0 And typWorkCentre.FinGoodsWhsID = .WarehouseID Then
									lNewBinID = typWorkCentre.FinGoodsBinID
							End If
							If lNewBinID = 0 Then
								' Bug 15495 -> from an error message to a Warning what is not gonna stop standard work flow
								_chlHandler.MLMsg_Handler("clsMFGJob_7", MsgBoxStyle.Exclamation, arrWarehouses(.WarehouseID).Code)
								Return False
							End If
						End If


						arrSTrans(lArrSTIdx).PrincipalID = lPrincipalID
						arrSTrans(lArrSTIdx).ProductID = typMFGJob.ProductID
						arrSTrans(lArrSTIdx).WarehouseID = .WarehouseID
						arrSTrans(lArrSTIdx).BinLocationID = lNewBinID
						arrSTrans(lArrSTIdx).Serial_Batch = .SerialBatch
						arrSTrans(lArrSTIdx).UseByDate = .UseByDate
						arrSTrans(lArrSTIdx).Qty = .Quantity
						arrSTrans(lArrSTIdx).TransactionDate = Now
						arrSTrans(lArrSTIdx).DocumentDate = .CompleteDate
						arrSTrans(lArrSTIdx).TransactionType = StockTransType.MFGJOBCOMPLETION
						arrSTrans(lArrSTIdx).ReferenceID = typMFGJob.ID
						arrSTrans(lArrSTIdx).UserID = _chlHandler.UserID
						' Taking stock into primary packaging.
						arrSTrans(lArrSTIdx).UOMID = arrPrimaryPack.ID

						arrSTrans(lArrSTIdx).TransactionQty = .Quantity
						' After the loop this holds the date of the last new completion line.
						_dteLastDate = .CompleteDate 'Used in the forecast Adjustments

					End With
				End If
			Next lLineCnt
			' When the WIP bin is skipped, no part usage is booked out. Only the finished goods go
			' in.
			If typMFGJob._bSkipWIPBin = True Then
			Else
				' This loop must run after the completion loop because it uses _dteLastDate as the
				' document date.
				For lLineCnt = 0 To typMFGJob.CompletionPartsUsed.Count - 1
					' Non-inventory parts carry no stock and get no transaction.
					If typMFGJob.CompletionPartsUsed(lLineCnt)._NonInventoryItem = DBConnector.YesNoType.No Then

						lArrSTIdx = arrSTrans.Count
						arrSTrans.Add(New cls_WMS_StockTransaction)
						With typMFGJob.CompletionPartsUsed(lLineCnt)
							' Product part
							arrSTrans(lArrSTIdx).PrincipalID = lPrincipalID
							arrSTrans(lArrSTIdx).ProductID = .ProductID
							arrSTrans(lArrSTIdx).WarehouseID = typMFGJob.WarehouseID
							' Parts always come out of the job warehouse's WIP bin, whichever
							' warehouse the finished goods went into.
							arrSTrans(lArrSTIdx).BinLocationID = lFinGoodsBinID
							arrSTrans(lArrSTIdx).Serial_Batch = .SerialBatch
							arrSTrans(lArrSTIdx).GradeID = .GradeID
							' A negative qty books the used parts out of WIP.
							arrSTrans(lArrSTIdx).Qty = -.UsedQty
							arrSTrans(lArrSTIdx).TransactionDate = Now

							' Bug  - Manufacturing completed doeent take the document date
							arrSTrans(lArrSTIdx).DocumentDate = _dteLastDate
							arrSTrans(lArrSTIdx).TransactionType = StockTransType.MFGJOBCOMPLETION
							arrSTrans(lArrSTIdx).ReferenceID = typMFGJob.ID
							' Log a reason for these "fudged" adjustments)
							arrSTrans(lArrSTIdx).ReasonID = ._ReasonID
							arrSTrans(lArrSTIdx).UserID = _chlHandler.UserID
							arrSTrans(lArrSTIdx).UOMID = .UOMID
							arrSTrans(lArrSTIdx).MfgDate = .MfgDate
							arrSTrans(lArrSTIdx).UseByDate = .UseByDate
							arrSTrans(lArrSTIdx).TransactionQty = -.UsedQty
							arrSTrans(lArrSTIdx)._IsWIPLocation = True

						End With
					End If
				Next lLineCnt
			End If
			' Create the stock transactions
			If arrSTrans.Count > 0 Then
				' Allow Negative stock on completion

				sSQL = clsStockTransaction.SaveStocktransactions(arrSTrans, _typConnection)
				bOK = _dbcConnector.ExecTransaction(sSQL)
				If bOK Then
					' Stock levels are updated only after the transactions themselves have saved.
					bOK = clsProductWarehouseBatchBin.UpdateStockLevels(arrSTrans, _typConnection, bAllowNegativeStock, False)
				End If

			End If

			' Completion managed in the UpdateProductCost function
			If typMFGJob.CompletedQuantity = typMFGJob.Quantity And bIsComplete And bOK Then
				bOK = UpdateProductCosts(CDec(typMFGJob.CompletedQuantity), dtvCompleteJob, typMFGJob)
				If Not bOK Then
					Return False
				End If

			End If
		Catch ex As Exception
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
		Return bOK
	End Function
	''' <summary>
	''' Looks up the product and warehouse descriptions so the message can name them. Failures go to
	''' the handler and are not rethrown.
	''' </summary>
	Private Sub RaiseError(ByVal sErrorName As String, ByVal lWarehouseID As Long, ByVal lProductID As Long)
		Try
			Dim sWarehouse As String = ""
			Dim sProd As String = ""
			' Retrieve the product and warehouse name
			With New clsWarehouse
				.GetDetails(lWarehouseID, sWarehouse, "", "", "", AdvancedTextBox.eSearchField.Description, _typConnection.chlHandler)
			End With
			With New clsProduct
				.GetDetails(lProductID, sProd, "", "", "", AdvancedTextBox.eSearchField.Description, _typConnection.chlHandler)
			End With
			_chlHandler.MLMsg_Handler(sErrorName, MsgBoxStyle.Exclamation, sProd, sWarehouse)
		Catch ex As Exception
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	''' <summary>
	''' This routing updates the product costs (and the total labour cost)
	''' </summary>
	''' <param name="decTotalCompleted"></param>
	''' <param name="dtvParts"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function UpdateProductCosts(ByVal decTotalCompleted As Decimal, ByVal dtvParts As DataView, ByVal typMFGJob As cls_MFG_Job) As Boolean
		' Works out per-unit labour, overhead, material and external process costs. Writes them to
		' the product and the job and flags the job's time cards.
		Dim decProductCost As Decimal
		Dim decExtProcCost As Decimal
		Dim decOverheadCost As Decimal
		Dim decLabourCost As Decimal
		Dim dblMaxRoundingdiff As Double
		Dim arrProductCosts() As cls_ProductCost
		Dim lLineCnt As Integer
		Dim decPercCompleted As Decimal
		Dim decRoundedCost As Decimal
		Dim decRoundedDiff As Decimal
		Dim sSqlCmd As String = ""
		Dim dteLastProdDate As Date
		Dim typDefaultVal As clsDefaultValueVar

		Try

			' QUANTITY COMPLETED IS ZERO THEN DO NOTHING
			If decTotalCompleted = 0 Then
				Return True
			End If

			' -1 means the precision has not been loaded yet. It is read once and then kept. A
			' setting of 0, or one Val cannot parse, falls back to 2 decimals.
			If _iNumDigitsRounding = -1 Then
				typDefaultVal = New clsDefaultValueVar(_typConnection, "PRODUCT_COST")
				_iNumDigitsRounding = Val(typDefaultVal.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
				If _iNumDigitsRounding = 0 Then
					_iNumDigitsRounding = 2
				End If
			End If


			With typMFGJob
				' The last completion line's date is used as the production date. With no
				' completion lines this throws, and the function returns False.
				dteLastProdDate = .CompletionLines(.CompletionLines.Length - 1).CompleteDate
			End With
			'Batch Adjust costing formula is not accurate
			' take into account stock complete partially real percentage compelted for the job 
			If typMFGJob.Quantity = 0 Then
				decPercCompleted = 1
			Else
				decPercCompleted = decTotalCompleted / typMFGJob.Quantity
			End If
			arrProductCosts = clsProductCost.GetBatchProductCosts(_typConnection.dbcConnector, _typConnection.chlHandler, dtvParts, dteLastProdDate)



			' IF THE MFGJOB HAS TIMESHEETS LINKED TO IT (NOT VIA THE CARD)
			decLabourCost = CDec(typMFGJob.ActualAmount)


			' Cost rows are matched to dtvParts rows by position. Both must hold the same rows in
			' the same order.
			For lLineCnt = 0 To arrProductCosts.Length - 1
				With arrProductCosts(lLineCnt)
					'Batch Adjust costing formula is not accurate
					' Sum the 2 product types mat cost and exter cost and labour/ovr
					If dtvParts.Item(lLineCnt)("MakeProduct") = YesNoType.Yes Then	'BUG 14286,14943 Use Make Product fields from MFG_Job table
						' Made products add all four cost components. Other parts put their whole
						' CostPrice into material. Each line is rounded to 6 decimals before it is
						' summed.
						decProductCost += (gcmlFunction.RoundNumber(.MaterialCost * dtvParts.Item(lLineCnt)("Quantity"), 6))
						decLabourCost += (gcmlFunction.RoundNumber(.LabourCost * dtvParts.Item(lLineCnt)("Quantity"), 6))
						decExtProcCost += (gcmlFunction.RoundNumber(.ExternalProcCost * dtvParts.Item(lLineCnt)("Quantity"), 6))
						decOverheadCost += (gcmlFunction.RoundNumber(.OverheadCost * dtvParts.Item(lLineCnt)("Quantity"), 6))
					Else
						decProductCost += (gcmlFunction.RoundNumber(.CostPrice * dtvParts.Item(lLineCnt)("Quantity"), 6))
					End If
				End With
			Next lLineCnt

			' Totals for the whole job are passed here, before they are divided down to per-unit
			' values.
			If Not clsTimeCard.SetTotalLabourCost(_typConnection, typMFGJob.ID, 0, decLabourCost, decOverheadCost) Then
				Return False
			End If


			With typMFGJob
				For lLineCnt = 0 To .OperationLines.Length - 1
					With .OperationLines(lLineCnt)
						' External process cost is scaled by the share completed. A
						' ProcessTotalCost of 100 at 0.8 adds 80.
						If .ProcessUnitCost > 0 Then
							'Batch Adjust costing formula is not accurate
							' Sum the 2 product types mat cost and exter cost and labour/ovr
							decExtProcCost += gcmlFunction.RoundNumber(decPercCompleted * .ProcessTotalCost, 6)
						End If
					End With
				Next lLineCnt
			End With
			' Round to get rid of high recurring values
			decExtProcCost = gcmlFunction.RoundNumber(decExtProcCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)
			decProductCost = gcmlFunction.RoundNumber(decProductCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)
			decOverheadCost = gcmlFunction.RoundNumber(decOverheadCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)
			decLabourCost = gcmlFunction.RoundNumber(decLabourCost / typMFGJob.CompletedQuantity, _iNumDigitsRounding)

			With typMFGJob
				sSqlCmd = " UPDATE Product SET LastLabourCost = " & decLabourCost
				sSqlCmd &= ", LastOverheadCost = " & decOverheadCost
				sSqlCmd &= ", LastMaterialCost = " & decProductCost
				sSqlCmd &= ", LastExternalProcCost = " & decExtProcCost
				sSqlCmd &= ", LastProductionDate = " & _dbcConnector.Date2SQL(dteLastProdDate)
				sSqlCmd &= " WHERE ID = " & typMFGJob.ProductID & vbNewLine
				sSqlCmd &= " UPDATE MFG_JOB "
				sSqlCmd &= " SET TotalLabourCost = " & decLabourCost
				sSqlCmd &= ", TotalOverheadCost = " & decOverheadCost
				sSqlCmd &= ", TotalMaterialCost = " & decProductCost
				sSqlCmd &= ", TotalExternalProcCost = " & decExtProcCost
				sSqlCmd &= " WHERE ID = " & typMFGJob.ID & vbNewLine
				sSqlCmd &= " UPDATE MFG_TimeCard "
				' Marks the job's time cards as already costed.
				sSqlCmd &= " SET UpdatedFlag = " & YesNoType.Yes
				sSqlCmd &= " WHERE JobID = " & typMFGJob.ID & vbNewLine
			End With

			' Product, job and time card updates are sent together as one batch.
			Return _dbcConnector.ExecTransaction(sSqlCmd)


		Catch ex As Exception
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' The next 4 functions GetSQL_RollbackCommitments, UpdateProductWarehouse_Rollback, Create_MFGJOB_StockTransaction_Rollback
	''' and AddCommitmentRollbackStockTransactions will undo the commitments prior to the completion of the job.
	''' This is the SQL that will rollback the commitments and also allocated quantities.
	''' </summary>
	''' <param name="typMFG_Job"></param>
	''' <param name="bWasForecast"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetSQL_RollbackCommitments(ByVal typMFG_Job As cls_MFG_Job, ByVal bWasForecast As Boolean) As String
		' Builds SQL that takes the job's previous outstanding qty off on order. It also adds the
		' SQL that reverses the line commitments.
		Dim sSQL As String = ""

		'Should I even rollback for the status of the job...if ALLOWMFGCOMMITQTY_Param is 0 (no commitments then a rollback shouldn't be required.
		'Following GetSQL_RollbackUpdates are only rollbacking commitments other then stock allocations
		Try
			'update totalmfgqty
			sSQL = "UPDATE WMS_ProdWH "

			' The qty comes off the column the job was counted in: forecast or normal on order.
			If bWasForecast Then
				sSQL &= "   SET FcstMfgOnOrderQty = FcstMfgOnOrderQty - " & typMFG_Job._PreviousOutstanding.ToString(System.Globalization.CultureInfo.InvariantCulture)
			Else
				sSQL &= "   SET MFGOnOrderQty = MFGOnOrderQty - " & typMFG_Job._PreviousOutstanding.ToString(System.Globalization.CultureInfo.InvariantCulture)
			End If
			sSQL &= " FROM WMS_ProdWH "
			' The previous finished goods warehouse is used, because the job may since have moved
			' warehouse.
			sSQL &= " WHERE WMS_ProdWH.WarehouseID = " & typMFG_Job._PreviousFGWarehouseID
			sSQL &= " AND WMS_ProdWH.ProductID = " & typMFG_Job.ProductID


			sSQL &= " AND WMS_ProdWH.PrincipalID = " & -1
			' The blank lines keep this statement apart from the line rollback SQL appended next.
			sSQL &= vbNewLine & vbNewLine
			'****** CORRECTING COMMITMENTS GENERATED BY THE LINES (OPERATIONS, PROCESSES AND MISC LINES) ****
			sSQL &= GetSQL_RollbackLinesCommit(typMFG_Job, bWasForecast)

		Catch ex As Exception
			' On error, whatever SQL was built so far is still returned. This may be empty.
			_chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

#End Region

End Class 'clsMFGJob
