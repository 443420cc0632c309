' Shared routines for consignment rows in TMS_Consignment. UpdateConsigmmentStatus maps the
' requested statuses to parameter IDs and builds one UPDATE, shaped by client preferences. It runs
' that UPDATE in a transaction, which it opens itself unless bWithinTxn says the caller holds one.
' It then copies the statuses to consolidated child consignments. For cancelled, delivered or POD
' statuses it also updates whichever linked record the row points to: a customer order, an
' imported despatch, a return request or a stock order. Failures are reported through the
' connection's handler and turned into a False result.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters


Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

#Region "Method: UpdateConsigmmentInterfaced "
    ''' <summary>
    ''' The method updates the consignment records to indicate whether the data has been interfaced or not.
    ''' </summary>
    ''' <returns> True if the update is successful, else False </returns>
    Public Shared Function UpdateConsigmmentInterfaced(ByVal typConnection As clsConnectionVars, _
                                                     ByVal lConsignmentID As Long, _
                                                     ByVal bInterfaced As Boolean) As Boolean
        ' Starts as True but is replaced by the ExecSQL result, so the outcome depends only on
        ' that call or on an exception.
        Dim blnReturn As Boolean = True

        Try
            Dim strStatements As String = ""
            'Set the statement for updating the table.
            strStatements = "UPDATE TMS_Consignment SET LoadInterfaced = " & If(bInterfaced, "1", "0") & ", LoadInterfacedDate = getdate() "

            ' The WHERE clause targets a single row by ID, and LoadInterfacedDate is stamped with
            ' the server's current time whether the flag is being set to 1 or cleared to 0.
            strStatements &= " WHERE ID = " & lConsignmentID
            ' Runs as a plain statement, not through ExecTransaction, so it does not take part in
            ' any transaction opened by UpdateConsigmmentStatus.
            blnReturn = typConnection.dbcConnector.ExecSQL(strStatements)
        Catch ex As Exception
            ' Any exception is reported through the shared handler and the caller simply receives
            ' False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            blnReturn = False
        End Try

        Return blnReturn

    End Function

    Public Shared Function UpdateConsigmmentStatus(ByVal lConsignmentID As Long, ByVal eOperStatus As eConsignOperStatus, ByVal typConnection As clsConnectionVars, _
    Optional ByVal eFinStatus As eConsignFinStatus = 99, _
    Optional ByVal bWithinTxn As Boolean = False, _
    Optional ByVal bPODFromPDA As Boolean = False, _
    Optional ByVal dtePDADateSigned As Date = Nothing) As Boolean     '  v3.0.52 / 1011

        'sets the status of a consignment either when it is despatched or POD 'received'
        Dim lFinID As Long
        ' Assigned only when the linked customer order row is read; if that query returns nothing,
        ' the advice check further down sees this variable's default value.
        Dim eInterface As YesNoType
        ' Tracks whether this call opened the transaction, so the Catch block rolls back only a
        ' transaction it owns and never one belonging to a caller that passed bWithinTxn.
        Dim bTxnStarted As Boolean = False

        Try

            Dim strSQL As String = ""
            Dim blnReturn As Boolean
            Dim lOperID As Long
            Dim rsTemp As DataSet
            Dim lCustomerOrderID As Long
            Dim strOrderNo As String = ""
            Dim bOnlyUpdateActualPOD As Boolean = False

            ' When this preference is Yes, actual delivery dates are written for Delivered or POD
            ' only if the call also says the POD came from a PDA.
            If clsClientPreferences.GetClientPrefDefaultID("ONLY_UPDATE_ACTUAL_ON_POD", typConnection) = clsYesNoVar.Yes(typConnection) Then
                bOnlyUpdateActualPOD = True
            End If

            ' Translates the enum value into the status parameter's ID; a result of zero or less
            ' means no mapping exists, and the method returns False before any SQL or transaction
            ' is started.
            lOperID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CType(eOperStatus, Int32), ReturnTypes.NumField1, False)
            ' The default of 99 means no financial status was supplied; lFinID then stays 0 and
            ' FinancialStatusID is left unchanged both here and in the child-consignment update.
            If eFinStatus < 99 Then
                lFinID = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", CType(eFinStatus, Int32), ReturnTypes.NumField1, False)
            End If
            If lOperID <= 0 Then
                Return False
            Else
                strSQL = "UPDATE TMS_Consignment SET PhysicalStatusID = " & lOperID
                If lFinID > 0 Then
                    strSQL &= ", FinancialStatusID = " & lFinID
                End If
                ' NOTE: When bOnlyUpdateActualPOD (POD not received but delivered to be signed by
                '   the customer on the first page) then may not have the date time information,
                '   so no need to set them
                If ((eOperStatus = eConsignOperStatus.Delivered) Or (eOperStatus = eConsignOperStatus.POD)) And (Not bOnlyUpdateActualPOD Or bPODFromPDA) Then '    v3.0.52 / 1011
                    ' This block runs for Delivered or POD unless ONLY_UPDATE_ACTUAL_ON_POD is on
                    ' and the call is not from a PDA. An omitted dtePDADateSigned is
                    ' Date.MinValue, whose Year is 1, so Year > 1 means a real signing time was
                    ' passed; it then fills both date and time columns. Otherwise ISNULL keeps any
                    ' existing actual values, so repeated calls do not move the first recorded
                    ' delivery time.
                    If dtePDADateSigned.Year > 1 AndAlso clsClientPreferences.GetClientPrefDefaultID("USE_PDA_DATE_FOR_ACTUAL_DELIVERED", typConnection) = clsYesNoVar.Yes(typConnection) Then
                        strSQL &= ", ActualDeliveryDate = " & typConnection.dbcConnector.Date2SQL(dtePDADateSigned)
                        strSQL &= ", ActualDeliveryTime = " & typConnection.dbcConnector.Date2SQL(dtePDADateSigned)
                    Else
                        strSQL &= ", ActualDeliveryDate = ISNULL(ActualDeliveryDate, GetDate()) "
                        strSQL &= ", ActualDeliveryTime = ISNULL(ActualDeliveryTime, GetDate()) "
                    End If
                    If clsClientPreferences.GetClientPrefDefaultID("USE_ACTUAL_PICKUP_DELIVERY_DATES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                        ' Right-hand column references in a SQL Server UPDATE read the row as it
                        ' was before the statement. DeliveryDate therefore takes the previously
                        ' stored ActualDeliveryTime, or the current time when that was null, not
                        ' the value assigned earlier in this same SET list.
                        strSQL &= ", DeliveryDate = ISNULL(ActualDeliveryTime, GetDate()) "
                    End If
                End If
                If eOperStatus = eConsignOperStatus.Confirmed Then
                    ' Confirmation records the first pickup time only; a pickup date already
                    ' stored is kept by ISNULL.
                    strSQL &= ", ActualPickupDate = ISNULL(ActualPickupDate, GetDate()) "
                    If clsClientPreferences.GetClientPrefDefaultID("USE_ACTUAL_PICKUP_DELIVERY_DATES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                        ' As with DeliveryDate, this reads ActualPickupDate as it was before the
                        ' update, so on the first confirmation it receives GetDate().
                        strSQL &= ", PickupDate = ISNULL(ActualPickupDate, GetDate()) "
                    End If
                End If
                ' Cancellation always stamps the last-updated time and user; other statuses do so
                ' only when ALWAYS_SET_LAST_UPDATED is Yes.
                If eOperStatus = eConsignOperStatus.Cancelled Or clsClientPreferences.GetClientPrefDefaultID("ALWAYS_SET_LAST_UPDATED", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    strSQL &= ", LastUpdated = GetDate() "
                    strSQL &= ", LastUserID = " & typConnection.chlHandler.UserID
                End If

                strSQL &= " WHERE ID = " & lConsignmentID
                ' For Cancelled and AccountingOnly, the DELETE statements are appended after the
                ' WHERE clause, so they run in the same batch and transaction as the status
                ' change. They remove the consignment from planning and from any manifest lines.
                If (eOperStatus = eConsignOperStatus.Cancelled) Or (eOperStatus = eConsignOperStatus.AccountingOnly) Then  'v3.0.90 / 1048 Delete any planned consignment when manifested
                    strSQL &= " DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID & vbNewLine
                    strSQL &= " DELETE FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID
                End If
            End If

            'Do the operational status update.
            If Not bWithinTxn Then
                ' Opens this call's own transaction; if that fails, the error is reported and
                ' False is returned before any statement runs.
                If Not typConnection.dbcConnector.BeginTransaction Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                bTxnStarted = True
            End If
            ' The status UPDATE, plus any appended deletes, executes here; its result gates the
            ' child update and the linked-record processing below.
            blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' ' v3.0.27 / 1304
            If eOperStatus = eConsignOperStatus.Confirmed Then
                ' Runs after the status update whatever its result. The consignment is reloaded
                ' and a created-SMS log entry is added unless AutoDelivery is set; the log call's
                ' result is not checked, so it cannot change the return value.
                Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, True)
                If typConsignment.AutoDelivery = 0 Then  'never for auto-delivery
                    clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, typConsignment.ID, 1, bWithinTxn)
                End If
            End If

            If blnReturn = True Then
                'Update Parent Consignment as well when a child is updated
                strSQL = " DECLARE @IsParent AS BIGINT " & vbNewLine

                ' The lookup and the conditional update run as one T-SQL batch on the server; if
                ' the row is missing, @IsParent is NULL and ISNULL treats it as 0, so nothing is
                ' updated.
                strSQL &= " SELECT @IsParent = IsConsolidatedParent FROM [TMS_Consignment] WHERE ID = " & lConsignmentID.ToString & vbNewLine


                strSQL &= " IF ISNULL(@IsParent,0)=1 " & vbNewLine

                strSQL &= " BEGIN " & vbNewLine
                strSQL &= "     UPDATE [TMS_Consignment] " & vbNewLine
                ' Only rows whose ConsolidatedParentID equals this consignment are changed, which
                ' means a parent passes its physical status, and its financial status when one was
                ' resolved, to its children.
                strSQL &= "     SET PhysicalStatusID = " & lOperID & vbNewLine

                If lFinID > 0 Then
                    strSQL &= "      , FinancialStatusID = " & lFinID & vbNewLine
                End If
                strSQL &= "     FROM [TMS_Consignment] " & vbNewLine
                strSQL &= "     WHERE [ConsolidatedParentID] = " & lConsignmentID.ToString & vbNewLine
                strSQL &= " END "
                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'Consignments are created as not interfaced apart from consolidated child ones.
            ' Verify if we need to interface this consignment.
            If blnReturn = True And _
               (eOperStatus = eConsignOperStatus.Cancelled Or _
                eOperStatus = eConsignOperStatus.Delivered Or _
                eOperStatus = eConsignOperStatus.POD) Then
                ' The four link columns are tested in a fixed order: customer order, then
                ' ConsignImported, then return request, then stock order. Only the first that
                ' applies is processed.
                strSQL = "SELECT CustomerOrderID, ConsignImported, ReturnRequestID, StockOrderID FROM TMS_Consignment " & _
                         "WHERE ID =" & lConsignmentID

                rsTemp = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(rsTemp)
                    ' An Error result is reported and turns the outcome False; an empty result has
                    ' no Case, so no linked record is touched and blnReturn stays True.
                    Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : blnReturn = False
                    Case TrueFalseErrorType.False

                        'Is this consignment created for a customer order?
                        lCustomerOrderID = rsTemp.Tables(0).Rows(0).Item("CustomerOrderID")
                        If lCustomerOrderID > 0 Then
                            ' v3.0.90 / 1049
                            If eOperStatus = eConsignOperStatus.Cancelled Then
                                ' Cancelling passes Despatched and other statuses pass Delivered,
                                ' both with InTransit, to the shared SQL builder for the order's
                                ' operational status.
                                strSQL = clsCustomerOrder.GetSQL_Update_CustomerOrderOperStatus(lCustomerOrderID, eCustOrdPhysicalStatus.Despatched, eCustOrdPhysicalStatus.InTransit, typConnection)
                            Else
                                ' Update the customer order after pod
                                strSQL = clsCustomerOrder.GetSQL_Update_CustomerOrderOperStatus(lCustomerOrderID, eCustOrdPhysicalStatus.Delivered, eCustOrdPhysicalStatus.InTransit, typConnection) & vbNewLine

                                ' This second statement marks as Delivered every customer order
                                ' reached through this consignment's item lines, which can include
                                ' orders other than lCustomerOrderID.
                                strSQL &= " UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Delivered, ReturnTypes.NumField1, False) & vbNewLine
                                strSQL &= " FROM TMS_ConsignmentLine " & vbNewLine
                                strSQL &= " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID " & vbNewLine
                                strSQL &= " INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID " & vbNewLine
                                strSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbNewLine
                                strSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

                            End If
                            ' Reached only when earlier steps succeeded, so overwriting blnReturn
                            ' here cannot hide an earlier failure.
                            blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                            'Has this come from a load interface to Stock Master where a sales order is not required?
                            strSQL = "SELECT OrderImported, OrderNo + '-' + BackOrderNo AS OrderNo FROM CustomerOrder WHERE ID = " & lCustomerOrderID
                            ' The order number read here is used only in the audit text;
                            ' OrderImported decides whether a stock transaction advice is raised.
                            rsTemp = typConnection.dbcConnector.GetDataSet(strSQL)
                            Select Case typConnection.dbcConnector.DatasetIsEmpty(rsTemp)
                                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : blnReturn = False
                                Case TrueFalseErrorType.False
                                    eInterface = CType(rsTemp.Tables(0).Rows(0).Item("OrderImported"), YesNoType)
                                    strOrderNo = rsTemp.Tables(0).Rows(0).Item("OrderNo").ToString
                            End Select

                            ' Delivered and POD are audited as a delivery of the order;
                            ' cancellations are not audited here.
                            If eOperStatus <> eConsignOperStatus.Cancelled Then
                                ' 1334
                                clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Delivered, CStr(lCustomerOrderID), "Order No: " & strOrderNo, typConnection, True)
                            End If

                            ' An advice is added only while everything so far has succeeded; the
                            ' second argument is False for a cancellation and True for Delivered
                            ' or POD.
                            If eInterface <> YesNoType.No Then
                                If eOperStatus = eConsignOperStatus.Cancelled Then
                                    If blnReturn Then
                                        blnReturn = clsGMStockTransactionAdvice.AddCustomerOrderAdvice(lCustomerOrderID, False, typConnection)
                                    End If
                                Else
                                    'If the OrderImported field is set then need to create an advice after POD'd for a normal order.
                                    If blnReturn Then
                                        blnReturn = clsGMStockTransactionAdvice.AddCustomerOrderAdvice(lCustomerOrderID, True, typConnection)
                                    End If
                                End If
                            End If

                            ' This runs only when the Sales module is installed. Clearing
                            ' ConsignmentID frees the sales order lines, and the order's
                            ' ConsignmentReference is then rebuilt by the database function.
                            ' AndAlso skips the statement if an earlier step already failed.
                            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Sales, typConnection, False) And eOperStatus = eConsignOperStatus.Cancelled Then
                                'on cancelling the load, need to remove the consignment id from SalesOrderLine so it can be manifested again
                                strSQL = "UPDATE SalesOrderLine SET ConsignmentID = 0 WHERE SalesOrderID = " & lCustomerOrderID & " AND ConsignmentID = " & lConsignmentID
                                'update the consignment reference on the sales order 
                                strSQL &= " UPDATE SalesOrder "
                                strSQL &= " SET ConsignmentReference = dbo.ConcatSalesOrderCons(" & lCustomerOrderID & ")"
                                strSQL &= " WHERE ID = " & lCustomerOrderID & vbNewLine
                                blnReturn = blnReturn AndAlso typConnection.dbcConnector.ExecTransaction(strSQL)
                            End If

                        ElseIf rsTemp.Tables(0).Rows(0).Item("ConsignImported") = YesNoType.Yes Then
                            'If this is a despatch advice order then need to do the following updates.
                            If eOperStatus = eConsignOperStatus.Cancelled Then
                                ' For an imported despatch, the pickup advice is raised with False
                                ' on cancellation and True otherwise.
                                blnReturn = clsGMStockTransactionAdvice.AddPickupAdvice(lConsignmentID, False, typConnection)
                            Else
                                blnReturn = clsGMStockTransactionAdvice.AddPickupAdvice(lConsignmentID, True, typConnection)
                            End If

                        ElseIf Val(rsTemp.Tables(0).Rows(0).Item("ReturnRequestID").ToString) > 0 Then
                            'if a return has created a consignment then need to update the pickup. 
                            If eOperStatus = eConsignOperStatus.Cancelled Or eOperStatus = eConsignOperStatus.Delivered Then
                                ' POD falls outside this check, so a return's pickup request
                                ' changes only on cancellation, back to NoneSet, or on delivery,
                                ' to InCustomerStore.
                                Select Case eOperStatus
                                    Case eConsignOperStatus.Cancelled
                                        strSQL = "UPDATE TMS_CNPickupRequest SET PhysicalStatusID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CType(eConsignOperStatus.NoneSet, Int32), ReturnTypes.NumField1, False)
                                    Case eConsignOperStatus.Delivered
                                        strSQL = "UPDATE TMS_CNPickupRequest SET PhysicalStatusID = " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CType(eConsignOperStatus.InCustomerStore, Int32), ReturnTypes.NumField1, False)
                                End Select
                                strSQL &= " WHERE ID = " & Val(rsTemp.Tables(0).Rows(0).Item("ReturnRequestID").ToString)
                                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                            End If
                        ElseIf Val(rsTemp.Tables(0).Rows(0).Item("StockOrderID").ToString) > 0 Then 	'v3.0.73 / 1006 
                            'if a stock order has created a consignment then need to update the stock order. 
                            If eOperStatus = eConsignOperStatus.Cancelled Then
                                ' Only cancellation unlinks the stock order; Delivered and POD
                                ' leave it unchanged.
                                strSQL = " UPDATE StockOrder SET ConsignmentID = 0 WHERE ID = " & rsTemp.Tables(0).Rows(0).Item("StockOrderID")
                                blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                            End If
                        End If
                End Select

            End If

            ' Only a transaction owned by this call is finished here. A failed commit is rolled
            ' back and reported like any earlier failure. With bWithinTxn the caller must commit
            ' or roll back, using the returned value.
            If Not bWithinTxn Then
                If blnReturn Then
                    blnReturn = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not blnReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
                bTxnStarted = False
            End If

            Return blnReturn

        Catch e As Exception
            ' Rolls back only when this call opened the transaction and had not yet finished it.
            If bTxnStarted Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Populates list of consignments
    ''' </summary>
    Public Shared Function Populate_TMS_Consignments(dstDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_Consignment)
        Try
            ' An Error result is reported. An empty dataset falls through to the final Return as
            ' well, so callers receive Nothing rather than an empty list in both cases.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim theList As New List(Of cls_TMS_Consignment)
                    For Each dtrRow As DataRow In dstDataset.Tables(0).Rows
                        Dim theItem As New cls_TMS_Consignment
                        ' Each row's ID triggers a full GetConsignment load, one lookup per row,
                        ' and the new instance created above is replaced by that result.
                        theItem = GetConsignment(dtrRow.Item("ID"), typConnection)
                        theList.Add(theItem)
                    Next
                    Return theList
            End Select
        Catch e As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical) : End Try
        ' Reached on an error, on an empty dataset, or after an exception has been reported.
        Return Nothing
    End Function

#End Region 'UpdateConsigmmentStatus
End Class
