' Reverses a customer order's picking or despatch progress and returns the order, its lines, batch
' details, packages and commitments to an earlier operational status. ReverseCustomerOrder first
' calls IsOrderValidToReverse, which checks record locks, status, financial state, later back
' orders, stocktake, consignment/manifest state and the server queue. It then runs a chain of SQL
' updates in which each step runs only if every earlier step succeeded, tracked through one
' Boolean result. When the caller does not pass bWithinTxn, the method opens, commits or rolls
' back its own transaction. Otherwise transaction control stays with the caller. CheckAvailStock
' and RemoveProductBatchEntries are helpers used inside that chain.
Imports DBConnector
Imports VB = Microsoft.VisualBasic
Imports DBStructure.clsAuditLog
Imports ManageParameters
Imports DBStructure.clsParamVar
Imports DBStructure.clsRecordLock
Imports DBStructure.clsYesNoVar

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "Functions"

#Region " Reverse Customer Order "

    ''' <summary>
    ''' Returns True only if every step succeeded and, when it owns the transaction, the commit
    ''' succeeded. The target status depends on the order's current physical status. Despatched,
    ''' Delivered or InTransit orders go back to Picked if WasPicked is Yes, otherwise to
    ''' PickJobGenerated. Picked orders go to PickJobGenerated. Any other status goes to Entered if
    ''' a line is short-stocked, otherwise to Confirmed. Optional flags control whether assignment,
    ''' bulk slip, shipping details and the consignment link are cleared or kept.
    ''' </summary>
    Public Shared Function ReverseCustomerOrder(ByVal lCustomerOrderID As Long, ByVal lFinancialStatusID As Long, ByVal lBinLocationID As Long, ByVal bRemoveAfterDespPackages As Boolean, ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromPalletloadReverse As Boolean = False, Optional ByVal bIsAssignedToSecurity As Boolean = False, Optional lUserID As Long = 0, _
    Optional ByVal bRequiresRelease As Boolean = False, Optional bClearCustomerOrderShippingDetails As Boolean = True, Optional bCancelConsignment As Boolean = False, Optional bClearBulkSlipID As Boolean = True) As Boolean

        Dim blnReturn As Boolean

        Try
            Dim strSQL As String = ""

            ' The order is loaded once here. Its OperationalStatusID is the pre-reversal status
            ' for the rest of the method, because the later header UPDATE does not refresh this
            ' object.
            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, True)

            ' Validation runs before any transaction is opened, so a rejected order leaves nothing
            ' to roll back.
            If Not IsOrderValidToReverse(typCustomerOrder, lFinancialStatusID, typConnection) Then Return False

            'begin transaction..
            If Not bWithinTxn Then
                ' Only a transaction begun here is later committed or rolled back by this method.
                ' With bWithinTxn the caller's transaction is used as is.
                If Not typConnection.dbcConnector.BeginTransaction Then
                    Return False
                End If
            End If

            'Get operational status id..
            Dim lOrderStatusReverseToID As Long
            Dim bIsShortStock As Boolean
            Dim bReverseLabelVerification As Boolean

            ' Decides lOrderStatusReverseToID and whether consignment label verification is reset.
            ' Later steps compare lOrderStatusReverseToID against status IDs to choose their work,
            ' so this decision drives the whole reversal.
            Select Case clsCustomerOrderPhysicalStatusVariables.GetEnumValue(typCustomerOrder.OperationalStatusID, typConnection)

                Case eCustOrdPhysicalStatus.Despatched, eCustOrdPhysicalStatus.Delivered, eCustOrdPhysicalStatus.InTransit
                    'If the customer order has been picked already, change status back to Picked, else set back to Pick Job Generated..
                    If typCustomerOrder.WasPicked = YesNoType.Yes Then
                        lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection)
                    Else
                        lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PickJobGenerated, typConnection)
                    End If

                ' Example: a Picked order goes to PickJobGenerated. Because that target is not
                ' Picked, the later steps clear picked flags on batch details and delete product
                ' batch entries.
                Case eCustOrdPhysicalStatus.Picked
                    lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PickJobGenerated, typConnection)
                    bReverseLabelVerification = True

                ' The first line with ShortStockFlag Yes is enough to choose Entered, so the loop
                ' exits early. For example, three lines with only the second flagged still gives
                ' Entered.
                Case Else
                    'Check if the lines have shortstock..
                    For Each Line As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                        If Line.ShortStockFlag = YesNoType.Yes Then
                            bIsShortStock = True
                            Exit For
                        End If
                    Next
                    If bIsShortStock Then
                        lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Entered, typConnection)
                    Else
                        'Else set status to Confirmed..
                        lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Confirmed, typConnection)
                    End If
                    bReverseLabelVerification = True

            End Select

            'Reset the status of the header
            strSQL = " UPDATE CustomerOrder "
            ' Besides the new status, the printed flags and ReleaseForPicking are reset, so the
            ' order must be printed and released again.
            strSQL &= " SET OperationalStatusID = " & CStr(lOrderStatusReverseToID)
            strSQL &= ", OrderPrinted = " & CStr(YesNoType.No)
            strSQL &= ", DespatchDockedPrinted = " & CStr(YesNoType.No)
            ' The comparison chain reads as "not bIsAssignedToSecurity". AssignedToID is cleared
            ' only when neither security assignment nor release is requested. In every other case
            ' it is set to lUserID, which defaults to 0.
            If bIsAssignedToSecurity = True = False And bRequiresRelease = False Then
                strSQL &= ", AssignedToID = 0 "
            Else
                strSQL &= ", AssignedToID = " & lUserID
            End If
            ' BulkPickSlipID is cleared by default. Callers pass bClearBulkSlipID False to keep
            ' the order on its bulk pick slip.
            If bClearBulkSlipID Then strSQL &= ", BulkPickSlipID = 0 "
            strSQL &= ", ReleaseForPicking = 0 "
            strSQL &= ", LastUpdated = GetDate() "

            ' WasPicked stays Yes only when the order returns to Picked. Any earlier target also
            ' clears it, so a later reversal will not treat the order as picked.
            If typCustomerOrder.WasPicked = YesNoType.Yes And Not lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
                strSQL = strSQL & " , WasPicked = " & CStr(YesNoType.No)
            End If

            strSQL = strSQL & " WHERE ID = " & CStr(lCustomerOrderID)

            ' This result seeds blnReturn. Every later step checks it before running.
            blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            'Check to see the customer order has any lines that require activity..
            Dim bOutstandingOrder As Boolean

            ' An order is outstanding if any line has QtyShipped below QtyOrdered. For example, 4
            ' shipped of 10 ordered counts. This flag later decides whether CheckAvailStock runs.
            strSQL = "SELECT TOP 1 ID FROM CustomerOrderLine WHERE CustomerOrderID = " & CStr(lCustomerOrderID) & " AND QtyShipped < QtyOrdered "
            'Check to see if there are any customer order lines that are outstanding..
            Dim dtsOutstandingOrders As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim thrEmptyReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsOutstandingOrders)

            ' A non-empty result (False from DatasetIsEmpty) marks the order as outstanding. A
            ' query error is reported and sets blnReturn False, so the later guarded steps are
            ' skipped.
            Select Case thrEmptyReturn
                Case TrueFalseErrorType.False
                    bOutstandingOrder = True
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With
                    blnReturn = False
            End Select

            'reverse the lines..
            Dim dtsCustLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection)
            ' The line dataset is needed by CreateCancellingTransactions and CheckAvailStock, so a
            ' read error stops the method at once. It rolls back only a transaction it opened
            ' itself.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustLines) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If

            ' This branches again on the status the order had before the header update, not on the
            ' new target. It picks how stock commitments and movements are undone and which audit
            ' action is logged.
            Select Case clsCustomerOrderPhysicalStatusVariables.GetEnumValue(typCustomerOrder.OperationalStatusID, typConnection)

                ' Despatched orders are undone through cancelling transactions alone, with no
                ' separate commitment rollback SQL. The audit entry is written whether or not that
                ' call succeeded.
                Case eCustOrdPhysicalStatus.Despatched, eCustOrdPhysicalStatus.Delivered, eCustOrdPhysicalStatus.InTransit
                    'Rollback the stock commitments and notes..
                    If blnReturn Then blnReturn = CreateCancellingTransactions(typCustomerOrder, dtsCustLines, False, typConnection, lOrderStatusReverseToID)
                    'Audit the reverse..
                    AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.ReverseDespatched, CStr(typCustomerOrder.ID), "Order No: " & CStr(typCustomerOrder.OrderNo) & "-" & typCustomerOrder.BackOrderNo, typConnection, True)

                Case eCustOrdPhysicalStatus.Picked
                    'Roll Back the SOHQty, BOQty & QTY commitments..
                    If blnReturn Then
                        ' For picked orders, the commitments tied to the dispatch bin are rolled
                        ' back first. CreateCancellingTransactions then runs with its flag set to
                        ' True, unlike the despatched case.
                        strSQL = clsCustomerOrderLine.GetSQL_RollbackCommitments(lCustomerOrderID, True, typCustomerOrder.DispatchBinID, typConnection, True)
                        blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                    If blnReturn Then blnReturn = CreateCancellingTransactions(typCustomerOrder, dtsCustLines, True, typConnection, lOrderStatusReverseToID)
                    'Audit the reverse..
                    AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.ReversePick, CStr(typCustomerOrder.ID), "Order No: " & CStr(typCustomerOrder.OrderNo) & "-" & typCustomerOrder.BackOrderNo, typConnection, True)

                Case Else
                    ' For earlier statuses only the commitment rollback runs, with the
                    ' dispatch-bin flag False. It is still logged as a pick reversal.
                    strSQL = clsCustomerOrderLine.GetSQL_RollbackCommitments(lCustomerOrderID, False, typCustomerOrder.DispatchBinID, typConnection, True) & vbCrLf
                    If blnReturn Then blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                    AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.ReversePick, CStr(typCustomerOrder.ID), "Order No: " & CStr(typCustomerOrder.OrderNo) & "-" & typCustomerOrder.BackOrderNo, typConnection, True)

            End Select
            If blnReturn Then
                ' Product batch entries are kept only when the order returns to Picked, since the
                ' picked batches still apply to it. Every earlier target deletes them.
                If lOrderStatusReverseToID <> clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
                    'remove all entries from WMS_productbatch..
                    blnReturn = RemoveProductBatchEntries(typCustomerOrder, typConnection)
                End If
            End If

            'remove package from customer orderpackage & putaway..
            If blnReturn Then
                ' Packages are always processed when earlier steps succeeded. lBinLocationID,
                ' bRemoveAfterDespPackages and bFromPalletloadReverse are passed through to
                ' UpdateCustomerOrderPackages.
                blnReturn = UpdateCustomerOrderPackages(typCustomerOrder, lBinLocationID,
                                                        bRemoveAfterDespPackages, bFromPalletloadReverse, typConnection)
            End If

            ' Only a return to Confirmed resets shipped quantities and allocations completely. The
            ' three statements are sent as one batch, separated by line breaks.
            If blnReturn And lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Confirmed, typConnection) Then
                strSQL = " UPDATE CustomerOrderBatchDetail SET QtyShipped = 0, SOHQtyShipped = 0, ProdWHBatchBinID = 0, PackageID = 0 "
                strSQL = strSQL & " WHERE CustomerOrderID = " & lCustomerOrderID & vbCrLf


                ' This removes batch-detail rows that carry no allocation. A row is removed if it
                ' has neither a grade nor a serial batch, or has zero quantity, or links to a
                ' batch row with no serial, grade, manufacture date or use-by date.
                strSQL = strSQL & " DELETE CustomerOrderBatchDetail FROM CustomerOrderBatchDetail "
                strSQL = strSQL & " LEFT JOIN WMS_ProdWHBatch ON WMS_ProdWHBatch.ID = CustomerOrderBatchDetail.SerialBatchID "
                strSQL = strSQL & " WHERE ((CustomerOrderBatchDetail.GradeID = 0 and CustomerOrderBatchDetail.SerialBatchID = 0) OR QtyOrdered = 0 "
                strSQL = strSQL & " OR (ISNULL(WMS_ProdWHBatch.Serial_Batch,'') = '' AND ISNULL(WMS_ProdWHBatch.GradeID,0) = 0 AND WMS_ProdWHBatch.MfgDate IS NULL AND WMS_ProdWHBatch.UseByDate IS NULL)) "
                strSQL = strSQL & " AND CustomerOrderID = " & lCustomerOrderID & vbCrLf

                ' SOHQuantity is rebuilt from the ordered quantity in base units. For example,
                ' QtyOrdered 3 with a ConversionQty of 12 gives 36. The inner join means lines
                ' without a matching ProdAltUOM row are not updated.
                strSQL = strSQL & " UPDATE CustomerOrderLine SET QtyShipped = 0, SOHQuantity = QtyOrdered * ProdAltUOM.ConversionQty , BackOrderQty = 0 "
                strSQL = strSQL & " FROM CustomerOrderLine "
                strSQL = strSQL & " INNER JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID "
                strSQL = strSQL & " WHERE CustomerOrderID = " & lCustomerOrderID & vbCrLf

                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' A return to PickJobGenerated keeps batch allocations but clears the picked quantity
            ' and the picked and scanned flags, so the lines can be picked again.
            If blnReturn And lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PickJobGenerated, typConnection) Then
                strSQL = "UPDATE CustomerOrderBatchDetail SET QtyPicked = 0, PickedFlag = 0, ScannedFlag = 0 WHERE CustomerOrderID = " & CStr(typCustomerOrder.ID)
                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'Re-Apply the commitments..
            If blnReturn Then
                ' Commitments are applied again according to the target. Picked uses the dispatch
                ' bin. PickJobGenerated passes bin 0. Every other target uses the first flag set
                ' to True.
                If lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, False, True, typCustomerOrder.DispatchBinID)
                ElseIf lOrderStatusReverseToID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.PickJobGenerated, typConnection) Then
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, False, , 0)
                Else
                    strSQL = clsCustomerOrderLine.GetSQL_ReApplyCommittments(typCustomerOrder.ID, typConnection, True)
                End If
                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Shipping detail rows for this order are deleted, and the subcontractor and charge
            ' accounts on the header are reset to 0, in one batch.
            If blnReturn And bClearCustomerOrderShippingDetails Then
                'Remove shipping details..
                strSQL = " DELETE FROM OrderShipmentDetail "
                strSQL = strSQL & " WHERE ReferenceID = " & typCustomerOrder.ID
                strSQL = strSQL & " AND ReferenceTypeID = " & 14
                strSQL = strSQL & " UPDATE CustomerOrder  "
                strSQL = strSQL & " SET SubcontractorID = 0 "
                strSQL = strSQL & " , SubcontractorChargeAccountID = 0 "
                strSQL = strSQL & " , SubcontractorCalcAccountID = 0 "
                strSQL = strSQL & " WHERE ID = " & typCustomerOrder.ID

                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Cancelling the consignment sets both its operational and financial status to
            ' Cancelled. Only after that succeeds are the links cleared on both sides, so a failed
            ' status change leaves the links in place.
            If blnReturn And bCancelConsignment Then
                blnReturn = clsConsignment.UpdateConsigmmentStatus(typCustomerOrder.ConsignmentID, eConsignOperStatus.Cancelled,
                                                       typConnection, eConsignFinStatus.Cancelled) 'All Lines are included in Order only.

                If blnReturn Then
                    strSQL = " UPDATE TMS_Consignment "
                    strSQL = strSQL & " SET CustomerOrderID = 0 "
                    strSQL = strSQL & " WHERE ID = " & CStr(typCustomerOrder.ConsignmentID)

                    strSQL = strSQL & " UPDATE CustomerOrder "
                    strSQL = strSQL & " SET ConsignmentID = 0 "
                    strSQL = strSQL & " WHERE ID = " & CStr(typCustomerOrder.ID)
                    blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If

            'Reverse Label Verification
            If blnReturn And bReverseLabelVerification And typCustomerOrder.ConsignmentID > 0 Then
                ' This runs only for the Picked and earlier-status branches and only when a
                ' consignment exists. Although CustomerOrderLine is left joined, the WHERE filter
                ' on its CustomerOrderID means only item lines tied to this order's lines are
                ' reset.
                strSQL = " UPDATE TMS_CNItemLine SET LabelVerified = 0 "
                strSQL = strSQL & " FROM TMS_CNItemLine "
                strSQL = strSQL & " INNER JOIN TMS_ConsignmentLine ON TMS_CNItemLine.ConsignmentLineID  = TMS_ConsignmentLine.ID "
                strSQL = strSQL & " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID AND TMS_CNItemLine.CustomerOrderLineID > 0"
                strSQL = strSQL & " WHERE TMS_ConsignmentLine.ConsignmentID = " & CStr(typCustomerOrder.ConsignmentID)
                strSQL = strSQL & " AND CustomerOrderLine.CustomerOrderID = " & CStr(typCustomerOrder.ID)
                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Stock is re-checked last, after commitments are reapplied, and only for orders with
            ' unfilled lines. CheckAvailStock may move the order back to Entered.
            If blnReturn And bOutstandingOrder Then
                blnReturn = CheckAvailStock(typCustomerOrder, dtsCustLines, typConnection)
            End If

            ' The commit is attempted only if every step succeeded. Any failure, including a
            ' failed commit, rolls back, and a connector error is reported if one was recorded.
            If Not bWithinTxn Then
                If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction
                If Not blnReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception is reported and the method returns False. A transaction opened by a
            ' caller is left for that caller to roll back.
            blnReturn = False
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Returns True only when every check passes. Each rejection shows a message, except a
    ''' lock-check error, which returns False without one. lStatusID is the financial status the
    ''' caller expects the order to be in. Exceptions are reported and fall through to return False.
    ''' </summary>
    Private Shared Function IsOrderValidToReverse(ByVal typCustomerOrder As cls_CustomerOrder, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim strMessage As String = ""
            Dim strSQL As String = ""

            Dim lngCustomerOrdID As Long = typCustomerOrder.ID
            Dim strLockDetails As String = ""

            ' The lock type ID is looked up from the RECORD_LOCK_TYPE parameter and passed to
            ' CheckLock for this order ID. A True result means another session holds the record.
            Select Case clsRecordLock.CheckLock(CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
             ManageParameters.SearchParam_Types.NumField1, _
             "33", _
             ManageParameters.SearchParam_SortByTypes.ID))), _
             lngCustomerOrdID, False, typConnection, strMessage, strLockDetails, 0)

                ' An error from the lock check blocks the reversal without showing a message from
                ' this method.
                Case TrueFalseErrorType.Error
                    Return False

                Case TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strMessage)
                    Return False

            End Select

            Dim eStatus As eCustOrdPhysicalStatus = clsCustomerOrderPhysicalStatusVariables.GetEnumValue(typCustomerOrder.OperationalStatusID, typConnection)

            Select Case eStatus

                ' Orders that are despatched, in transit, cancelled or delivered are refused here.
                ' Delivered has its own message.
                Case eCustOrdPhysicalStatus.Despatched, eCustOrdPhysicalStatus.InTransit, eCustOrdPhysicalStatus.Cancelled
                    typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_1", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                    Return False

                Case eCustOrdPhysicalStatus.Delivered
                    typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_8", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                    Return False

            End Select

            ' The order's financial status must match the caller's expected status exactly before
            ' the two parameter-driven financial statuses are checked.
            If typCustomerOrder.FinancialStatusID <> lStatusID Then
                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_2", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False
            End If

            'If the order is posted to the finance system, then it connot be reversed..
            If typCustomerOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 5, _
                ManageParameters.ReturnTypes.NumField1) Then

                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_4", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False

            End If

            ' A second financial status from the same parameter group also blocks reversal, with
            ' its own message.
            If typCustomerOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 3, _
                ManageParameters.ReturnTypes.NumField1) Then

                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_10", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False

            End If

            ' A reversal is refused while a later, non-cancelled back order exists for the same
            ' order number. For example, reversing 1001-2 is blocked by a live 1001-3. BackOrderNo
            ' is compared as an integer.
            strSQL = "SELECT TOP 1 ID FROM CustomerOrder WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typCustomerOrder.OrderNo)
            strSQL = strSQL & " AND CAST(BackOrderNo AS Int) > " & Val(typCustomerOrder.BackOrderNo)
            strSQL = strSQL & " AND OperationalStatusID <> " & CStr(clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection))

            Dim dtsOutstandingBO As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOutstandingBO)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_3", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                    Return False
            End Select

            'Check to see the status of the warehouse, i.e. check if its not in a stocktake..
            PopulateWarehouse(typCustomerOrder, typConnection)

            ' PopulateWarehouse sets _WarehouseInStocktake on the order object. Reversal is
            ' refused while the warehouse is in a stocktake.
            If typCustomerOrder._WarehouseInStocktake Then
                'warehouse is in stocktake, cancelling this orders movt transcations can throw the stocktake figures out
                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_5", MsgBoxStyle.Exclamation, typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo)
                Return False
            End If

            Dim cnnConSignment As cls_TMS_Consignment = Nothing


            ' Consignment checks apply only to orders that need delivery. The lookup excludes
            ' consignments whose physical status matches the parameter value given as -1.
            If typCustomerOrder.DeliveryRequired = YesNoType.Yes Then
                cnnConSignment = clsConsignment.GetConsignment("WHERE CustomerOrderID = " & typCustomerOrder.ID & " AND PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1, ManageParameters.ReturnTypes.NumField1), typConnection)

                'If consignID > 0 then modify the logic to flow for reversing the Order from Transit State
                If cnnConSignment.ID > 0 Then

                    ' If the consignment is already despatched, delivered or in transit, the
                    ' reversal is refused.
                    Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", cnnConSignment.PhysicalStatusID, ManageParameters.ReturnTypes.NumField1)

                        Case eConsignOperStatus.Despatched, eConsignOperStatus.Delivered, eConsignOperStatus.InTransit
                            typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_6", MsgBoxStyle.Exclamation)
                            Return False
                    End Select

                    ' This finds any manifest line for the consignment where the manifest and line
                    ' statuses differ from the two parameter-configured values.
                    strSQL = "SELECT TOP 1 TMS_Manifest.ID FROM TMS_ManifestLine "
                    strSQL = strSQL & " INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID "
                    strSQL = strSQL & " WHERE ConsignmentID = " & cnnConSignment.ID
                    strSQL = strSQL & " AND TMS_Manifest.StatusID <> " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
                    strSQL = strSQL & " AND TMS_ManifestLine.LineStatusID <> " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 10, ManageParameters.ReturnTypes.NumField1)

                    Dim dtsManifestLines As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifestLines)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        Case TrueFalseErrorType.False
                            ' When such a manifest line exists, the PREVENT_REVERSE_IN_TRANSIT
                            ' client preference either blocks the reversal outright or asks the
                            ' user. Answering No cancels the reversal.
                            If clsClientPreferences.GetClientPrefDefaultID("PREVENT_REVERSE_IN_TRANSIT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                                typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_9", MsgBoxStyle.Exclamation)
                                Return False
                            Else
                                If typConnection.chlHandler.MLMsg_Handler("ReverseCustomerOrder_7", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    Return False
                                End If
                            End If
                    End Select
                End If
            End If


            ' check if the document is in queue
            If clsServerQueue.IsDocumentInQueue(eServerQueueReferenceType.CustomerOrder, typCustomerOrder.ID, typConnection) Then
                ' A customer order still waiting in the server queue cannot be reversed.
                typConnection.chlHandler.MLMsg_Handler("frmCustomerOrder_72", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' For each line whose ordered quantity exceeds its available quantity, this sets
    ''' ShortStockFlag to Yes, for example QtyOrdered 10 against AvailQty 6. If any line is flagged,
    ''' the order header returns to Entered. Returns False on the first failed update, and an
    ''' exception leaves the result from the last completed update.
    ''' </summary>
    Private Shared Function CheckAvailStock(ByVal typCustomerOrder As cls_CustomerOrder, ByVal dtsLines As DataSet, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = True

        Try
            Dim blnHavePartAvail As Boolean
            Dim strSQL As String = ""

            For Each Row As DataRow In dtsLines.Tables(0).Rows
                ' Lines are compared row by row from the dataset built before commitments were
                ' reapplied, not from a fresh read.
                If Row.Item("QtyOrdered") > Row.Item("AvailQty") Then
                    blnHavePartAvail = True
                    blnReturn = typConnection.dbcConnector.ExecTransaction("UPDATE CustomerOrderLine SET ShortStockFlag= " & CStr(YesNoType.Yes) & " WHERE ID = " & Row.Item("ID"))
                    If blnReturn = False Then Exit For
                End If
            Next
            ' The header moves to Entered only after every flag update succeeds.
            If blnReturn And blnHavePartAvail = True Then
                strSQL = "UPDATE CustomerOrder SET OperationalStatusID = " & CStr(clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Entered, typConnection))
                strSQL = strSQL & " WHERE ID = " & CStr(typCustomerOrder.ID)
                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Deletes every WMS_ProductBatch row for this order, matched by document type 14 and the order
    ''' ID. Returns the update result, or False after reporting an exception.
    ''' </summary>
    Private Shared Function RemoveProductBatchEntries(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            'remove all entries from WMS_productbatch
            Dim strSQL As String = ""

            strSQL = "DELETE FROM WMS_ProductBatch WHERE DocumentType = " & CStr(14) & " AND DocumentID = " & CStr(typCustomerOrder.ID)

            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Clears the order's assigned user and refreshes LastUpdated, using ExecSQL rather than
    ''' ExecTransaction. Returns False after reporting any exception.
    ''' </summary>
    Public Shared Function UnAssignOrder(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""

            strSQL = " UPDATE CustomerOrder SET AssignedToID = 0, LastUpdated = GetDate() WHERE ID = " & lCustomerOrderID

            Return typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#End Region

End Class
