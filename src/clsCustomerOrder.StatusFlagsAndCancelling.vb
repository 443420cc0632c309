' Builds and runs the SQL that moves customer orders between states: guarded status updates,
' print-count flags, release-for-picking toggles, despatch stock movements, a lookup used by an
' advanced text box, and cancelling. Several methods only return SQL text, and their callers join
' it into one batch that runs inside a transaction. That transaction lives on
' typConnection.dbcConnector, so any ExecTransaction call must fall between its BeginTransaction
' and its CommitTransaction or RollbackTransaction. CancelCustomerOrder first calls
' CanCancelCustomerOrder as a gate. It then updates the order and follows with stock, package,
' import-advice, consignment and audit steps, where each step runs only if the one before it
' succeeded.
Imports ICS_Security
Imports AdvancedTextBox
Imports ManageParameters
Imports System.Xml.Serialization
Imports CentralHandlerLibrary
Imports Newtonsoft.Json

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "DB Update Functions"

    ''' <summary>
    ''' Returns, but does not run, an UPDATE that changes FinancialStatusID only while the row still
    ''' holds eExistStatus, so running it against an order already in another status affects zero
    ''' rows. Both enum values are turned into row IDs through the CUSTOMER_ORDER_FINANCIAL_STATUS
    ''' parameter list, matched on NumField1.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Update_CustomerOrderFinStatus(ByVal lCustomerOrderID As Long, _
                                                              ByVal eStatus As eCustOrdFinancialStatus, _
                                                              ByVal eExistStatus As eCustOrdFinancialStatus, _
                                                              ByVal typConnection As clsConnectionVars) As String

        Dim mstrSQLQuery As String = ""
        Try

            mstrSQLQuery = "UPDATE CustomerOrder SET FinancialStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1, False)
            mstrSQLQuery &= " WHERE ID = " & lCustomerOrderID
            mstrSQLQuery &= " AND FinancialStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", eExistStatus, ManageParameters.ReturnTypes.NumField1, False)

        Catch ex As Exception
            ' If building the text fails, the caller still gets runnable SQL, which logs a
            ' critical error under this method's name instead of running a half-built UPDATE.
            mstrSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mstrSQLQuery

    End Function
    ''' <summary>
    ''' Uses the same guarded pattern as the financial version, for OperationalStatusID. Here the
    ''' enum values are mapped through clsCustomerOrderPhysicalStatusVariables.GetStatusID, and the
    ''' UPDATE only applies while the current value equals the mapped eExistStatus.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderOperStatus(ByVal lCustomerOrderID As Long, _
                                                                 ByVal eStatus As eCustOrdPhysicalStatus, _
                                                                 ByVal eExistStatus As eCustOrdPhysicalStatus, _
                                                                 ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Try

            strSQL = " UPDATE CustomerOrder SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eStatus, typConnection)
            strSQL &= " WHERE ID = " & lCustomerOrderID
            strSQL &= " AND OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eExistStatus, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Updates each order with its own call to the single-ID overload. There is no shared
    ''' transaction, so orders already updated stay updated if a later one fails. That overload
    ''' catches its own errors and returns False, so the loop carries on to the next ID.
    ''' </summary>
    Public Shared Sub UpdateFlags(ByVal lCustomerOrderIDs As List(Of Long), ByVal bPickingPrintedFlag As Boolean, _
                                  ByVal bDespatchFlag As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            For Each lCustomerOrderID In lCustomerOrderIDs
                UpdateFlags(lCustomerOrderID, bPickingPrintedFlag, bDespatchFlag, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets exactly one printed flag and increments its counter. Picking takes precedence: if both
    ''' Booleans are True, only the picking columns change. At least one of them must be True for
    ''' the SET clause to name a column.
    ''' </summary>
    Public Shared Function UpdateFlags(ByVal lCustomerOrderID As Long, ByVal bPickingPrintedFlag As Boolean, _
                                       ByVal bDespatchFlag As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            strSQL = "UPDATE CustomerOrder SET "
            If bPickingPrintedFlag Then
                ' The counter is raised relative to the stored value inside SQL, so each print
                ' adds one (for example, a PickSlipPrintCount of 2 becomes 3) without reading the
                ' row first.
                strSQL &= " OrderPrinted = " & 1
                strSQL &= ", PickSlipPrintCount = PickSlipPrintCount + 1 "
            ElseIf bDespatchFlag Then
                strSQL &= " DespatchDockedPrinted = " & 1
                strSQL &= ", DespatchPrintCount = DespatchPrintCount + 1 "
            End If
            strSQL &= " WHERE ID = " & lCustomerOrderID

            Return typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function PrintBulkPick_PostProcess(ByVal lBulkPickID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the bulk slip to the physical status whose NumField1 value is 6. If the parameter
    ''' lookup yields an ID below 1, it returns False before any SQL runs, so a slip is never given
    ''' a zero or negative status ID.
    ''' </summary>
    Public Shared Function PrintBulkDespatchDocket_PostProcess(ByVal lBulkPickID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False)
            If lStatusID < 1 Then
                Return False
            End If

            strSQL = "UPDATE CustomerOrderBulkSlip SET "
            strSQL &= " StatusID = " & lStatusID
            strSQL &= " WHERE ID = " & lBulkPickID

            Return typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Toggles ReleaseForPicking for a set of orders in one transaction. In security mode, an
    ''' assignment UPDATE is placed in front of the flag UPDATE so both succeed or fail together. An
    ''' audit entry is written per order, and a warning is shown when unflagging left some orders
    ''' untouched because they are assigned to a user.
    ''' </summary>
    Public Shared Function AlterReleaseForPickingFlag(ByVal lstCustomerOrderID As List(Of Long), ByVal bSetFlag As Boolean,
                                                      ByVal typConnection As clsConnectionVars,
                                                      Optional ByVal bIsAssignedToSecurity As Boolean = False,
                                                      Optional ByVal lUserID As Long = 0) As Boolean
        Try
            'Removes the picking flag, ensuring the customer ord.ID(s) haven't been assigned to a user OR sets the picking flag & stops release date being in the past
            Dim strSQL As String = ""

            ' The assignment statement must come first in the batch. In security mode the flag
            ' UPDATE drops its AssignedToID = 0 filter, so it matches rows whatever assignment the
            ' first statement gave them.
            If bIsAssignedToSecurity Then
                strSQL = GetSQL_IsAssignedToSecurityMode(lstCustomerOrderID, bSetFlag, typConnection, lUserID)
            End If

            strSQL &= GetSQL_AlterReleaseForPickingFlag(lstCustomerOrderID, bSetFlag, typConnection, bIsAssignedToSecurity)

            ' Begins the transaction before the batch. The audit writes below happen while it is
            ' still open, ahead of the commit.
            typConnection.dbcConnector.BeginTransaction()
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bOK Then
                ' Audit entries are written only after the batch succeeded. The action depends on
                ' bSetFlag: Allocated_To_Scanners when setting, UnAllocatedToScanners when
                ' clearing. Each entry's text carries the order number read back for that ID.
                For Each lCustomerOrderID In lstCustomerOrderID
                    clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order,
                                        IIf(bSetFlag, EnumAuditLog_Action.Allocated_To_Scanners, EnumAuditLog_Action.UnAllocatedToScanners),
                                        lCustomerOrderID, "OrderNo: " & GetCustomerOrderNumber(lCustomerOrderID, typConnection), typConnection, True)
                Next
            End If
            ' Commits only when everything before it succeeded. A failed commit also falls through
            ' to the rollback and the error report below.
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            'If coming through from the development side - tell the user?
            If Not bSetFlag And Not bIsAssignedToSecurity Then
                ' After unflagging outside security mode, the UPDATE skipped any order with
                ' AssignedToID > 0. This query finds whether at least one of the requested IDs is
                ' such an order, and TOP 1 is enough to decide. It runs whether or not the
                ' transaction committed.
                strSQL = "SELECT TOP 1 ID FROM CustomerOrder WHERE ID IN (" & String.Join(",", lstCustomerOrderID) & ")"
                strSQL &= " AND AssignedToID > 0 "
                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                ' True means no requested order is assigned, so every eligible row was unflagged.
                ' False means at least one was left flagged, and the user gets the
                ' UpdateReleaseForPickingFlag_1 message.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case DBConnector.TrueFalseErrorType.True
                        'Flag was returned and the customer ord.ID(s) haven't been assigned to a user.
                        Exit Select
                    Case DBConnector.TrueFalseErrorType.False
                        typConnection.chlHandler.MLMsg_Handler("UpdateReleaseForPickingFlag_1", MsgBoxStyle.Exclamation)
                        Exit Select
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                             typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End If

            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the flag UPDATE without running it. PickDateWanted is kept when it lies in the
    ''' future. Otherwise clearing sets it to NULL and setting moves it to now, so a released order
    ''' never carries a past pick date. Example: a date next week is kept either way; a date last
    ''' week becomes NULL when unflagging, or the current time when flagging.
    ''' </summary>
    Public Shared Function GetSQL_AlterReleaseForPickingFlag(ByVal lstCustomerOrderID As List(Of Long), ByVal bSetFlag As Boolean,
                                                             ByVal typConnection As clsConnectionVars,
                                                             ByVal bIsAssignedToSecurity As Boolean) As String
        Dim strSQL As String = ""
        Try
            'Removes the picking flag, ensuring the customer ord.ID(s) haven't been assigned to a user OR sets the picking flag & stops release date being in the past
            strSQL = "UPDATE CustomerOrder SET ReleaseForPicking = " & clsCommonFunctions.BooleanToYesNo(bSetFlag, typConnection)
            If Not bSetFlag Then
                'Remove from Picking List
                strSQL &= ", PickDateWanted = ( CASE "
                strSQL &= " WHEN  PickDateWanted > GetDate() THEN PickDateWanted "
                strSQL &= " ELSE NULL  END )  "
            Else
                'Add to Picking List
                strSQL &= ", PickDateWanted = ( CASE  "
                strSQL &= " WHEN PickDateWanted > GetDate() THEN PickDateWanted "
                strSQL &= " ELSE GetDate()  END )  "
            End If
            ' Only orders in the Awaiting_Picking physical status are touched. Outside security
            ' mode, only orders with AssignedToID = 0 are touched as well. LastUpdated is stamped
            ' in the same statement.
            strSQL &= ", LastUpdated = GetDate() WHERE ID IN(" & String.Join(",", lstCustomerOrderID) & ")"
            'Using the physical status instead of BulkPickSlipID to avoid the risk of either updating a bulk pick or customer order if they're 'diffrent' 
            strSQL &= " AND OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Awaiting_Picking, ManageParameters.ReturnTypes.NumField1, False)
            If Not bIsAssignedToSecurity Then
                strSQL &= " AND AssignedToID = 0"
            End If

        Catch ex As Exception
            ' On failure it returns an EXEC LogCriticalError call, so a caller that appends this
            ' text to its batch logs the failure instead of sending broken SQL.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the assignment half of a security-mode change. Setting the flag clears AssignedToID
    ''' to 0, and clearing it assigns the orders to lUserID, limited to Awaiting_Picking orders.
    ''' Each line ends with vbNewLine so that the flag UPDATE appended by the caller starts on its
    ''' own line of the batch.
    ''' </summary>
    Public Shared Function GetSQL_IsAssignedToSecurityMode(ByVal lstCustomerOrderID As List(Of Long), ByVal bSetFlag As Boolean, ByVal typConnection As clsConnectionVars, ByVal lUserID As Long) As String
        Dim strSQL As String = ""
        Try
            'Updating Customer Order  (If allocated to pick list and !bSetFlag then remove from pick list)
            strSQL = "UPDATE CustomerOrder SET " & vbNewLine
            If bSetFlag Then
                strSQL &= " AssignedToID = 0" & vbNewLine
            Else
                strSQL &= " AssignedToID = " & lUserID & vbNewLine
            End If
            strSQL &= ", LastUpdated = GetDate() WHERE ID IN(" & String.Join(",", lstCustomerOrderID) & ")" & vbNewLine
            strSQL &= " AND OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Awaiting_Picking, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Posts the stock movements for a despatch. Lines are turned into stock transactions and
    ''' inserted, and stock levels are updated only if the insert succeeded. No transaction is
    ''' opened here. bOK starts as False, so an exception thrown before the insert yields False.
    ''' </summary>
    Public Shared Function DespatchOrder(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean
        Dim lstTrans As List(Of cls_WMS_StockTransaction)
        Dim blnBinTransfer As Boolean
        Try
            lstTrans = New List(Of cls_WMS_StockTransaction)

            ' Checks the status the order had when it was loaded (_OrigOperationalStatusID), not
            ' its current value. An order that was already Picked is despatched as a bin transfer.
            If typCustomerOrder._OrigOperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
                blnBinTransfer = True
            End If

            lstTrans = clsCustomerOrderLine.PopulateStockTransactions(typCustomerOrder, blnBinTransfer, typConnection)
            bOK = clsStockTransaction.InsertStockTransactions(lstTrans, typConnection)

            If bOK Then
                'Update stock levels
                bOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstTrans, typConnection, False, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

#End Region

#Region "Usage Functions"
    ''' <summary>
    ''' Resolves an order either by ID or by its combined order number. For a code search, the query
    ''' is wrapped as a derived table so the WHERE clause can filter on the computed OrderNo alias.
    ''' TOP 2 lets the method tell one match from several, and more than one match returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [ID] "
            ' The OrderNo column returned is OrderNo and BackOrderNo joined by a hyphen. For
            ' example, OrderNo 1001 with BackOrderNo 2 gives 1001-2, and a code search must supply
            ' that full form.
            sSQL &= ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
            sSQL &= ", [PrincipalID] "
            sSQL &= " FROM "
            sSQL &= "   [CustomerOrder] "

            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [CustomerOrder].[ID] = " & lID
            Else
                sSQL &= " ) As [CustomerOrder] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                ' Val turns sSearch2 into a number, and non-numeric text gives 0, which skips the
                ' filter. Trim(Str(...)) rebuilds the text from that number, so only the numeric
                ' value reaches the SQL. Str(12) gives " 12", and Trim removes the leading space.
                If Val(sSearch2) > 0 Then
                    sSQL &= " AND PrincipalID = " & Trim(Str(Val(sSearch2)))
                End If
            End If

            Dim dsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' No match exits the Select and falls through to Return False, leaving the ByRef
                ' arguments as the caller passed them.
                Case DBConnector.TrueFalseErrorType.True
                    Exit Select
                Case DBConnector.TrueFalseErrorType.False
                    If dsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' On a single match, the ByRef values are overwritten: sCode gets the combined
                    ' order number, sDescription is cleared, and lID gets the row's ID.
                    sCode = CStr(dsData.Tables(0).Rows(0).Item("OrderNo"))
                    sDescription = ""
                    lID = CLng(dsData.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns an empty string when the order may be cancelled, and otherwise a multilingual
    ''' message giving the reason. The checks run in order: already cancelled, financial status must
    ''' be Priced or Entered, then the bulk pick slip must not be held by a user. An exception
    ''' returns ex.Message, so callers treat any failure as a refusal.
    ''' </summary>
    Public Shared Function CanCancelCustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnMessage As String = ""
        Try

            If typCustomerOrder.OperationalStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection) Then
                strReturnMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_1")
                Return strReturnMessage
            End If

            'Shorthands...
            clsWMS_Variables.Initialise(typConnection)
            'Check the Financial Status 
            If typCustomerOrder.FinancialStatusID <> clsWMS_Variables._lCustOrdFinStatusID_Priced And _
                typCustomerOrder.FinancialStatusID <> clsWMS_Variables._lCustOrdFinStatusID_Entered Then
                ' Uses the IDs that clsWMS_Variables holds after the Initialise call just above,
                ' so that call must come before these comparisons.
                strReturnMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_2")
                Return strReturnMessage
            End If


            If typCustomerOrder.BulkPickSlipID > 0 Then
                Dim typBulkPick As cls_CustomerOrderBulkSlip = Nothing
                typBulkPick = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(typCustomerOrder.BulkPickSlipID, typConnection)

                'If allocated to a user and is not in unallocated state
                If typBulkPick.AssignedToID > 0 And typBulkPick.StatusID <> clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 5, ManageParameters.ReturnTypes.NumField1, False) Then
                    'Tell user to unallocate from operative first....
                    Dim typUser As ICS_Security.cls_User
                    typUser = ICS_Security.clsUser.GetUser(typBulkPick.AssignedToID)
                    ' Refuses when the order's bulk slip is assigned to a user and its status
                    ' differs from the physical status whose NumField1 value is 5. The message
                    ' names the slip number and that user's username.
                    strReturnMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_4", {typBulkPick.SlipNumber, typUser.Username})
                    Return strReturnMessage
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strReturnMessage = ex.Message
        End Try

        Return strReturnMessage
    End Function

    ''' <summary>
    ''' Cancels one order. It reloads the order, gates on CanCancelCustomerOrder, then in one
    ''' transaction updates the order and slip, reverses stock or commitments, cancels packages,
    ''' posts advices for imported lines, updates any consignment and writes an audit entry. With
    ''' bWithinTxn True, the caller owns the transaction and this method never begins, commits or
    ''' rolls back.
    ''' </summary>
    Public Shared Function CancelCustomerOrder(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars,
                                               Optional bWithinTxn As Boolean = False) As Boolean

        Dim bSuccess As Boolean
        Try
            Dim strSQL As String = ""

            ' Caches the cancelled financial status ID in a shared field the first time it is
            ' needed. A value of 0 means it has not been looked up yet.
            If _lCancelledFinStatusID = 0 Then
                _lCancelledFinStatusID = typConnection.prmParameters.GetParamID("CUSTOMER_ORDER_FINANCIAL_STATUS",
                                                                                    ManageParameters.SearchParam_Types.NumField1,
                                                                                    eCustOrdFinancialStatus.Cancelled_not_paid,
                                                                                    ManageParameters.SearchParam_SortByTypes.Code)
            End If

            Dim lPhysicalStatusID_Cancelled As Long = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection)

            ' Reloads the order from the database rather than relying on a caller's copy. The row
            ' at index 0 of the populated list is the order acted on.
            strSQL = GetSQL_CustomerOrder(typConnection, " WHERE ID = " & lCustomerOrderID)

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.Populate_CustomerOrderList(dsData, typConnection, 0)(0)

            'Security Checks
            Dim strDeletionMsg As String = clsCustomerOrder.CanCancelCustomerOrder(typCustomerOrder, typConnection)
            ' The security check runs before any transaction is opened, so a refusal leaves
            ' nothing to roll back.
            If strDeletionMsg <> "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, strDeletionMsg, MsgBoxStyle.Critical)
                Return False
            End If

            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction() Then
                    Return False
                End If
            End If

            ' One batch sets the cancelled physical and financial statuses, detaches the order
            ' from its bulk slip, records the user and stamps LastUpdated. When a slip was
            ' attached, it also stamps that slip's LastUpdated.
            strSQL = " UPDATE CustomerOrder "
            strSQL &= " SET OperationalStatusID = " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, typConnection)
            strSQL &= ", FinancialStatusID = " & _lCancelledFinStatusID & ", BulkPickSlipID = 0 "
            strSQL &= ", LastUserID = " & typConnection.chlHandler.UserID
            strSQL &= ", LastUpdated = GetDate() "
            strSQL &= " WHERE ID = " & lCustomerOrderID & vbNewLine

            'Update either the pick slip or return slip's Last Updated flag
            If typCustomerOrder.BulkPickSlipID > 0 Then
                strSQL &= " UPDATE CustomerOrderBulkSlip SET LastUpdated = GetDate() WHERE ID = " & typCustomerOrder.BulkPickSlipID
            End If

            'Process
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            Dim dsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            ' Only a query error aborts here. An order with no lines continues, and the order
            ' UPDATE above is rolled back only when this method owns the transaction.
            If typConnection.dbcConnector.DatasetIsEmpty(dsLines) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If

            ' typCustomerOrder was read before the UPDATE, so this branches on the order's
            ' previous physical status, by that status's NumField1 value. Values 6, 7 and 9 only
            ' create cancelling transactions. Value 5 rolls back commitments and then creates
            ' cancelling transactions. Every other value only rolls back commitments. Each step
            ' runs only while bSuccess is still True.
            Select Case Val(clsCustomerOrderPhysicalStatusVariables.GetStatus(typCustomerOrder.OperationalStatusID, ReturnTypes.ID, typConnection))
                Case 6, 7, 9
                    'Create cancelling transactions
                    If bSuccess Then
                        bSuccess = clsCustomerOrder.CreateCancellingTransactions(typCustomerOrder, dsLines, False, typConnection, lPhysicalStatusID_Cancelled)
                    End If
                Case 5
                    If bSuccess Then
                        strSQL = clsCustomerOrderLine.GetSQL_RollbackCommitments(typCustomerOrder.ID, True,
                                                                                    typCustomerOrder.DispatchBinID,
                                                                                    typConnection, True, False, False)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                    'Create cancelling transactions
                    If bSuccess Then
                        bSuccess = clsCustomerOrder.CreateCancellingTransactions(typCustomerOrder, dsLines, True, typConnection, lPhysicalStatusID_Cancelled)
                    End If
                Case Else
                    If bSuccess Then
                        strSQL = clsCustomerOrderLine.GetSQL_RollbackCommitments(typCustomerOrder.ID, False,
                                                                                    typCustomerOrder.DispatchBinID, typConnection, True, False, False)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
            End Select

            'Cancel the package as it hasn't been physically dispatched and confirmed...
            If bSuccess Then
                ' Runs only when the earlier steps succeeded, keeping the chain where one failure
                ' stops everything after it.
                bSuccess = UpdateCustomerOrderPackages(typCustomerOrder, 0, True, False, typConnection)
            End If

            'Imported File
            If bSuccess AndAlso typCustomerOrder.OrderImported = 1 Then

                Dim strMessage As String = ""
                strMessage = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_3")

                ' For imported orders, each line that carries a nonzero TransactionRequestID gets
                ' a transaction advice of type "E" for its ordered quantity, with the
                ' CancelCustomerOrder_3 message. The loop stops at the first failed advice.
                strSQL = "SELECT CustomerOrderLine.QtyOrdered, TransactionRequestID FROM CustomerOrderLine WHERE CustomerOrderID = " & typCustomerOrder.ID
                strSQL &= " AND TransactionRequestID <> 0 "

                dsLines = typConnection.dbcConnector.GetDataSet(strSQL)

                gcmlFunction.MakeDefault(dsLines, "")

                Dim lCtr As Integer
                For lCtr = 0 To dsLines.Tables(0).Rows.Count - 1
                    Dim drData As DataRow
                    drData = dsLines.Tables(0).Rows(lCtr)

                    bSuccess = clsGMStockTransactionAdvice.AddTransactionAdvice(CLng(drData.Item("TransactionRequestID")), "E",
                                                                                CDec(drData.Item("QtyOrdered")), "", "", "", strMessage, typConnection)
                    If Not bSuccess Then Exit For

                    drData = Nothing
                Next
            End If

            If bSuccess Then
                'Check status of Cosignment... must be cancelled as well
                strSQL = "SELECT ID, FinancialStatusID, PhysicalStatusID FROM TMS_Consignment WHERE CustomerOrderID = " & lCustomerOrderID
                ' Looks for a linked consignment whose physical status is not the one with
                ' NumField1 value -1. Only the first returned row is examined and updated.
                strSQL &= " AND PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1,
                                                          ManageParameters.ReturnTypes.NumField1, False)

                dsData = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                             typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bSuccess = False
                    Case DBConnector.TrueFalseErrorType.False
                        Select Case CType(clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", CLng(dsData.Tables(0).Rows(0).Item("FinancialStatusID")), ManageParameters.ReturnTypes.NumField1, False), eConsignFinStatus)
                            'cancel the consignment if order is cancelled and the Consignment has not been invoiced (>3)
                            'If the Sales invoice has been created then this M&S process has to mark the note as Cancelled NOT deleted.......
                            'as the cancelling of the sales invoice has to be tied into the M&S process.
                            Case eConsignFinStatus.Cancelled, eConsignFinStatus.Entered, eConsignFinStatus.Priced
                                Dim eConsignOperStatusID As eConsignOperStatus
                                ' For consignments not yet invoiced, the physical statuses
                                ' AccountingOnly, DocCreated and Picked are collapsed to
                                ' AccountingOnly, and any other physical status is kept. The
                                ' financial status passed on is the value 99 cast to
                                ' eConsignFinStatus.
                                Select Case CType(clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", CLng(dsData.Tables(0).Rows(0).Item("PhysicalStatusID")), ManageParameters.ReturnTypes.NumField1, False), eConsignOperStatus)
                                    Case eConsignOperStatus.AccountingOnly, eConsignOperStatus.DocCreated, eConsignOperStatus.Picked
                                        eConsignOperStatusID = eConsignOperStatus.AccountingOnly
                                    Case Else
                                        eConsignOperStatusID = CType(clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", CLng(dsData.Tables(0).Rows(0).Item("PhysicalStatusID")), ManageParameters.ReturnTypes.NumField1, False), eConsignOperStatus)
                                End Select
                                bSuccess = clsConsignment.UpdateConsigmmentStatus(CLng(dsData.Tables(0).Rows(0).Item("ID")), eConsignOperStatusID, typConnection, CType(99, eConsignFinStatus), True, False, DateTime.MinValue)

                            Case Else
                                ' Any other consignment financial status has its consignment set
                                ' to Cancelled for both the physical and the financial status.
                                bSuccess = clsConsignment.UpdateConsigmmentStatus(CLng(dsData.Tables(0).Rows(0).Item("ID")), eConsignOperStatus.Cancelled, typConnection, eConsignFinStatus.Cancelled, True, False, DateTime.MinValue)

                        End Select
                    Case DBConnector.TrueFalseErrorType.True
                        Exit Select
                End Select
            End If

            If bSuccess Then
                'Log in audit log
                clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order, EnumAuditLog_Action.Cancel,
                                     CStr(typCustomerOrder.ID), "Order No: " & typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, typConnection, True)
            End If

            ' Commit and rollback happen only when this method opened the transaction. The
            ' connector's error is reported only when it holds an exception, since a refusal or
            ' step failure can leave it empty.
            If Not bWithinTxn Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
            ' An exception rolls back only a transaction this method owns. Inside a caller's
            ' transaction, the caller decides what to do with the returned False.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bSuccess

    End Function

#End Region

End Class
