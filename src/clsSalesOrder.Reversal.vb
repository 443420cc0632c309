' Reverses a sales order back to the entered status and undoes its stock, reservation, package,
' voucher, commitment and linked purchase order effects. ReverseSalesOrder loads the order and,
' for despatched, delivered or in-transit orders whose destination is linked to a warehouse, the
' purchase order raised from it. It then calls IsOrderValidToReverse, which may call
' CheckStockLevelsInWMSForReversal and sets WMS flags on the same order object. The database
' changes follow, each step running only if every earlier step succeeded. The in-memory order
' keeps its pre-reversal status, so all later branching uses the status the order had before the
' reset.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports Multilingual
Imports AdvancedTextBox
Imports WMS = DBStructure.WMS
Imports DBStructure.ClientSpecificCode
Imports ICS_Enums

Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails

#Region " Sales Order Reversal "

    ''' <summary>
    ''' Returns True only when validation and every database step succeed. When bWithinTxn is False
    ''' this method opens, commits or rolls back its own transaction and shows the final messages.
    ''' When it is True the caller owns the transaction, and failure just returns False for the
    ''' caller to handle. bEditOrder is an output, reset to False on entry.
    ''' </summary>
    Public Shared Function ReverseSalesOrder(ByVal lSalesOrderID As Long, _
                                             ByVal lFinancialStatusID As Long, _
                                             ByRef bEditOrder As Boolean, _
                                             ByVal lBinLocationID As Long, _
                                             ByVal bRemoveAfterDespPackages As Boolean, _
                                             ByVal typConnection As clsConnectionVars, _
                                             Optional bWithinTxn As Boolean = False, _
                                             Optional bFromPalletloadReverse As Boolean = False, _
                                             Optional ByVal lstPackagesToDeconstruct As List(Of cls_SalesOrderPackage) = Nothing) As Boolean

        ' Carries the success of the chain of steps. Each later step checks it, so the first
        ' failure stops all further work.
        Dim bolSuccessful As Boolean

        Try

            Dim strSQL As String
            Dim typPurchaseOrder As New cls_PurchaseOrder
            ' Cleared first so the caller never sees a stale True from an earlier call, even on an
            ' early validation failure.
            bEditOrder = False

            ' Load the Sales Order
            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, True)

            ' typPurchaseOrder stays an empty new instance (ID 0) unless the order has left the
            ' warehouse and its destination is warehouse-linked. The purchase order checks further
            ' down rely on ID > 0 to skip that empty instance.
            Select Case clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", _
                                typSalesOrder.OperationalStatusID)

                Case eSalesOrdPhysicalStatus.Despatched, _
                     eSalesOrdPhysicalStatus.Delivered, eSalesOrdPhysicalStatus.InTransit

                    'Load the purchase order related to the sales order
                    'only if the Purchase order is using warehouses
                    If clsWarehouse.IsSenderReceiverLinkedToWarehouse(typSalesOrder.DestinationID, typConnection) Then
                        ' Looks the purchase order up by its SalesOrderID, so it is found only
                        ' when it was created from this sales order.
                        typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder( _
                            "WHERE SalesOrderID = " & typSalesOrder.ID, typConnection, True)
                    End If

            End Select

            'Check that the order is valid to reverse
            If Not IsOrderValidToReverse(typSalesOrder, lFinancialStatusID, typConnection, typPurchaseOrder) Then Return False

            ' Validation runs before the transaction opens, so a rejected order never starts a
            ' transaction.
            If Not bWithinTxn Then
                If (Not typConnection.dbcConnector.BeginTransaction()) Then Return False
            End If

            'Reverse the sales order

            strSQL = " UPDATE SalesOrder "
            ' The physical status goes back to entered, print flags and assignment are cleared,
            ' and the bulk pick slip link is removed. typSalesOrder in memory still holds the old
            ' status for the branches below.
            strSQL &= " SET OperationalStatusID = " & _
                clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection)
            strSQL &= ", OrderPrinted = " & 0
            strSQL &= ", DespatchDockedPrinted = " & 0
            strSQL &= ", AssignedToID = 0 "
            strSQL &= ", BulkPickSlipID = 0 "
            strSQL &= " WHERE ID = " & lSalesOrderID


            ' Runs inside the open transaction, so a later failure rolls this update back along
            ' with everything else.
            bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Uses the status loaded before the update. Orders that left the warehouse get
            ' cancelling stock transactions into lBinLocationID. Picked orders get their
            ' reservations rolled back and their stock history removed. Any other status only has
            ' its reservations rolled back.
            Select Case clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection)

                Case eSalesOrdPhysicalStatus.InTransit, eSalesOrdPhysicalStatus.Delivered, eSalesOrdPhysicalStatus.Despatched

                    If bolSuccessful Then
                        'Create the batch records to remove the stock from the 
                        bolSuccessful = CreateCancellingTransactions(typSalesOrder, lBinLocationID, typConnection, False)
                    End If

                ' Here the rollback SQL is built with True as its second argument, unlike the
                ' default branch. CreateCancellingTransactions then gets bin 0 and True, which the
                ' earlier comment ties to removing rather than reversing history.
                Case eSalesOrdPhysicalStatus.Picked

                    If bolSuccessful Then
                        'Rollback the reservations
                        strSQL = clsSalesOrderBatchDetail.GetSQL_RollbackReservations(lSalesOrderID, True, typSalesOrder.DispatchBinID, True, typConnection, typSalesOrder._OrigOperationalStatusID)

                        bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

                    End If

                    'If the user is reverting from a status of "picked" rather than desp or delivered
                    'then the stockcardhistory transactions will need to be removed not reversed.
                    If bolSuccessful Then
                        bolSuccessful = CreateCancellingTransactions(typSalesOrder, 0, typConnection, True)
                    End If

                ' For the remaining statuses the rollback SQL is built whatever bolSuccessful is,
                ' but it only runs when the UPDATE succeeded.
                Case Else

                    'Rollback the reservations
                    strSQL = clsSalesOrderBatchDetail.GetSQL_RollbackReservations(lSalesOrderID, False, typSalesOrder.DispatchBinID, True, typConnection, typSalesOrder._OrigOperationalStatusID)

                    If bolSuccessful Then
                        bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
            End Select

            ' This must run before the batch below zeroes QtyShipped. It looks at shipped
            ' quantities from before the reversal. For example, a line with UnitPrice 5,
            ' QtyOrdered 10 and QtyShipped 6 matches and sets bEditOrder.
            If bolSuccessful Then
                strSQL = "SELECT TOP 1 ID FROM SalesOrderLine WHERE QtyShipped < QtyOrdered AND SalesOrderID = " & _
                            lSalesOrderID

                ' Zero-priced lines are ignored, so a short-shipped free line alone never marks
                ' the order as editable.
                strSQL &= " AND UnitPrice <> 0 "

                Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

                ' Only a definite False (rows found) sets the flag. An empty result or a query
                ' error leaves bEditOrder False.
                If typConnection.dbcConnector.DatasetIsEmpty(typDataset) = TrueFalseErrorType.False Then
                    bEditOrder = True
                End If

            End If

            'Reset the package quantity to zero for each related pack.
            If bolSuccessful Then
                ' Package quantities are reset before the optional deconstruction, and both happen
                ' before the batch detail PackageID is cleared below.
                bolSuccessful = clsSalesOrder.UpdateSalesOrderPackages(typSalesOrder, lBinLocationID, bRemoveAfterDespPackages, _
                                                                       bFromPalletloadReverse, typConnection)
            End If

            ' Deconstruction runs only when the caller passed a non-empty list. Each call's return
            ' value is not checked, so bolSuccessful does not change in this loop.
            If bolSuccessful And (lstPackagesToDeconstruct IsNot Nothing AndAlso lstPackagesToDeconstruct.Count > 0) Then
                For Each pack As cls_SalesOrderPackage In lstPackagesToDeconstruct
                    clsPackage.DeconstructPackage(pack.PackageID, typConnection, True)
                Next
            End If

            ' The statements below go to the server as one batch in a single ExecTransaction call.
            ' Their order matters: the batch details are zeroed first, then rows with
            ' SerialBatchID 0 or QtyOrdered 0 are deleted, then the lines are zeroed.
            If bolSuccessful Then

                'Set the quantities to zero
                strSQL = " UPDATE SalesOrderBatchDetail SET QtyShipped = 0, SOHQtyShipped = 0, ProdWHBatchBinID = 0, PackageID = 0 "

                strSQL &= " WHERE SalesOrderID = " & lSalesOrderID & vbNewLine

                'Remove any order lines from SOBD that have a serial / batch of 0 to prevent later data issues / crashes
                'with the Rebuild Rob function.
                strSQL &= " DELETE FROM SalesOrderBatchDetail WHERE (SerialBatchID = 0 OR QtyOrdered = 0) " & _
                            "AND SalesOrderID = " & lSalesOrderID & vbNewLine

                'Set the quantities to zero
                strSQL &= " UPDATE SalesOrderLine SET QtyShipped = 0, SOHQtyShipped = 0, BackOrderQty = 0 WHERE SalesOrderID = " & lSalesOrderID & vbNewLine
                ' Price details are recalculated after the line quantities are zeroed, so the
                ' stored procedure sees the reversed quantities.
                strSQL &= "EXEC dbo.PDA_UpdateSalesOrderPriceDetails " & lSalesOrderID & ", 1" & vbNewLine


                ' The picking flags are cleared last, so the order goes back to entered with no
                ' picked state left on its batch details.
                strSQL &= "UPDATE SalesOrderBatchDetail SET QtyPicked = 0, PickedFlag = 0, ScannedFlag = 0" &
                  " WHERE SalesOrderID = " & lSalesOrderID

                bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

            If bolSuccessful Then
                ' Removes the WMS product batch rows recorded against this sales order for the
                ' given document type.
                strSQL = "DELETE FROM WMS_ProductBatch WHERE DocumentType = " & 19 & _
                        " AND DocumentID = " & lSalesOrderID
                bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'Get the Voucher Reversal transaction SQL
            If bolSuccessful Then
                ' Voucher transactions are deactivated with the cancelled type before the vouchers
                ' themselves are deactivated. The second step runs only if the first succeeded.
                strSQL = clsVoucherTxn.GetSQL_DeactivateVoucher_BySalesOrder(typSalesOrder.ID, eVoucherTxnType.Cancelled, typConnection)
                bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)

                'Get the vouchers deactivation SQL
                If bolSuccessful Then
                    strSQL = clsVouchers.GetSQL_DeactivateVoucher_BySalesOrder(typSalesOrder.ID, typConnection)
                    bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If

            'Deal with change of committments if order was despatched
            If typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Despatched, typConnection) Then
                ' The test above uses the status loaded before the reset, so only orders that were
                ' despatched re-apply commitments. Delivered and in-transit orders skip this step.
                If bolSuccessful Then
                    'Re-apply committments as the order is no longer committed
                    bolSuccessful = ReApplyCommittments(typSalesOrder, False, typConnection)
                End If
            End If

            'revert the purchase order if its status is "invoiced"
            If Not typPurchaseOrder Is Nothing _
             AndAlso typPurchaseOrder.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 2) Then
                If bolSuccessful Then
                    ' Reverting runs before the cancel check below. A purchase order with status
                    ' value 2 is reverted first and then cancelled in the same transaction.
                    bolSuccessful = clsPurchaseOrder.RevertPurchaseOrder(typPurchaseOrder.ID, typConnection, True)
                End If
            End If

            'cancel the purchase order if its status is not "cancelled"
            If Not typPurchaseOrder Is Nothing AndAlso typPurchaseOrder.ID > 0 _
             AndAlso Not typPurchaseOrder.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 3) Then
                If bolSuccessful Then
                    ' The ID > 0 test skips the empty instance created when no linked purchase
                    ' order was loaded. A purchase order already at status value 3 is left alone.
                    bolSuccessful = clsPurchaseOrder.CancelPurchaseOrder(typPurchaseOrder.ID, typConnection, True)
                End If
            End If


            'Flag the SO to indicate that it needs to redistribute costs
            If bolSuccessful And clsClientPreferences.GetClientPrefDefaultID("STORE_STOCK_VALUE_IN_GL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' Only when the STORE_STOCK_VALUE_IN_GL preference is Yes does the order get
                ' flagged for the two distribution types 1 and 2.
                strSQL = clsStockDistribution.GetSQL_UpdateNeedsDistributionFlag(New List(Of Long) From {1L, 2L}, typSalesOrder.ID, YesNoType.Yes, typConnection)

                bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Only the owner of the transaction commits it. A commit failure turns bolSuccessful
            ' False and leads to the rollback below.
            If Not bWithinTxn Then
                'Commit Transaction
                If bolSuccessful Then bolSuccessful = typConnection.dbcConnector.CommitTransaction()

                ' The error handler runs only when the connector recorded an exception. A plain
                ' False result rolls back without a message.
                If Not bolSuccessful Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                typConnection.dbcConnector.GetErrorException, vbCritical)
                    End If
                End If
                ' The editable-order message appears only after a successful commit, and never
                ' when a caller owns the transaction.
                If bolSuccessful AndAlso bEditOrder Then
                    ' The order is entered but uninvoiced and can be edited.
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_7", vbExclamation)
                End If
            End If

        Catch Exc As Exception
            ' Any exception returns False. Outside a caller's transaction it also rolls back.
            bolSuccessful = False
            ' The rollback is left to the caller when it owns the transaction. The error is
            ' reported in both cases.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, vbCritical)
        End Try

        Return bolSuccessful

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Checks that the order is valid to reverse 
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <returns>boolean value</returns>
    ''' -----------------------------------------------------------------------------
    Private Shared Function IsOrderValidToReverse(ByVal typSalesOrder As cls_SalesOrder, ByVal lStatusID As Long, _
                                              ByVal typConnection As clsConnectionVars, _
                                              ByVal typRelatedPurchaseOrder As cls_PurchaseOrder) As Boolean
        ' Checks run in a fixed order, and the first failure shows its own message and returns
        ' False. An exception is reported, and the function then ends without a Return, which
        ' gives the default False.
        Try

            'Check that order is not already reversed
            Dim strMsg As String = ""
            Dim enuStat As eSalesOrdPhysicalStatus
            Dim strSQL As String = ""
            Dim dsDataset As DataSet
            ' A record lock held by another session blocks the reversal. strMsg, filled by
            ' CheckLock, goes into the message.
            If clsRecordLock.CheckLock(eRecordLockType.SalesOrder, typSalesOrder.ID, False, typConnection, strMsg) Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", vbExclamation, strMsg)
                Return False
            End If

            'Check that the salesORder is not already been derversed
            enuStat = clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection)
            ' Entered, on-order and cancelled orders have nothing to reverse, so the order is
            ' rejected with its number and back order number.
            Select Case enuStat
                Case eSalesOrdPhysicalStatus.Entered, eSalesOrdPhysicalStatus.OnOrder, _
                        eSalesOrdPhysicalStatus.Cancelled

                    typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_1", vbExclamation, _
                                                    typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)

                    Return False

            End Select

            'check that the order is still in the original status
            If typSalesOrder.FinancialStatusID <> lStatusID Then
                ' lStatusID is the financial status the caller expects. If the order's stored
                ' status differs, it changed after the caller read it, and the reversal is
                ' refused.
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_2", vbExclamation, _
                                                typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False
            End If

            'check that the status is not uninvoiced
            If typSalesOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_FINANCIAL_STATUS", 5) Then
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_4", vbExclamation, _
                                typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False

            End If

            'check that there is no later back order to the same order
            strSQL = "SELECT TOP 1 ID FROM SalesOrder WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typSalesOrder.OrderNo)
            ' Compares back order numbers as integers. For order 1234 back order 2, a
            ' non-cancelled 1234 with back order 3 blocks the reversal. Val gives 0 for a
            ' non-numeric BackOrderNo, so every numbered later back order then counts.
            strSQL &= " AND CAST(BackOrderNo AS Int) > " & Val(typSalesOrder.BackOrderNo)
            strSQL &= " AND OperationalStatusID <> " & clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Cancelled, typConnection)
            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty is three-valued here. False means a later back order exists, Error
            ' means the query failed, and True falls through to the next check.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_3", vbExclamation, _
                    typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                    Return False

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
            End Select

            'Check that there is no stock in stocktake in the warehouse
            'We always need to check, not only if pod can be created as there may
            'be already a stock line
            PopulateWarehouse(typSalesOrder, typConnection)

            ' PopulateWarehouse is called first so that _WarehouseInStocktake is filled in before
            ' it is read.
            If typSalesOrder._WarehouseInStocktake Then
                typConnection.chlHandler.MLMsg_Handler("ReverseSalesOrder_5", vbExclamation, _
                               typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo)
                Return False
            End If

            'we need to create stock in WMS too
            Dim bAllowNegativeStock As Boolean = False

            'clientside check - but ignore if not using WMS.
            Select Case clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", _
                                        typSalesOrder.OperationalStatusID)

                Case eSalesOrdPhysicalStatus.Despatched, _
                    eSalesOrdPhysicalStatus.Delivered, eSalesOrdPhysicalStatus.InTransit

                    ' WMS stock is considered only when the preference links products to WMS and
                    ' the order's destination area equals the WMS_WAREHOUSE_AREA preference.
                    If clsClientPreferences.GetClientPrefDefaultID("LINK_IMS_PRODUCTS_TO_WMS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                        Dim lngWarehouseAreaID As Long

                        Dim lngPrincipalID As Long
                        lngWarehouseAreaID = clsClientPreferences.GetClientPrefDefaultID("WMS_WAREHOUSE_AREA", typConnection)
                        lngPrincipalID = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typSalesOrder.CustomerID, True).ID

                        ' The principal lookup returns an object whose ID is 0 or less when the
                        ' customer has no principal, and then the flags stay unset. The flags are
                        ' set on typSalesOrder, the same object ReverseSalesOrder later passes to
                        ' CreateCancellingTransactions.
                        If typSalesOrder.DestinationAreaID = lngWarehouseAreaID And lngPrincipalID > 0 Then
                            typSalesOrder._CreateStockInWMS = True
                            typSalesOrder._WMSPrincipalID = lngPrincipalID
                        End If
                    End If
            End Select

            ' The WMS stock level check runs only for orders flagged above.
            If typSalesOrder._CreateStockInWMS Then
                If Not CheckStockLevelsInWMSForReversal(typSalesOrder, typConnection) Then
                    Return False
                End If
            End If

            ' Applies only to a real linked purchase order whose status maps to enum value 2. It
            ' checks the stock effect and the auto-receive preference.
            If Not typRelatedPurchaseOrder Is Nothing _
                AndAlso typRelatedPurchaseOrder.ID > 0 _
                AndAlso clsParamVar.GetEnum(typConnection, "PURCHASE_ORDER_STATUS", typRelatedPurchaseOrder.StatusID) = 2 _
                Then

                Dim strStockAvailable As String = ""
                Dim strWarehouseCode As String = ""

                ' Read only inside this block. It decides between asking the user and refusing
                ' outright.
                bAllowNegativeStock = (clsClientPreferences.GetClientPrefDefaultID("ALLOW_NEGATIVE", typConnection) = clsYesNoVar.Yes(typConnection))

                ' strStockAvailable is filled by the call. An empty text is treated as no
                ' negative-stock problem even when the call returns True.
                If clsPurchaseOrder.WouldReversalMakeStockNegative(typRelatedPurchaseOrder.ID, strStockAvailable, typConnection) AndAlso strStockAvailable <> "" Then

                    clsCommonFunctions.GetDetail(typRelatedPurchaseOrder.WarehouseID, strWarehouseCode, "", eSearchField.ID, "WMS_Warehouse", "Code", "Description", False, "", typConnection.chlHandler)

                    ' With negative stock allowed the user may go on by answering Yes. Without it
                    ' the reversal is refused and the warehouse code and available stock are
                    ' shown.
                    If bAllowNegativeStock Then
                        If typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_25", vbYesNo + vbQuestion, _
                            typRelatedPurchaseOrder.OrderNo & "-" & typRelatedPurchaseOrder.BackOrderNo, strWarehouseCode, _
                            strStockAvailable) = vbNo Then
                            Return False
                        End If
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_27", vbExclamation, _
                                   typRelatedPurchaseOrder.OrderNo & "-" & typRelatedPurchaseOrder.BackOrderNo, strWarehouseCode, _
                                   strStockAvailable)
                        Return False
                    End If
                End If

                ' Even when stock is fine, reversing a purchase order with this status requires
                ' AUTO_RECEIVE_REPLENISH_PURCH_ORDER to be Yes.
                If clsClientPreferences.GetClientPrefDefaultID("AUTO_RECEIVE_REPLENISH_PURCH_ORDER", typConnection) <> clsYesNoVar.Yes(typConnection) Then
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_26", vbExclamation, _
                            typRelatedPurchaseOrder.OrderNo & "-" & typRelatedPurchaseOrder.BackOrderNo)
                    Return False

                End If

            End If

            ' Reached only when every check passed.
            Return True

        Catch ex As Exception
            ' No Return follows, so the function returns False after the error is reported.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                            ex, vbCritical)

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Checks the stock level in WMS for the sales order
    ''' </summary>
    ''' <param name="typSalesOrder">the sales orde to be checked</param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    Private Shared Function CheckStockLevelsInWMSForReversal(ByVal typSalesOrder As cls_SalesOrder, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        ' Lists every batch detail of the order whose matching WMS stock is below SOHQtyShipped.
        ' It shows them all in one message and returns False. It returns True when there are none,
        ' and False on a query error or exception.
        Try
            Dim strSQL As String = ""
            Dim typDataset As DataSet
            Dim strErrors As String = ""


            ' The output columns feed the message placeholders below. ProductCode, SerialBatch,
            ' dates and BinCode are text, and SOHQtyShipped and SOHQty are selected alongside
            ' them.
            strSQL &= "SELECT Product.Code AS ProductCode " & vbNewLine
            strSQL &= ", P_Grade.Code AS GradeCode " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.SerialBatch " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.UseByDate " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.MfgDate " & vbNewLine
            strSQL &= ", SalesOrderBatchDetail.SOHQtyShipped " & vbNewLine
            strSQL &= ", WMSStock.SOHQty " & vbNewLine
            strSQL &= ", WMS_BinLocation.Code AS BinCode" & vbNewLine
            strSQL &= "FROM  " & vbNewLine
            strSQL &= vbTab & "SalesOrder " & vbNewLine
            strSQL &= "INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = SalesOrder.ID " & vbNewLine
            strSQL &= "INNER JOIN SalesOrderBatchDetail ON SalesOrderBatchDetail.SalesOrderLineID = SalesOrderLine.ID " & vbNewLine
            strSQL &= "INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID " & vbNewLine
            ' This inner join keeps only rows whose customer has a WMS principal.
            strSQL &= "INNER JOIN WMS_Principal ON WMS_Principal.CustomerID = SalesOrder.CustomerID " & vbNewLine
            strSQL &= "LEFT JOIN Param AS P_Grade ON P_Grade.ID = SalesOrderBatchDetail.GradeID " & vbNewLine
            strSQL &= "LEFT JOIN WMS_ProdWH AS WMSProductWarehouse ON WMSProductWarehouse.ProductID = Product.WMSProductID AND WMSProductWarehouse.WarehouseID = SalesOrder.WarehouseID " & vbNewLine
            strSQL &= vbTab & "AND WMSProductWarehouse.PrincipalID = WMS_Principal.ID " & vbNewLine
            strSQL &= "LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMSProductWarehouse.BinLocationID " & vbNewLine
            ' Stock is matched in the product's bin for this warehouse and principal, with the
            ' same product, grade, serial/batch and dates.
            strSQL &= "LEFT JOIN WMS_ProdWHBatchBin AS WMSStock ON WMSStock.PrincipalID = WMS_Principal.ID " & vbNewLine
            strSQL &= "AND WMSStock.ProductID = Product.WMSProductID " & vbNewLine
            strSQL &= "AND WMSStock.WarehouseID = SalesOrder.WarehouseID " & vbNewLine
            strSQL &= "AND WMSStock.BinLocationID = WMSProductWarehouse.BinLocationID " & vbNewLine
            ' NULL and empty serial/batch are treated as equal, so untracked stock still matches.
            strSQL &= "AND ISNULL(WMSStock.Serial_Batch, '') = ISNULL(SalesOrderBatchDetail.SerialBatch, '') " & vbNewLine
            ' Missing dates are replaced by the same fixed value on both sides, so two NULL dates
            ' compare equal and a NULL never matches a real date.
            strSQL &= "AND ISNULL(WMSStock.MfgDate, '1900-01-01') = ISNULL(SalesOrderBatchDetail.MfgDate, '1900-01-01') " & vbNewLine
            strSQL &= "AND ISNULL(WMSStock.UseByDate, '1900-01-01') = ISNULL(SalesOrderBatchDetail.UseByDate, '1900-01-01') " & vbNewLine
            strSQL &= "AND WMSStock.GradeID = SalesOrderBatchDetail.GradeID " & vbNewLine

            ' A missing stock row counts as 0. For example, shipped 12 against SOHQty 8 is listed,
            ' and shipped 5 with no stock row is listed too.
            strSQL &= "WHERE ISNULL(WMSStock.SOHQty, 0) < SalesOrderBatchDetail.SOHQtyShipped " & vbNewLine

            strSQL &= "AND SalesOrder.ID  = " & typSalesOrder.ID


            typDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' False means shortages were found. Error reports the connector exception. True (no
            ' rows) falls through to return True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataset)
                Case TrueFalseErrorType.False
                    Dim strLine As String


                    ' Builds one message line per short row, separated by new lines.
                    For Each drwResultRecord As DataRow In typDataset.Tables(0).Rows
                        If strErrors <> "" Then
                            strErrors &= vbNewLine
                        End If

                        ' The template is chosen by traceability. Rows with a manufacture date use
                        ' the template with both dates, rows with a serial/batch use the serial
                        ' template, and all others use the template without traceability.
                        If Not IsDBNull(drwResultRecord("MfgDate")) Then
                            strLine = typConnection.chlHandler.GetMLMessage("clsSalesOrder_WithMfgAndUseByDate")
                        Else
                            If drwResultRecord("SerialBatch").ToString <> "" Then
                                strLine = typConnection.chlHandler.GetMLMessage("clsSalesOrder_WithSerialBatch")

                            Else
                                strLine = typConnection.chlHandler.GetMLMessage("clsSalesOrder_NoTraceability")

                            End If

                        End If

                        ' Each Replace starts at position 1 with count -1, so every occurrence is
                        ' replaced, ignoring case.
                        strLine = Replace(strLine, "%ProductCode%", drwResultRecord("ProductCode").ToString, 1, -1, CompareMethod.Text)

                        strLine = Replace(strLine, "%SerialBatch%", drwResultRecord("SerialBatch").ToString, 1, -1, CompareMethod.Text)
                        If Not IsDBNull(drwResultRecord("MfgDate")) Then
                            ' Dates are shown as day without a leading zero, two-digit month and
                            ' four-digit year. A NULL date replaces its placeholder with an empty
                            ' string.
                            strLine = Replace(strLine, "%MfgDate%", CDate(drwResultRecord("MfgDate")).ToString("d/MM/yyyy"), 1, -1, CompareMethod.Text)
                        Else
                            strLine = Replace(strLine, "%MfgDate%", "", 1, -1, CompareMethod.Text)
                        End If
                        If Not IsDBNull(drwResultRecord("UseByDate")) Then
                            strLine = Replace(strLine, "%UseByDate%", CDate(drwResultRecord("UseByDate")).ToString("d/MM/yyyy"), 1, -1, CompareMethod.Text)
                        Else
                            strLine = Replace(strLine, "%UseByDate%", "", 1, -1, CompareMethod.Text)
                        End If

                        strLine = Replace(strLine, "%BinCode%", drwResultRecord("BinCode").ToString, 1, -1, CompareMethod.Text)

                        strErrors &= strLine

                    Next

                    ' Credit notes and normal orders use different message keys, and both get the
                    ' same list of shortages.
                    If typSalesOrder.IsCreditNote = YesNoType.Yes Then
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_24", vbExclamation, strErrors)
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_23", vbExclamation, strErrors)

                    End If
                    Return False
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
            End Select


            ' No shortages were found, so the reversal may go ahead.
            Return True

        Catch Exc As Exception
            ' Any exception is reported and counts as a failed check.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, vbCritical)
            Return False
        End Try

    End Function

#End Region

End Class
