' Maps customer order line rows between the database and cls_CustomerOrderLine objects, and builds
' the SQL that reads, inserts, updates and deletes those lines and moves the stock commitments and
' reservations they hold. Reads go through GetSQL_CustomerOrderLine, whose joined and aliased
' columns Populate_CustomerOrderLine and GetCustomerLines expect by name; GetCustomerLines also
' works out availability per product in each line's unit of measure. SaveCustomerOrderLines is the
' main write path: it rolls back the order's commitments from the rows still in the database,
' writes each line with its batch details and product batches, then reapplies commitments from the
' saved rows. The rollback must therefore run before any line changes and the reapply after. Most
' methods report exceptions through the connection's handler and return a default result rather
' than throwing; the SQL builders return an EXEC LogCriticalError statement instead.
Imports DBConnector
Imports System.Reflection
Imports ICS_Enums
Imports CentralHandlerLibrary

''' <summary>
''' Every member is Shared and the class keeps no state of its own; each call receives a
''' clsConnectionVars, which supplies the database connector, the error handler, the current
''' language and the user.
''' </summary>
Public Class clsCustomerOrderLine


	''' <summary>
	''' Copies row lRow (row 0 by default) of the dataset's first table into a new line object. The
	''' column names must match those produced by GetSQL_CustomerOrderLine. If the table is empty, a
	''' blank object comes back. If a column is missing or a value cannot be converted, the
	''' exception is reported and the object is returned filled up to the failing column.
	''' </summary>
	Public Shared Function Populate_CustomerOrderLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerOrderLine
		Dim typCustomerOrderLine As New cls_CustomerOrderLine

		Try
			' DatasetIsEmpty gives three outcomes: Error reports the connector's exception, False
			' means rows exist and are copied, and True matches no case, so the new default object
			' is returned untouched.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					Dim dtrDataRow As DataRow
					dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
					' These fields take the column value directly with implicit conversion. A
					' DBNull in any of them throws and ends the copy at that field, so these
					' columns must be non-null in the query.
					typCustomerOrderLine.ID = dtrDataRow.Item("ID")
					typCustomerOrderLine.CustomerOrderID = dtrDataRow.Item("CustomerOrderID")
					' ToString turns DBNull into an empty string, so the text columns read this
					' way accept nulls.
					typCustomerOrderLine.LineNumber = dtrDataRow.Item("LineNumber").ToString
					typCustomerOrderLine.LineTypeID = dtrDataRow.Item("LineTypeID")
					typCustomerOrderLine.ProductID = dtrDataRow.Item("ProductID")
					typCustomerOrderLine.ProductUOMID = dtrDataRow.Item("ProductUOMID")
					typCustomerOrderLine.QtyOrdered = dtrDataRow.Item("QtyOrdered")
					typCustomerOrderLine.QtyShipped = dtrDataRow.Item("QtyShipped")
					typCustomerOrderLine.BackOrderQty = dtrDataRow.Item("BackOrderQty")
					typCustomerOrderLine.LineCompleted = dtrDataRow.Item("LineCompleted")
					typCustomerOrderLine.ChargeQuantity = dtrDataRow.Item("ChargeQuantity")
					typCustomerOrderLine.ChargingMethodID = dtrDataRow.Item("ChargingMethodID")
					typCustomerOrderLine.ChargeRate = dtrDataRow.Item("ChargeRate")
					typCustomerOrderLine.FixedChargeAmount = dtrDataRow.Item("FixedChargeAmount")
					typCustomerOrderLine.ChargingUOMID = dtrDataRow.Item("ChargingUOMID")
					typCustomerOrderLine.UnitCost = dtrDataRow.Item("UnitCost")
					typCustomerOrderLine.TaxID = dtrDataRow.Item("TaxID")
					typCustomerOrderLine.TaxRate = dtrDataRow.Item("TaxRate")
					typCustomerOrderLine.Discount = dtrDataRow.Item("Discount")
					typCustomerOrderLine.Tax = dtrDataRow.Item("Tax")
					typCustomerOrderLine.LineTotal = dtrDataRow.Item("LineTotal")
					typCustomerOrderLine.Comment = dtrDataRow.Item("Comment").ToString
					typCustomerOrderLine.InvoiceLineID = dtrDataRow.Item("InvoiceLineID")
					typCustomerOrderLine.ConsolidPickingSlipID = dtrDataRow.Item("ConsolidPickingSlipID")
					typCustomerOrderLine.SOHQuantity = dtrDataRow.Item("SOHQuantity")
					typCustomerOrderLine.DiscPercentage = dtrDataRow.Item("DiscPercentage")
					typCustomerOrderLine.DiscountAmount = dtrDataRow.Item("DiscountAmount")
					typCustomerOrderLine.TransactionRequestID = dtrDataRow.Item("TransactionRequestID")
					typCustomerOrderLine.ShortStockFlag = dtrDataRow.Item("ShortStockFlag")
					typCustomerOrderLine.PickedByUserID = dtrDataRow.Item("PickedByUserID")
					typCustomerOrderLine.CustomerLineRef = dtrDataRow.Item("CustomerLineRef").ToString
					typCustomerOrderLine.CustomerLineNo = dtrDataRow.Item("CustomerLineNo").ToString
					typCustomerOrderLine.CustomerPONumber = dtrDataRow.Item("CustomerPONumber").ToString
					typCustomerOrderLine.CustomerProductNumber = dtrDataRow.Item("CustomerProductNumber").ToString
					typCustomerOrderLine.CustomerOrderedQty = dtrDataRow.Item("CustomerOrderedQty").ToString
					typCustomerOrderLine.SOHQtyAllocated = dtrDataRow.Item("SOHQtyAllocated")
					typCustomerOrderLine.DeliberateZeroPickFlag = dtrDataRow.Item("DeliberateZeroPickFlag")
					typCustomerOrderLine.CustomerOrderedProductCode = dtrDataRow.Item("CustomerOrderedProductCode").ToString
					typCustomerOrderLine.ManualOverride = dtrDataRow.Item("ManualOverride")
					typCustomerOrderLine.OrigCustomerOrderLineID = dtrDataRow.Item("OrigCustomerOrderLineID")
					typCustomerOrderLine.RequireSlipsheet = dtrDataRow.Item("RequireSlipsheet")

					' The Orig fields hold the values as loaded, taken from the aliased copies in
					' GetSQL_CustomerOrderLine (QtyOrdered AS OrigQtyOrdered, ProductID AS
					' OrigProductID and so on). SaveCustomerOrderLines tests _OrigProductID to
					' choose update over insert, so a line read from the database keeps a nonzero
					' value and a newly built line keeps zero.
					typCustomerOrderLine._OrigQtyOrdered = dtrDataRow.Item("OrigQtyOrdered")
					typCustomerOrderLine._OrigQtyShipped = dtrDataRow.Item("OrigQtyShipped")
					typCustomerOrderLine._OrigSOHQtyAllocated = dtrDataRow.Item("OrigSOHQtyAllocated")
					typCustomerOrderLine._OrigProductID = dtrDataRow.Item("OrigProductID")
					typCustomerOrderLine._OrigLineID = dtrDataRow.Item("ID")

					typCustomerOrderLine._ProductCode = dtrDataRow.Item("ProductCode").ToString
					typCustomerOrderLine._ProductDesc = dtrDataRow.Item("ProductDesc").ToString
					typCustomerOrderLine._ProductUOMCode = dtrDataRow.Item("ProductUOMCode").ToString
					' Val over the string form yields 0 for a null or non-numeric weight or volume
					' instead of throwing. This matters because the ProdAltUOM join that supplies
					' these values is a LEFT JOIN.
					typCustomerOrderLine._ProductWeight = Val(dtrDataRow.Item("ProductWeight").ToString)
					typCustomerOrderLine._ProductVolume = Val(dtrDataRow.Item("ProductVolume").ToString)

					' The column may be absent from the table or null when the line's unit of
					' measure has no ProdAltUOM row. In either case the object keeps its default
					' conversion quantity.
					If dtrDataRow.Table.Columns.Contains("UOMConvQty") AndAlso Not IsDBNull(dtrDataRow.Item("UOMConvQty")) Then
						typCustomerOrderLine._ProductUOMConvQty = dtrDataRow.Item("UOMConvQty")
					End If
					' TraceabilityID comes from the left-joined Product table and is null when no
					' product row matches, for example when ProductID is -99. A null leaves the
					' field at its default.
					If Not IsDBNull(dtrDataRow.Item("TraceabilityID")) Then
						typCustomerOrderLine._TraceabilityID = dtrDataRow.Item("TraceabilityID")
					End If

					typCustomerOrderLine._ChargingUOMCode = dtrDataRow.Item("ChargingUOMCode").ToString
					typCustomerOrderLine._TaxCode = dtrDataRow.Item("TaxCode").ToString
					typCustomerOrderLine._ChargingMethodCode = dtrDataRow.Item("ChargingMethodCode").ToString
					typCustomerOrderLine._ChargingMethodDesc = dtrDataRow.Item("ChargingMethodDesc").ToString

					' ProductGroupID has the same left-join null case as TraceabilityID and gets
					' the same guard.
					If Not IsDBNull(dtrDataRow.Item("ProductGroupID")) Then
						typCustomerOrderLine._ProductGroupID = dtrDataRow.Item("ProductGroupID")
					End If
					' IsKitPick is computed in the query as 1 only when the product is a kit and
					' IsKitAssembledPrePick is 0, and as 0 otherwise.
					typCustomerOrderLine._IsKitProduct = dtrDataRow.Item("IsKitProduct")
					typCustomerOrderLine._IsKitPick = dtrDataRow.Item("IsKitPick")

					' The column is checked on the table because datasets built elsewhere, such as
					' the one from InitialiseDatatable, do not have it. A missing column or a null
					' leaves the field at its default.
					If dtsDataset.Tables(0).Columns.Contains("BatchGradedSOHQty") AndAlso Not IsDBNull(dtrDataRow.Item("BatchGradedSOHQty")) Then
						typCustomerOrderLine._BatchGradedSOHQty = dtrDataRow.Item("BatchGradedSOHQty")
					End If

					dtrDataRow = Nothing
			End Select
		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		' The object is returned on every path, including the error paths, so a caller cannot tell
		' a failed read from an empty one except by its default values.
		Return typCustomerOrderLine
	End Function

	''' <summary>
	''' Builds one line object per row of dtsDataset. To each line it attaches the rows of
	''' dtsBatchLines whose CustomerOrderLineID equals that line's ID, then appends the line to the
	''' order's collection. The collection is not cleared first. The function returns True when
	''' every row is processed and False after an exception, and lines added before the exception
	''' remain in the collection.
	''' </summary>
	Public Shared Function PopulateOrderLines(ByVal typCustomerOrder As cls_CustomerOrder, ByVal dtsDataset As DataSet, _
																						ByVal dtsBatchLines As DataSet, ByVal typConnection As clsConnectionVars) As Boolean

		Dim lCount As Integer
		Dim lBatchCount As Integer


		'declare objects
		Dim typCustomerOrderLine As cls_CustomerOrderLine
		Dim typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail
		Dim viwView As DataView

		Try
			' A single view over the batch table is created once and refiltered for each line.
			' Setting RowFilter makes Count and the indexes used below refer only to the rows that
			' match.
			viwView = New DataView(dtsBatchLines.Tables(0))

			gcmlFunction.SetDefault(dtsBatchLines, "")
			gcmlFunction.MakeDefault(dtsBatchLines, "")

			' Lines are processed in the table's own row order, and the row index lCount is passed
			' through so that Populate_CustomerOrderLine reads the same row.
			For lCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
				'populate object
				typCustomerOrderLine = Populate_CustomerOrderLine(dtsDataset, typConnection, lCount)

				'only matching customer order line records
				viwView.RowFilter = "CustomerOrderLineID = " & dtsDataset.Tables(0).Rows(lCount).Item("ID")
				' The filter text is built from the line's ID, so a line with ID 42 gives
				' "CustomerOrderLineID = 42". A line with no batch rows gets an empty
				' BatchDetailLines list.
				For lBatchCount = 0 To viwView.Count - 1
					'populate object
					typCustomerOrderBatchDetail = clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(viwView, typConnection, lBatchCount)
					'add to collection
					typCustomerOrderLine.BatchDetailLines.Add(typCustomerOrderBatchDetail)
				Next
				'add to collection
				typCustomerOrder.CustomerOrderLines.Add(typCustomerOrderLine)
			Next
			Return True

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function


	''' <summary>
	''' Returns a new dataset holding an empty "Lines" table with the line schema, the same table
	''' name GetCustomerLines gives its result. If building the schema fails, the error is reported
	''' and the dataset is still returned, possibly with the table only partly defined.
	''' </summary>
	Public Shared Function InitialiseDataset(ByVal typConnection As clsConnectionVars) As DataSet
		Dim dtsDataset As New DataSet

		Try
			'Add datatables to dataset
			InitialiseDatatable(dtsDataset, "Lines", typConnection)

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return dtsDataset
	End Function


	''' <summary>
	''' Adds the line columns to the named table, creating the table first if needed. The call is
	''' idempotent in a coarse way: if the table already has any columns, it exits without adding or
	''' checking any, so a table that holds only some of these columns is left as it is.
	''' </summary>
	Public Shared Sub InitialiseDatatable(ByVal dtsDataset As DataSet, _
					   ByVal sDataTableName As String, _
					   ByVal typConnection As clsConnectionVars)

		Dim clmColumnCollection As DataColumnCollection

		Try
			'Create datatable object to datatable name
			If dtsDataset.Tables(sDataTableName) Is (Nothing) Then
				dtsDataset.Tables.Add(sDataTableName)
			End If

			'First check if columns are already present
			If dtsDataset.Tables(sDataTableName).Columns.Count > 0 Then
				' Any existing column is taken to mean the schema is already in place, so a second
				' call on the same dataset does nothing.
				Exit Sub
			Else
				'Create columns for datatable
				clmColumnCollection = dtsDataset.Tables(sDataTableName).Columns
			End If

			'add columns to datatable
			clmColumnCollection.Add("ID", GetType(Long))
			clmColumnCollection.Add("CustomerOrderID", GetType(Long))
			clmColumnCollection.Add("LineNumber", GetType(String))
			clmColumnCollection.Add("ProductID", GetType(Long))
			clmColumnCollection.Add("LineTypeID", GetType(Long))
			clmColumnCollection.Add("ProductUOMID", GetType(Long))
			' Quantities, rates and amounts are typed Decimal so that values divided by
			' unit-of-measure conversions keep their fractions. Flags are typed Integer and IDs
			' Long.
			clmColumnCollection.Add("QtyOrdered", GetType(Decimal))
			clmColumnCollection.Add("OrigQtyOrdered", GetType(Decimal))
			clmColumnCollection.Add("QtyShipped", GetType(Decimal))
			clmColumnCollection.Add("BackOrderQty", GetType(Decimal))
			clmColumnCollection.Add("SOHQuantity", GetType(Decimal))
			clmColumnCollection.Add("LineCompleted", GetType(Integer))
			clmColumnCollection.Add("ChargeQuantity", GetType(Decimal))
			clmColumnCollection.Add("ChargingMethodID", GetType(Long))
			clmColumnCollection.Add("ChargeRate", GetType(Decimal))
			clmColumnCollection.Add("FixedChargeAmount", GetType(Decimal))
			clmColumnCollection.Add("ChargingUOMID", GetType(Long))
			clmColumnCollection.Add("UnitCost", GetType(Decimal))
			clmColumnCollection.Add("TaxID", GetType(Long))
			clmColumnCollection.Add("TaxRate", GetType(Decimal))
			clmColumnCollection.Add("Discount", GetType(Decimal))
			clmColumnCollection.Add("Tax", GetType(Decimal))
			clmColumnCollection.Add("LineTotal", GetType(Decimal))
			clmColumnCollection.Add("Comment", GetType(String))
			clmColumnCollection.Add("InvoiceLineID", GetType(Decimal))
			clmColumnCollection.Add("ConsolidPickingSlipID", GetType(Decimal))
			clmColumnCollection.Add("ProductCode", GetType(String))
			clmColumnCollection.Add("ProductDesc", GetType(String))
			clmColumnCollection.Add("_TraceabilityID", GetType(Long))
			clmColumnCollection.Add("ProductUOMCode", GetType(String))
			clmColumnCollection.Add("ProductUOMDescription", GetType(String))
			clmColumnCollection.Add("ChargingUOMCode", GetType(String))
			clmColumnCollection.Add("_ChargingUOMDescription", GetType(String))
			clmColumnCollection.Add("TaxCode", GetType(String))
			clmColumnCollection.Add("TaxDescription", GetType(String))
			clmColumnCollection.Add("DiscPercentage", GetType(Decimal))
			clmColumnCollection.Add("DiscountAmount", GetType(Decimal))
			clmColumnCollection.Add("TransactionRequestID", GetType(Long))
			clmColumnCollection.Add("ShortStockFlag", GetType(Integer))
			clmColumnCollection.Add("PickedByUserID", GetType(Integer))
			clmColumnCollection.Add("CustomerLineRef", GetType(String))
			clmColumnCollection.Add("CustomerLineNo", GetType(String))
			clmColumnCollection.Add("CustomerPONumber", GetType(String))
			clmColumnCollection.Add("CustomerProductNumber", GetType(String))
			clmColumnCollection.Add("CustomerOrderedQty", GetType(Decimal))
			clmColumnCollection.Add("SOHQtyAllocated", GetType(Decimal))
			clmColumnCollection.Add("DeliberateZeroPickFlag", GetType(Integer))
			clmColumnCollection.Add("CustomerOrderedProductCode", GetType(String))
			clmColumnCollection.Add("ManualOverride", GetType(Integer))
			clmColumnCollection.Add("OrigCustomerOrderLineID", GetType(Long))
			clmColumnCollection.Add("RequireSlipsheet", GetType(Integer))

			' SetDefault runs only after every column has been added, so it sees the complete
			' schema of the table.
			gcmlFunction.SetDefault(dtsDataset, sDataTableName)
			'Catch any errors that may have occured
		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Writes all lines of the order. bFinancialOnly only updates existing lines and their batch
	''' details and leaves commitments alone. Otherwise the order's old commitments are rolled back,
	''' each line is deleted, updated or inserted along with its batch details and product batches,
	''' and commitments are reapplied unless bDespatch is set. bDeleteLines makes the rollback
	''' delete every stored line, so each remaining line is inserted again. Each statement runs as
	''' its own ExecTransaction.
	''' </summary>
	Public Shared Function SaveCustomerOrderLines(ByVal typCustomerOrder As cls_CustomerOrder,
																							ByVal typConnection As clsConnectionVars,
																							Optional ByVal bDespatch As Boolean = False,
																							Optional ByVal bFinancialOnly As Boolean = False,
																							Optional ByVal bDeleteLines As Boolean = False) As Boolean
		Dim k As Integer
		Dim ii As Integer
		Dim iii As Decimal
		Dim sSQL As String = ""
		Dim bReturn As Boolean
		Dim typCustomerOrderLine As cls_CustomerOrderLine
		' The Was flags come from the status the order had when it was loaded and tell the
		' rollback how the old reservations were held. The Now flags come from the current status
		' and are used for the reapply.
		Dim bWasPicked As Boolean
		Dim bWasExcept As Boolean
		Dim bNowPicked As Boolean
		Dim bNowExcept As Boolean
		' Set when any line reports overpicked batches. At the end of the save this queues the
		' order once in PDA_RepickQueue.
		Dim bIsToMerge As Boolean
		' Limits the rounding log to the first line per save whose total fails the check.
		Dim bRoundingLogged As Boolean

		Try
			' 20150910: courier systems now create steps as FinancialOnly, but as this is done after
			' despatch, wouldnt have picked up that despatch rolls back the commitments
			If bFinancialOnly Then
				' The loop stops at the first line that has no database ID (ID 0), so no line
				' after it is written in this mode. If that first unsaved line is the first line
				' of all, or the order has no lines, bReturn keeps its Boolean default of False
				' and the function returns False.
				For k = 0 To typCustomerOrder.CustomerOrderLines.Count - 1
					If typCustomerOrder.CustomerOrderLines(k).ID = 0 Then Exit For
					typCustomerOrder.CustomerOrderLines(k).CustomerOrderID = typCustomerOrder.ID
					' The order ID is stamped on the line before its UPDATE is built, so the
					' stored row points to this order.
					sSQL = GetSQL_Update_CustomerOrderLine(typCustomerOrder.CustomerOrderLines(k), typConnection)

					bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
					' When an update fails, the loop ends with bReturn False, and that value is
					' what the line after the loop returns.
					If Not bReturn Then Exit For
					' now save batch detail
					For Each typBatches As cls_CustomerOrderBatchDetail In typCustomerOrder.CustomerOrderLines(k).BatchDetailLines
						sSQL = clsCustomerOrderBatchDetail.GetSQL_Update_CustomerOrderBatchDetail(typBatches, typConnection)
						bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
						' A failed batch detail write ends the save at once.
						If Not bReturn Then Return False
					Next
				Next
				' In this mode the result is the outcome of the last statement executed, and no
				' commitment or reservation SQL runs.
				Return bReturn
			End If

			' new function to rollback commitments
			If typCustomerOrder._OrigOperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
				bWasPicked = True
			End If
			If typCustomerOrder._OrigOperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Exception, typConnection) Then
				bWasExcept = True
			End If
			' The rollback SQL sums quantities from the line rows still in the database, so it has
			' to run before any line is changed. Running it after the writes would subtract the
			' new quantities instead of the old ones. bDoNotDelete is passed as False.
			sSQL = GetSQL_RollbackCommitments(typCustomerOrder.ID, bWasPicked, typCustomerOrder.DispatchBinID, typConnection, False, bWasExcept, bDeleteLines)

			' The whole rollback batch runs as one transaction. If it fails, the save stops before
			' any line is touched.
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

			If Not bReturn Then Return False

			' 20120420: WMS_ProductBatch populated from manual closures now - but older ones need cleaning up here
			sSQL = "DELETE FROM WMS_ProductBatch WHERE DocumentType = " & eCustomerTransType.InvoiceToCustomer & " AND DocumentID = " & typCustomerOrder.ID
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If Not bReturn Then Return False


			For k = 0 To typCustomerOrder.CustomerOrderLines.Count - 1
				typCustomerOrderLine = typCustomerOrder.CustomerOrderLines(k)
				With typCustomerOrderLine
					' A line total that differs from gcmlFunction.RoundNumber(.LineTotal, -1) is
					' logged only while bRoundingLogged is still False. Because And does not
					' short-circuit, RoundNumber is evaluated for every line even after the first
					' log.
					If .LineTotal <> gcmlFunction.RoundNumber(.LineTotal, -1) And Not bRoundingLogged Then
						' 20150903: Add tracking function, in case line total hasnt been rounded off correctly
						LogRoundingIssue(typCustomerOrder, typCustomerOrder.CustomerOrderLines(k), typConnection)
						bRoundingLogged = True
					End If

					' Only a True value is copied into bIsToMerge. One overpicked line is enough
					' to queue the order, and later lines cannot clear the flag.
					If ._BatchesOverpicked Then
						bIsToMerge = True
					End If
					If ._IsDeleted Then
						'only delete if it already exists
						If .ID > 0 Then
							' Deletion runs only for a line that has a database ID. A line created
							' and deleted in memory without being saved (ID 0) is skipped. A
							' deleted line also skips its batch details and product batches.
							sSQL = GetSQL_Delete_CustomerOrderLine(.ID, typConnection)

							bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
							If Not bReturn Then Return False
						End If
					Else
						' Lines of a newly created order get the order's ID here, before their SQL
						' is built.
						.CustomerOrderID = typCustomerOrder.ID
						' SOHQuantity is the larger of ordered and shipped quantity, converted to
						' stock-on-hand units; ordered 10 and shipped 12 uses 12. This is the
						' per-line figure that the commitment SQL sums by product.
						If .QtyOrdered > .QtyShipped Then
							.SOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, .QtyOrdered, typConnection)
						Else
							.SOHQuantity = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, .QtyShipped, typConnection)
						End If
						'Determine insert or update
						'==========================
						If ._OrigProductID <> 0 And Not bDeleteLines Then
							'Update
							sSQL = GetSQL_Update_CustomerOrderLine(typCustomerOrder.CustomerOrderLines(k), typConnection)
							' The update branch is used when _OrigProductID is nonzero, which
							' holds only for a line loaded from the database, and bDeleteLines is
							' False. When bDeleteLines is True, the rollback has already deleted
							' every stored row, so each line goes to the insert branch.
							bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
							If Not bReturn Then Return False
						Else
							'Insert
							sSQL = GetSQL_Insert_CustomerOrderLine(typCustomerOrder.CustomerOrderLines(k), typConnection)
							' Right after a successful insert, the line's ID is replaced by the
							' connector's Identity value. The batch details and product batches
							' below use that new ID as their line ID, so nothing may run between
							' the insert and reading Identity.
							bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
							If Not bReturn Then Return False
							'save identity for customer order lines
							'======================================
							.ID = typConnection.dbcConnector.Identity
						End If

						' CreateDefault_ProdWhBatch is called for the order's principal and
						' warehouse and the line's product. Its result in bReturn is overwritten
						' by the batch-detail save below before anything tests it.
						bReturn = clsProductWarehouseBatch.CreateDefault_ProdWhBatch(typCustomerOrder.PrincipalID, typCustomerOrder.WarehouseID, .ProductID, typConnection, True)
						' Converts each batch detail's ordered and shipped quantities into
						' stock-on-hand units using the line's ProductUOMID. The rollback and
						' reapply SQL compare these SOH values, not the raw quantities.
						For ii = 0 To .BatchDetailLines.Count - 1
							iii = Convert.ToDecimal(.BatchDetailLines(ii).QtyOrdered)
							iii = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, iii, typConnection)
							.BatchDetailLines(ii).SOHQtyOrdered = iii

							iii = Convert.ToDecimal(.BatchDetailLines(ii).QtyShipped)
							iii = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, iii, typConnection)
							.BatchDetailLines(ii).SOHQtyShipped = iii

							' Links each batch detail to this line and order. For an inserted
							' line, this takes the ID that Identity has just supplied.
							.BatchDetailLines(ii).CustomerOrderLineID = .ID
							.BatchDetailLines(ii).CustomerOrderID = .CustomerOrderID
						Next
						' Batch details are saved only after they carry the line and order IDs. A
						' failed save ends the whole save with False.
						bReturn = clsCustomerOrderBatchDetail.SaveCustomerOrderBatchDetais(.BatchDetailLines, typConnection)
						If Not bReturn Then Return False

						' Each product batch is tied to this line and order before it is inserted.
						' The first failed insert stops the loop.
						For Each dr As cls_WMS_ProductBatch In .ProductBatches
							dr.DocumentLineID = .ID
							dr.DocumentID = typCustomerOrder.ID
							bReturn = clsProductBatch.InsertWMS_ProductBatch(dr, typConnection, True)
							If Not bReturn Then Exit For
						Next
						' Leaving the outer loop here does not skip the steps after it. The status
						' check and the reapply still run, and bReturn stays False, so the
						' function returns False.
						If Not bReturn Then Exit For
					End If
				End With
			Next
			' now see if picked-status has changed
			With typCustomerOrder
				' The current status, compared with the original status above, lets the reapply
				' hold reservations the way the order is held now.
				If typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
					bNowPicked = True
				End If
				If typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Exception, typConnection) Then
					bNowExcept = True
				End If
			End With
			' and reapply commitments
			If Not bDespatch Then
				sSQL = GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, False, bNowPicked, typCustomerOrder.DispatchBinID, bNowExcept)
				' And does not short-circuit, so the reapply runs even when bReturn is already
				' False. A failed reapply makes the result False.
				bReturn = bReturn And typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			' The result of this insert is not combined into bReturn. A failure to queue the order
			' does not change what the save returns.
			If bIsToMerge Then
				typConnection.dbcConnector.ExecTransaction("INSERT INTO PDA_RepickQueue(CustomerOrderID, WhenLogged) VALUES(" & typCustomerOrder.ID & ", GetDate())")
			End If

		Catch objException As Exception
			'Call Function to Handle Error
			objException.Data("ExtraInfo") = "OrderNo:" & typCustomerOrder.OrderNo
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
			Return False
		End Try


		' The result is True only when every checked step succeeded. A product batch insert that
		' failed earlier keeps it False.
		Return bReturn

	End Function

	''' <summary>
	''' Writes a log entry naming the line and the order, and the method found three stack frames
	''' up. Frame 0 is this method and frame 1 is SaveCustomerOrderLines, so frame 3 is the caller
	''' of the save's caller. If the stack is shallower, GetFrame returns Nothing, and the resulting
	''' exception goes to the catch below instead of being logged as a rounding issue.
	''' </summary>
	Private Shared Sub LogRoundingIssue(ByVal typCustomerOrder As cls_CustomerOrder, _
								 ByVal typLine As cls_CustomerOrderLine, _
								 ByVal typConnection As clsConnectionVars)
		Try
			Dim sMsg As String
			Dim objMethod As MethodBase
			objMethod = New System.Diagnostics.StackTrace().GetFrame(3).GetMethod()
			sMsg = "Non-rounded line total found on line " & typLine.LineNumber & " for Customer Order ID " & typCustomerOrder.ID & vbCrLf
			sMsg = sMsg & "The method which Updated / Inserted the order was: " & objMethod.DeclaringType.Name & "." & objMethod.Name
			typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod().Name, sMsg)

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Runs a single UPDATE through ExecSQL rather than ExecTransaction. A database failure is
	''' reported with the connector's stored exception and gives False; success gives True.
	''' </summary>
	Public Shared Function UpdateCustomerOrderLine(ByVal typCustomerOrderLine As cls_CustomerOrderLine, _
																										 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Dim sSQL As String = ""

		Try
			'Update
			sSQL = GetSQL_Update_CustomerOrderLine(typCustomerOrderLine, typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				bReturn = True
			Else
				'Database error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return bReturn

	End Function

	''' <summary>
	''' Inserts one line through ExecSQL. The new identity is not read back here, so the object's ID
	''' stays as it was; SaveCustomerOrderLines is the path that reads Identity.
	''' </summary>
	Public Shared Function InsertCustomerOrderLine(ByVal typCustomerOrderLine As cls_CustomerOrderLine, _
																										 ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Dim sSQL As String = ""

		Try
			'Insert
			sSQL = GetSQL_Insert_CustomerOrderLine(typCustomerOrderLine, typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				bReturn = True
			Else
				'Database error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return bReturn

	End Function


	''' <summary>
	''' Builds an INSERT listing the columns explicitly, without ID, which is left to the database.
	''' The column list and the VALUES list must stay in the same order, because values are matched
	''' by position. Text fields pass through Str2SQL, while numbers are concatenated as they are.
	''' </summary>
	Public Shared Function GetSQL_Insert_CustomerOrderLine(ByVal typCustomerOrderLine As cls_CustomerOrderLine, _
																	 ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typCustomerOrderLine
				sSQL = " INSERT INTO [CustomerOrderLine] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [CustomerOrderID] "
				sSQL = sSQL & ", [LineNumber] "
				sSQL = sSQL & ", [LineTypeID] "
				sSQL = sSQL & ", [ProductID] "
				sSQL = sSQL & ", [ProductUOMID] "
				sSQL = sSQL & ", [QtyOrdered] "
				sSQL = sSQL & ", [QtyShipped] "
				sSQL = sSQL & ", [BackOrderQty] "
				sSQL = sSQL & ", [LineCompleted] "
				sSQL = sSQL & ", [ChargeQuantity] "
				sSQL = sSQL & ", [ChargingMethodID] "
				sSQL = sSQL & ", [ChargeRate] "
				sSQL = sSQL & ", [FixedChargeAmount] "
				sSQL = sSQL & ", [ChargingUOMID] "
				sSQL = sSQL & ", [UnitCost] "
				sSQL = sSQL & ", [TaxID] "
				sSQL = sSQL & ", [TaxRate] "
				sSQL = sSQL & ", [Discount] "
				sSQL = sSQL & ", [Tax] "
				sSQL = sSQL & ", [LineTotal] "
				sSQL = sSQL & ", [Comment] "
				sSQL = sSQL & ", [InvoiceLineID] "
				sSQL = sSQL & ", [ConsolidPickingSlipID] "
				sSQL = sSQL & ", [SOHQuantity] "
				sSQL = sSQL & ", [DiscPercentage] "
				sSQL = sSQL & ", [DiscountAmount] "
				sSQL = sSQL & ", [TransactionRequestID] "
				sSQL = sSQL & ", [OrderedBarcode] "
				sSQL = sSQL & ", [OrderedPackQty] "
				sSQL = sSQL & ", [ShortStockFlag] "
				sSQL = sSQL & ", [PickedByUserID] "
				sSQL = sSQL & ", [CustomerLineRef] "
				sSQL = sSQL & ", [CustomerLineNo] "
				sSQL = sSQL & ", [CustomerPONumber] "
				sSQL = sSQL & ", [CustomerProductNumber] "
				sSQL = sSQL & ", [CustomerOrderedQty] "
				sSQL = sSQL & ", [SOHQtyAllocated] "
				sSQL = sSQL & ", [DeliberateZeroPickFlag] "
				sSQL = sSQL & ", [CustomerOrderedProductCode] "
				sSQL = sSQL & ", [ManualOverride] "
				sSQL = sSQL & ", [OrigCustomerOrderLineID] "
				sSQL = sSQL & ", [RequireSlipsheet] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' The values follow the column list one for one. Adding a column means adding it
				' at the same position in both lists.
				sSQL = sSQL & "  " & .CustomerOrderID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
				sSQL = sSQL & ", " & .LineTypeID
				sSQL = sSQL & ", " & .ProductID
				sSQL = sSQL & ", " & .ProductUOMID
				sSQL = sSQL & ", " & .QtyOrdered
				sSQL = sSQL & ", " & .QtyShipped
				sSQL = sSQL & ", " & .BackOrderQty
				sSQL = sSQL & ", " & .LineCompleted
				sSQL = sSQL & ", " & .ChargeQuantity
				sSQL = sSQL & ", " & .ChargingMethodID
				sSQL = sSQL & ", " & .ChargeRate
				sSQL = sSQL & ", " & .FixedChargeAmount
				sSQL = sSQL & ", " & .ChargingUOMID
				sSQL = sSQL & ", " & .UnitCost
				sSQL = sSQL & ", " & .TaxID
				sSQL = sSQL & ", " & .TaxRate
				sSQL = sSQL & ", " & .Discount
				sSQL = sSQL & ", " & .Tax
				sSQL = sSQL & ", " & .LineTotal
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Comment)
				sSQL = sSQL & ", " & .InvoiceLineID
				sSQL = sSQL & ", " & .ConsolidPickingSlipID
				sSQL = sSQL & ", " & .SOHQuantity
				sSQL = sSQL & ", " & .DiscPercentage
				sSQL = sSQL & ", " & .DiscountAmount
				sSQL = sSQL & ", " & .TransactionRequestID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.OrderedBarcode)
				sSQL = sSQL & ", " & .OrderedPackQty
				sSQL = sSQL & ", " & .ShortStockFlag
				sSQL = sSQL & ", " & .PickedByUserID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerLineRef)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerLineNo)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerPONumber)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerProductNumber)
				sSQL = sSQL & ", " & .CustomerOrderedQty
				sSQL = sSQL & ", " & .SOHQtyAllocated
				sSQL = sSQL & ", " & .DeliberateZeroPickFlag
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerOrderedProductCode)
				sSQL = sSQL & ", " & .ManualOverride
				sSQL = sSQL & ", " & .OrigCustomerOrderLineID
				sSQL = sSQL & ", " & .RequireSlipsheet
				sSQL = sSQL & " ) "
			End With
		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds an UPDATE of every stored column keyed on the line's ID. CustomerOrderedQty,
	''' OrderedBarcode and OrderedPackQty appear only in the INSERT, so this update leaves them
	''' unchanged. An ID of 0 matches no row.
	''' </summary>
	Public Shared Function GetSQL_Update_CustomerOrderLine(ByVal typCustomerOrderLine As cls_CustomerOrderLine, _
																									ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typCustomerOrderLine
				sSQL = " UPDATE [CustomerOrderLine] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [CustomerOrderID] = " & .CustomerOrderID
				sSQL = sSQL & ", [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
				sSQL = sSQL & ", [LineTypeID] = " & .LineTypeID
				sSQL = sSQL & ", [ProductID] = " & .ProductID
				sSQL = sSQL & ", [ProductUOMID] = " & .ProductUOMID
				sSQL = sSQL & ", [QtyOrdered] = " & .QtyOrdered
				sSQL = sSQL & ", [QtyShipped] = " & .QtyShipped
				sSQL = sSQL & ", [BackOrderQty] = " & .BackOrderQty
				sSQL = sSQL & ", [LineCompleted] = " & .LineCompleted
				sSQL = sSQL & ", [ChargeQuantity] = " & .ChargeQuantity
				sSQL = sSQL & ", [ChargingMethodID] = " & .ChargingMethodID
				sSQL = sSQL & ", [ChargeRate] = " & .ChargeRate
				sSQL = sSQL & ", [FixedChargeAmount] = " & .FixedChargeAmount
				sSQL = sSQL & ", [ChargingUOMID] = " & .ChargingUOMID
				sSQL = sSQL & ", [UnitCost] = " & .UnitCost
				sSQL = sSQL & ", [TaxID] = " & .TaxID
				sSQL = sSQL & ", [TaxRate] = " & .TaxRate
				sSQL = sSQL & ", [Discount] = " & .Discount
				sSQL = sSQL & ", [Tax] = " & .Tax
				sSQL = sSQL & ", [LineTotal] = " & .LineTotal
				sSQL = sSQL & ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
				sSQL = sSQL & ", [InvoiceLineID] = " & .InvoiceLineID
				sSQL = sSQL & ", [ConsolidPickingSlipID] = " & .ConsolidPickingSlipID
				sSQL = sSQL & ", [SOHQuantity] = " & .SOHQuantity
				sSQL = sSQL & ", [DiscPercentage] = " & .DiscPercentage
				sSQL = sSQL & ", [DiscountAmount] = " & .DiscountAmount
				sSQL = sSQL & ", [TransactionRequestID] = " & .TransactionRequestID
				sSQL = sSQL & ", [ShortStockFlag] = " & .ShortStockFlag
				sSQL = sSQL & ", [PickedByUserID] = " & .PickedByUserID
				sSQL = sSQL & ", [CustomerLineRef] = " & typConnection.dbcConnector.Str2SQL(.CustomerLineRef)
				sSQL = sSQL & ", [CustomerLineNo] = " & typConnection.dbcConnector.Str2SQL(.CustomerLineNo)
				sSQL = sSQL & ", [CustomerPONumber] = " & typConnection.dbcConnector.Str2SQL(.CustomerPONumber)
				sSQL = sSQL & ", [CustomerProductNumber] = " & typConnection.dbcConnector.Str2SQL(.CustomerProductNumber)
				sSQL = sSQL & ", [SOHQtyAllocated] = " & .SOHQtyAllocated
				sSQL = sSQL & ", [DeliberateZeroPickFlag] = " & .DeliberateZeroPickFlag
				sSQL = sSQL & ", [CustomerOrderedProductCode] = " & typConnection.dbcConnector.Str2SQL(.CustomerOrderedProductCode)
				sSQL = sSQL & ", [ManualOverride] = " & .ManualOverride
				sSQL = sSQL & ", [OrigCustomerOrderLineID] = " & .OrigCustomerOrderLineID
				sSQL = sSQL & ", [RequireSlipsheet] = " & .RequireSlipsheet
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID
			End With

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function


	''' <summary>
	''' Builds the full line query: the line's own columns, product, unit-of-measure, tax and
	''' charging lookups, and stock figures for the order's warehouse, principal and grade. The
	''' SELECT is wrapped in a derived table aliased CustomerOrderLine so that sCondition, appended
	''' verbatim, can filter or sort on computed aliases. Callers must therefore include the WHERE
	''' or ORDER BY keywords themselves.
	''' </summary>
	Public Shared Function GetSQL_CustomerOrderLine(ByVal typConnection As clsConnectionVars, _
																									ByVal sCondition As String, _
																									Optional ByVal bGetSalesGroupImage As Boolean = False) As String
		Dim sSQL As String = ""

		Try

			sSQL = " SELECT * FROM (" & vbNewLine
			sSQL = sSQL & " SELECT " & vbCrLf
			sSQL = sSQL & "  [CustomerOrderLine].[ID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerOrderID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[LineNumber] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[LineTypeID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ProductID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ProductUOMID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[QtyOrdered] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[QtyShipped] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[BackOrderQty] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[LineCompleted] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ChargeQuantity] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ChargingMethodID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ChargeRate] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[FixedChargeAmount] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ChargingUOMID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[UnitCost] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[TaxID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[TaxRate] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[Discount] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[Tax] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[LineTotal] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[Comment] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[InvoiceLineID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ConsolidPickingSlipID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[SOHQuantity] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[DiscPercentage] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[DiscountAmount] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[TransactionRequestID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ShortStockFlag] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[PickedByUserID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerLineRef] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerLineNo] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerPONumber] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerProductNumber] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerOrderedQty] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[SOHQtyAllocated] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[DeliberateZeroPickFlag] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[CustomerOrderedProductCode] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[ManualOverride] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[OrigCustomerOrderLineID] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[RequireSlipsheet] " & vbCrLf
			' ProductID is selected a second time as OrigProductID. That column fills
			' _OrigProductID, which the save uses to tell stored lines from new ones.
			sSQL = sSQL & ", [CustomerOrderLine].[ProductID] AS [OrigProductID] " & vbCrLf
			sSQL = sSQL & ", [Product].[ProductGroupID] " & vbCrLf
			sSQL = sSQL & ", [Product].[AlwaysPackaged] " & vbCrLf
			sSQL = sSQL & ", [Product].[TraceabilityID] " & vbCrLf
			sSQL = sSQL & ", Product.IsKitProduct " & vbCrLf
			' Yields 1 only for a kit product that is not assembled before picking. Every other
			' product, including one with no product row, yields 0.
			sSQL = sSQL & ", Case When Product.IsKitProduct = 1 and Product.IsKitAssembledPrePick = 0 then " & vbCrLf
			sSQL = sSQL & " 1 "
			sSQL = sSQL & " ELSE "
			sSQL = sSQL & " 0 "
			sSQL = sSQL & " END AS IsKitPick "
			sSQL = sSQL & ", [ProductUOM].[ConversionQty] AS UOMConvQty " & vbCrLf
			sSQL = sSQL & ", [ProductUOM].[Weight] AS ProductWeight " & vbCrLf
			sSQL = sSQL & ", [ProductUOM].[MinFillWeight] AS ProductMinFillWeight " & vbCrLf
			sSQL = sSQL & ", [ProductUOM].[Volume] AS ProductVolume " & vbCrLf
			' ShippingConvQty is 0 when the product has no shipping unit of measure in ProdAltUOM.
			sSQL = sSQL & ", ISNULL([ShippingUOM].[ConversionQty], 0) AS ShippingConvQty " & vbCrLf
			sSQL = sSQL & ", P_ShippingUOM.Code AS ShippingUOMCode " & vbCrLf
			sSQL = sSQL & ", P_SOHUOM.Code AS SOHUOMCode " & vbCrLf
			' When ProductID is -99, the product code is taken from the line's
			' CustomerOrderedProductCode, and the description and short description are not taken
			' from the product tables.
			sSQL = sSQL & ", CASE WHEN CustomerOrderLine.ProductID = -99 THEN" & vbNewLine
			sSQL = sSQL & "       CustomerOrderLine.CustomerOrderedProductCode " & vbCrLf
			sSQL = sSQL & " ELSE "
			' GetSQL_MLField supplies the product code expression over Product and Product_ML.
			' Product_ML is joined only for the current language further down.
			sSQL = sSQL & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "") & vbNewLine
			sSQL = sSQL & " END AS ProductCode "
			sSQL = sSQL & ", CASE WHEN CustomerOrderLine.ProductID = -99 THEN" & vbNewLine
			' The description text is read from the TRANSLATIONS parameter while the SQL is being
			' built, and is embedded as a quoted literal through Str2SQL.
			sSQL = sSQL & "       " & typConnection.dbcConnector.Str2SQL(clsParamVar.GetValue(typConnection, "TRANSLATIONS", ManageParameters.ReturnTypes.TextField4, "Missing Product", ManageParameters.ReturnTypes.Description, False, False)) & vbNewLine
			sSQL = sSQL & " ELSE "
			sSQL = sSQL & "       " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "") & vbNewLine
			sSQL = sSQL & " END AS ProductDesc "
			sSQL = sSQL & ", CASE WHEN CustomerOrderLine.ProductID = -99 THEN" & vbNewLine
			sSQL = sSQL & "       '' " & vbNewLine
			sSQL = sSQL & " ELSE "
			sSQL = sSQL & "       " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "") & vbNewLine
			sSQL = sSQL & " END AS ShortDesc "
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam", "ProductUOMParam_ML", "ProductUOMCode") & vbCrLf
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeUOMParam", "ChargeUOMParam_ML", "ChargingUOMCode") & vbCrLf
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "TaxCode") & vbCrLf
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeMethod", "ChargeMethod_ML", "ChargingMethodCode") & vbCrLf
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeMethod", "ChargeMethod_ML", "ChargingMethodDesc") & vbCrLf
			' These aliased copies become the Orig fields on the object, so the values read at
			' load time can be compared with the edited values.
			sSQL = sSQL & ", [QtyOrdered] AS [OrigQtyOrdered] " & vbCrLf
			sSQL = sSQL & ", [QtyShipped] AS [OrigQtyShipped] " & vbCrLf
			sSQL = sSQL & ", [CustomerOrderLine].[SOHQuantity] AS [OrigSOHQuantity] " & vbCrLf
			' AvailQty is a placeholder of 0. GetCustomerLines overwrites it with the availability
			' it calculates.
			sSQL = sSQL & ", 0 AS AvailQty" & vbCrLf
			' BatchGradedSOHQty sums SOHQtyAllocated over the line's batch details that have a
			' grade (GradeID > 0), and gives 0 when there are none. IsGraded is 1 when at least
			' one such batch detail exists.
			sSQL = sSQL & ", ISNULL((SELECT SUM(SOHQtyAllocated) AS SOHQtyAllocated" & vbCrLf
			sSQL = sSQL & "   FROM CustomerOrderBatchDetail WHERE CustomerOrderLineID = CustomerOrderLine.ID AND CustomerOrderBatchDetail.GradeID > 0), 0) AS BatchGradedSOHQty" & vbCrLf
			sSQL = sSQL & ", CASE WHEN EXISTS (SELECT 1" & vbCrLf
			sSQL = sSQL & "   FROM CustomerOrderBatchDetail WHERE CustomerOrderLineID = CustomerOrderLine.ID AND CustomerOrderBatchDetail.GradeID > 0) THEN 1 ELSE 0 END AS IsGraded" & vbCrLf

			' StockSOHQty sums SOHQty across bins for the order's warehouse, principal and
			' product. Bins whose access rating has a nonzero FlagField1 are left out; a bin with
			' no access rating counts.
			sSQL = sSQL & ", ISNULL((SELECT SUM(SOHQty)" & vbCrLf
			sSQL = sSQL & " FROM WMS_ProdWHBatchBin " & vbCrLf
			sSQL = sSQL & " INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbCrLf
			sSQL = sSQL & " LEFT JOIN Param AS P_Access ON P_Access.ID = WMS_BinLocation.AccessRatingID " & vbCrLf
			sSQL = sSQL & " WHERE ISNULL(P_Access.FlagField1, 0) = 0 "
			sSQL = sSQL & " AND WMS_ProdWHBatchBin.WarehouseID = CustomerOrder.WarehouseID "
			sSQL = sSQL & " AND WMS_ProdWHBatchBin.ProductID =  CustomerOrderLine.ProductID "
			sSQL = sSQL & " AND WMS_ProdWHBatchBin.PrincipalID = CustomerOrder.PrincipalID "
			' With an order grade of 3, only bins of grade 3 match. With an order grade of 0, the
			' CASE compares 0 with 0, so bins of every grade count.
			sSQL = sSQL & " AND CASE WHEN CustomerOrder.GradeID > 0 THEN "
			sSQL = sSQL & "     WMS_ProdWHBatchBin.GradeID "
			sSQL = sSQL & " ELSE "
			sSQL = sSQL & "     CustomerOrder.GradeID "
			sSQL = sSQL & " END = CustomerOrder.GradeID), 0) AS StockSOHQty" & vbCrLf

			' On-order stock adds the purchasing and manufacturing on-order quantities from
			' WMS_ProdWH.
			sSQL = sSQL & ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty " & vbCrLf
			sSQL = sSQL & ", [WMS_ProdWH].[ReservedQty] " & vbCrLf
			' For an ungraded order, this is the stored GradedReservedQty. For a graded order, it
			' is the sum of QtyOrdered on batch details of that grade across orders in the listed
			' statuses for the same warehouse, principal and product, or 0 when there are none.
			sSQL = sSQL & ", CASE WHEN CustomerOrder.GradeID = 0 THEN " & vbCrLf
			sSQL = sSQL & "    [WMS_ProdWH].[GradedReservedQty] " & vbCrLf
			sSQL = sSQL & "  ELSE " & vbCrLf
			sSQL = sSQL & "    ISNULL(" & vbCrLf
			sSQL = sSQL & "      (SELECT SUM(cobd2.QtyOrdered)" & vbCrLf
			sSQL = sSQL & "      FROM CustomerOrder co2" & vbCrLf
			sSQL = sSQL & "      INNER JOIN CustomerOrderLine col2 ON col2.CustomerOrderID = co2.ID" & vbCrLf
			sSQL = sSQL & "      INNER JOIN CustomerOrderBatchDetail cobd2 ON cobd2.CustomerOrderLineID = col2.ID" & vbCrLf
			sSQL = sSQL & "      WHERE co2.OperationalStatusID IN (SELECT ID FROM Param WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND NumField1 in (" & eCustOrdPhysicalStatus.Unallocated & ", " & eCustOrdPhysicalStatus.Allocated & ", " & eCustOrdPhysicalStatus.Picked & ", " & eCustOrdPhysicalStatus.Exception & "))" & vbCrLf
			sSQL = sSQL & "        AND co2.WarehouseID = CustomerOrder.WarehouseID" & vbCrLf
			sSQL = sSQL & "        AND co2.PrincipalID = CustomerOrder.PrincipalID" & vbCrLf
			sSQL = sSQL & "        AND col2.ProductID = CustomerOrderLine.ProductID" & vbCrLf
			sSQL = sSQL & "        AND cobd2.GradeID = CustomerOrder.GradeID), 0)" & vbCrLf
			sSQL = sSQL & "    END AS GradedReservedQty " & vbCrLf
			' GradedSOHQty follows the same split. An ungraded order uses the stored figure, and a
			' graded order uses the bin sum for its grade, with the same access-rating filter as
			' StockSOHQty.
			sSQL = sSQL & ", CASE"
			sSQL = sSQL & "      WHEN CustomerOrder.GradeID = 0 THEN [WMS_ProdWH].[GradedSOHQty]"
			sSQL = sSQL & "      ELSE ISNULL((SELECT SUM(SOHQty)" & vbCrLf
			sSQL = sSQL & "          FROM WMS_ProdWHBatchBin " & vbCrLf
			sSQL = sSQL & "          INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbCrLf
			sSQL = sSQL & "          LEFT JOIN Param AS P_Access ON P_Access.ID = WMS_BinLocation.AccessRatingID " & vbCrLf
			sSQL = sSQL & "          WHERE ISNULL(P_Access.FlagField1, 0) = 0 "
			sSQL = sSQL & "          AND WMS_ProdWHBatchBin.WarehouseID = CustomerOrder.WarehouseID "
			sSQL = sSQL & "          AND WMS_ProdWHBatchBin.ProductID =  CustomerOrderLine.ProductID "
			sSQL = sSQL & "          AND WMS_ProdWHBatchBin.PrincipalID = CustomerOrder.PrincipalID "
			sSQL = sSQL & "          AND CASE WHEN CustomerOrder.GradeID > 0 THEN "
			sSQL = sSQL & "              WMS_ProdWHBatchBin.GradeID "
			sSQL = sSQL & "          ELSE "
			sSQL = sSQL & "              CustomerOrder.GradeID "
			sSQL = sSQL & "          END = CustomerOrder.GradeID), 0) "
			sSQL = sSQL & "      END AS GradedSOHQty" & vbCrLf
			sSQL = sSQL & ", [WMS_ProdWH].[StocktakeQty] " & vbCrLf
			' QtyPicked has no ISNULL around it, so a line without batch details gets NULL rather
			' than 0.
			sSQL = sSQL & ", (SELECT SUM(QtyPicked) FROM CustomerOrderBatchDetail WHERE CustomerOrderID = CustomerOrderLine.CustomerOrderID "
			sSQL = sSQL & " AND CustomerOrderBatchDetail.CustomerOrderLineID = CustomerOrderLine.ID) AS QtyPicked "
			sSQL = sSQL & ", [CustomerOrderLine].[SOHQtyAllocated] AS OrigSOHQtyAllocated " & vbCrLf
			' LineDisplayStatus is 2 for the -99 product and otherwise copies ShortStockFlag.
			sSQL = sSQL & ", CASE WHEN CustomerOrderLine.ProductID = -99 THEN" & vbNewLine
			sSQL = sSQL & "      2" & vbNewLine
			sSQL = sSQL & " ELSE " & vbCrLf
			sSQL = sSQL & "      CustomerOrderLine.ShortStockFlag "
			sSQL = sSQL & " END AS LineDisplayStatus "
			' These three values each come from a single batch detail row of the line. SerialBatch
			' defaults to '' and the other two to 0 when the line has no batch details.
			' GetCustomerLines reads them when bPlusBatch is set.
			sSQL = sSQL & ", ISNULL((SELECT TOP 1 SerialBatch from CustomerOrderBatchDetail WHERE CustomerOrderLineID = CustomerOrderLine.ID), '') as SerialBatch "
			sSQL = sSQL & ", ISNULL((SELECT TOP 1 SerialBatchID from CustomerOrderBatchDetail WHERE CustomerOrderLineID = CustomerOrderLine.ID), 0) as ProdWHBatchID "
			sSQL = sSQL & ", ISNULL((SELECT TOP 1 SOHQty-CommittedQty from CustomerOrderBatchDetail WHERE CustomerOrderLineID = CustomerOrderLine.ID), 0) as BatchAvailQty "
			' PalletConvQty is 0 when the product has no pallet unit of measure.
			sSQL = sSQL & ", ISNULL(PalletUOM.ConversionQty, 0) as PalletConvQty "
			' The image column and the joins it needs are added only on request, so the default
			' query does not read ImageStore.
			If bGetSalesGroupImage Then
				sSQL = sSQL & ", [ImageStore].[ImageContent]" & vbCrLf
			End If

			' Every lookup is a LEFT JOIN, so a line appears even when its order, product, stock
			' row or a parameter is missing. The joined columns are then NULL, which
			' Populate_CustomerOrderLine guards for some fields.
			sSQL = sSQL & " FROM [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [CustomerOrder] ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID" & vbCrLf

			' Only an active WMS_ProdWH row for the order's warehouse, product and principal
			' supplies the stock figures.
			sSQL = sSQL & " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.Active = 1 AND WMS_ProdWH.WarehouseID = CustomerOrder.WarehouseID " & vbCrLf
			sSQL = sSQL & " AND WMS_ProdWH.ProductID = CustomerOrderLine.ProductID AND WMS_ProdWH.PrincipalID = CustomerOrder.PrincipalID )" & vbCrLf

			sSQL = sSQL & " LEFT JOIN [Product] ON [Product].[ID] = [CustomerOrderLine].[ProductID] " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] " & vbCrLf
			' The current language ID is embedded in each _ML join, so descriptions come back in
			' that language or as NULL when no translation exists.
			sSQL = sSQL & " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
			If bGetSalesGroupImage Then
				sSQL = sSQL & " LEFT JOIN [Param] AS [P_ProductSalesGroup] ON [Product].[ProductSalesGroupID] = [P_ProductSalesGroup].[ID] " & vbCrLf
				sSQL = sSQL & " LEFT JOIN [Param] AS [P_ImageStoreReferenceType] ON [P_ImageStoreReferenceType].[Param] = " & typConnection.dbcConnector.Str2SQL("IMAGE_STORE_REFERENCE_TYPE") & vbCrLf
				sSQL = sSQL & "     AND [P_ImageStoreReferenceType].[TextField1] = " & typConnection.dbcConnector.Str2SQL("PRODUCT_SALES_GROUP") & vbCrLf
				sSQL = sSQL & " LEFT JOIN [ImageStore] ON [P_ImageStoreReferenceType].[ID] = [ImageStore].[ReferenceTypeID] AND [P_ProductSalesGroup].[ID] = [ImageStore].[ReferenceID] " & vbCrLf
			End If
			sSQL = sSQL & " LEFT JOIN Param AS P_SOHUOM ON P_SOHUOM.ID = Product.SOH_UOMID " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON " & vbCrLf
			sSQL = sSQL & " [ProductUOM].[ID] = [CustomerOrderLine].[ProductUOMID]" & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON " & vbCrLf
			sSQL = sSQL & " ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID]" & vbCrLf
			sSQL = sSQL & " AND [ProductUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
			sSQL = sSQL & " LEFT JOIN ProdAltUOM AS ShippingUOM ON ShippingUOM.ProductID = Product.ID AND ShippingUOM.UOMID = Product.Shipping_UOMID " & vbCrLf
			sSQL = sSQL & " LEFT JOIN Param AS P_ShippingUOM ON P_ShippingUOM.ID = ShippingUOM.UOMID "
			sSQL = sSQL & " LEFT JOIN [Param] AS [ChargeUOMParam] ON [ChargeUOMParam].[ID] = [CustomerOrderLine].[ChargingUOMID] " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param_ML] AS [ChargeUOMParam_ML] ON " & vbCrLf
			sSQL = sSQL & " ([ChargeUOMParam_ML].[ParamID] = [ChargeUOMParam].[ID]" & vbCrLf
			sSQL = sSQL & " AND [ChargeUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [CustomerOrderLine].[TaxID] " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] " & vbCrLf
			sSQL = sSQL & " AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param] AS [ChargeMethod] ON [ChargeMethod].[ID] = [CustomerOrderLine].[ChargingMethodID] " & vbCrLf
			sSQL = sSQL & " LEFT JOIN [Param_ML] AS [ChargeMethod_ML] ON " & vbCrLf
			sSQL = sSQL & " ([ChargeMethod_ML].[ParamID] = [ChargeMethod].[ID] " & vbCrLf
			sSQL = sSQL & " AND [ChargeMethod_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbCrLf
			' PalletUOM holds the ProdAltUOM rows whose unit of measure has a UOM_TYPE parameter
			' with NumField1 equal to eUOMType.Pallet.
			sSQL = sSQL & "LEFT JOIN (SELECT [ProdAltUOM].[ProductID], [ProdAltUOM].[ConversionQty] " & vbCrLf
			sSQL = sSQL & "FROM [ProdAltUOM] " & vbCrLf
			sSQL = sSQL & "INNER JOIN [Param] [P_UOM] ON [P_UOM].[Param] = " & typConnection.dbcConnector.Str2SQL("UNIT_OF_MEASURE") & " AND [ProdAltUOM].[UOMID] = [P_UOM].[ID] " & vbCrLf
			sSQL = sSQL & "INNER Join [Param] [P_UOMType] ON [P_UOMType].[Param] = " & typConnection.dbcConnector.Str2SQL("UOM_TYPE") & " AND [P_UOM].[NumField1] = [P_UOMType].[ID] " & vbCrLf
			sSQL = sSQL & "WHERE [P_UOMType].[NumField1] = " & eUOMType.Pallet & ") AS [PalletUOM] ON [PalletUOM].[ProductID] = [Product].[ID] " & vbCrLf

			' The closing alias reuses the name CustomerOrderLine. That lets conditions such as
			' "WHERE CustomerOrderID = 5" and "WHERE [ID] = 7" work against the derived table.
			sSQL = sSQL & " ) AS [CustomerOrderLine] " & vbCrLf
			' The condition text is appended as given.
			sSQL = sSQL & sCondition & vbCrLf

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds a query summing SOHQtyAllocated on batch details of one grade, across orders in the
	''' listed physical statuses, for one warehouse, principal and product. When no rows match, SUM
	''' yields a single NULL row, which GetGradedReservedQty maps to 0.
	''' </summary>
	Public Shared Function GetSQL_GetGradedReservedQty(ByVal typConnection As clsConnectionVars,
																									ByVal lWarehouseID As Long,
																									ByVal lPrincipalID As Long,
																									ByVal lProductID As Long,
																									ByVal lGradeID As Long) As String
		Dim sSQL As String = ""

		Try

			sSQL = sSQL & "SELECT SUM(CustomerOrderBatchDetail.SOHQtyAllocated) AS ReservedQty " & vbNewLine
			sSQL = sSQL & "  FROM CustomerOrder " & vbNewLine
			sSQL = sSQL & "  INNER JOIN CustomerOrderLine ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID " & vbNewLine
			sSQL = sSQL & "  INNER JOIN CustomerOrderBatchDetail ON CustomerOrderBatchDetail.CustomerOrderLineID = CustomerOrderLine.ID " & vbNewLine
			sSQL = sSQL & "  WHERE CustomerOrder.OperationalStatusID IN " & vbNewLine
			sSQL = sSQL & "    (SELECT ID " & vbNewLine
			sSQL = sSQL & "    FROM Param " & vbNewLine
			sSQL = sSQL & "    WHERE Param = 'CUSTOMER_ORDER_PHYSICAL_STATUS' " & vbNewLine
			sSQL = sSQL & "    AND NumField1 in (" & 1 & ", " & eCustOrdPhysicalStatus.Unallocated & ", " & eCustOrdPhysicalStatus.Allocated & ", " & eCustOrdPhysicalStatus.Picked & ", " & eCustOrdPhysicalStatus.Exception & "))" & vbNewLine
			sSQL = sSQL & "  AND CustomerOrder.WarehouseID = " & lWarehouseID & vbNewLine
			sSQL = sSQL & "  AND CustomerOrder.PrincipalID = " & lPrincipalID & vbNewLine
			sSQL = sSQL & "  AND CustomerOrderLine.ProductID = " & lProductID & vbNewLine
			sSQL = sSQL & "  AND CustomerOrderBatchDetail.GradeID = " & lGradeID

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds one SQL batch that releases everything the order's stored lines hold. It subtracts
	''' line SOH quantities from WMS_ProdWH.CommittedQty. It subtracts the part not covered by batch
	''' details from the default batch row. It then reduces reservations and adds the batch-level
	''' rollback and reservation statements. Every figure is read from rows currently in the
	''' database for lCustomerOrderID.
	''' </summary>
	Public Shared Function GetSQL_RollbackCommitments(ByVal lCustomerOrderID As Long, _
																	  ByVal bWasPicked As Boolean, _
																	  ByVal lDispatchBinID As Long, _
																	  ByVal typConnection As clsConnectionVars, _
																	  Optional ByVal bDoNotDelete As Boolean = False, _
																	  Optional ByVal bWasException As Boolean = False, _
																	  Optional ByVal bDeleteLines As Boolean = False) As String
		Dim sSQL As String = ""

		Try

			'update uncommitted qty in the pos and data sets 
			sSQL = sSQL & "  UPDATE "
			sSQL = sSQL & " [WMS_ProdWH] " & vbCrLf
			sSQL = sSQL & " SET " & vbCrLf
			' Lines are summed per product, warehouse and principal before subtracting. Two lines
			' of the same product with SOHQuantity 5 and 3 take 8 off the product's CommittedQty,
			' so 20 becomes 12.
			sSQL = sSQL & " [CommittedQty] = [CommittedQty] - [CustomerOrderLine].[SOHQuantity] " & vbCrLf
			sSQL = sSQL & " FROM " & vbCrLf
			sSQL = sSQL & "  ( " & vbCrLf
			sSQL = sSQL & "       [WMS_ProdWH] " & vbCrLf
			sSQL = sSQL & "   	INNER JOIN " & vbCrLf
			sSQL = sSQL & "        ( SELECT " & vbCrLf
			sSQL = sSQL & "            Sum([CustomerOrderLine].[SOHQuantity]) as SOHQuantity, " & vbCrLf
			sSQL = sSQL & " 		     [CustomerOrderLine].[ProductID], " & vbCrLf
			sSQL = sSQL & "            [CustomerOrder].[WarehouseID], " & vbCrLf
			sSQL = sSQL & "            [CustomerOrder].[PrincipalID] " & vbCrLf
			sSQL = sSQL & "          FROM " & vbCrLf
			sSQL = sSQL & "             [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & "  		     INNER JOIN " & vbCrLf
			sSQL = sSQL & "  		      [CustomerOrder] " & vbCrLf
			sSQL = sSQL & "  		     ON [CustomerOrder].[ID] = [CustomerOrderLine].[CustomerOrderID] " & vbCrLf
			sSQL = sSQL & " 		   WHERE [CustomerOrder].[ID] = " & lCustomerOrderID & vbCrLf
			sSQL = sSQL & " 		   GROUP BY [ProductID],[WarehouseID],[PrincipalID] " & vbCrLf
			sSQL = sSQL & " 	     ) AS [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & "  	    ON " & vbCrLf
			sSQL = sSQL & "  	    ( " & vbCrLf
			sSQL = sSQL & "  		   [WMS_ProdWH].[PrincipalID] = [CustomerOrderLine].[PrincipalID]"
			sSQL = sSQL & "  		   AND " & vbCrLf
			sSQL = sSQL & "  		   [CustomerOrderLine].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbCrLf
			sSQL = sSQL & "  		   AND " & vbCrLf
			sSQL = sSQL & "  		   [CustomerOrderLine].[ProductID] = [WMS_ProdWH].[ProductID] " & vbCrLf
			sSQL = sSQL & "       ) " & vbCrLf
			sSQL = sSQL & "  ) " & vbCrLf

			'update uncommitted qty in the pos and data sets 
			sSQL = sSQL & "  UPDATE "
			sSQL = sSQL & " [WMS_ProdWHBatch] " & vbCrLf
			sSQL = sSQL & " SET " & vbCrLf
			sSQL = sSQL & " [CommittedQty] = [CommittedQty] - [CustomerOrderLine].[SOHQuantity] " & vbCrLf
			sSQL = sSQL & " FROM " & vbCrLf
			sSQL = sSQL & "  ( " & vbCrLf
			sSQL = sSQL & "       [WMS_ProdWHBatch] " & vbCrLf
			sSQL = sSQL & "   	INNER JOIN " & vbCrLf
			sSQL = sSQL & "        ( SELECT " & vbCrLf
			' Only the part of each line not covered by batch details is taken off the default
			' batch row. Each batch detail counts the larger of its SOH shipped and SOH ordered. A
			' line of 10 with one batch detail ordered 6 and shipped 4 removes 4, while a line
			' with no batch details removes all 10.
			sSQL = sSQL & "            Sum([CustomerOrderLine].[SOHQuantity] - ISNULL(BatchLines.SOHQuantity, 0) " & vbCrLf
			sSQL = sSQL & "           ) as SOHQuantity, " & vbCrLf
			sSQL = sSQL & "             CustomerOrder.PrincipalID, "
			sSQL = sSQL & "             CustomerOrder.WarehouseID, "
			sSQL = sSQL & "             CustomerOrderLine.ProductID "
			sSQL = sSQL & "          FROM " & vbCrLf
			sSQL = sSQL & "             [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & " 	       INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbCrLf
			sSQL = sSQL & "          LEFT JOIN ( "
			sSQL = sSQL & "            SELECT "
			sSQL = sSQL & "               SUM(CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & vbCrLf
			sSQL = sSQL & "                   [CustomerOrderBatchDetail].[SOHQtyShipped] " & vbCrLf
			sSQL = sSQL & "               ELSE " & vbCrLf
			sSQL = sSQL & "                   [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbCrLf
			sSQL = sSQL & "               END) AS SOHQuantity " & vbCrLf
			sSQL = sSQL & "               , CustomerOrderLineID "
			sSQL = sSQL & "               FROM CustomerOrderBatchDetail "
			sSQL = sSQL & "               WHERE CustomerOrderID = " & lCustomerOrderID & vbCrLf
			sSQL = sSQL & "               GROUP BY CustomerOrderLineID "
			sSQL = sSQL & "          ) AS BatchLines ON BatchLines.CustomerOrderLineID = CustomerOrderLine.ID " & vbCrLf
			sSQL = sSQL & " 		   WHERE [CustomerOrderLine].[CustomerOrderID] = " & lCustomerOrderID & vbCrLf
			sSQL = sSQL & "          GROUP BY [ProductID] ,PrincipalID,WarehouseID " & vbCrLf
			sSQL = sSQL & " 	     ) AS [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & "  	    ON " & vbCrLf
			sSQL = sSQL & "  	    ( " & vbCrLf
			sSQL = sSQL & "  		   [WMS_ProdWHBatch].[PrincipalID] = [CustomerOrderLine].[PrincipalID] "
			sSQL = sSQL & "  		   AND [WMS_ProdWHBatch].[ProductID] = [CustomerOrderLine].[ProductID] "
			sSQL = sSQL & "  		   AND [WMS_ProdWHBatch].[WarehouseID] = [CustomerOrderLine].[WarehouseID] "
			' The default batch row is the one with an empty Serial_Batch, no use-by or
			' manufacturing date, and grade 0.
			sSQL = sSQL & "  		   AND [WMS_ProdWHBatch].[Serial_Batch] = '' "
			sSQL = sSQL & "          AND [WMS_ProdWHBatch].[UseByDate] IS NULL "
			sSQL = sSQL & "          AND [WMS_ProdWHBatch].[MfgDate] IS NULL "
			sSQL = sSQL & "          AND [WMS_ProdWHBatch].[GradeID] = 0 "
			sSQL = sSQL & "       ) " & vbCrLf
			sSQL = sSQL & "  ) " & vbCrLf

			' False makes the reservation statement subtract this order's allocated quantities
			' from ReservedQty.
			sSQL = sSQL & GetSQL_AlterProdWHReservations(lCustomerOrderID, False, typConnection) & vbNewLine

			' Batch-level commitments are rolled back after the product-level and default-batch
			' statements, within the same batch.
			sSQL = sSQL & clsCustomerOrderBatchDetail.GetSQL_RollbackCommitmentsBatch(lCustomerOrderID, typConnection) & vbNewLine

			'rollback reservations
			sSQL = sSQL & clsCustomerOrderBatchDetail.GetSQL_RollbackReservations(lCustomerOrderID, bWasPicked, lDispatchBinID, bDoNotDelete, typConnection) & vbNewLine

			' Deleting the lines comes last, because every statement before it reads those line
			' rows to find its quantities.
			If bDeleteLines Then
				sSQL = sSQL & " " & "DELETE FROM [CustomerOrderLine] WHERE [CustomerOrderID] = " & lCustomerOrderID & vbNewLine & vbNewLine
			End If

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Mirrors GetSQL_RollbackCommitments with additions in place of subtractions, reading the rows
	''' as they are now saved. A rollback followed by this reapply over unchanged lines leaves the
	''' totals as they were. bReverseOrder leaves out the reapply of reservations.
	''' </summary>
	Public Shared Function GetSQL_ReApplyCommittments(ByVal lCustomerOrderID As Long,
					 ByVal typConnection As clsConnectionVars,
					 ByVal bReverseOrder As Boolean,
					 Optional ByVal bIsPicked As Boolean = False,
					 Optional ByVal lDispatchBinID As Long = 0,
					 Optional ByVal bHasException As Boolean = False) As String
		Dim sSQL As String = ""

		Try

			'update uncommitted qty in the pos and data sets 
			sSQL = sSQL & "  UPDATE "
			sSQL = sSQL & " [WMS_ProdWH] " & vbCrLf
			sSQL = sSQL & " SET " & vbCrLf
			' This is the same per-product grouping as in the rollback: lines of 5 and 3 for one
			' product add 8, so CommittedQty 12 becomes 20.
			sSQL = sSQL & " [CommittedQty] = [CommittedQty] + [CustomerOrderLine].[SOHQuantity] " & vbCrLf
			sSQL = sSQL & " FROM " & vbCrLf
			sSQL = sSQL & "  ( " & vbCrLf
			sSQL = sSQL & "       [WMS_ProdWH] " & vbCrLf
			sSQL = sSQL & "   	INNER JOIN " & vbCrLf
			sSQL = sSQL & "        ( SELECT " & vbCrLf
			sSQL = sSQL & "            Sum([CustomerOrderLine].[SOHQuantity]) as SOHQuantity, " & vbCrLf
			sSQL = sSQL & " 		     [CustomerOrderLine].[ProductID], " & vbCrLf
			sSQL = sSQL & "            [CustomerOrder].[WarehouseID], " & vbCrLf
			sSQL = sSQL & "            [CustomerOrder].[PrincipalID] " & vbCrLf
			sSQL = sSQL & "          FROM " & vbCrLf
			sSQL = sSQL & "             [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & "  		     INNER JOIN " & vbCrLf
			sSQL = sSQL & "  		      [CustomerOrder] " & vbCrLf
			sSQL = sSQL & "  		     ON [CustomerOrder].[ID] = [CustomerOrderLine].[CustomerOrderID] " & vbCrLf
			sSQL = sSQL & " 		   WHERE [CustomerOrder].[ID] = " & lCustomerOrderID & vbCrLf
			sSQL = sSQL & " 		   GROUP BY [ProductID],[WarehouseID],[PrincipalID] " & vbCrLf
			sSQL = sSQL & " 	     ) AS [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & "  	    ON " & vbCrLf
			sSQL = sSQL & "  	    ( " & vbCrLf
			sSQL = sSQL & "  		   [WMS_ProdWH].[PrincipalID] = [CustomerOrderLine].[PrincipalID]"
			sSQL = sSQL & "  		   AND " & vbCrLf
			sSQL = sSQL & "  		   [CustomerOrderLine].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbCrLf
			sSQL = sSQL & "  		   AND " & vbCrLf
			sSQL = sSQL & "  		   [CustomerOrderLine].[ProductID] = [WMS_ProdWH].[ProductID] " & vbCrLf
			sSQL = sSQL & "       ) " & vbCrLf
			sSQL = sSQL & "  ) " & vbCrLf

			'update uncommitted qty in the pos and data sets 
			sSQL = sSQL & "  UPDATE "
			sSQL = sSQL & " [WMS_ProdWHBatch] " & vbCrLf
			sSQL = sSQL & " SET " & vbCrLf
			sSQL = sSQL & " [CommittedQty] = [CommittedQty] + [CustomerOrderLine].[SOHQuantity] " & vbCrLf
			sSQL = sSQL & " FROM " & vbCrLf
			sSQL = sSQL & "  ( " & vbCrLf
			sSQL = sSQL & "       [WMS_ProdWHBatch] " & vbCrLf
			sSQL = sSQL & "   	INNER JOIN " & vbCrLf
			sSQL = sSQL & "        ( SELECT " & vbCrLf
			sSQL = sSQL & "            Sum([CustomerOrderLine].[SOHQuantity] - ISNULL(BatchLines.SOHQuantity, 0) " & vbCrLf
			sSQL = sSQL & "           ) as SOHQuantity, " & vbCrLf
			sSQL = sSQL & "             CustomerOrder.PrincipalID, "
			sSQL = sSQL & "             CustomerOrder.WarehouseID, "
			sSQL = sSQL & "             CustomerOrderLine.ProductID "
			sSQL = sSQL & "          FROM " & vbCrLf
			sSQL = sSQL & "             [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & " 	       INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbCrLf
			sSQL = sSQL & "          LEFT JOIN ( "
			sSQL = sSQL & "            SELECT "
			sSQL = sSQL & "               SUM(CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & vbCrLf
			sSQL = sSQL & "                   [CustomerOrderBatchDetail].[SOHQtyShipped] " & vbCrLf
			sSQL = sSQL & "               ELSE " & vbCrLf
			sSQL = sSQL & "                   [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbCrLf
			sSQL = sSQL & "               END) AS SOHQuantity " & vbCrLf
			sSQL = sSQL & "               , CustomerOrderLineID "
			sSQL = sSQL & "               FROM CustomerOrderBatchDetail "
			sSQL = sSQL & "               WHERE CustomerOrderID = " & lCustomerOrderID & vbCrLf
			sSQL = sSQL & "               GROUP BY CustomerOrderLineID "
			sSQL = sSQL & "          ) AS BatchLines ON BatchLines.CustomerOrderLineID = CustomerOrderLine.ID " & vbCrLf
			sSQL = sSQL & " 		   WHERE [CustomerOrderLine].[CustomerOrderID] = " & lCustomerOrderID & vbCrLf
			sSQL = sSQL & "          GROUP BY [ProductID] ,PrincipalID,WarehouseID " & vbCrLf
			sSQL = sSQL & " 	     ) AS [CustomerOrderLine] " & vbCrLf
			sSQL = sSQL & "  	    ON " & vbCrLf
			sSQL = sSQL & "  	    ( " & vbCrLf
			sSQL = sSQL & "  		   [WMS_ProdWHBatch].[PrincipalID] = [CustomerOrderLine].[PrincipalID] "
			sSQL = sSQL & "  		   AND [WMS_ProdWHBatch].[ProductID] = [CustomerOrderLine].[ProductID] "
			sSQL = sSQL & "  		   AND [WMS_ProdWHBatch].[WarehouseID] = [CustomerOrderLine].[WarehouseID] "
			sSQL = sSQL & "  		   AND [WMS_ProdWHBatch].[Serial_Batch] = '' "
			sSQL = sSQL & "          AND [WMS_ProdWHBatch].[UseByDate] IS NULL "
			sSQL = sSQL & "          AND [WMS_ProdWHBatch].[MfgDate] IS NULL "
			sSQL = sSQL & "          AND [WMS_ProdWHBatch].[GradeID] = 0 "
			sSQL = sSQL & "       ) " & vbCrLf
			sSQL = sSQL & "  ) " & vbCrLf

			' True makes the reservation statement add this order's allocated quantities back to
			' ReservedQty.
			sSQL = sSQL & GetSQL_AlterProdWHReservations(lCustomerOrderID, True, typConnection) & vbNewLine

			sSQL = sSQL & clsCustomerOrderBatchDetail.GetSQL_ReApplyCommitmentsBatch(lCustomerOrderID, typConnection) & vbNewLine

			' Reservations are reapplied using the current picked status and dispatch bin, unless
			' bReverseOrder is set.
			If Not bReverseOrder Then
				'reapply reservations
				sSQL = sSQL & clsCustomerOrderBatchDetail.GetSQL_ReApplyReservations(lCustomerOrderID, bIsPicked, lDispatchBinID, typConnection) & vbNewLine
			End If

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function



	''' <summary>
	''' Deletes only the single line row with this ID. Batch details and commitments are not touched
	''' here; SaveCustomerOrderLines handles those around its call.
	''' </summary>
	Public Shared Function GetSQL_Delete_CustomerOrderLine(ByVal lCustomerOrderLineID As Long, _
																				ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = "DELETE FROM CustomerOrderLine " & _
						 "WHERE ID = " & lCustomerOrderLineID

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Delegates to the clause overload with a WHERE on [ID], which resolves against the derived
	''' table's ID column.
	''' </summary>
	Public Shared Function GetCustomerOrderLine(ByVal lCustomerOrderLineID As Long, _
	ByVal typConnection As clsConnectionVars) As cls_CustomerOrderLine

		Dim typDef As New cls_CustomerOrderLine

		Try
			typDef = GetCustomerOrderLine(" WHERE [ID] = " & lCustomerOrderLineID, typConnection)
		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)

		End Try

		Return typDef
	End Function

	''' <summary>
	''' Reads only the first row the clause returns. If there are none, the blank object from
	''' Populate_CustomerOrderLine is returned.
	''' </summary>
	Public Shared Function GetCustomerOrderLine(ByVal sSearchClause As String,
	ByVal typConnection As clsConnectionVars) As cls_CustomerOrderLine

		Dim sSQL As String = ""
		Dim typCustomerOrderLine As New cls_CustomerOrderLine

		Try

			'Get SQL
			sSQL = GetSQL_CustomerOrderLine(typConnection, sSearchClause, False)

			'Populate
			typCustomerOrderLine = Populate_CustomerOrderLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return typCustomerOrderLine

	End Function

	''' <summary>
	''' Returns the order's lines as a "Lines" table in which each row's stock columns are converted
	''' to the line's unit of measure. AvailQty is also reduced by quantities already ordered on
	''' earlier lines of the same product. bPlusBatch works the figures out for every line
	''' separately and uses batch availability where the line has a serial or batch. Returns Nothing
	''' only when an exception occurs.
	''' </summary>
	Public Shared Function GetCustomerLines(ByVal typCustomerOrder As cls_CustomerOrder, _
																					ByVal typConnection As clsConnectionVars, _
																					Optional bPlusBatch As Boolean = False) As DataSet

		Dim dtsDataset As DataSet
		Dim sSQL As String
		Dim lCount As Integer
		Dim iDetailCount As Integer
		Dim lProductID As Long
		Dim dReserved As Decimal
		Dim dGradedReservedQty As Decimal
		Dim dAvailable As Decimal
		Dim dSOH As Decimal
		Dim dGradedSOHQty As Decimal
		Dim dOnOrder As Decimal
		Dim dStocktake As Decimal
		Dim lProductUOMID As Long
		Dim viwLines As DataView
		Dim viwUnitsOfMeasure As DataView
		Dim dBOQty As Decimal
		Dim dUOMConvQty As Decimal
		Dim dAvail As Decimal
		Dim dReserv As Decimal
		Dim dGradedReserv As Decimal
		Dim dSOHUOM As Decimal
		Dim dGradedSOHUOM As Decimal
		Dim dOnOrderUOM As Decimal
		Dim dStocktakeUOM As Decimal

		Try

			sSQL = ""
			' Lines come ordered by ID, but the calculation below walks them through views sorted
			' by product and by unit of measure.
			sSQL = GetSQL_CustomerOrderLine(typConnection, "WHERE CustomerOrderID = " & typCustomerOrder.ID & " ORDER BY ID", False)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			'Check that dataset isn't empty
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case Else

					gcmlFunction.SetDefault(dtsDataset, "")
					gcmlFunction.MakeDefault(dtsDataset, "")

					' The table takes the same name that InitialiseDataset gives, so callers can
					' refer to "Lines" in both cases.
					dtsDataset.Tables(0).TableName = "Lines"

					' Sorting by ProductID puts each product's lines next to each other, so the
					' stock figures are worked out once per product. The second view, filtered to
					' that product and sorted by ProductUOMID, groups lines that share a
					' conversion.
					viwLines = New DataView(dtsDataset.Tables(0))
					viwLines.Sort = "ProductID"
					viwUnitsOfMeasure = New DataView(dtsDataset.Tables(0))
					viwUnitsOfMeasure.Sort = "ProductUOMID"

					'loop through lines
					For lCount = 0 To viwLines.Count - 1
						' With bPlusBatch, resetting the product ID means every line counts as a
						' new product, so each line gets its own calculation, including batch
						' values.
						If bPlusBatch Then lProductID = 0
						'if new product
						If viwLines.Item(lCount)("ProductID") <> lProductID Then
							' The stock figures come from the first row of the product. The query
							' joins them per product, so every line of that product carries the
							' same values.
							lProductID = viwLines.Item(lCount)("ProductID")

							'set variables to stock level values
							dReserved = viwLines.Item(lCount)("ReservedQty")
							dGradedReservedQty = viwLines.Item(lCount)("GradedReservedQty")
							dSOH = viwLines.Item(lCount)("StockSOHQty")
							dGradedSOHQty = viwLines.Item(lCount)("GradedSOHQty")
							dOnOrder = viwLines.Item(lCount)("StockOnOrderQty")
							dStocktake = viwLines.Item(lCount)("StocktakeQty")

							' if is batched, and bPlusBatch is true, then we want to view the batch related values
							Dim sThisSerialBatch As String = viwLines.Item(lCount)("SerialBatch")
							Dim lThisProdWHBatchID As Long = viwLines.Item(lCount)("ProdWHBatchID")
							' A line with a serial or batch, when bPlusBatch is set, uses the
							' batch's available quantity as its SOH and zeroes the graded SOH,
							' on-order and stocktake figures. The dAvailable set here is
							' recalculated below from that SOH.
							If sThisSerialBatch > "" And bPlusBatch Then
								dAvailable = viwLines.Item(lCount)("BatchAvailQty")
								dSOH = viwLines.Item(lCount)("BatchAvailQty")
								dGradedSOHQty = 0
								dOnOrder = 0
								dStocktake = 0
							End If

							' Removes this order's own allocations for the product from the
							' reserved totals. The ungraded part (allocated minus graded) comes
							' off ReservedQty and the graded part off GradedReservedQty. Reserved
							' 50 and graded 10 with one line allocating 8, 3 of them graded, leave
							' 45 and 7.
							viwUnitsOfMeasure.RowFilter = "ProductID = " & lProductID

							'deduct allocated quantities
							For iDetailCount = 0 To viwUnitsOfMeasure.Count - 1
								'get allocations
								dReserved = dReserved - (viwUnitsOfMeasure.Item(iDetailCount)("SOHQtyAllocated") - viwUnitsOfMeasure.Item(iDetailCount)("BatchGradedSOHQty"))
								dGradedReservedQty = dGradedReservedQty - viwUnitsOfMeasure.Item(iDetailCount)("BatchGradedSOHQty")
							Next

							Dim bIsGraded As Boolean = False
							If viwLines.Item(lCount)("IsGraded") = 1 Or typCustomerOrder.GradedStockOnly = DBConnector.YesNoType.Yes Then
								bIsGraded = True
							End If
							'Get SOH and reserved as defined in the tbl_WMS_ProdWH table'
							Dim dGradeSOH As Decimal = IIf(dGradedReservedQty < 0, 0, dGradedReservedQty)
							' Reserved figures that went negative after the deduction are clamped
							' to 0 before the availability formula uses them. The unclamped values
							' are still the ones converted and shown below.
							Dim dNonGradeSOH As Decimal = IIf(dReserved < 0, 0, dReserved)
							'adjust available and on order
							If typCustomerOrder.GradeID > 0 Then
								' Availability depends on the order's grade. With SOH 100,
								' reserved 45, graded reserved 7, graded SOH 20 and stocktake 0: a
								' graded order gets 100-7-0=93. An ungraded order with graded
								' lines gets 100-45-7-0=48. Any other order gets 100-45-20-0=35.
								dAvailable = dSOH - dGradeSOH - dStocktake
							Else
								If bIsGraded Then
									dAvailable = dSOH - dNonGradeSOH - dGradeSOH - dStocktake
								Else
									dAvailable = dSOH - dNonGradeSOH - dGradedSOHQty - dStocktake
								End If
							End If

							' These are reset for each product, so the first line of the product
							' always reads its conversion and the ordered-quantity running total
							' starts again at 0.
							lProductUOMID = 0
							dBOQty = 0

							' Lines of this product are walked in unit-of-measure order. dBOQty
							' adds up QtyOrdered as it goes, so each later line sees less
							' availability.
							For iDetailCount = 0 To viwUnitsOfMeasure.Count - 1
								' The conversion is recalculated only when the unit of measure
								' changes. Lines that share one reuse the values already divided.
								If lProductUOMID <> viwUnitsOfMeasure.Item(iDetailCount)("ProductUOMID") Then
									lProductUOMID = viwUnitsOfMeasure.Item(iDetailCount)("ProductUOMID")

									'get quantities
									dUOMConvQty = viwUnitsOfMeasure.Item(iDetailCount)("UOMConvQty")

									'only update if we have a conversion qty
									If dUOMConvQty <> 0 Then
										' Stock-on-hand figures are divided into the line's unit,
										' so 48 available with a conversion of 12 shows as 4. When
										' the conversion is 0, no division happens and the
										' variables keep the values from the previous unit, or the
										' previous product.
										dAvail = dAvailable / dUOMConvQty
										dReserv = dReserved / dUOMConvQty
										dGradedReserv = dGradedReservedQty / dUOMConvQty
										dSOHUOM = dSOH / dUOMConvQty
										dGradedSOHUOM = dGradedSOHQty / dUOMConvQty
										dOnOrderUOM = dOnOrder / dUOMConvQty
										dStocktakeUOM = dStocktake / dUOMConvQty
									End If
								End If

								' A line's AvailQty is the converted availability minus the
								' quantity ordered on earlier lines of this product. If 4 are
								' available and the first line orders 3, the next line shows 1.
								' QtyOrdered is added in each line's own unit without conversion.
								viwUnitsOfMeasure.Item(iDetailCount)("AvailQty") = dAvail - dBOQty
								viwUnitsOfMeasure.Item(iDetailCount)("ReservedQty") = dReserv
								viwUnitsOfMeasure.Item(iDetailCount)("GradedReservedQty") = dGradedReserv
								viwUnitsOfMeasure.Item(iDetailCount)("StockSOHQty") = dSOHUOM
								viwUnitsOfMeasure.Item(iDetailCount)("GradedSOHQty") = dGradedSOHUOM
								viwUnitsOfMeasure.Item(iDetailCount)("StockOnOrderQty") = dOnOrderUOM
								viwUnitsOfMeasure.Item(iDetailCount)("StocktakeQty") = dStocktakeUOM
								' Writing the computed values and accepting them at once keeps the
								' rows unmodified, so the returned table does not report these
								' calculated columns as user edits.
								viwUnitsOfMeasure.Table.AcceptChanges()

								' Val over the string form counts a null QtyOrdered as 0.
								dBOQty = dBOQty + Val(viwUnitsOfMeasure.Item(iDetailCount)("QtyOrdered").ToString)
							Next
						End If
					Next
					dtsDataset.AcceptChanges()

			End Select

			' After the calculation, ID becomes an auto-increment primary key with no default, so
			' rows added later get generated IDs and a duplicate ID is rejected. When the dataset
			' is Nothing after an error, this throws and the function returns Nothing.
			dtsDataset.Tables(0).Columns("ID").DefaultValue = Nothing

			' The generated IDs start from the current Now.Ticks value.
			dtsDataset.Tables(0).Columns("ID").AutoIncrement = True
			dtsDataset.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
			Dim pcolPrimKeyPrd(0) As DataColumn
			pcolPrimKeyPrd(0) = dtsDataset.Tables(0).Columns("ID")
			dtsDataset.Tables(0).PrimaryKey = pcolPrimKeyPrd
			Return dtsDataset

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return Nothing

	End Function

	''' <summary>
	''' Returns the graded reserved quantity summed by GetSQL_GetGradedReservedQty, or 0 when the
	''' sum is NULL, the result is empty, or an error occurs.
	''' </summary>
	Public Shared Function GetGradedReservedQty(ByVal typConnection As clsConnectionVars,
																									ByVal lWarehouseID As Long,
																									ByVal lPrincipalID As Long,
																									ByVal lProductID As Long,
																									ByVal lGradeID As Long) As Decimal
		Dim sSQL As String = ""
		Dim dtsDataset As DataSet

		Try
			sSQL = GetSQL_GetGradedReservedQty(typConnection, lWarehouseID, lPrincipalID, lProductID, lGradeID)

			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			'Check that dataset isn't empty
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					' SUM over no matching rows still returns one row with a NULL value, so that
					' case is handled here and falls through to the 0 returned at the end.
					If Not IsDBNull(dtsDataset.Tables(0).Rows(0).Item("ReservedQty")) Then
						Return dtsDataset.Tables(0).Rows(0).Item("ReservedQty")
					End If

			End Select

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return 0

	End Function

	''' <summary>
	''' Joins the reservation statement of every line into one batch and runs it as a single
	''' transaction, so either all the lines' reservations change or none do. An empty list returns
	''' True without touching the database.
	''' </summary>
	Public Shared Function UpdateReservations(ByVal lPrincipalID As Long,
																						ByVal lWarehouseID As Long,
																						ByVal lstCustomerOrderLines As List(Of cls_CustomerOrderLine),
																						ByVal bWasPicked As Boolean,
																						ByVal lDispatchBinID As Long,
																						ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim i As Integer

		Try
			For i = 0 To lstCustomerOrderLines.Count - 1
				sSQL = sSQL & clsCustomerOrderBatchDetail.GetSQL_UpdateReservations(lstCustomerOrderLines(i), lWarehouseID, lPrincipalID, bWasPicked, lDispatchBinID, typConnection)
			Next
			' Each line may contribute an empty statement. The database is called only when the
			' joined text has something to run.
			If sSQL.Length > 0 Then
				Return typConnection.dbcConnector.ExecTransaction(sSQL)
			Else
				Return True
			End If

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Builds an UPDATE that moves WMS_ProdWH.ReservedQty up (bIncrease) or down by the order's
	''' ungraded allocation per product, then appends the graded-reservation statement. The ungraded
	''' part is each line's SOHQtyAllocated minus what its graded batch details hold, so a line
	''' allocating 8 with 3 on graded batches moves 5.
	''' </summary>
	Public Shared Function GetSQL_AlterProdWHReservations(ByVal lCustomerOrderID As Long, _
	 																										  ByVal bIncrease As Boolean, _
	 																										  ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try

			sSQL = "UPDATE WMS_ProdWH SET ReservedQty = ReservedQty "
			If bIncrease Then
				sSQL = sSQL & " + "
			Else
				sSQL = sSQL & " - "
			End If
			sSQL = sSQL & " Lines.SOHQtyAllocated " & vbNewLine
			sSQL = sSQL & " FROM WMS_ProdWH " & vbNewLine
			sSQL = sSQL & " INNER JOIN (" & vbNewLine
			' Graded batch details are summed per line in the left-joined Batches table before
			' being subtracted. A line with none subtracts 0 through ISNULL.
			sSQL = sSQL & "      SELECT SUM(CustomerOrderLine.SOHQtyAllocated - ISNULL(Batches.SOHQtyAllocated,0)) AS SOHQtyAllocated, CustomerOrderLine.ProductID " & vbNewLine
			sSQL = sSQL & "      , CustomerOrder.PrincipalID, CustomerOrder.WarehouseID " & vbNewLine
			sSQL = sSQL & "      FROM CustomerOrderLine " & vbNewLine
			sSQL = sSQL & "      INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbNewLine
			sSQL = sSQL & "      LEFT JOIN (" & vbNewLine
			sSQL = sSQL & "          SELECT " & vbNewLine
			sSQL = sSQL & "            Sum(SOHQtyAllocated) as SOHQtyAllocated " & vbNewLine
			sSQL = sSQL & "            , CustomerOrderBatchDetail.CustomerOrderLineID " & vbNewLine
			sSQL = sSQL & "          FROM " & vbNewLine
			sSQL = sSQL & "             [CustomerOrderBatchDetail] " & vbNewLine
			sSQL = sSQL & " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & vbNewLine
			sSQL = sSQL & "          AND [CustomerOrderBatchDetail].[GradeID] > 0" & vbNewLine
			sSQL = sSQL & "          GROUP BY CustomerOrderBatchDetail.CustomerOrderLineID "
			sSQL = sSQL & "      ) AS Batches ON Batches.CustomerOrderLineID = CustomerOrderLine.ID " & vbNewLine
			sSQL = sSQL & "      WHERE CustomerOrderLine.CustomerOrderID = " & lCustomerOrderID & vbNewLine
			sSQL = sSQL & "      GROUP BY CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID " & vbNewLine
			sSQL = sSQL & "  ) AS Lines ON Lines.ProductID = WMS_ProdWH.ProductID AND Lines.PrincipalID = WMS_ProdWH.PrincipalID AND Lines.WarehouseID = WMS_ProdWH.WarehouseID " & vbNewLine
			' The graded reservations are adjusted in the same direction, in the same batch, right
			' after the ungraded ones.
			sSQL = sSQL & clsCustomerOrderBatchDetail.GetSQL_AlterProdWHGradedReservations(lCustomerOrderID, bIncrease, typConnection)

		Catch objException As Exception
			'Call Function to Handle Error
			sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Creates one despatch stock transaction per batch detail, with negative quantities. When the
	''' line has product batches, that quantity is split across the batches that still have
	''' unallocated quantity. The _QuantityAllocated values on the line's ProductBatches are changed
	''' along the way and stay changed after the call. On an exception, the transactions built so
	''' far are returned.
	''' </summary>
	Public Shared Function PopulateStockTransactions(ByVal typCustomerOrder As cls_CustomerOrder, _
						 ByVal bWasPicked As Boolean, _
						 ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockTransaction)

		Dim typStockTrans As cls_WMS_StockTransaction
		Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)
		Dim i, k As Integer
		Dim bNonTraceAllocation As Boolean
		Dim typCustomerOrderLine As cls_CustomerOrderLine

		Try

			For i = 0 To typCustomerOrder.CustomerOrderLines.Count - 1
				typCustomerOrderLine = typCustomerOrder.CustomerOrderLines(i)
				For k = 0 To typCustomerOrderLine.BatchDetailLines.Count - 1
					typStockTrans = New cls_WMS_StockTransaction
					typStockTrans.PrincipalID = typCustomerOrder.PrincipalID
					typStockTrans.WarehouseID = typCustomerOrder.WarehouseID
					typStockTrans.ProductID = typCustomerOrderLine.ProductID
					typStockTrans.UOMID = typCustomerOrderLine.ProductUOMID
					' A batch detail that names a different, positive product books its own
					' product in that product's stock-on-hand unit, in place of the line's product
					' and unit.
					If typCustomerOrderLine.BatchDetailLines(k).ProductID > 0 And Not typCustomerOrderLine.BatchDetailLines(k).ProductID = typCustomerOrderLine.ProductID Then
						typStockTrans.ProductID = typCustomerOrderLine.BatchDetailLines(k).ProductID
						typStockTrans.UOMID = clsProdAltUOM.GetProductSOH_UOMID(typConnection, typStockTrans.ProductID)
					End If
					typStockTrans.GradeID = typCustomerOrderLine.BatchDetailLines(k).GradeID
					' Stock of a picked order is taken from the order's dispatch bin; otherwise it
					' comes from the batch detail's own bin.
					If bWasPicked Then
						typStockTrans.BinLocationID = typCustomerOrder.DispatchBinID
					Else
						typStockTrans.BinLocationID = typCustomerOrderLine.BatchDetailLines(k)._BinLocationID
					End If
					typStockTrans.ReferenceID = typCustomerOrder.ID
					typStockTrans.UseByDate = typCustomerOrderLine.BatchDetailLines(k).UseByDate
					typStockTrans.MfgDate = typCustomerOrderLine.BatchDetailLines(k).MfgDate
					' Despatch reduces stock, so a shipped quantity of 5 becomes -5. Qty uses the
					' SOH-unit quantity and TransactionQty the quantity in the line's unit.
					typStockTrans.Qty = typCustomerOrderLine.BatchDetailLines(k).SOHQtyShipped * -1
					typStockTrans.TransactionQty = typCustomerOrderLine.BatchDetailLines(k).QtyShipped * -1
					typStockTrans.Serial_Batch = typCustomerOrderLine.BatchDetailLines(k).SerialBatch
					typStockTrans.PackageID = typCustomerOrderLine.BatchDetailLines(k).PackageID
					typStockTrans.TransactionDate = Now()
					typStockTrans.DocumentDate = typCustomerOrder.DespatchDate
					typStockTrans.TransactionType = StockTransType.STOCKDESPATCH
					typStockTrans.UserID = typConnection.chlHandler.UserID
					typStockTrans.PackageID = typCustomerOrderLine.BatchDetailLines(k).PackageID

					' 20120420: Link to Prod WH Batch here, by al allocation can be manually closed prior to delivery to fully allocate
					If typStockTrans.Qty <> 0 Then
						' Batch details with a zero shipped SOH quantity produce no transaction.
						' With no product batches, a single transaction is added as it stands.
						If typCustomerOrderLine.ProductBatches.Count > 0 Then
							Dim dAllocationToDo As Decimal = typStockTrans.Qty * -1
							' Grade matching is skipped only when none of the line's product
							' batches has a grade. Otherwise a product batch must have the batch
							' detail's grade to be used.
							bNonTraceAllocation = True

							For Each typBatch As cls_WMS_ProductBatch In typCustomerOrderLine.ProductBatches
								If typBatch.GradeID > 0 Then bNonTraceAllocation = False
							Next

							For Each typBatch As cls_WMS_ProductBatch In typCustomerOrderLine.ProductBatches
								If typBatch.Quantity > typBatch._QuantityAllocated And (typBatch.GradeID = typCustomerOrderLine.BatchDetailLines(k).GradeID Or bNonTraceAllocation) Then
									' To allocate 10 against batch A (quantity 6, none allocated)
									' and batch B (quantity 5): A produces -6 and becomes fully
									' allocated, 4 remain, B produces -4 with 4 allocated, and the
									' loop stops. TransactionQty is set to the same SOH quantity
									' on each split.
									If dAllocationToDo > (typBatch.Quantity - typBatch._QuantityAllocated) Then
										typStockTrans.Qty = (typBatch.Quantity - typBatch._QuantityAllocated) * -1
										dAllocationToDo -= (typBatch.Quantity - typBatch._QuantityAllocated)
										typBatch._QuantityAllocated = typBatch.Quantity
									Else
										typStockTrans.Qty = dAllocationToDo * -1
										typBatch._QuantityAllocated += dAllocationToDo
										dAllocationToDo = 0
									End If
									typStockTrans.NonTraceSerialBatch = typBatch.SerialBatch
									typStockTrans.TransactionQty = typStockTrans.Qty
									lstStockTrans.Add(typStockTrans)

									' The transaction just added is cloned so that the next split
									' changes a new object rather than the one already in the
									' list.
									typStockTrans = typStockTrans.Clone(typConnection)
								End If
								If dAllocationToDo = 0 Then
									Exit For
								End If
							Next

							' Any quantity no product batch could cover is added as one more
							' transaction with an empty NonTraceSerialBatch.
							If dAllocationToDo > 0 Then
								typStockTrans.Qty = dAllocationToDo * -1
								typStockTrans.NonTraceSerialBatch = ""
								typStockTrans.TransactionQty = dAllocationToDo * -1
								lstStockTrans.Add(typStockTrans)
							End If

						Else
							lstStockTrans.Add(typStockTrans)
						End If
					End If

				Next
			Next

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try


		Return lstStockTrans

	End Function

	''' <summary>
	''' Reloads the order's line collection from the database through GetCustomerLines, copying only
	''' the fields Populate_CustomerOrderLine reads. The collection is cleared first, so if loading
	''' fails the order is left with no lines. Returns False on a dataset error or an exception.
	''' </summary>
	Public Shared Function Populate_CustomerOrderLines(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean

		Dim dtsDataSet As DataSet
		Dim typCustomerOrderLine As cls_CustomerOrderLine
		Dim i As Integer

		Try
			typCustomerOrder.CustomerOrderLines.Clear()
			' 20101105: Populate via GetCustomerLines now
			dtsDataSet = GetCustomerLines(typCustomerOrder, typConnection)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
				Case TrueFalseErrorType.Error
					Return False
				Case Else

					' An empty table gives no iterations and the function still returns True,
					' leaving the order with an empty collection.
					For i = 0 To dtsDataSet.Tables(0).Rows.Count - 1
						'populate object
						typCustomerOrderLine = Populate_CustomerOrderLine(dtsDataSet, typConnection, i)
						'add to collection
						typCustomerOrder.CustomerOrderLines.Add(typCustomerOrderLine)
					Next

			End Select

			Return True

		Catch objException As Exception
			'Call Function to Handle Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
		End Try

		Return False

	End Function


End Class
