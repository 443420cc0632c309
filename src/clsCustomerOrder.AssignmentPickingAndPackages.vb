' Shared routines on customer orders: assigning orders to a user while skipping record-locked
' ones, adding an order to or removing it from a bulk picking slip, filling in order totals with
' tax, building SQL for stock still to be packed, linking packages to an order and releasing an
' order's record lock. The bulk-slip changes use one pattern each: check the order and slip, then
' BeginTransaction, ExecTransaction, an audit log entry on the same connection, and
' CommitTransaction, rolling back if any step fails. GetSQL_PackageExtraJoins wraps the query from
' GetSQL_UnpackagedStock as a derived table. The instance method EnsureOrdersArePicked
' auto-despatches unpicked orders on a cloned connection and raises events, setting the
' _bProcessingOrders flag that CurrentProcessingOrders exposes while it runs. _lLockTypeID caches
' the lock type ID shared by all callers of UnlockCustomerOrder.
Imports System.Reflection
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Security
Imports ManageParameters

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails
#Region " Events "
    '-----------------------------------------------------------------------------------------------------------
    '   Event:          OrderProcessed
    '   Arguments:      sender - Object that initiated the call
    '                   e - the event arguments.
    '   PreConditions:  None
    '   Description:    Raised after each order has been processed
    '   PostConditions: None
    '   Date:           9 March 2010
    '-----------------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------------
    '   Event:          AllOrdersProcessed
    '   Arguments:      sender - Object that initiated the call
    '                   lstUnprocessedOrders, lstProcessedOrders, dicCustOrderIDToConsignment,
    '                   sPickSlipPrinterName, sLabelPrinterName
    '   PreConditions:  None
    '   Description:    Raised after all orders have been processed
    '   PostConditions: None
    '   Date:           9 March 2010
    '-----------------------------------------------------------------------------------------------------------
#End Region

#Region " Variables "
#End Region

#Region "Awaiting Parent To Process Order"
    '-----------------------------------------------------------------------------------------------------------
    '   Function:       AssignOrder
    '   Arguments:      clsConnectionVars
    '   Purpose:        Assigns an order to a user
    '   PreConditions:  None
    '   Description:    
    '   Date:           9 March 2010
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function AssignOrder(lstCustomerOrderIDs As List(Of Long), lUserID As Long, typConnection As clsConnectionVars, Optional bClearUser As Boolean = False) As Boolean
        Dim sSqlString As String = ""
        Dim dsCustomerOrders As DataSet
        Dim sLockedBy As String = ""
        Try
            ' With bClearUser set, AssignedToID is written as 0, which removes the assignment
            ' instead of setting a user.
            If bClearUser Then
                lUserID = 0
            End If

            ' Finds existing customer-order record locks on any of the requested IDs, along with
            ' the name of the user who holds each one. The LEFT JOIN keeps a lock even when its
            ' UserID matches no User row; its UserName then comes back null and prints as empty
            ' text.
            sSqlString = "SELECT RecordLock.ReferenceID, RecordLock.ReferenceCode AS OrderNo, [User].[UserName] "
            sSqlString = sSqlString & " FROM RecordLock "
            sSqlString = sSqlString & " LEFT JOIN [User] ON [User].[ID] = RecordLock.UserID "
            ' The lock type stored in RefTypeID is looked up through the parameter table rather
            ' than taken from the enum value directly.
            sSqlString = sSqlString & " WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.CustomerOrder, ReturnTypes.NumField1, False)
            ' The IDs are joined into the IN list, so {12, 15} becomes "IN (12,15)".
            sSqlString = sSqlString & " AND ReferenceID IN (" & String.Join(",", lstCustomerOrderIDs) & ")"

            'Get users and locks

            dsCustomerOrders = typConnection.dbcConnector.GetDataSet(sSqlString)

            ' DatasetIsEmpty gives three results. Error reports the failure and returns False.
            ' False means at least one lock was found. True means no order is locked, so the list
            ' is left unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCustomerOrders)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Each locked order adds one line to the warning and is removed from the
                    ' caller's own list, which the caller sees after the call. For example, with
                    ' IDs {12, 15, 20} and 15 locked, the warning has one line and only 12 and 20
                    ' are updated.
                    For Each drCustomerOrder As DataRow In dsCustomerOrders.Tables(0).Rows
                        If Not sLockedBy = "" Then sLockedBy += vbNewLine
                        sLockedBy += typConnection.chlHandler.GetMLMessage("stdLockedBy", {drCustomerOrder("OrderNo").ToString, drCustomerOrder("UserName").ToString})
                        lstCustomerOrderIDs.Remove(CLng(drCustomerOrder("ReferenceID")))
                    Next
            End Select

            ' Locked orders produce a single combined warning, not a failure; the unlocked orders
            ' are still assigned below.
            If sLockedBy <> "" Then typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_14", MsgBoxStyle.Exclamation, {sLockedBy})

            ' If every ID was locked, the list is now empty, no update runs, and the function
            ' reaches its end and returns the Boolean default, False.
            If lstCustomerOrderIDs.Count > 0 Then
                ' One UPDATE covers all remaining IDs and stamps LastUpdated with the database
                ' server's clock.
                sSqlString = " UPDATE CustomerOrder SET AssignedToID = " & lUserID &
                ", LastUpdated = GetDate() WHERE ID IN ( " & String.Join(",", lstCustomerOrderIDs) & " )"

                Return typConnection.dbcConnector.ExecSQL(sSqlString)
            End If
        Catch ex As Exception
            ' Any exception is reported through the handler and turned into a False result.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    '   Function:       AssignOrder
    '   Arguments:      clsConnectionVars
    '   Purpose:        Assigns an order to a user 
    '   PreConditions:  None
    '   Description:    
    '   Date:           30 July 2019
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function AssignOrder(lCustomerOrderID As Long, lUserID As Long, typConnection As clsConnectionVars, Optional bClearUser As Boolean = False) As Boolean
        Dim sSqlString As String = ""
        Try
            ' This single-order overload checks no record locks; it only writes the user, or 0
            ' when bClearUser is set.
            If bClearUser Then
                lUserID = 0
            End If

            sSqlString = " UPDATE CustomerOrder SET AssignedToID = " & lUserID &
                ", LastUpdated = GetDate() WHERE ID =  " & lCustomerOrderID

            ' The result is whatever ExecSQL reports for the update.
            Return typConnection.dbcConnector.ExecSQL(sSqlString)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

#Region "Bulk Picking Slips"
    '-----------------------------------------------------------------------------------------------------------
    '   Procedure:      RemoveFromBulkPick
    '   Arguments:      typConnection - a database connection
    '                   lOrderID - Customer Order ID
    '                   lExpectedBulkPick - Customer Order Bulk Pick Slip ID
    '   Purpose:        Remove a customer order from a bulk picking slip
    '   PreConditions:  None
    '   Description:    
    '   Date:           17 June 2010
    '   Change History: 09 August 2019          Changed order details audit logging to take place 
    '                                           inside the transaction to use the same database 
    '                                           connection object.
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function RemoveFromBulkPick(lOrderID As Long, lExpectedBulkPick As Long, typConnection As clsConnectionVars) As Boolean
        Dim typOrder As cls_CustomerOrder = Nothing
        Dim typSlip As cls_CustomerOrderBulkSlip = Nothing
        Dim sSqlString As String = ""
        Dim bSuccess As Boolean
        Try
            'Get the customer order and bulk slip
            typOrder = GetCustomerOrder(lOrderID, typConnection, True)
            'IF typorder.BulkPickSlipID <> lExpectedBulkPick we need to send an error msg
            If typOrder.BulkPickSlipID <> lExpectedBulkPick Then
                ' A mismatch means the order is no longer on the slip the caller expected, so
                ' nothing is changed. The order is named as OrderNo-BackOrderNo in the message.
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_3", MsgBoxStyle.Exclamation, {typOrder.OrderNo & "-" & typOrder.BackOrderNo})
                Return False
            End If

            'ensure user is not assigned
            typSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typOrder.BulkPickSlipID, typConnection)
            ' A slip assigned to a user blocks removal unless the slip's status is Delivered.
            ' Because And does not short-circuit, the status lookup runs even when AssignedToID is
            ' 0.
            If typSlip.AssignedToID > 0 And Not typSlip.StatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Delivered, ReturnTypes.NumField1, False) Then
                Dim typUser As ICS_Security.cls_User = ICS_Security.clsUser.GetUser(typSlip.AssignedToID)
                typConnection.chlHandler.MLMsg_Handler("CancelCustomerOrder_5", MsgBoxStyle.Exclamation, {typSlip.SlipNumber, typUser.Username})
                Return False
            End If

            'Remove it from the slip
            sSqlString = "UPDATE CustomerOrder SET BulkPickSlipID = 0, LastUpdated = GetDate(), LastUserID = " & typConnection.chlHandler.UserID & " WHERE ID = " & lOrderID & vbNewLine
            sSqlString = sSqlString & " UPDATE CustomerOrderBulkSlip SET LastUpdated = GetDate() WHERE ID = " & typOrder.BulkPickSlipID

            ' Each step runs only if the previous one succeeded: begin, execute, audit (the final
            ' True keeps the log on this connection, inside the transaction), commit. The first
            ' False rolls back and reports the connector's last error.
            bSuccess = typConnection.dbcConnector.BeginTransaction
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSqlString)
            If bSuccess Then Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.RemovedFromBulkPick, typOrder.ID, "Order No: " & typOrder.OrderNo & "-" & typOrder.BackOrderNo, typConnection, True)
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
            If bSuccess = False Then typConnection.dbcConnector.RollbackTransaction : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Return bSuccess
        Catch ex As Exception
            ' On an exception the transaction is rolled back and the error is reported; the
            ' function then returns whatever bSuccess held at that point.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    '-----------------------------------------------------------------------------------------------------------
    '   Procedure:      AddToBulkPick
    '   Arguments:      typConnection - a database connection
    '                   lOrderID - Customer Order ID
    '                   lBulkPickSlipID - Selected Bulk Pick Slip ID
    '   Purpose:        Add a customer order to a bulk picking slip
    '   PreConditions:  None
    '   Description:    
    '   Date:           04 November 2010
    '   Change History: 09 August 2019          Changed order details audit logging to take place 
    '                                           inside the transaction to use the same database 
    '                                           connection object.
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function AddToBulkPick(lOrderID As Long, lBulkPickSlipID As Long, typConnection As clsConnectionVars) As Boolean
        Dim typOrder As cls_CustomerOrder = Nothing
        Dim typSlip As cls_CustomerOrderBulkSlip = Nothing
        Dim sSqlString As String = ""
        Dim bSuccess As Boolean
        Try
            'Get the customer order and bulk slip
            typOrder = GetCustomerOrder(lOrderID, typConnection, True)
            ' Checks run in this order, and the first failure shows its message and returns False
            ' without touching the database: the order is already on a slip, the order is assigned
            ' to a user, the target slip is despatched or delivered, the slip is assigned to a
            ' user, or the warehouse, principal or destination does not match.
            If typOrder.BulkPickSlipID <> 0 Then
                'The order is already on a slip
                typSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typOrder.BulkPickSlipID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_6", MsgBoxStyle.Exclamation, {typOrder.OrderNo & "-" & typOrder.BackOrderNo, typSlip.SlipNumber})
                Return False
            ElseIf typOrder.AssignedToID <> 0 Then
                Dim typAssignedUser As ICS_Security.cls_User = ICS_Security.clsUser.GetUser(typOrder.AssignedToID)
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_9", MsgBoxStyle.Exclamation, {typOrder.OrderNo & "-" & typOrder.BackOrderNo, typAssignedUser.Username})
                Return False
            Else
                ' The target slip is loaded only once the order itself is known to be free.
                typSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)
                'ensure the slip is not despatched or assigned
                Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", typSlip.StatusID, ReturnTypes.NumField1, False)
                    Case eCustOrdPhysicalStatus.Despatched
                        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_7", MsgBoxStyle.Exclamation, {typSlip.SlipNumber})
                        Return False
                    Case eCustOrdPhysicalStatus.Delivered
                        typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_8", MsgBoxStyle.Exclamation, {typSlip.SlipNumber})
                        Return False
                End Select

                ' An assigned slip cannot take new orders; the message names the slip and the
                ' assigned user.
                If typSlip.AssignedToID > 0 Then
                    Dim typAssignedUser As ICS_Security.cls_User = ICS_Security.clsUser.GetUser(typSlip.AssignedToID)
                    typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_10", MsgBoxStyle.Exclamation, {typSlip.SlipNumber, typAssignedUser.Username})
                    Return False
                End If

                'A little WAAARNING!  bulk pick must be same warehouse, principal and dest

                If typOrder.WarehouseID <> typSlip.WarehouseID Then
                    ' These three checks keep every order on a slip with the slip's own warehouse,
                    ' principal and receiver.
                    typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_11", MsgBoxStyle.Exclamation, {})
                    Return False
                End If
                If typOrder.PrincipalID <> typSlip.PrincipalID Then
                    typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_12", MsgBoxStyle.Exclamation, {})
                    Return False
                End If
                ' The order's DestinationID is compared with the slip's ReceiverID, not with a
                ' field of the same name.
                If typOrder.DestinationID <> typSlip.ReceiverID Then
                    typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_13", MsgBoxStyle.Exclamation, {})
                    Return False
                End If


                ' The SET list is left open here so the carrier and driver clause can be appended
                ' before the WHERE clause.
                sSqlString = "UPDATE CustomerOrder SET BulkPickSlipID = " & lBulkPickSlipID & ", LastUpdated = GetDate() " & vbNewLine

                'any orders already on that slip?
                'if so, update the courier on the current order so that it matches
                Dim typExistingOrder As cls_CustomerOrder = GetCustomerOrder("WHERE BulkPickSlipID = " & lBulkPickSlipID, typConnection, False)
                ' Carrier and driver are copied from an order already found on the slip, so all
                ' orders on one slip share a courier. For example, slip 7 with an existing order
                ' using carrier 3 and driver 9 gives "SET BulkPickSlipID = 7, LastUpdated =
                ' GetDate() , CarrierID = 3, DriverID = 9 WHERE ID = 42" for order 42.
                sSqlString = sSqlString & ", CarrierID = " & typExistingOrder.CarrierID & ", DriverID = " & typExistingOrder.DriverID & vbNewLine

                sSqlString = sSqlString & " WHERE ID = " & lOrderID & vbNewLine
                sSqlString = sSqlString & "UPDATE CustomerOrderBulkSlip SET LastUpdated = GetDate() WHERE ID = " & lBulkPickSlipID
            End If

            ' Same transaction sequence as in RemoveFromBulkPick: begin, execute, audit inside the
            ' transaction, commit, with rollback and an error report on the first failure.
            bSuccess = typConnection.dbcConnector.BeginTransaction
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSqlString)
            If bSuccess Then Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.AddedToBulkPick, typOrder.ID, "Order No: " & typOrder.OrderNo & "-" & typOrder.BackOrderNo, typConnection, True)
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
            If bSuccess = False Then typConnection.dbcConnector.RollbackTransaction : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Return bSuccess
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after a caught exception; returns bSuccess as it stood when the exception
        ' was thrown.
        Return bSuccess
    End Function

#End Region

#Region "Shipment Invoice"
    '-----------------------------------------------------------------------------------------------------------
    '   Function:       CalculateTotals
    '   Arguments:      typCustomerOrder, decSubTotal, decExtraCharges, typConnection
    '   PreConditions:  None
    '   Description:    
    '   Date:           03 December 2010
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function CalculateTotals(typCustomerOrder As cls_CustomerOrder, decSubTotal As Decimal _
                                           , decExtraCharges As Decimal, typConnection As clsConnectionVars) As Boolean
        Dim bOk As Boolean = False
        Try
            ' Tax is charged on the subtotal plus extra charges, at the default rate treated as a
            ' percentage. For example, 100 + 20 at a rate of 15 gives 120 × 0.15 = 18.
            Dim dcmlTax As Decimal = (decSubTotal + decExtraCharges) * (clsTax.GetDefaultTaxRate(typConnection) / 100)
            dcmlTax = gcmlFunction.RoundNumber(dcmlTax, -1)
            ' The total is built from the rounded tax, so the four stored amounts add up exactly.
            Dim decTotal As Decimal = decSubTotal + decExtraCharges + dcmlTax
            ' The results are written onto typCustomerOrder; the Boolean only tells the caller
            ' whether the calculation finished without an exception.
            typCustomerOrder.SubTotal = decSubTotal
            typCustomerOrder.TotalExtraCharges = decExtraCharges
            typCustomerOrder.Tax = dcmlTax
            typCustomerOrder.TotalAmount = decTotal
            bOk = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOk
    End Function
#End Region

#Region "Package "
    '-----------------------------------------------------------------------------------------------------------
    '   Function:       GetSQL_PackageExtraJoins
    '   Arguments:      lCustomerOrderID - The customer Order ID
    '                   lWarehouseID - the destination warehouse
    '                   lPrincipalID - the principal
    '   Purpose:        Get the join to be used on top of the stock hold per customer order (the stock to be taken off stock)
    '   PreConditions:  None
    '   Description:    
    '   Date:           29 May 2011
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_PackageExtraJoins(lCustomerOrderID As Long, lWarehouseID As Long, lPrincipalID As Long _
                                                    , typConnection As clsConnectionVars) As String
        ' The function name serves as the return variable; it starts empty so that a value is
        ' always defined.
        GetSQL_PackageExtraJoins = ""
        Try
            ' The unpackaged-stock query becomes a derived table, JoinTable, joined to
            ' WMS_ProdWHBatchBin. The caller's query must therefore already reference
            ' WMS_ProdWHBatchBin for this text to fit.
            GetSQL_PackageExtraJoins = "INNER JOIN ( " & vbNewLine
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & GetSQL_UnpackagedStock(lCustomerOrderID, lWarehouseID, lPrincipalID, typConnection)
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            ' ONLY FOR MINIMIZE THE DETAIL ADDED TO THE PACKAGE ADD
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
            ' The dates are compared in a null-safe way. A plain = would drop rows where both
            ' dates are null, because null never equals null in SQL.
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (JoinTable.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
            ' Lines with nothing left to pack are excluded, so only stock still owed to packages
            ' remains.
            GetSQL_PackageExtraJoins = GetSQL_PackageExtraJoins & " AND JoinTable.Quantity <> 0 " & vbNewLine

        Catch ex As System.Exception
            ' On error the return value is an EXEC LogCriticalError call in place of the join
            ' text, and the error is also shown.
            GetSQL_PackageExtraJoins = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    '   Function:       GetSQL_UnpackagedStock
    '   Arguments:      lCustomerOrderID - The customer Order ID
    '                   lWarehouseID - the destination warehouse
    '                   lPrincipalID - the principal
    '   Purpose:        Get the SQL of the stock to be taken off stock per customer order (the stock to be package for this co)
    '   PreConditions:  None
    '   Description:    
    '   Date:           09 April 2011
    '   Change History: 26 November 2019
    '                       Expanded the sql to include useful information for testing
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_UnpackagedStock(lCustomerOrderID As Long, lWarehouseID As Long, lPrincipalID As Long _
                                                    , typConnection As clsConnectionVars) As String
        GetSQL_UnpackagedStock = ""
        Try
            GetSQL_UnpackagedStock = " SELECT "
            ' Each batch-detail line of the order with SOHQtyShipped above 0 yields its shipped
            ' quantity minus the quantity already in this order's packages that are not
            ' despatched. For example, 10 shipped with 4 packed gives 6. Packages match on
            ' product, batch, grade and null-safe dates. A package with BinLocationID 0 matches
            ' any bin. When no package lines match, ISNULL counts the packed quantity as 0.
            ' Warehouse and principal are inserted as literal values from the arguments.
            GetSQL_UnpackagedStock = GetSQL_UnpackagedStock & " " & _
            " CustomerOrderBatchDetail.SOHQtyShipped - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine &
            ", WMS_ProdWHBatchBin.ProductID " & vbNewLine &
            ", " & lWarehouseID & " AS WarehouseID " & vbNewLine &
            ", " & lPrincipalID & " AS PrincipalID " & vbNewLine &
            ", WMS_ProdWHBatchBin.BinLocationID " & vbNewLine &
            ", CustomerOrderBatchDetail.GradeID " & vbNewLine &
            ", CustomerOrderBatchDetail.SerialBatch " & vbNewLine &
            ", CustomerOrderBatchDetail.UseByDate " & vbNewLine &
            ", CustomerOrderBatchDetail.MfgDate " & vbNewLine &
            " FROM CustomerOrderBatchDetail " & vbNewLine &
            " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine &
            " LEFT JOIN ( " & vbNewLine &
            "       SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine &
            "           , WMS_PackageLine.ProductID " & vbNewLine &
            "           , WMS_PackageLine.SerialBatch " & vbNewLine &
            "           , WMS_PackageLine.GradeID " & vbNewLine &
            "           , WMS_Package.BinLocationID " & vbNewLine &
            "           , WMS_PackageLine.UseByDate " & vbNewLine &
            "           , WMS_PackageLine.MfgDate " & vbNewLine &
            "       FROM CustomerOrderPackage " & vbNewLine &
            "       INNER JOIN WMS_Package ON (WMS_Package.ID = CustomerOrderPackage.PackageID AND WMS_Package.IsDespatched=0) " & vbNewLine &
            "       LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine &
            "       WHERE CustomerOrderID = " & lCustomerOrderID & vbNewLine &
            "       GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch" & vbNewLine &
            "       , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine &
            "   ) AS PackLines ON PackLines.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine &
            "   AND PackLines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine &
            "   AND PackLines.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine &
            "   AND (PackLines.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (PackLines.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) " &
            "   AND (PackLines.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (PackLines.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) " &
            "   AND (PackLines.BinLocationID = WMS_ProdWHBatchBin.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine &
            " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID & vbNewLine &
            " AND CustomerOrderBatchDetail.SOHQtyShipped > 0 " & vbNewLine

        Catch ex As System.Exception
            ' As in GetSQL_PackageExtraJoins, a failure returns an EXEC LogCriticalError statement
            ' in place of the query.
            GetSQL_UnpackagedStock = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    '   Function:       SaveCustomerOrderPackages
    '   Arguments:      lCustomerOrderID - The customer Order ID
    '                   lstPackages - List of packages
    '   Purpose:        Save the relation between the customer order and all packages assigned
    '   PreConditions:  None
    '   Description:    
    '   Date:           06 December 2011
    '   Change History: 20 October 2014         Added CreatedAfterDespatch 
    '-----------------------------------------------------------------------------------------------------------
    Public Shared Function SaveCustomerOrderPackages(lCustomerOrderID As Long, lstPackages As List(Of cls_WMS_Package), typConnection As clsConnectionVars) As Boolean
        ' Setting the result to Nothing makes it False, so an empty package list returns False
        ' because the loop never runs.
        SaveCustomerOrderPackages = Nothing
        Try
            Dim sSQL As String = ""
            ' Inserts one link row per package, always with CreatedAfterDespatch set to 1. The
            ' first failed insert stops the loop and returns False, leaving any earlier inserts to
            ' the caller's transaction.
            For i As Integer = 0 To lstPackages.Count - 1
                sSQL = "INSERT INTO CustomerOrderPackage(CustomerOrderID, PackageID, CreatedAfterDespatch)"
                sSQL = sSQL & " VALUES(" & lCustomerOrderID & ", " & lstPackages(i).ID & ", " & 1 & ")"

                ' ExecTransaction is called with no BeginTransaction or CommitTransaction here;
                ' both are left to the caller.
                SaveCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(sSQL)
                If SaveCustomerOrderPackages = False Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Customer Order Print and WMS advice Lists"

    Public Shared Sub UnlockCustomerOrder(lCustomerOrderID As Long, typConnection As clsConnectionVars)
        Try
            ' Compared with Nothing, which means its default value, the lock type ID is looked up
            ' only until a non-default value has been cached in the shared field.
            If _lLockTypeID = Nothing Then _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.CustomerOrder, SearchParam_SortByTypes.ID)

            Call clsRecordLock.UnLockRecord(_lLockTypeID, lCustomerOrderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region " Order Processing Events "

    ''' <summary>
    ''' True only while EnsureOrdersArePicked is running; it is set at the start of that method and
    ''' cleared after its Try block.
    ''' </summary>
    Public ReadOnly Property CurrentProcessingOrders() As Boolean
        Get
            Return _bProcessingOrders
        End Get
    End Property

#End Region

    Public Sub EnsureOrdersArePicked(lstCustomerOrderIDs As List(Of Long), typConnection As clsConnectionVars, sPickSlipPrinterName As String, sLabelPrinterName As String, dicCustOrderConsignments As Dictionary(Of Long, Long))
        ' A second connection object is built so that auto-despatch does not run on the caller's
        ' connection.
        Dim typConnection2 As New clsConnectionVars
        Try
            Dim lstProcessingSucess As New List(Of Long)
            Dim lngCurrentStatus As Long

            ' Cleared again after the Try block, so the flag resets both after success and after a
            ' caught exception.
            _bProcessingOrders = True

            ' Can Only do auto Despatch if we have the correct connection
            typConnection2.dbcConnector = typConnection.dbcConnector.Clone()
            ' The cloned connector gets its own open connection, while the handler, message
            ' processor and parameters are shared with the caller's connection.
            typConnection2.dbcConnector.OpenConnection()
            typConnection2.chlHandler = typConnection.chlHandler
            typConnection2.mlpProcessor = typConnection.mlpProcessor
            typConnection2.prmParameters = typConnection.prmParameters

            For Each lngCustomerOrderID As Long In lstCustomerOrderIDs
                ' The status is read on the cloned connection for each order in turn.
                lngCurrentStatus = GetCustomerOrderStatus(lngCustomerOrderID, typConnection2)
                ' Despatched, bulk-pick complete and delivered orders are left alone and stay in
                ' the caller's list. Entered and Confirmed orders go to AutoDespatch, and their ID
                ' is added to lstProcessingSucess when it returns False. Picked orders are always
                ' added. Any other status is skipped.
                Select Case clsParamVar.GetEnum(typConnection2, "CUSTOMER_ORDER_PHYSICAL_STATUS", lngCurrentStatus, ReturnTypes.NumField1, False)
                    Case eCustOrdPhysicalStatus.Despatched,
                            eCustOrdPhysicalStatus.BulkPickAssignedComplete,
                            eCustOrdPhysicalStatus.BulkPickComplete,
                            eCustOrdPhysicalStatus.Delivered
                        ' Already in a State where we don't have to process it
                    Case eCustOrdPhysicalStatus.Entered,
                            eCustOrdPhysicalStatus.Confirmed

                        If AutoDespatch(lngCustomerOrderID, typConnection2) = False Then
                            ' some error occured
                            lstProcessingSucess.Add(lngCustomerOrderID)
                        End If
                    Case eCustOrdPhysicalStatus.Picked

                        lstProcessingSucess.Add(lngCustomerOrderID)
                End Select
                ' Raised once for every ID whatever the outcome, so a listener can count progress.
                RaiseEvent OrderProcessed(Me, New System.EventArgs())
            Next

            ' Remove all the processing sucesses from the original list
            For Each lngCustomerOrderID As Long In lstProcessingSucess
                ' The IDs collected above are removed from the caller's list, and both lists go
                ' out in AllOrdersProcessed. For example, with IDs {1, 2, 3} where 1 is Picked, 2
                ' is Delivered, and 3 is Confirmed and AutoDespatch returns True, the collected
                ' list is {1} and the caller's list becomes {2, 3}.
                lstCustomerOrderIDs.Remove(lngCustomerOrderID)
            Next
            ' Send the raise
            RaiseEvent AllOrdersProcessed(Me, lstCustomerOrderIDs, lstProcessingSucess, dicCustOrderConsignments, sPickSlipPrinterName, sLabelPrinterName)
        Catch ex As Exception
            ' Errors are reported on the caller's handler; the cleanup below still runs.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Cleared whether the loop finished or an exception was caught.
        _bProcessingOrders = False

        ' Always Rollback and close
        If Not typConnection2.dbcConnector Is Nothing AndAlso typConnection2.dbcConnector.ConnectionStatus <> ConnectStatusType.Closed Then
            ' Any transaction still open on the clone is rolled back before the clone is closed
            ' and disposed. This only happens when the clone exists and is not closed, so a
            ' failure before Clone skips the cleanup.
            typConnection2.dbcConnector.RollbackTransaction()
            typConnection2.dbcConnector.CloseDatabase()
            CType(typConnection2.dbcConnector, IDisposable).Dispose()
        End If
    End Sub
#End Region

End Class
