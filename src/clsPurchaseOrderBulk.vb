''' <summary>
''' Saves a batch of purchase orders, their lines and a list of removed lines inside one database
''' transaction begun and ended by SaveBulkDetails. For each order it checks the record lock,
''' updates or inserts the header, then SaveOrderLines writes every line, recomputes the header
''' totals, renumbers the lines and adds on-order quantities back to the warehouse stock rows.
''' Removed lines go through DeleteOrderLine only after the orders succeed. Every helper builds SQL
''' text and runs it with ExecTransaction on the shared connector, so the helpers depend on the
''' transaction already being open. Before lines change, SQL from GetSQL_RollbackPurchaseOrderLines
''' is run, and ReApplyCommittments adds the quantities back afterwards, so those two steps are kept
''' in pairs.
''' </summary>
Public Class clsPurchaseOrderBulk

    Public Shared Function SaveBulkDetails(ByVal lstOrders As List(Of cls_PurchaseOrder), ByVal lstDeletedLines As List(Of cls_PurchaseOrderLine), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' this function is designed to add a new record or update an existing record
            Dim blResult As Boolean
            ' The lock type ID is looked up once, before the transaction starts, and is reused for
            ' every order in the loop.
            Dim strError As String = "", lRecordLock As Long = clsRecordLock.GetRecordLockTypeID(eRecordLockType.PurchaseOrder, typConnection)

            Dim intI As Integer

            ' Every later ExecTransaction call joins this transaction, so nothing is kept unless
            ' CommitTransaction runs at the end. If BeginTransaction fails, blResult is False, the
            ' order loop is skipped, and the method goes straight to rollback.
            blResult = typConnection.dbcConnector.BeginTransaction()

            If blResult = True Then

                For intI = 0 To lstOrders.Count - 1

                    ' if there is only one line - set the date wanted as the date of the line
                    If lstOrders(intI).PurchaseOrderLines.Count = 1 Then lstOrders(intI).DateWanted = lstOrders(intI).PurchaseOrderLines(0).OriginalDate

                    ' An ID above zero marks an order that already exists in the database. Zero or
                    ' a negative ID sends the order to InsertPurchaseOrderHeader instead.
                    If lstOrders(intI).ID > 0 Then
                        ' The third argument is passed as True. Any result other than
                        ' TrueFalseErrorType.True, including an error result, counts as a failed
                        ' lock check for this order.
                        If clsRecordLock.CheckLock(lRecordLock, lstOrders(intI).ID, True, typConnection, strError) <> DBConnector.TrueFalseErrorType.True Then
                            ' The order number goes into the message so the user can see which
                            ' order in the batch could not be locked.
                            typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrderBulk_1", MsgBoxStyle.Exclamation, New String() {lstOrders(intI).OrderNo})
                            blResult = False
                        End If

                        ' The header is only updated when the lock check passed.
                        If blResult = True Then blResult = clsPurchaseOrderBulk.UpdatePurchaseOrderHeader(lstOrders(intI), typConnection)
                    Else
                        ' InsertPurchaseOrderHeader writes the new identity back into the order's
                        ' ID. SaveOrderLines needs that ID when it stamps PurchaseOrderID onto
                        ' each line.
                        blResult = clsPurchaseOrderBulk.InsertPurchaseOrderHeader(lstOrders(intI), typConnection)
                    End If

                    ' Lines are saved only after their header succeeds, so a new order's lines
                    ' receive the real database ID.
                    If blResult = True Then blResult = clsPurchaseOrderBulk.SaveOrderLines(lstOrders(intI), typConnection)
                Next
            End If

            ' Removed lines are processed last, in the same transaction, and only when every order
            ' step left blResult True.
            If blResult = True Then
                For intI = 0 To lstDeletedLines.Count - 1
                    ' DeleteOrderLine can cancel the whole order when the line is its only
                    ' remaining line. That cancellation runs inside this transaction as well.
                    blResult = clsPurchaseOrderBulk.DeleteOrderLine(lstDeletedLines(intI), typConnection)
                    ' The first failed deletion ends the loop, and the rollback below undoes the
                    ' orders saved above.
                    If blResult = False Then Exit For
                Next
            End If

            ' A failed commit also counts as failure, so the rollback block below still runs.
            If blResult = True Then blResult = typConnection.dbcConnector.CommitTransaction()

            If blResult = False Then
                ' The rollback discards every header, line, total and commitment change made since
                ' BeginTransaction. This covers orders that saved correctly before the failing
                ' one.
                typConnection.dbcConnector.RollbackTransaction()
                ' The error is reported only when the connector holds an exception. A lock failure
                ' has already shown its own message and may leave no exception here.
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            Return blResult

        Catch ex As Exception
            ' An unexpected exception also rolls back, so a partly saved batch is never committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the header and assigns its order number in the same SQL batch, then copies the new
    ''' identity into typPurchaseOrder.ID on success.
    ''' </summary>
    Private Shared Function InsertPurchaseOrderHeader(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            strSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
            ' GenerateNumber returns a SQL expression rather than a value. Its result is computed
            ' by the server inside the running transaction and held in @OrderNo.
            strSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("PURCHASE_ORDER", typConnection, , , True) & ")" & vbNewLine
            ' The insert statement comes from clsPurchaseOrder. The order number is filled in
            ' afterwards by the UPDATE that follows, not by this insert.
            strSQL &= clsPurchaseOrder.GetSQL_Insert_PurchaseOrder(typPurchaseOrder, typConnection) & vbNewLine
            ' @@IDENTITY picks up the row created by the INSERT just above in this batch, so the
            ' order number lands on the new header.
            strSQL &= "UPDATE PurchaseOrder SET OrderNo = @OrderNo WHERE ID = @@IDENTITY"

            InsertPurchaseOrderHeader = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The ID is copied only on success, which SaveOrderLines depends on to link the lines
            ' to their header.
            If InsertPurchaseOrderHeader = True Then typPurchaseOrder.ID = typConnection.dbcConnector.Identity
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the commitment rollback SQL, then the header UPDATE, then recalculates the local totals
    ''' of the order's extra charges, all as one ExecTransaction batch. The rollback is given
    ''' _OrigStatusID, while the later reapply in SaveOrderLines uses the current StatusID.
    ''' </summary>
    Private Shared Function UpdatePurchaseOrderHeader(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim blResult As Boolean, strSQL As String = ""

            ' 07 Sept 2011 - We need to rollback first so that inserting an order line will reapply the commitment
            strSQL = clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines(typPurchaseOrder.ID, typPurchaseOrder._OrigStatusID, typPurchaseOrder.OrderTypeID, typConnection, True) & vbNewLine

            With typPurchaseOrder

                ' Numeric IDs and the exchange rate are concatenated as they are, while text and
                ' dates pass through Str2SQL and Date2SQL.
                strSQL = strSQL & "UPDATE PurchaseOrder SET " & vbNewLine
                strSQL = strSQL & "  [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate) & vbNewLine
                strSQL = strSQL & ", [SupplierID] = " & .SupplierID & vbNewLine
                strSQL = strSQL & ", [SupplierAddressID] = " & .SupplierAddressID & vbNewLine
                strSQL = strSQL & ", [SupplierContact] = " & typConnection.dbcConnector.Str2SQL(.SupplierContact) & vbNewLine
                strSQL = strSQL & ", [SupplierFax] = " & typConnection.dbcConnector.Str2SQL(.SupplierFax) & vbNewLine
                strSQL = strSQL & ", [SupplierTelephone] = " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone) & vbNewLine
                ' CInt of a VB Boolean gives -1 for True and 0 for False, so the column receives
                ' -1 or 0.
                strSQL = strSQL & ", [OverseasOrder] = " & CInt(.OverseasOrder) & vbNewLine
                strSQL = strSQL & ", [WarehouseID] = " & .WarehouseID & vbNewLine
                strSQL = strSQL & ", [StatusID] = " & .StatusID & vbNewLine
                strSQL = strSQL & ", [FinancialStatusID] = " & .FinancialStatusID & vbNewLine
                strSQL = strSQL & ", [LastUpdated] = getdate() " & vbNewLine
                ' The current user's ID from the handler is recorded as the last updater, beside
                ' the server's getdate() timestamp.
                strSQL = strSQL & ", [LastUpdatedByID] = " & typConnection.chlHandler.UserID & vbNewLine
                strSQL = strSQL & ", [DateWanted] = " & typConnection.dbcConnector.Date2SQL(.DateWanted) & vbNewLine
                strSQL = strSQL & ", [CurrencyID] = " & .CurrencyID & vbNewLine
                strSQL = strSQL & ", [BuyExchangeRate] = " & .BuyExchangeRate & vbNewLine
                strSQL = strSQL & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference) & vbNewLine
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID & vbNewLine & vbNewLine

            End With

            ' This statement sits after the header UPDATE in the same batch, so it reads the newly
            ' written BuyExchangeRate. Moving it earlier would use the old rate.
            strSQL &= "UPDATE PurchaseOrderExtraCharges SET LocalChargeTotal = ChargeTotal * PurchaseOrder.BuyRate " & vbNewLine
            strSQL &= "FROM PurchaseOrderExtraCharges " & vbNewLine
            strSQL &= "INNER JOIN (" & vbNewLine
            ' A zero or negative rate makes the multiplier 1, which avoids dividing by zero. For
            ' example, a rate of 0.8 gives a multiplier of 1.25, so a charge of 100 becomes a
            ' local total of 125.
            strSQL &= "   SELECT CASE WHEN BuyExchangeRate <= 0 THEN " & vbNewLine
            strSQL &= "      1 " & vbNewLine
            strSQL &= "   ELSE " & vbNewLine
            strSQL &= "     1 / BuyExchangeRate " & vbNewLine
            strSQL &= "   END AS BuyRate " & vbNewLine
            strSQL &= "   , PurchaseOrder.ID " & vbNewLine
            ' The derived table is limited to this one order, so only this order's charge rows are
            ' recalculated.
            strSQL &= "   FROM PurchaseOrder WHERE ID = " & typPurchaseOrder.ID & vbNewLine
            strSQL &= ") AS PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderExtraCharges.PurchaseOrderID " & vbNewLine
            strSQL &= "WHERE PurchaseOrderExtraCharges.PurchaseOrderID = " & typPurchaseOrder.ID

            ' The rollback, header update and charge recalculation either all succeed or all
            ' report failure through this single call.
            blResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            Return blResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes each line as an insert or an update and refreshes the header totals after each line.
    ''' It then renumbers all the order's lines and reapplies stock commitments once. When the order
    ''' has no lines, the loop never runs and blResult stays False, so the function returns False.
    ''' </summary>
    Private Shared Function SaveOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim blResult As Boolean
            Dim lLineCount As Integer

            For lLineCount = 0 To CInt(typPurchaseOrder.PurchaseOrderLines.Count) - 1
                ' Each line is stamped with the header ID before its SQL is built. For a newly
                ' inserted order, this ID is the one InsertPurchaseOrderHeader just set.
                typPurchaseOrder.PurchaseOrderLines(lLineCount).PurchaseOrderID = typPurchaseOrder.ID

                ' check if we need to do an insert or an update for the orderline
                If typPurchaseOrder.PurchaseOrderLines(lLineCount).ID > 0 Then
                    ' A line ID above zero means the line already exists. GetSQL_UpdateOrderLine
                    ' rewrites its fields but not its PurchaseOrderID.
                    strSQL = clsPurchaseOrderBulk.GetSQL_UpdateOrderLine(typPurchaseOrder.PurchaseOrderLines(lLineCount), typConnection)
                Else
                    ' A line with ID zero or below is inserted using the SQL built by
                    ' clsPurchaseOrderLine.
                    strSQL = clsPurchaseOrderLine.GetSQL_Insert_PurchaseOrderLine(typPurchaseOrder.PurchaseOrderLines(lLineCount), typConnection)
                End If

                ' If GetSQL_UpdateOrderLine caught an exception, the text run here is the EXEC
                ' LogCriticalError statement instead of the update.
                blResult = typConnection.dbcConnector.ExecTransaction(strSQL)

                If blResult = True Then
                    ' Totals are recalculated after every line. The last call therefore reflects
                    ' all lines written so far, together with any extra charges.
                    blResult = clsPurchaseOrderBulk.UpdateOrderTotals(typPurchaseOrder.ID, typPurchaseOrder.BuyExchangeRate, typConnection)
                End If

                ' The first failed line ends the loop, and the renumbering and reapply steps are
                ' skipped.
                If blResult = False Then
                    Exit For
                End If
            Next

            If blResult = True Then
                ' fixup Line Numbers
                strSQL = " DECLARE @LineNo NVarChar(50) " & vbNewLine
                ' @LineNo is declared as NVarChar, so assigning 0 stores the text '0'. The CAST
                ' below turns it back into a number on each row.
                strSQL &= " SET @LineNo = 0 " & vbNewLine
                strSQL &= " UPDATE PurchaseOrderLine " & vbNewLine
                ' The chained assignment raises @LineNo row by row and writes each new value into
                ' LineNumber. Three lines therefore get 1, 2 and 3, in whatever order the server
                ' processes the rows, since no ordering is given.
                strSQL &= " 	SET @LineNo = [LineNumber] = CAST(@LineNo AS Bigint) + 1 " & vbNewLine
                strSQL &= " WHERE [PurchaseOrderID] = " & typPurchaseOrder.ID & vbNewLine & vbNewLine

                ' Renumbering runs after every line is written, so both inserted lines and updated
                ' lines are included.
                blResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Commitments are added back with the order's current StatusID. This pairs with the
            ' rollback done in UpdatePurchaseOrderHeader.
            If blResult = True Then blResult = ReApplyCommittments(typPurchaseOrder.ID, typPurchaseOrder.StatusID, typConnection)

            ' The result is False if any line, total, renumbering or reapply step failed.
            SaveOrderLines = blResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE for one existing line keyed on its ID, with every stored field taken from
    ''' the object. On an exception it returns an EXEC LogCriticalError statement, which the caller
    ''' then runs in place of the update.
    ''' </summary>
    Private Shared Function GetSQL_UpdateOrderLine(ByVal typLine As cls_PurchaseOrderLine, ByVal typConnection As clsConnectionVars) As String
        Try

            With typLine
                GetSQL_UpdateOrderLine = " UPDATE [PurchaseOrderLine] "
                GetSQL_UpdateOrderLine &= " SET "
                GetSQL_UpdateOrderLine &= "  [ProductID] = " & .ProductID
                GetSQL_UpdateOrderLine &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                GetSQL_UpdateOrderLine &= ", [ProductUOMID] = " & .ProductUOMID
                GetSQL_UpdateOrderLine &= ", [QtyOrdered] = " & .QtyOrdered
                GetSQL_UpdateOrderLine &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                GetSQL_UpdateOrderLine &= ", [QtyConfirmed] = " & .QtyConfirmed
                GetSQL_UpdateOrderLine &= ", [SOHQtyConfirmed] = " & .SOHQtyConfirmed
                GetSQL_UpdateOrderLine &= ", [UnitCost] = " & .UnitCost
                GetSQL_UpdateOrderLine &= ", [OrigUnitCost] = " & .OrigUnitCost
                GetSQL_UpdateOrderLine &= ", [LocalUnitCost] = " & .LocalUnitCost
                GetSQL_UpdateOrderLine &= ", [LocalLandedUnitCost] = " & .LocalLandedUnitCost
                GetSQL_UpdateOrderLine &= ", [TaxID] = " & .TaxID
                GetSQL_UpdateOrderLine &= ", [ExciseID] = " & .ExciseID
                GetSQL_UpdateOrderLine &= ", [ExciseUnit] = " & .ExciseUnit
                GetSQL_UpdateOrderLine &= ", [ExciseRate] = " & .ExciseRate
                GetSQL_UpdateOrderLine &= ", [Tax] = " & .Tax
                GetSQL_UpdateOrderLine &= ", [LineExtendedCost] = " & .LineExtendedCost
                GetSQL_UpdateOrderLine &= ", [LocalExtendedCost] = " & .LocalExtendedCost
                GetSQL_UpdateOrderLine &= ", [LineTotal] = " & .LineTotal
                GetSQL_UpdateOrderLine &= ", [OriginalDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                GetSQL_UpdateOrderLine &= ", [ShippingDate] = " & typConnection.dbcConnector.Date2SQL(.ShippingDate)
                GetSQL_UpdateOrderLine &= ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)
                ' As with the other Boolean fields here, CInt(True) gives -1, so ManualPrice and
                ' SpecialPriceFlag store -1 or 0.
                GetSQL_UpdateOrderLine &= ", [ManualPrice] = " & CInt(.ManualPrice)
                GetSQL_UpdateOrderLine &= ", [ManufactJobID] = " & .ManufactJobID
                GetSQL_UpdateOrderLine &= ", [BatchCardID] = " & .BatchCardID
                GetSQL_UpdateOrderLine &= ", [CustomerOrderID] = " & .CustomerOrderID
                GetSQL_UpdateOrderLine &= ", [LineStatusID] = " & .LineStatusID
                GetSQL_UpdateOrderLine &= ", [PurchaseCategoryID] = " & .PurchaseCategoryID
                GetSQL_UpdateOrderLine &= ", [SpecialPriceFlag] = " & CInt(.SpecialPriceFlag)
                GetSQL_UpdateOrderLine &= ", [DiscountAmount] = " & .DiscountAmount
                GetSQL_UpdateOrderLine &= ", [DiscountPerc] = " & .DiscountPerc
                GetSQL_UpdateOrderLine &= ", [DiscountedUnitCost] = " & .DiscountedUnitCost
                GetSQL_UpdateOrderLine &= " WHERE "
                GetSQL_UpdateOrderLine &= " [ID] "
                GetSQL_UpdateOrderLine &= " = "
                ' The WHERE clause matches only the line's own ID, so exactly one line row is
                ' targeted.
                GetSQL_UpdateOrderLine &= .ID
            End With
        Catch ex As Exception
            ' Returning runnable SQL instead of an empty string lets ExecTransaction still execute
            ' something, and the failure gets logged on the server.
            GetSQL_UpdateOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds the order's current SOHQtyOrdered back onto stock records in three UPDATEs run as one
    ''' batch. The first targets the product-warehouse row, the second the batch row with no batch
    ''' details, and the third the rows for each listed batch.
    ''' </summary>
    Private Shared Function ReApplyCommittments(ByVal lPurchaseOrderID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            ' on order qty
            strSQL &= " UPDATE " & vbNewLine
            ' SOHQtyOrdered is summed per principal, warehouse and product first. For example, two
            ' lines for one product in the same warehouse, with 10 and 5, add 15 to a single row.
            strSQL &= " 	[WMS_ProdWH] " & vbNewLine
            strSQL &= " SET" & vbNewLine
            ' A Forecast order raises FcstOnOrderQty instead of OnOrderQty. The status value is
            ' looked up through clsPurchaseOrderStatusVar on each call.
            If lStatusID = clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast, typConnection) Then
                strSQL &= "   [FcstOnOrderQty] = [FcstOnOrderQty] + [PurchaseOrders].[SOHQtyOrdered]"
            Else
                ' Every status other than Forecast adds to OnOrderQty.
                strSQL &= " 	[OnOrderQty] = [OnOrderQty] + [PurchaseOrders].[SOHQtyOrdered] " & vbNewLine
            End If
            strSQL &= " FROM" & vbNewLine
            strSQL &= " 	(" & vbNewLine
            strSQL &= " 		SELECT SUM(SOHQtyOrdered) AS SOHQtyOrdered "
            strSQL &= "        , [PurchaseOrder].PrincipalID " & vbNewLine
            strSQL &= "        , [PurchaseOrder].WarehouseID "
            strSQL &= "        , [PurchaseOrderLine].ProductID "
            strSQL &= " 		FROM " & vbNewLine
            strSQL &= " 		    [PurchaseOrderLine] " & vbNewLine
            strSQL &= "       INNER JOIN PurchaseOrder ON [PurchaseOrder].ID = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine
            strSQL &= "       WHERE [PurchaseOrder].[ID] = " & lPurchaseOrderID & vbNewLine
            ' The inner join means a product with no matching WMS_ProdWH row gets no update and
            ' raises no error.
            strSQL &= "       GROUP BY PurchaseOrder.PrincipalID, PurchaseOrder.WarehouseID, PurchaseOrderLine.ProductID "
            strSQL &= " 	) AS PurchaseOrders " & vbNewLine
            strSQL &= " INNER JOIN" & vbNewLine
            strSQL &= " 	[WMS_ProdWH] ON " & vbNewLine
            strSQL &= " 	(" & vbNewLine
            strSQL &= " 		[PurchaseOrders].[PrincipalID] = [WMS_ProdWH].[PrincipalID] " & vbNewLine
            strSQL &= " 		AND" & vbNewLine
            strSQL &= " 		[PurchaseOrders].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbNewLine
            strSQL &= " 		AND" & vbNewLine
            strSQL &= " 		[PurchaseOrders].ProductID = [WMS_ProdWH].[ProductID] " & vbNewLine
            strSQL &= " 	)" & vbNewLine

            ' on order for batch
            strSQL &= " UPDATE " & vbNewLine
            ' This update always raises OnOrderQty, whatever the order status is.
            strSQL &= " 	[WMS_ProdWHBatch] " & vbNewLine
            strSQL &= " SET" & vbNewLine
            strSQL &= " 	[OnOrderQty] = [OnOrderQty] + [PurchaseOrders].[SOHQtyOrdered] " & vbNewLine
            strSQL &= " FROM" & vbNewLine
            strSQL &= " 	(" & vbNewLine
            strSQL &= " 		SELECT SUM(SOHQtyOrdered) AS SOHQtyOrdered "
            strSQL &= "        , [PurchaseOrder].PrincipalID " & vbNewLine
            strSQL &= "        , PurchaseOrder.WarehouseID "
            strSQL &= "        , PurchaseOrderLine.ProductID "
            strSQL &= " 		FROM " & vbNewLine
            strSQL &= " 		    [PurchaseOrderLine] " & vbNewLine
            strSQL &= "       INNER JOIN PurchaseOrder ON [PurchaseOrder].ID = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine
            strSQL &= "       WHERE [PurchaseOrder].[ID] = " & lPurchaseOrderID & vbNewLine
            strSQL &= "       GROUP BY PurchaseOrder.PrincipalID, PurchaseOrder.WarehouseID, PurchaseOrderLine.ProductID "
            strSQL &= " 	) AS PurchaseOrders " & vbNewLine
            strSQL &= " INNER JOIN" & vbNewLine
            strSQL &= " 	[WMS_ProdWHBatch] ON " & vbNewLine
            strSQL &= " (" & vbNewLine
            strSQL &= " 		[PurchaseOrders].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] " & vbNewLine
            strSQL &= " 		AND" & vbNewLine
            strSQL &= " 		[PurchaseOrders].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] " & vbNewLine
            strSQL &= " 		AND" & vbNewLine
            strSQL &= " 		[PurchaseOrders].ProductID = [WMS_ProdWHBatch].[ProductID] " & vbNewLine
            strSQL &= "       AND " & vbNewLine
            ' Only the batch row with a blank Serial_Batch and no UseBy or Mfg dates is matched,
            ' which is the row that holds quantities not tied to any batch.
            strSQL &= "       [WMS_ProdWHBatch].[Serial_Batch] = '' "
            strSQL &= "       AND " & vbNewLine
            strSQL &= "       [WMS_ProdWHBatch].[UseByDate] IS NULL "
            strSQL &= "       AND " & vbNewLine
            strSQL &= "       [WMS_ProdWHBatch].[MfgDate] IS NULL "
            strSQL &= " )" & vbNewLine

            ' The batch-level SQL is appended to the same text, so all three updates run in a
            ' single ExecTransaction call.
            strSQL &= GetSQL_ReApplyBatchCommit(lPurchaseOrderID, typConnection)
            ' The result of the whole batch is returned as one Boolean.
            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds each PurchaseOrderBatchDetail quantity to the WMS_ProdWHBatch row with the same serial or
    ''' batch and dates. On an exception it returns an EXEC LogCriticalError statement instead, and
    ''' the caller executes that in place of the update.
    ''' </summary>
    Public Shared Function GetSQL_ReApplyBatchCommit(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_ReApplyBatchCommit = ""
        Try

            GetSQL_ReApplyBatchCommit &= " UPDATE " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	[WMS_ProdWHBatch] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " SET " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	[OnOrderQty] = [OnOrderQty] + [PurchaseOrderBatches].[SOHQtyOrdered] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " FROM" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	(" & vbNewLine
            GetSQL_ReApplyBatchCommit &= "       SELECT "
            ' The quantities come from PurchaseOrderBatchDetail rather than the line totals, so a
            ' line with no batch details adds nothing here.
            GetSQL_ReApplyBatchCommit &= " 		   SUM(PurchaseOrderBatchDetail.SOHQtyOrdered) AS SOHQtyOrdered "
            GetSQL_ReApplyBatchCommit &= "        , [PurchaseOrder].PrincipalID " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "        , PurchaseOrder.WarehouseID " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "        , PurchaseOrderLine.ProductID " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "        , PurchaseOrderBatchDetail.SerialBatch " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "        , PurchaseOrderBatchDetail.UseByDate " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "        , PurchaseOrderBatchDetail.MfgDate " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		FROM " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "           [PurchaseOrderBatchDetail] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "       INNER JOIN [PurchaseOrderLine] ON PurchaseOrderLine.ID = PurchaseOrderBatchDetail.PurchaseOrderLineID " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "       INNER JOIN PurchaseOrder ON [PurchaseOrder].ID = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "       WHERE [PurchaseOrder].[ID] = " & lPurchaseOrderID & vbNewLine
            ' Grouping includes the serial or batch and both dates, so each distinct batch adds
            ' its own sum to its own row.
            GetSQL_ReApplyBatchCommit &= "       GROUP BY PurchaseOrder.PrincipalID, PurchaseOrder.WarehouseID, PurchaseOrderLine.ProductID, PurchaseOrderBatchDetail.SerialBatch "
            GetSQL_ReApplyBatchCommit &= "       , PurchaseOrderBatchDetail.UseByDate, PurchaseOrderBatchDetail.MfgDate" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	) AS PurchaseOrderBatches" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	INNER JOIN" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	[WMS_ProdWHBatch] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	ON " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 	(" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		[PurchaseOrderBatches].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		AND" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		[PurchaseOrderBatches].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		AND" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		[PurchaseOrderBatches].[ProductID] = [WMS_ProdWHBatch].[ProductID] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		AND" & vbNewLine
            ' This equality compares the batch detail's SerialBatch with the stock row's
            ' Serial_Batch column.
            GetSQL_ReApplyBatchCommit &= " 		[PurchaseOrderBatches].[SerialBatch] = [WMS_ProdWHBatch].[Serial_Batch] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		AND" & vbNewLine
            ' A plain = comparison is never true when either side is NULL, so the explicit IS NULL
            ' pair lets rows with no date match each other.
            GetSQL_ReApplyBatchCommit &= " 		([PurchaseOrderBatches].[UseByDate] = [WMS_ProdWHBatch].[UseByDate] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "       OR ([PurchaseOrderBatches].[UseByDate] IS NULL AND [WMS_ProdWHBatch].[UseByDate] IS NULL))"
            GetSQL_ReApplyBatchCommit &= " 		AND" & vbNewLine
            GetSQL_ReApplyBatchCommit &= " 		([PurchaseOrderBatches].[MfgDate] = [WMS_ProdWHBatch].[MfgDate] " & vbNewLine
            GetSQL_ReApplyBatchCommit &= "       OR ([PurchaseOrderBatches].[MfgDate] IS NULL AND [WMS_ProdWHBatch].[MfgDate] IS NULL))"
            GetSQL_ReApplyBatchCommit &= " 	)" & vbNewLine

        Catch ex As Exception
            ' Any partly built text is replaced, so the caller appends only the logging statement.
            GetSQL_ReApplyBatchCommit = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Recalculates the header's subtotal, tax and total amounts, plus their local equivalents,
    ''' from the order's lines and extra charges.
    ''' </summary>
    Private Shared Function UpdateOrderTotals(ByVal lOrderID As Long, ByVal decBuyRate As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            ' 22 Sept 2011 - Changed formulas to be based on the converted to local amounts and multiplication based 
            ' instead of division

            If decBuyRate <= 0 Then
                ' A zero or negative rate is treated as a multiplier of 1, which avoids dividing
                ' by zero.
                decBuyRate = 1
            Else
                ' The rate is inverted to get a multiplier. For example, a rate of 0.8 gives 1.25,
                ' so a combined tax of 20 becomes a LocalTax of 25.
                decBuyRate = 1 / decBuyRate
            End If

            ' The multiplier is written into the SQL text as a literal, while LocalSubTotal and
            ' the local charges use amounts already stored in local terms.
            strSQL = "UPDATE PurchaseOrder SET "
            strSQL &= "  SubTotal = Lines.SubTotal" & vbNewLine
            ' Header tax is the line tax plus the extra-charge tax. ISNULL turns a missing charges
            ' row into 0.
            strSQL &= ", Tax = Lines.Tax + ISNULL(Charges.Tax,0) " & vbNewLine
            strSQL &= ", TotalAmount = Lines.SubTotal + Lines.Tax + ISNULL(Charges.Tax,0) + ISNULL(Charges.ChargeTotal,0) " & vbNewLine
            strSQL &= ", LocalSubTotal = Lines.LocalSubTotal " & vbNewLine
            strSQL &= ", LocalTotalExtraCharges = ISNULL(Charges.LocalChargeTotal,0) " & vbNewLine
            ' Only the tax is converted here, since the subtotal and charges already have local
            ' columns.
            strSQL &= ", LocalTax = (Lines.Tax + ISNULL(Charges.Tax,0)) * " & decBuyRate & vbNewLine
            strSQL &= ", LocalTotalAmount = Lines.LocalSubTotal + ISNULL(Charges.LocalChargeTotal,0) + ((Lines.Tax + ISNULL(Charges.Tax,0)) * " & decBuyRate & ")"

            strSQL &= " FROM PurchaseOrder " & vbNewLine
            ' The inner join to Lines means an order with no lines matches no row, so its totals
            ' are left unchanged.
            strSQL &= " INNER JOIN (SELECT PurchaseOrderID, SUM(LineExtendedCost) AS SubTotal, SUM(LocalExtendedCost) AS LocalSubTotal, SUM(Tax) AS Tax "
            strSQL &= " FROM PurchaseOrderLine WHERE PurchaseOrderID = " & lOrderID & vbNewLine
            strSQL &= " GROUP BY PurchaseOrderID " & vbNewLine
            strSQL &= ") AS Lines ON Lines.PurchaseOrderID = PurchaseOrder.ID " & vbNewLine
            ' The charges are left-joined, so an order without extra charges still updates, with
            ' zero charges.
            strSQL &= " LEFT JOIN (SELECT PurchaseOrderID, SUM(Tax) AS Tax, SUM(ChargeTotal) AS ChargeTotal,  SUM(LocalChargeTotal) AS LocalChargeTotal"
            strSQL &= " FROM PurchaseOrderExtraCharges WHERE PurchaseOrderID = " & lOrderID
            strSQL &= "GROUP BY PurchaseOrderID) AS Charges ON Charges.PurchaseOrderID = PurchaseOrder.ID " & vbNewLine
            strSQL &= " WHERE PurchaseOrder.ID = " & lOrderID

            ' The update runs inside the caller's open transaction.
            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one line and its batch details after rolling back the order's commitments, then
    ''' reapplies the commitments and recalculates the totals. When this is the order's only line,
    ''' it cancels the order instead of deleting the line.
    ''' </summary>
    Public Shared Function DeleteOrderLine(ByVal typOrderLine As cls_PurchaseOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        ' blResult starts as False, so a database error in the count query or an exception makes
        ' the function return False.
        Dim blResult As Boolean
        Try
            Dim rsRecordSet As DataSet, strSQL As String

            ' The count still includes the line being removed, so a result of 1 means it is the
            ' last line left.
            strSQL = "SELECT COUNT(ID) AS NumLines FROM PurchaseOrderLine WHERE PurchaseOrderID = " & typOrderLine.PurchaseOrderID

            rsRecordSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An Error result is reported and leaves blResult False. A True result, meaning an
            ' empty dataset, also returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(rsRecordSet)
                Case DBConnector.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' No lines left on the order means there is nothing to delete, and that counts
                    ' as success.
                    If Val(rsRecordSet.Tables(0).Rows(0).Item("NumLines").ToString) = 0 Then
                        Return True

                    ElseIf rsRecordSet.Tables(0).Rows(0).Item("NumLines") = 1 Then
                        ' if it's the last line then cancel the purchase order
                        blResult = clsPurchaseOrder.CancelPurchaseOrder(typOrderLine.PurchaseOrderID, typConnection)

                    Else
                        With typOrderLine
                            ' The status is read from the database rather than the line object, so
                            ' the rollback and reapply use the status currently stored.
                            Dim dsStatus As DataSet = typConnection.dbcConnector.GetDataSet("SELECT StatusID FROM PurchaseOrder WHERE ID = @ID", New Hashtable From {{"@ID", .PurchaseOrderID}})
                            Dim lStatusID As Long = CLng(Val(dsStatus.Tables(0).Rows(0).Item("StatusID").ToString))
                            ' The rollback, the batch detail delete and the line delete are sent
                            ' as one batch. Batch details are removed before the line they point
                            ' to.
                            strSQL = clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines(.PurchaseOrderID, lStatusID, ._OrderTypeID, typConnection, True) & vbNewLine
                            strSQL = strSQL & "DELETE FROM PurchaseOrderBatchDetail WHERE PurchaseOrderLineID = " & .ID & vbNewLine
                            strSQL = strSQL & "DELETE FROM PurchaseOrderLine WHERE ID = " & .ID

                            ' The rollback and both deletes succeed or fail together.
                            blResult = typConnection.dbcConnector.ExecTransaction(strSQL)

                            ' The commitments of the remaining lines are added back using the same
                            ' status that was used for the rollback.
                            If blResult = True Then blResult = clsPurchaseOrderBulk.ReApplyCommittments(.PurchaseOrderID, lStatusID, typConnection)

                            ' The totals use the exchange rate held on the line object in
                            ' _BuyExchangeRate, and the result now leaves out the deleted line.
                            If blResult = True Then blResult = clsPurchaseOrderBulk.UpdateOrderTotals(.PurchaseOrderID, ._BuyExchangeRate, typConnection)

                        End With
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The result is also returned when the Catch block ran, and in that case it is still
        ' False.
        Return blResult
    End Function


End Class
