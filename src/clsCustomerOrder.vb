' Loads customer orders from the database into cls_CustomerOrder objects at several depths, and
' inserts or updates them as one chain of dependent saves. Each ID-based getter builds a " WHERE
' [ID] = n" clause and passes it to the matching string-clause overload. GetCustomerOrder reads
' the header row and can then add the address, customer and warehouse; the AllDetails variants go
' on to add lines, ordered batch details, batches and extra charges. InsertCustomerOrder and
' UpdateCustomerOrder run their steps on the shared typConnection.dbcConnector transaction and
' pass a Boolean from step to step, so each step runs only after the previous one succeeded. They
' commit or roll back at the end only when they own the transaction. Exceptions go to
' typConnection.chlHandler.Err_Handler and are not rethrown, so callers get an empty object, an
' empty list, 0 or "" instead of an exception.
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "CustomerOrder Variables"

#Region "Variables"

    Private Shared _lCancelledFinStatusID As Long
    Private Shared _lLockTypeID As Int64
#End Region
#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' Loads one order in full by ID. If the load fails, the error is reported and a new, empty
    ''' cls_CustomerOrder is returned.
    ''' </summary>
    Public Shared Function GetCustomerOrderAllDetails(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As cls_CustomerOrder
        Dim typCustomerOrder As New cls_CustomerOrder
        Try
            ' ID 42 becomes " WHERE [ID] = 42". The clause keeps its leading space and WHERE
            ' keyword, and the string overload passes it unchanged to GetSQL_CustomerOrder.
            typCustomerOrder = GetCustomerOrderAllDetails(" WHERE [ID] = " & lCustomerOrderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrder
    End Function

    ''' <summary>
    ''' Header, address, customer and warehouse come first, through GetCustomerOrder with
    ''' bHeaderOnly False. Then the line and batch-detail datasets are read for that order and
    ''' merged by PopulateOrderLines. Batches and extra charges follow. If no row matched,
    ''' GetCustomerOrder returns a blank object, and the remaining calls still run against it.
    ''' </summary>
    Public Shared Function GetCustomerOrderAllDetails(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CustomerOrder
        Dim typCustomerOrder As New cls_CustomerOrder
        Try

            typCustomerOrder = GetCustomerOrder(sSearchClause, typConnection, False)

            ' Both datasets are read before PopulateOrderLines, which takes the order, the lines
            ' dataset and the ordered batch details together and fills the order's lines from
            ' them.
            Dim dsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            Dim dsOrderedBatchDetails As DataSet = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
            clsCustomerOrderLine.PopulateOrderLines(typCustomerOrder, dsLines, dsOrderedBatchDetails, typConnection)


            clsProductBatch.PopulateCustomerOrderBatches(typCustomerOrder, typConnection)
            'the fifth & last section to receive the dataset
            clsCustomerOrderExtraCharges.PopulateCustomerExtraCharges(clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection), typCustomerOrder, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrder
    End Function

    ''' <summary>
    ''' ID overload of GetCustomerOrder. It passes bHeaderOnly through, so header-only loads by ID
    ''' skip the address, customer and warehouse lookups.
    ''' </summary>
    Public Shared Function GetCustomerOrder(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_CustomerOrder
        Dim typCustomerOrder As New cls_CustomerOrder
        Try
            typCustomerOrder = GetCustomerOrder(" WHERE [ID] = " & lCustomerOrderID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrder
    End Function

    ''' <summary>
    ''' Only the first row of the result is used, even when the clause matches several orders. With
    ''' bHeaderOnly False, DestinationAddress is filled in place from DestinationAddressID, and the
    ''' customer and warehouse are populated on the same object. Lines, batches and charges are
    ''' never loaded here.
    ''' </summary>
    Public Shared Function GetCustomerOrder(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_CustomerOrder
        Dim typCustomerOrder As New cls_CustomerOrder
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_CustomerOrder(typConnection, sSearchClause)

            Dim dsCustomerOrder As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Without this guard, Item(0) on an empty list would throw. With no matching row, the
            ' new blank order created above is returned instead.
            If dsCustomerOrder.Tables(0).Rows.Count > 0 Then
                'Populate Customer Order structure
                typCustomerOrder = Populate_CustomerOrderList(dsCustomerOrder, typConnection, 0).Item(0)

                If bHeaderOnly = False Then
                    'get address infomation
                    clsAddress.GetAddress(typConnection, typCustomerOrder.DestinationAddressID, typCustomerOrder.DestinationAddress)

                    'TKT-2014103123-871976

                    'get customer information
                    PopulateCustomer(typCustomerOrder, typConnection, 0)

                    PopulateWarehouse(typCustomerOrder, typConnection)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrder
    End Function

    ''' <summary>
    ''' List form of the full load. Every order in the result is given address, customer, warehouse,
    ''' lines, batch details, batches and extra charges, which means several extra queries per
    ''' order. With bHeaderOnly True, all per-order lookups are skipped, including the lines, and
    ''' the result equals a header-only GetCustomerOrderList.
    ''' </summary>
    Public Shared Function GetCustomerOrderListAllDetails(ByVal sSearchClause As String, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal bHeaderOnly As Boolean = False) As List(Of cls_CustomerOrder)
        Dim lstCustomerOrders As New List(Of cls_CustomerOrder)
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_CustomerOrder(typConnection, sSearchClause)

            Dim dsCustomerOrder As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            'Populate Customer Order structure
            lstCustomerOrders = Populate_CustomerOrderList(dsCustomerOrder, typConnection, 0)

            If bHeaderOnly = False Then
                ' The orders are filled in place inside the list, so the list returned below holds
                ' the populated objects.
                For Each typCustomerOrder As cls_CustomerOrder In lstCustomerOrders
                    'get address infomation
                    clsAddress.GetAddress(typConnection, typCustomerOrder.DestinationAddressID, typCustomerOrder.DestinationAddress)

                    'TKT-2014103123-871976

                    'get customer information
                    PopulateCustomer(typCustomerOrder, typConnection, 0)

                    PopulateWarehouse(typCustomerOrder, typConnection)

                    Dim dsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
                    Dim dsOrderedBatchDetails As DataSet = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
                    clsCustomerOrderLine.PopulateOrderLines(typCustomerOrder, dsLines, dsOrderedBatchDetails, typConnection)


                    clsProductBatch.PopulateCustomerOrderBatches(typCustomerOrder, typConnection)
                    'the fifth & last section to receive the dataset
                    clsCustomerOrderExtraCharges.PopulateCustomerExtraCharges(clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection), typCustomerOrder, typConnection)

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstCustomerOrders
    End Function

    ''' <summary>
    ''' Same as GetCustomerOrderListAllDetails but it stops after address, customer and warehouse.
    ''' Lines, batches and extra charges are left unloaded.
    ''' </summary>
    Public Shared Function GetCustomerOrderList(ByVal sSearchClause As String, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal bHeaderOnly As Boolean = False) As List(Of cls_CustomerOrder)
        Dim lstCustomerOrders As New List(Of cls_CustomerOrder)
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_CustomerOrder(typConnection, sSearchClause)

            Dim dsCustomerOrder As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            'Populate Customer Order structure
            lstCustomerOrders = Populate_CustomerOrderList(dsCustomerOrder, typConnection, 0)

            If bHeaderOnly = False Then
                For Each typCustomerOrder As cls_CustomerOrder In lstCustomerOrders
                    'get address infomation
                    clsAddress.GetAddress(typConnection, typCustomerOrder.DestinationAddressID, typCustomerOrder.DestinationAddress)

                    'TKT-2014103123-871976

                    'get customer information
                    PopulateCustomer(typCustomerOrder, typConnection, 0)

                    PopulateWarehouse(typCustomerOrder, typConnection)

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstCustomerOrders
    End Function

    ''' <summary>
    ''' Returns 0 when the order has no row or the read fails, because lStatus keeps its default
    ''' value in both cases.
    ''' </summary>
    Public Shared Function GetCustomerOrderStatus(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim lStatus As Long
        Try

            Dim sSQL As String = ""

            sSQL = "SELECT OperationalStatusID FROM CustomerOrder WHERE ID = " & lCustomerOrderID

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returns -1 on a read error and TrueFalseErrorType.False when rows
            ' exist. The empty case has no branch, so it falls through with the default value.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case -1
                    'Error occured
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'Dataset is not empty
                    lStatus = CType(dsData.Tables(0).Rows(0).Item("OperationalStatusID"), Long)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lStatus
    End Function

    ''' <summary>
    ''' The number is joined in SQL as OrderNo, a hyphen, then BackOrderNo; order "1234" with back
    ''' order "00" gives "1234-00". A missing order or a failed read returns "".
    ''' </summary>
    Public Shared Function GetCustomerOrderNumber(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sOrderNumber As String = ""
        Try

            Dim sSQL As String = ""

            sSQL = "SELECT OrderNo + '-' + BackOrderNo AS OrderNo FROM CustomerOrder WHERE ID = " & lCustomerOrderID

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case -1
                    'Error occured
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'Dataset is not empty
                    sOrderNumber = CType(dsData.Tables(0).Rows(0).Item("OrderNo"), String)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOrderNumber
    End Function

    ''' <summary>
    ''' Saves changes to an existing order. Returns True only if every step succeeded and, when this
    ''' call owns the transaction, the commit also succeeded. bFinancialOnly skips the address save
    ''' and the consignment preference logic. bDespatch adds the InTransit status, despatch, audit
    ''' and docket email. bWithinTxn leaves transaction control to the caller.
    ''' </summary>
    Public Shared Function UpdateCustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, _
                                               ByVal bDespatch As Boolean, _
                                               ByVal bFinancialOnly As Boolean, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal bWithinTxn As Boolean = False, _
                                               Optional ByVal bDeleteLines As Boolean = False _
                                               ) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim bCarrierMode As Boolean

            ' Only the outermost caller begins, commits or rolls back. With bWithinTxn True, the
            ' caller must close the transaction whatever this function returns.
            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' Carrier mode is on when the SHOW_CARRIER_TAB client preference equals the Yes ID.
            ' Later it forces _CreateConsignmentBeforeDespatch off and enables the shipment-detail
            ' save.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_CARRIER_TAB", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                bCarrierMode = True
            End If

            If bFinancialOnly = False Then
                'save address information
                typCustomerOrder.DestinationAddressID = clsAddress.SaveAddress(typCustomerOrder.DestinationAddress, typConnection)

                'make sure that destination addressid is updated in case it has changed within the update checklist processing
                typCustomerOrder.DestinationAddress.ID = typCustomerOrder.DestinationAddressID

                ' SaveAddress returns the address ID, and any value below zero counts as failure.
                ' The header update below is then skipped unless bFinancialOnly is set.
                If typCustomerOrder.DestinationAddressID > -1 Then
                    bReturn = True
                End If

                ' The flag is only ever raised from False here, and a True value on entry is kept.
                ' ALWAYS_DELIVER_ORDER is checked first. CREATE_CONSIGN_ON_SAVE is checked only if
                ' the flag is still False and the order requires delivery.
                If typCustomerOrder._CreateConsignmentBeforeDespatch = False Then
                    'create consignment and consignment lines
                    typCustomerOrder._CreateConsignmentBeforeDespatch = CBool(clsClientPreferences.GetClientPrefDefaultID("ALWAYS_DELIVER_ORDER", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))

                    If typCustomerOrder.DeliveryRequired = YesNoType.Yes And Not typCustomerOrder._CreateConsignmentBeforeDespatch Then
                        typCustomerOrder._CreateConsignmentBeforeDespatch = CBool(clsClientPreferences.GetClientPrefDefaultID("CREATE_CONSIGN_ON_SAVE", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))
                    End If

                End If

            End If

            ' added following logic to when order is shipping without creating the consign. Carrier ticket logic needs the stock allocations made for this order, so for carrier mode we need to create consignment
            ' and then make the stock allocation within CreateConsignments()
            If bCarrierMode = True Then
                'SCM-51 DO NOT create consignments yet.
                typCustomerOrder._CreateConsignmentBeforeDespatch = False
            End If

            ' In financial-only mode the address step never ran, so bReturn is still False here,
            ' and bFinancialOnly alone lets the header update go ahead.
            If bReturn = True Or bFinancialOnly = True Then

                ' The InTransit status is set before the update SQL is built. That way the new
                ' status is written and also counts as a status change in the pick-job audit check
                ' further down.
                If bDespatch = True And typCustomerOrder.DeliveryRequired = YesNoType.Yes Then
                    typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.InTransit, typConnection)
                End If

                'update record details
                sSQL = GetSQL_Update_CustomerOrder(typCustomerOrder, typConnection)
                ' VB reads "a = b = False" as "(a = b) = False". The import-exception clearing
                ' statement is therefore appended only when the order's status differs from the
                ' CUSTOMER_ORDER_PHYSICAL_STATUS parameter looked up with NumField1 10. Both
                ' statements run in one ExecTransaction call.
                If typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 10, ManageParameters.ReturnTypes.NumField1, False) = False Then
                    'clears all order import exceptions against this order
                    sSQL &= clsCustomerOrderImportException.GetSQL_Update_CustomerOrderImportExceptions_ClearAllByCustomerOrderID(typCustomerOrder.ID, typConnection) & vbNewLine
                End If

                ' The result of the header update decides whether the line, charge and later saves
                ' run at all.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            If bReturn = True Then
                ' Lines are saved after the header, so they can rely on the updated header row.
                ' bDespatch, bFinancialOnly and bDeleteLines are passed through to the line save.
                bReturn = clsCustomerOrderLine.SaveCustomerOrderLines(typCustomerOrder, typConnection, bDespatch, bFinancialOnly, bDeleteLines)
            End If

            If bReturn = True Then
                bReturn = clsCustomerOrderExtraCharges.SaveCustomerOrderExtraCharges(typCustomerOrder, typConnection)
            End If

            ' DespatchOrder's result replaces bReturn and controls the rest of the chain. The
            ' despatch audit entry is written right after it is called.
            If bReturn = True And bDespatch = True Then
                bReturn = DespatchOrder(typCustomerOrder, typConnection)
                Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Despatched, typCustomerOrder.ID.ToString, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)

            End If

            ' The pick-job audit entry is written only when the status changed from
            ' _OrigOperationalStatusID and now equals the CUSTOMER_ORDER_PHYSICAL_STATUS parameter
            ' looked up with NumField1 3.
            If bReturn = True And Not (typCustomerOrder.OperationalStatusID = typCustomerOrder._OrigOperationalStatusID) Then
                If typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False) Then

                    'done this way because the audit log entry may cause the batch reports to fall over if it follows the job creation
                    Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Pick_Job_Generated, typCustomerOrder.ID.ToString, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
                End If
            End If

            ' Packages are saved after lines, charges and despatch, so everything they read has
            ' already been written in this transaction.
            If bReturn = True Then
                'save order status information at the very end when all other info needed by that are inserted
                bReturn = clsCustomerOrderPackage.SaveCustomerOrderPackages(typCustomerOrder, bDespatch, typConnection)
            End If

            If bCarrierMode = True Then
                ''following is for the shipment tab
                'save order status information at the very end when all other info needed by that are inserted
                If bReturn = True Then
                    ' Shipment details are saved only in carrier mode, after the packages.
                    bReturn = clsCustomerOrderShipmentDetail.SaveOrderShipmentDetails(typCustomerOrder, typConnection)
                End If
            End If

            ' CreateBackOrder returns a string, and an empty string counts as failure. Any
            ' non-empty value lets the chain continue.
            If bReturn = True And typCustomerOrder.CreateBackOrder Then
                'Create and insert Back Order if necessary
                bReturn = CreateBackOrder(typCustomerOrder, typConnection) <> ""
            End If

            ' A consignment is created when the order is being despatched or is flagged to create
            ' one before despatch, it requires delivery, and DELIVERY_REQUIRED_NONTRANSPORT is not
            ' Yes. In carrier mode the flag was forced False above, so only despatch can trigger
            ' it.
            If bReturn = True And (bDespatch = True Or typCustomerOrder._CreateConsignmentBeforeDespatch) And typCustomerOrder.DeliveryRequired = YesNoType.Yes And Not (clsClientPreferences.GetClientPrefDefaultID("DELIVERY_REQUIRED_NONTRANSPORT", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                bReturn = CreateConsignment(typCustomerOrder, typConnection)
            End If

            If bReturn = True And bDespatch = True Then
                ' The docket email is the last step before the commit. If it returns False, the
                ' whole update is rolled back when this call owns the transaction.
                bReturn = EmailDespatchDocket(typCustomerOrder, typConnection, True)
            End If

            If bWithinTxn = False Then
                If bReturn = True Then
                    ' A failed commit turns bReturn False, so the rollback branch below runs as
                    ' well.
                    bReturn = typConnection.dbcConnector.CommitTransaction()
                End If

                If bReturn = False Then
                    'Roll Back Transaction if it failed for any reason
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The connector's stored error is reported only if one exists. It is then
                    ' cleared so a later call does not report the same error again.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    End If
                End If

            End If

        Catch ex As Exception
            ' The rollback runs only when this call opened the transaction. A nested caller
            ' receives False with its transaction still open.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a new order and returns its OrderNo on success or "" on failure. If the transaction
    ''' cannot be started, it returns the literal "False", which is not empty. bFromBackOrder marks
    ''' a call made while a back order is being created: it keeps the given OrderNo and BackOrderNo,
    ''' skips MergeBackOrders and never controls the transaction. iRetryNumber counts deadlock
    ''' retries.
    ''' </summary>
    Public Shared Function InsertCustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, _
                                               ByVal bDespatch As Boolean, _
                                               ByVal eSystemType As WMS_CommonFunction.e_SystemType, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal bFromBackOrder As Boolean = False, _
                                               Optional ByVal bWithinTxn As Boolean = False, _
                                               Optional ByVal bDeliveryNotRequired As Boolean = False, _
                                               Optional ByVal iRetryNumber As Integer = 0 _
                                               ) As String
        Dim bReturn As Boolean = False
        Dim sReturn As String = ""
        Dim dsLastRecord As DataSet
        Dim bUseCommnNo As Boolean
        Dim bCarrierMode As Boolean

        Try
            Dim sSQL As String = ""

            ' The common-number preference is read once at the start. It decides how OrderNo is
            ' generated after the child rows are saved.
            bUseCommnNo = CBool(clsClientPreferences.GetClientPrefDefaultID("CUSTORD_USE_COMMON_NUMBER", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))

            If clsClientPreferences.GetClientPrefDefaultID("SHOW_CARRIER_TAB", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                bCarrierMode = True
            End If

            ' With bDeliveryNotRequired set, this whole block is skipped and the flag stays as
            ' passed in. Unlike the update path, ALWAYS_DELIVER_ORDER here also forces
            ' DeliveryRequired to Yes.
            If typCustomerOrder._CreateConsignmentBeforeDespatch = False And bDeliveryNotRequired = False Then
                typCustomerOrder._CreateConsignmentBeforeDespatch = CBool(clsClientPreferences.GetClientPrefDefaultID("ALWAYS_DELIVER_ORDER", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))
                If typCustomerOrder._CreateConsignmentBeforeDespatch Then typCustomerOrder.DeliveryRequired = YesNoType.Yes
                If typCustomerOrder.DeliveryRequired = YesNoType.Yes And Not typCustomerOrder._CreateConsignmentBeforeDespatch Then
                    typCustomerOrder._CreateConsignmentBeforeDespatch = CBool(clsClientPreferences.GetClientPrefDefaultID("CREATE_CONSIGN_ON_SAVE", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID))
                End If
            End If
            ' added following logic to when order is shipping without creating the consign. Carrier ticket logic needs the stock allocations made for this order, so for carrier mode we need to create consignment
            ' and then make the stock allocation within CreateConsignments()
            If bCarrierMode = True Then
                'SCM-51 DO NOT create consignments yet.
                typCustomerOrder._CreateConsignmentBeforeDespatch = False
            End If

            ' Every fresh insert resets BackOrderNo to "00". Back orders keep the number set by
            ' the caller.
            If bFromBackOrder = False Then
                'do not calculate Order Nos in the back orders group, set to 00 unless it has been set before calling this function
                typCustomerOrder.BackOrderNo = "00"

            End If

            ' This call owns the transaction only when it is neither nested nor a back-order
            ' insert. The same condition guards the commit and the rollbacks further down.
            If bWithinTxn = False And bFromBackOrder = False Then
                If Not typConnection.dbcConnector.BeginTransaction Then
                    Return "False"
                End If
            End If

            'save address information
            typCustomerOrder.DestinationAddressID = clsAddress.SaveAddress(typCustomerOrder.DestinationAddress, typConnection)

            'make sure that destination addressid is updated in case it has changed within the update checklist processing
            typCustomerOrder.DestinationAddress.ID = typCustomerOrder.DestinationAddressID

            ' A saved address ID below zero leaves bReturn False, which skips the merge and every
            ' save that follows.
            If typCustomerOrder.DestinationAddressID > -1 Then
                bReturn = True
            End If

            'effective List (separates and merges back orders where necessary, unless the back order is being created from a previous back order when a part supply is made)
            If bFromBackOrder = False And bReturn = True Then
                ' Only fresh orders are passed to MergeBackOrders, before the header is inserted.
                bReturn = MergeBackOrders(typCustomerOrder, typConnection)
            End If

            If bReturn = True Then
                If bDespatch = True And typCustomerOrder.DeliveryRequired = YesNoType.Yes Then
                    typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.InTransit, typConnection)
                End If

                'insert record details
                sSQL = GetSQL_Insert_CustomerOrder(typCustomerOrder, typConnection)

                ' The new ID is read from the connector's Identity right after this insert, before
                ' any other statement runs. The lines, charges, packages and OrderNo update that
                ' follow all use it.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                'get this now!
                typCustomerOrder.ID = typConnection.dbcConnector.Identity
            End If


            ' bFinancialOnly and bDeleteLines are both False for a new order, so the line save
            ' always runs as a full save of every line.
            If bReturn = True Then
                bReturn = clsCustomerOrderLine.SaveCustomerOrderLines(typCustomerOrder, typConnection, bDespatch, False, False)
            End If

            If bReturn = True Then
                bReturn = clsCustomerOrderExtraCharges.SaveCustomerOrderExtraCharges(typCustomerOrder, typConnection)
            End If

            If bReturn = True And bDespatch = True Then
                bReturn = DespatchOrder(typCustomerOrder, typConnection)
            End If


            If bReturn = True Then
                'save order status information at the very end when all other info needed by that are inserted
                bReturn = clsCustomerOrderPackage.SaveCustomerOrderPackages(typCustomerOrder, bDespatch, typConnection)

            End If

            If clsClientPreferences.GetClientPrefDefaultID("SHOW_CARRIER_TAB", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then

                If bReturn = True Then
                    bReturn = clsCustomerOrderShipmentDetail.SaveOrderShipmentDetails(typCustomerOrder, typConnection)
                End If
            End If

            ' OrderNo is set only after the child rows exist, through a DECLARE, SET and UPDATE
            ' batch. A back order reuses its own OrderNo, quoted by Str2SQL. With the
            ' common-number preference on, the number comes from GenerateCommonNumber. Otherwise
            ' GenerateNumber's text is placed inside parentheses as SQL, using the CUSTOMER_ORDER
            ' key for the WMS system type and IMS_CUSTOMER_ORDER for any other type.
            If bReturn = True Then
                'get the latest OrderNo just in case it has been regenerated on back orders
                sSQL = "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
                If bFromBackOrder Then
                    sSQL &= "SET @OrderNo = " & typConnection.dbcConnector.Str2SQL(typCustomerOrder.OrderNo) & vbNewLine
                Else
                    If bUseCommnNo = True Then
                        sSQL &= " SET @OrderNo = (" & typConnection.dbcConnector.Str2SQL(clsCommonNumber.GenerateCommonNumber(typConnection)) & ")" & vbNewLine
                    Else
                        Select Case eSystemType
                            Case WMS_CommonFunction.e_SystemType.WMS
                                sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("CUSTOMER_ORDER", typConnection, "", "", False, "", 0, False) & ")" & vbNewLine
                            Case Else
                                sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("IMS_CUSTOMER_ORDER", typConnection, "", "", False, "", 0, False) & ")" & vbNewLine
                        End Select
                    End If


                End If

                sSQL &= "UPDATE CustomerOrder SET OrderNo = @OrderNo WHERE ID = " & typCustomerOrder.ID

                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' Fresh orders read OrderNo back so the object carries the number produced inside
                ' SQL. A back order already holds its number.
                If bFromBackOrder = False Then
                    'Get OrderNo
                    sSQL = "SELECT OrderNo FROM CustomerOrder WHERE ID = " & typCustomerOrder.ID


                    dsLastRecord = typConnection.dbcConnector.GetDataSet(sSQL)

                    If typConnection.dbcConnector.DatasetIsEmpty(dsLastRecord) = TrueFalseErrorType.False Then
                        typCustomerOrder.OrderNo = dsLastRecord.Tables(0).Rows(0).Item("OrderNo").ToString
                    End If

                End If
            End If

            If bReturn = True Then
                ' OrderNo is read again right before CreateBackOrder, so the back order is built
                ' from the stored number. For a fresh order this repeats the read above.
                If typCustomerOrder.CreateBackOrder Then

                    'Get OrderNo
                    sSQL = "SELECT OrderNo FROM CustomerOrder WHERE ID = " & typCustomerOrder.ID


                    dsLastRecord = typConnection.dbcConnector.GetDataSet(sSQL)

                    If typConnection.dbcConnector.DatasetIsEmpty(dsLastRecord) = TrueFalseErrorType.False Then
                        typCustomerOrder.OrderNo = dsLastRecord.Tables(0).Rows(0).Item("OrderNo").ToString
                    End If

                    'Create and insert Back Order if necessary
                    bReturn = CreateBackOrder(typCustomerOrder, typConnection) <> ""
                End If

            End If

            ' Same consignment rule as in UpdateCustomerOrder, applied after any back order has
            ' been created.
            If bReturn = True And (bDespatch = True Or typCustomerOrder._CreateConsignmentBeforeDespatch) And typCustomerOrder.DeliveryRequired = YesNoType.Yes And Not (clsClientPreferences.GetClientPrefDefaultID("DELIVERY_REQUIRED_NONTRANSPORT", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                bReturn = CreateConsignment(typCustomerOrder, typConnection)
            End If

            If bReturn = True Then
                'audit log last entry details
                Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Entry, typCustomerOrder.ID.ToString, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
            End If

            If bReturn = True And bDespatch = True Then
                Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Despatched, typCustomerOrder.ID.ToString, "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
            End If

            ' Runs only for back-order inserts tied to an existing consignment (ConsignmentID
            ' above zero) whose original consignment was split.
            If bReturn = True And bFromBackOrder = True And typCustomerOrder.ConsignmentID > 0 Then
                If typCustomerOrder._OrigConsignmentIsSplit = True Then
                    ''the following function will make sure that all batches in the back order are also present
                    ''in the original consignment. Otherwise stock transaction from ConsignmentlineID to originating 
                    ''customer order will fell over.
                    bReturn = SaveBackOrderAgainstConsignItems(typCustomerOrder, typConnection)
                End If
            End If

            If bReturn = True And bDespatch = True Then
                bReturn = EmailDespatchDocket(typCustomerOrder, typConnection, True)
            End If

            ' Back-order and nested inserts return here with the transaction still open. Their
            ' result only tells the caller whether to commit.
            If bFromBackOrder = False And bWithinTxn = False Then
                'Commit Transaction if everything is hunky dory
                If bReturn = True Then
                    bReturn = typConnection.dbcConnector.CommitTransaction()

                End If

                If bReturn = False Then

                    'Roll Back Transaction if it failed for any reason
                    typConnection.dbcConnector.RollbackTransaction()
                    ' After the rollback, a deadlock may be retried by a recursive call with
                    ' iRetryNumber plus one. That call starts its own transaction, because neither
                    ' bWithinTxn nor bFromBackOrder is set on this path. Recursion stops once
                    ' ShouldRetryDeadlock returns False. A deadlock that is not retried falls
                    ' through to "" without going to Err_Handler.
                    If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then


                        If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                            ' In all Highly unlikely case, if ever insert goes on continuous deadlock,
                            ' the calling shorts 'SH-XXXXXXX-IM' entry is required to be reset. 
                            ' so in this retry scenarios, it doesn't make sense to carry this invalid calling shorts number.
                            typCustomerOrder.DestinationAddress.ID = 0
                            Return InsertCustomerOrder(typCustomerOrder, bDespatch, eSystemType, typConnection, bFromBackOrder, bWithinTxn, bDeliveryNotRequired, iRetryNumber + 1)
                        End If
                    Else
                        'Send notify form regardless of user status.
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                        typConnection.dbcConnector.ClearErrorException()
                    End If

                    ' On failure the object's OrderNo may still hold a number read inside the
                    ' rolled-back transaction, although "" is returned.
                    Return ""
                End If
            End If

            ' For back-order and nested calls, a successful result returns OrderNo before anything
            ' is committed.
            If bReturn Then
                sReturn = typCustomerOrder.OrderNo
            Else
                sReturn = ""
            End If
        Catch ex As Exception
            ' The exception is tagged with the current OrderNo under "ExtraInfo" before reporting.
            ' sReturn is still "" here, because it is only set after the chain completes.
            If bFromBackOrder = False And bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            ex.Data.Item("ExtraInfo") = "OrderNo:" & typCustomerOrder.OrderNo
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

#End Region
    ''' <summary>
    ''' Occurs when Order process has completed, returning Information about the Order processed
    ''' </summary>
    Public Event OrderProcessed As OrderProcessedEventHandler
    ''' <summary>
    ''' Occurs when All Orders have finished processing
    ''' </summary>
    Public Event AllOrdersProcessed As AllOrdersProcessedEventHandler
    Private _bProcessingOrders As Boolean
    Public Event ProcessingComplete As EventHandler
End Class
