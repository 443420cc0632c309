' Resolves a purchase order for a search text box by ID or by combined order number, and provides
' shared routines that cancel one order or a list of orders, or revert an order to the Entered
' status. Cancel and revert follow the same sequence: load the order, check the record lock,
' validate its statuses, take the lock, begin a transaction, then run a chain of updates that each
' run only if the previous one succeeded. At the end they commit or roll back and release the
' lock. The bWithinTxn flag tells them the caller already owns the database transaction, so they
' neither begin nor commit it. The shared fields _lLockTypeID and _sLockTypeDesc are filled from
' parameters on first use and reused by later calls.
Imports CommonLibrary
Imports System.Math
Imports DBConnector.clsDBConnector
Imports ManageParameters
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports ClientSpecificInterface
Imports DBStructure.DBStructureModule
Imports SystemPublicInterface
Imports PrintPreview
Imports Multilingual
Imports icsSync
Imports Newtonsoft.Json
Imports LANTAVIA_Enums
Imports AdvancedTextBox
Imports System.Web
Imports System.ComponentModel

Partial Public Class clsPurchaseOrder
    Implements iGetDetails
    ''' <summary>
    ''' Returns True only when exactly one order matches. It then fills lID and sets sCode to the
    ''' combined "OrderNo-BackOrderNo" value, so the caller's text is replaced by that form, and it
    ''' clears sDescription. It returns False when nothing matches, when more than one order
    ''' matches, or on an error, which is also reported.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dst1 As DataSet

            'Checking how many rows are returned by the conditions
            If eSearch <> eSearchField.ID Then
                ' For any search other than by ID, the query is wrapped in a derived table so the
                ' outer WHERE filters on the combined OrderNo alias, and TOP 2 is enough to tell a
                ' single match from an ambiguous one.
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [PurchaseOrder] "
            If eSearch = eSearchField.ID Then
                ' An ID lookup skips the status filters below, so it can return an order of any
                ' status.
                sSQL = sSQL & " WHERE [PurchaseOrder].[ID] = " & lID
            Else
                sSQL = sSQL & " ) As [PurchaseOrder] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' sCode is compared with the combined value, so it must include the
                        ' back-order suffix to match.
                        sSQL = sSQL & " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                ' _bForecastOnly takes precedence over _bReceivedOnly. When neither is set, only
                ' forecast orders are excluded.
                If _bForecastOnly Then
                    sSQL = sSQL & " AND StatusID = " & clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast, _typConnection)
                ElseIf _bReceivedOnly Then
                    sSQL = sSQL & " AND StatusID = " & clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, _typConnection)
                Else
                    sSQL = sSQL & " AND StatusID <> " & clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast, _typConnection)
                End If
            End If

            dst1 = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dst1)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Because of TOP 2, a count of 2 here means the code is ambiguous, and nothing
                    ' is populated.
                    If dst1.Tables(0).Rows.Count > 1 Then
                        'Only one row can be returned to auto populate the code
                        Return False
                    End If
                    sCode = dst1.Tables(0).Rows(0).Item("OrderNo")
                    sDescription = ""
                    lID = dst1.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True only if the status update and the line rollbacks succeed, and, when this call
    ''' owns the transaction, the commit succeeds too. An already cancelled, unpriced or receipted
    ''' order gets a message and returns False without any changes.
    ''' </summary>
    Public Shared Function CancelPurchaseOrder(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSucceeded As Boolean
        Dim recPurchaseOrderLock As New cls_RecordLock
        Try
            Dim sSQL As String = ""
            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim dst1 As DataSet

            Dim sLockedBy As String = ""

            ' The order is loaded before the lock check so its number can be shown in the
            ' locked-record message.
            sSQL = GetSQL_PurchaseOrder(typConnection, " WHERE ID = " & lPurchaseOrderID)
            dst1 = typConnection.dbcConnector.GetDataSet(sSQL)
            typPurchaseOrder = Populate_PurchaseOrder(dst1, typConnection)

            ' Inside a caller's transaction, the lock check and the locking below are both
            ' skipped.
            If Not bWithinTxn Then
                ' The lock type ID is compared with Nothing, which means 0 for a Long, so the
                ' parameter lookup runs only while the cached value is still 0.
                If _lLockTypeID = Nothing Then
                    _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Code, eRecordLockType.PurchaseOrder, SearchParam_SortByTypes.ID))
                    _sLockTypeDesc = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.ID, _lLockTypeID, SearchParam_SortByTypes.Description)
                End If
                recPurchaseOrderLock = clsRecordLock.Populate(_lLockTypeID, lPurchaseOrderID, typConnection)
                Select Case clsRecordLock.CheckLock(recPurchaseOrderLock, False, typConnection, sLockedBy)
                    Case DBConnector.TrueFalseErrorType.Error
                        Return False
                    Case DBConnector.TrueFalseErrorType.True
                        typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2", MsgBoxStyle.Exclamation, New String() {_sLockTypeDesc, typPurchaseOrder.OrderNo & "-" & typPurchaseOrder.BackOrderNo, sLockedBy})
                        Return False
                End Select
            End If

            ' The checks run in this order: already cancelled, then financial status must be
            ' Priced, then a receipted order is rejected. A receipted, priced order therefore gets
            ' the third message.
            If typPurchaseOrder.StatusID = clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typConnection) Then
                'No action, PurchaseOrder already cancelled
                typConnection.chlHandler.MLMsg_Handler("CancelPurchaseOrder_1", MsgBoxStyle.Exclamation, New String() {typPurchaseOrder.OrderNo & "-" & typPurchaseOrder.BackOrderNo})
                Return False
            ElseIf typPurchaseOrder.FinancialStatusID <> clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Priced, typConnection) Then
                'No action, PurchaseOrder where not priced and not receipted
                typConnection.chlHandler.MLMsg_Handler("CancelPurchaseOrder_2", MsgBoxStyle.Exclamation)
                Return False
            ElseIf typPurchaseOrder.StatusID = clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("CancelPurchaseOrder_3", MsgBoxStyle.Exclamation)
                Return False
            ElseIf Not bWithinTxn Then
                recPurchaseOrderLock.ReferenceCode = typPurchaseOrder.OrderNo
                If Not clsRecordLock.LockRecord(recPurchaseOrderLock, typConnection) Then
                    Return False
                End If
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Return False
                End If
            End If

            sSQL = " UPDATE PurchaseOrder "
            sSQL = sSQL & " SET StatusID = " & clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typConnection)
            sSQL = sSQL & ", FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Cancelled, typConnection)
            sSQL = sSQL & " WHERE ID = " & lPurchaseOrderID

            ' From here on, bSucceeded carries the chain, and each later statement runs only if
            ' every earlier one succeeded.
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Offsite quantities are rolled back only for orders flagged for external movement.
            If (typPurchaseOrder.ExtMovementFlag = DBConnector.YesNoType.Yes) And (bSucceeded = True) Then

                'Rollback the onsite orders back to the warehouse
                sSQL = clsPurchaseOrderLine.GetSQL_RollbackOffsiteQty(typPurchaseOrder.ID, typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            If bSucceeded Then

                ' typPurchaseOrder still holds the status it was loaded with, so the line rollback
                ' is built from the pre-cancel status, not from Cancelled.
                sSQL = clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines(typPurchaseOrder.ID, typPurchaseOrder.StatusID, typPurchaseOrder.OrderTypeID, typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            ' Only when this call owns the transaction: it commits if everything succeeded,
            ' otherwise it rolls back and reports any connector error, and it releases the lock in
            ' both cases. Otherwise the caller decides the outcome.
            If Not bWithinTxn Then
                If bSucceeded Then bSucceeded = typConnection.dbcConnector.CommitTransaction
                If Not bSucceeded Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
                'UnLock the PurchaseOrderID field
                clsRecordLock.UnLockRecord(recPurchaseOrderLock, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' A lock is released only if one was taken, which is marked by ReferenceCode having
            ' been set before LockRecord.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
                'UnLock the PurchaseOrderID field
                If recPurchaseOrderLock.ReferenceCode <> "" Then clsRecordLock.UnLockRecord(recPurchaseOrderLock, typConnection)
            End If
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' Cancels the orders in list order and stops at the first failure. Unless bWithinTxn is set,
    ''' each earlier order has already been committed by its own call and stays cancelled. An empty
    ''' list never enters the loop, so it returns False.
    ''' </summary>
    Public Shared Function CancelPurchaseOrders(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim bSucceeded As Boolean
            For i As Integer = 0 To lstOrders.Count - 1
                bSucceeded = CancelPurchaseOrder(lstOrders.Item(i), typConnection, bWithinTxn)
                If Not bSucceeded Then Exit For
            Next
            Return bSucceeded
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a purchase order to Entered status with Priced financial status. It undoes received
    ''' quantities, stock movements, scanned answers and on-order commitments, then reverses a
    ''' linked sales order for indent orders. It returns True only if every step succeeds.
    ''' </summary>
    Public Shared Function RevertPurchaseOrder(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSucceeded As Boolean
        Dim recPurchaseOrderLock As New cls_RecordLock
        Try
            Dim sSQL As String = ""
            Dim dst1 As DataSet
            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim sLockedBy As String = ""
            Dim eStatus As ePurchaseOrderFinStatus
            Dim eOrderType As ePurchaseOrderType

            ' Unlike the cancel routine, the lock check and locking here happen whether or not
            ' bWithinTxn is set.
            If _lLockTypeID = Nothing Then
                _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Code, eRecordLockType.PurchaseOrder, SearchParam_SortByTypes.ID))
                _sLockTypeDesc = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.ID, _lLockTypeID, SearchParam_SortByTypes.Description)
            End If
            recPurchaseOrderLock = clsRecordLock.Populate(_lLockTypeID, lPurchaseOrderID, typConnection)
            Select Case clsRecordLock.CheckLock(recPurchaseOrderLock, False, typConnection, sLockedBy)
                Case DBConnector.TrueFalseErrorType.Error
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, New String() {sLockedBy})
                    Return False
            End Select

            sSQL = GetSQL_PurchaseOrder(typConnection, " WHERE ID = " & lPurchaseOrderID)
            dst1 = typConnection.dbcConnector.GetDataSet(sSQL)
            typPurchaseOrder = Populate_PurchaseOrder(dst1, typConnection)
            ' The lines and their batch details are loaded here because the cancelling
            ' transactions and ReApplyCommittments iterate over them.
            clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection)

            ' The order type comes from NumField1 of the PURCHASE_ORDER_TYPE parameter. It is
            ' needed later for the indent sales-order reversal and for the cancelling
            ' transactions.
            eOrderType = typConnection.prmParameters.GetParamClass("PURCHASE_ORDER_TYPE", SearchParam_SortByTypes.ID, typPurchaseOrder.OrderTypeID).NumField1

            ' An order that is already Entered has nothing to revert.
            If typPurchaseOrder.StatusID = clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("CancelPurchaseOrder_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Check finantial status
            eStatus = clsPurchaseOrderFinStatusVar.GetEnumValue(typPurchaseOrder.FinancialStatusID, typConnection)
            ' The order proceeds only when the financial status is Priced or Entered. Any other
            ' financial status is rejected.
            If eStatus <> ePurchaseOrderFinStatus.Priced And eStatus <> ePurchaseOrderFinStatus.Entered Then
                typConnection.chlHandler.MLMsg_Handler("CancelPurchaseOrder_5", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Check if there can be a subsequent order to be revoked
            sSQL = "SELECT TOP 1 ID FROM PurchaseOrder WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typPurchaseOrder.OrderNo)
            sSQL = sSQL & " AND CAST(BackOrderNo AS Int) > " & Val(typPurchaseOrder.BackOrderNo)
            sSQL = sSQL & " AND StatusID <> " & clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typConnection)
            dst1 = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst1)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    'No Subsequent PO
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("CancelPurchaseOrder_6", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            ' Setting ReferenceCode before LockRecord marks the lock as taken, which the catch
            ' block relies on to decide whether to unlock.
            recPurchaseOrderLock.ReferenceCode = typPurchaseOrder.OrderNo
            If Not clsRecordLock.LockRecord(recPurchaseOrderLock, typConnection) Then
                Return False
            End If
            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Return False
                End If
            End If

            'Today more than an order can be received of a Purchase Order therefore the statusID which is linked to the quantity, 
            'will never go back to 'Ordered', the only way is by deleting records in PurchaseOrderBatchDetail and PurchaseOrderLine
            'where quantity has not been received
            sSQL = " UPDATE PurchaseOrder "
            ' ReceiptDate is cleared together with the status change, because the receipt is being
            ' undone.
            sSQL = sSQL & " SET StatusID = " & clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection)
            sSQL = sSQL & ", FinancialStatusID = " & clsPurchaseOrderFinStatusVar.GetValue(ePurchaseOrderFinStatus.Priced, typConnection)
            sSQL = sSQL & ", ReceiptDate = NULL "
            sSQL = sSQL & " WHERE ID = " & lPurchaseOrderID

            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Creating final cancelling transactions in StockMovement and removing StockMovement record, if any, from Reversal records
            If bSucceeded Then bSucceeded = CreateCancellingTransactions(typPurchaseOrder, typConnection, eOrderType)

            If bSucceeded Then
                ' Three statements run as one batch. The first deletes batch details with zero
                ' ordered quantity. The second and third zero the received quantities on every
                ' line and every remaining batch detail of this order and reset their
                ' BinLocationID to 0.
                sSQL = "DELETE FROM PurchaseOrderBatchDetail WHERE PurchaseOrderID = "
                sSQL = sSQL & typPurchaseOrder.ID & " AND QtyOrdered = 0 " & vbNewLine

                sSQL = sSQL & " UPDATE PurchaseOrderLine SET QtyReceived =0, SOHQtyReceived = 0 "
                sSQL = sSQL & " WHERE PurchaseOrderID = " & typPurchaseOrder.ID & vbNewLine

                sSQL = sSQL & " UPDATE PurchaseOrderBatchDetail SET QtyReceived = 0, SOHQtyReceived = 0, BinLocationID = 0"
                sSQL = sSQL & " FROM PurchaseOrderBatchDetail " & vbNewLine
                sSQL = sSQL & " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.ID = PurchaseOrderBatchDetail.PurchaseOrderLineID "
                sSQL = sSQL & " WHERE PurchaseOrderLine.PurchaseOrderID = " & typPurchaseOrder.ID & vbNewLine

                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Doc to be re-scanned
            If bSucceeded Then
                ' The order's answers are deleted so the document has to be scanned again.
                sSQL = "DELETE FROM PurchaseOrderAnswer WHERE PurchaseOrderID = " & lPurchaseOrderID
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Forecast is passed as False, so the on-order updates are built for a normal order.
            If bSucceeded Then bSucceeded = ReApplyCommittments(typPurchaseOrder, False, typConnection)

            ' For externally moved orders, the offsite quantities are added back to the processed
            ' quantity.
            If (typPurchaseOrder.ExtMovementFlag = DBConnector.YesNoType.Yes) And (bSucceeded = True) Then

                'Add again the re-cancelled offsite quantities to the processed quantity
                sSQL = clsPurchaseOrderLine.GetSQL_RollbackProcessedQty(typPurchaseOrder.ID, typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If


            ' Only when the STORE_STOCK_VALUE_IN_GL client preference is Yes are the stock
            ' movement, reversal and rollback distribution records of this order flagged for
            ' recalculation.
            If bSucceeded And clsClientPreferences.GetClientPrefDefaultID("STORE_STOCK_VALUE_IN_GL", typConnection) = clsYesNoVar.Yes(typConnection) Then

                'Updating StockDistribution record in order for it to be re-calculated.
                sSQL = clsStockDistribution.GetSQL_UpdateNeedsDistributionFlag(New List(Of Long) From {eStockDistributionType.StockMovement, eStockDistributionType.Reversal, eStockDistributionType.StockRollback},
                                                                               lPurchaseOrderID, DBConnector.YesNoType.Yes, typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            ' The commit or rollback happens here only when this call owns the transaction, but
            ' the lock below is released in every non-exception path.
            If Not bWithinTxn Then
                If bSucceeded Then bSucceeded = typConnection.dbcConnector.CommitTransaction
                If Not bSucceeded Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            'UnLock the PurchaseOrderID field
            clsRecordLock.UnLockRecord(recPurchaseOrderLock, typConnection)

            ' The sales order reversal runs after the commit and the unlock, so it is outside this
            ' method's transaction. If it fails, the method returns False even though the order
            ' revert is already committed.
            If typPurchaseOrder.SalesOrderID > 0 And eOrderType = ePurchaseOrderType.Indent And bSucceeded Then

                Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrder(typPurchaseOrder.SalesOrderID, typConnection, True)
                bSucceeded = clsSalesOrder.ReverseSalesOrder(typSalesOrder.ID, typSalesOrder.FinancialStatusID, False, 0, False, typConnection)
                typSalesOrder = Nothing

            End If

            If bSucceeded Then

                ' The external movement update runs last, only after every earlier step succeeded,
                ' and receives bWithinTxn.
                clsPurchaseOrderLine.UpdateExtMovement(typPurchaseOrder, typConnection, bWithinTxn)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' On an exception, the catch rolls back the connector's transaction and releases the
            ' lock only if ReferenceCode was set.
            typConnection.dbcConnector.RollbackTransaction()
            'UnLock the PurchaseOrderID field
            If recPurchaseOrderLock.ReferenceCode <> "" Then clsRecordLock.UnLockRecord(recPurchaseOrderLock, typConnection)
        End Try
        Return bSucceeded
    End Function

    ''' <summary>
    ''' For each line, this builds and runs the warehouse on-order update with the line's
    ''' SOHQtyOrdered. For non-traceable products it also runs a batch-level update with no batch
    ''' key, then one update per batch detail using that detail's batch, grade and dates. It stops
    ''' and returns False at the first failing statement.
    ''' </summary>
    Private Shared Function ReApplyCommittments(typPurchaseOrder As cls_PurchaseOrder, bIsForecast As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim i, j As Integer
        Dim sSQL As String = ""
        Dim bSucceeded As Boolean
        Dim lProductID As Long
        Dim lPrincipalID As Long

        Try
            lPrincipalID = typPurchaseOrder.PrincipalID
            ' Sundry orders carry no on-order commitments, so they return True at once.
            If typPurchaseOrder.OrderTypeID = _lSundryTypeID Then
                Return True
            End If
            ' For a non-sundry order with no lines, the loop never runs and bSucceeded stays
            ' False, so False is returned.
            For i = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
                'UPDATE THE OnOrder Field in Warehouse Product
                With typPurchaseOrder.PurchaseOrderLines(i)

                    sSQL = clsProductWarehouse.GetSQL_Update_OnOrderField(lPrincipalID, typPurchaseOrder.WarehouseID, .ProductID, .SOHQtyOrdered, bIsForecast, typConnection) & vbNewLine

                    bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bSucceeded Then Return False

                    ' The blank-batch update is skipped for traceable products, whose quantities
                    ' are held only on the per-batch records.
                    If Not clsProductTraceability.GetProductTraceabilityRule(._TraceabilityID, typConnection).IsTraceable Then
                        'UPDATE THE OnOrder Field in Warehouse Product Batch (This is only done if not serial tracked)

                        sSQL = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typPurchaseOrder.PrincipalID, typPurchaseOrder.WarehouseID, .ProductID, "", 0, Nothing, Nothing, .SOHQtyOrdered, typConnection) & vbNewLine

                        bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bSucceeded Then Return False
                    End If

                    For j = 0 To .BatchDetailLines.Count - 1
                        'loop through the batch numbers
                        lProductID = .ProductID
                        With typPurchaseOrder.PurchaseOrderLines(i).BatchDetailLines(j)

                            sSQL = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typPurchaseOrder.PrincipalID, typPurchaseOrder.WarehouseID, lProductID, .SerialBatch, .GradeID,
                                                                                       .UseByDate, .MfgDate, .SOHQtyOrdered, typConnection) & vbNewLine

                            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If Not bSucceeded Then Return False

                        End With
                    Next
                End With
            Next
            Return bSucceeded
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
