''' <summary>
''' Saves a batch of sales orders, and a list of removed order lines, inside one database
''' transaction. SaveBulkDetails opens the transaction and handles each order in turn. An existing
''' order has its record lock checked and its header updated, while a new order is inserted. After
''' the header, the order's lines are saved. Removed lines are deleted only after every order has
''' been saved. The helpers build SQL text and run it through ExecTransaction on the shared
''' connector, so they rely on the transaction SaveBulkDetails opened. Any step that returns False
''' ends the run, and everything is rolled back.
''' </summary>
Public Class clsSalesOrderBulk


    Public Shared Function SaveBulkDetails(ByVal lstOrders As List(Of cls_SalesOrder), ByVal lstDeletedLines As List(Of cls_SalesOrderLine), ByVal typConnection As clsConnectionVars) As Boolean
        Dim success As Boolean
        Dim msg As String = ""

        Try
            ' The lock type is looked up once here and reused for every order's lock check in the
            ' loop below.
            Dim lRecLockType As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", CType(5, ManageParameters.SearchParam_Types), "91", CType(6, ManageParameters.SearchParam_SortByTypes))
            Dim lR As Integer

            ' If the transaction cannot start, success stays False, so no order is touched and the
            ' rollback and error report below still run.
            success = typConnection.dbcConnector.BeginTransaction()

            If success Then
                For lR = 0 To lstOrders.Count - 1
                    ' An order with exactly one line takes that line's despatch date as its
                    ' delivery date. Orders with zero or several lines keep the DeliveryDate they
                    ' already hold.
                    If lstOrders(lR).SalesOrderLines.Count = 1 Then
                        lstOrders(lR).DeliveryDate = lstOrders(lR).SalesOrderLines(0).DespatchDate
                    End If
                    ' An ID above zero marks an order that already exists, so it is updated;
                    ' otherwise it is inserted, and the insert writes the new ID back onto the
                    ' object.
                    If lstOrders(lR).ID > 0 Then
                        ' Only a True result lets the update go ahead. False or Error warns the
                        ' user with the order number and stops the whole batch.
                        If clsRecordLock.CheckLock(lRecLockType, lstOrders(lR).ID, True, typConnection, msg, "", 0) <> DBConnector.TrueFalseErrorType.True Then
                            typConnection.chlHandler.MLMsg_Handler("clsSalesOrderBulk_1", MsgBoxStyle.Exclamation, lstOrders(lR).OrderNo)
                            success = False
                        End If
                        If success Then
                            success = UpdateSaleOrderHeader(lstOrders(lR), typConnection)
                        End If
                    Else
                        success = InsertSalesOrderHeader(lstOrders(lR), typConnection)
                    End If
                    ' Lines are saved after the header because SaveOrderLines stamps each line
                    ' with the order ID, which a new order gets only from the insert.
                    If success Then
                        success = SaveOrderLines(lstOrders(lR), typConnection)
                    End If
                    If Not success Then Exit For
                Next
            End If
            ' Deletions run only if every order saved, so a failed order also leaves its removed
            ' lines in place.
            If success Then
                For lR = 0 To lstDeletedLines.Count - 1
                    success = DeleteOrderLine(lstDeletedLines(lR), typConnection)
                    If Not success Then Exit For
                Next
            End If

            If success Then
                success = typConnection.dbcConnector.CommitTransaction
            End If
            ' This branch covers a failed begin, a failed step or a failed commit. It reports the
            ' connector's last stored error rather than an exception.
            If Not success Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' The exception path also rolls back, so partial writes from earlier orders are never
            ' committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return success
    End Function
    Private Shared Function InsertSalesOrderHeader(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim success As Boolean
        Dim strSQL As String = ""

        Try
            strSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine

            strSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("SALES_ORDER", typConnection, "", "", False, "", 0, False) & ")" & vbNewLine

            strSQL &= clsSalesOrder.GetSQL_Insert_SalesOrder(typSalesOrder, typConnection, False)
            success = typConnection.dbcConnector.ExecTransaction(strSQL)
            If success Then
                typSalesOrder.ID = typConnection.dbcConnector.Identity
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return success
    End Function
    ''' <summary>
    ''' Updates an existing header. Commitments are first rolled back using
    ''' _OrigOperationalStatusID, the status the order had before editing. SaveOrderLines later
    ''' reapplies them under the new status through ReApplyCommittments.
    ''' </summary>
    Private Shared Function UpdateSaleOrderHeader(ByVal typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars) As Boolean
        Dim strUpdate As String = ""
        Dim success As Boolean

        Try
            strUpdate = clsSalesOrderLine.GetSQL_RollbackCommitments(typSalesOrder.ID, 0, typSalesOrder._OrigOperationalStatusID, typConnection, True, False) & vbNewLine
            With typSalesOrder
                strUpdate &= "UPDATE SalesOrder SET " & vbNewLine
                strUpdate &= "  [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate) & vbNewLine
                strUpdate &= ", [CustomerID] = " & .CustomerID & vbNewLine
                strUpdate &= ", [WarehouseID] = " & .WarehouseID & vbNewLine
                strUpdate &= ", [OperationalStatusID] = " & .OperationalStatusID & vbNewLine
                strUpdate &= ", [FinancialStatusID] = " & .FinancialStatusID & vbNewLine
                strUpdate &= ", [LastUpdated] = getdate() " & vbNewLine
                strUpdate &= ", [LastUserID] = " & typConnection.chlHandler.UserID & vbNewLine
                ' In VB, CInt of a Boolean gives -1 for True and 0 for False. That integer is
                ' written into the flag column.
                strUpdate &= ", [TaxExemptFlag]  = " & CInt(.TaxExemptFlag) & vbNewLine
                strUpdate &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt) & vbNewLine
                strUpdate &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate) & vbNewLine
                strUpdate &= " WHERE "
                strUpdate &= " [ID] "
                strUpdate &= " = "
                strUpdate &= .ID

            End With
            success = typConnection.dbcConnector.ExecTransaction(strUpdate)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return success
    End Function
    ''' <summary>
    ''' Writes each line of one order and returns True only if every step succeeded. Each line is
    ''' updated or inserted, its recent-product entries are adjusted, and the order totals are
    ''' recomputed. After all lines, the order's lines are renumbered and its commitments reapplied.
    ''' </summary>
    Private Shared Function SaveOrderLines(ByVal typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars) As Boolean
        Dim strSQL As String = ""
        Dim success As Boolean
        Dim i As Integer

        Try
            For i = 0 To typSalesOrder.SalesOrderLines.Count - 1
                typSalesOrder.SalesOrderLines(i).SalesOrderID = typSalesOrder.ID
                If typSalesOrder.SalesOrderLines(i).ID > 0 Then
                    strSQL = GetSQL_UpdateOrderLine(typSalesOrder.SalesOrderLines(i), typConnection)
                Else
                    strSQL = clsSalesOrderLine.GetSQL_Insert_SalesOrderLine(typSalesOrder.SalesOrderLines(i), typConnection)
                End If
                success = typConnection.dbcConnector.ExecTransaction(strSQL)
                With typSalesOrder.SalesOrderLines(i)
                    ' VB And and Or evaluate both sides; this branch runs only if the quantity or
                    ' the product changed. For example, if the product goes from 12 to 15, product
                    ' 15 is recorded, and then product 12 is recorded too because it differs and
                    ' is above zero.
                    If success And ((Not ._OrigQtyOrdered = .QtyOrdered) Or (Not ._OrigProductID = .ProductID)) Then
                        success = clsSalesOrderLine.AddRecentProduct(.ProductID, typSalesOrder.WarehouseID, typConnection, -1)
                        If success And Not .ProductID = ._OrigProductID And ._OrigProductID > 0 Then
                            success = clsSalesOrderLine.AddRecentProduct(._OrigProductID, typSalesOrder.WarehouseID, typConnection, -1)
                        End If
                    End If
                End With
                If success Then
                    ' Totals are recomputed after each line rather than once, so they match the
                    ' lines already written when the loop stops early.
                    success = UpdateOrderTotals(typSalesOrder.ID, typConnection)
                End If
                If Not success Then Exit For
            Next
            If success Then
                ' The SET @LineNo = [LineNumber] = expression form adds one to the variable for
                ' each row and stores the result in that row. With @LineNo starting at 0, an order
                ' with three lines gets LineNumber values 1, 2 and 3, whatever gaps there were
                ' before.
                strSQL = " DECLARE @LineNo NVarChar(50) " & vbNewLine
                strSQL &= " SET @LineNo = 0 " & vbNewLine
                strSQL &= " UPDATE SalesOrderLine " & vbNewLine
                strSQL &= " " & vbTab & "SET @LineNo = [LineNumber] = CAST(@LineNo AS Bigint) + 1 " & vbNewLine
                strSQL &= " WHERE [SalesOrderID] = " & typSalesOrder.ID & vbNewLine & vbNewLine
                success = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If success Then
                ' Reapplies commitments under the order's current status. For an updated order,
                ' this follows the rollback done in UpdateSaleOrderHeader.
                success = clsSalesOrderLine.ReApplyCommittments(typSalesOrder.ID, typSalesOrder.OperationalStatusID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return success
    End Function
    ''' <summary>
    ''' Builds the UPDATE for one existing line by concatenating its values. Only DespatchDate goes
    ''' through Date2SQL, and Booleans become -1 or 0 through CInt. On an exception it returns a
    ''' call to LogCriticalError instead, which the caller then executes as the line's SQL.
    ''' </summary>
    Private Shared Function GetSQL_UpdateOrderLine(ByVal typLine As cls_SalesOrderLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typLine

                strSQL = " UPDATE [SalesOrderLine] "
                strSQL &= " SET "
                strSQL &= "  [ProductID] = " & .ProductID
                strSQL &= ", [ProductUOMID] = " & .ProductUOMID
                strSQL &= ", [QtyOrdered] = " & .QtyOrdered
                strSQL &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                strSQL &= ", [UnitCost] = " & .UnitCost
                strSQL &= ", [TaxID] = " & .TaxID
                strSQL &= ", [ExciseID] = " & .ExciseID
                strSQL &= ", [ExciseUnit] = " & .ExciseUnit
                strSQL &= ", [ExciseRate] = " & .ExciseRate
                strSQL &= ", [TaxRate] = " & .TaxRate
                strSQL &= ", [Tax] = " & .Tax
                strSQL &= ", [LineExtension] = " & .LineExtension
                strSQL &= ", [LineTotal] = " & .LineTotal
                strSQL &= ", [SOHQuantity] = " & .SOHQuantity
                strSQL &= ", [DiscPercentage] = " & .DiscPercentage
                strSQL &= ", [DiscountAmount] = " & .DiscountAmount
                strSQL &= ", [UnitPrice] = " & .UnitPrice
                strSQL &= ", [UnitPriceInclTax] = " & .UnitPriceInclTax
                strSQL &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                strSQL &= ", [ManualPrice] = " & CInt(.ManualPrice)
                strSQL &= ", [CataloguePrice] = " & CInt(.CataloguePrice)
                strSQL &= ", [WarehouseID] = " & .WarehouseID
                strSQL &= ", [ManualCost] = " & CInt(.ManualCost)
                strSQL &= ", [NonInventory] = " & CInt(.NonInventory)

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function
    ''' <summary>
    ''' Recomputes an order's totals from its lines and extra charges. Example: line extensions 100
    ''' and 50, line taxes 15 and 7.5, charge tax 2 and TotalExtraCharges 10 give SubTotal 150, Tax
    ''' 24.5 and TotalAmount 184.5. Because the lines are joined with INNER JOIN, an order with no
    ''' lines keeps its old totals.
    ''' </summary>
    Private Shared Function UpdateOrderTotals(ByVal lOrderID As Long, typConnection As clsConnectionVars) As Boolean
        Dim success As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "UPDATE SalesOrder SET SubTotal = Lines.SubTotal, Tax = Lines.Tax + ISNULL(Charges.Tax,0) " & vbNewLine
            strSQL &= " , TotalAmount = Lines.SubTotal + Lines.Tax + ISNULL(Charges.Tax,0) + TotalExtraCharges " & vbNewLine
            strSQL &= " FROM SalesOrder " & vbNewLine
            strSQL &= " INNER JOIN (SELECT SalesOrderID, SUM(LineExtension) AS SubTotal, SUM(Tax) AS Tax "
            strSQL &= " FROM SalesOrderLine WHERE SalesOrderID = " & lOrderID & vbNewLine
            strSQL &= " GROUP BY SalesOrderID " & vbNewLine
            strSQL &= ") AS Lines ON Lines.SalesOrderID = SalesOrder.ID " & vbNewLine
            ' The LEFT JOIN together with ISNULL treats an order with no extra-charge rows as
            ' having zero charge tax.
            strSQL &= " LEFT JOIN (SELECT SalesOrderID, SUM(Tax) AS Tax FROM SalesOrderExtraCharge WHERE SalesOrderID = " & lOrderID
            strSQL &= "GROUP BY SalesOrderID) AS Charges ON Charges.SalesOrderID = SalesOrder.ID " & vbNewLine
            strSQL &= " WHERE SalesOrder.ID = " & lOrderID
            success = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return success
    End Function
    ''' <summary>
    ''' Removes one line, choosing the action by how many lines its order still has in the database.
    ''' With zero lines it returns True and does nothing. With exactly one, it cancels the whole
    ''' order instead of deleting the line. With more, it deletes the line and then refreshes recent
    ''' products, commitments and totals.
    ''' </summary>
    Private Shared Function DeleteOrderLine(ByVal typOrderLine As cls_SalesOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim success As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT COUNT(ID) AS NumLines FROM SalesOrderLine WHERE SalesOrderID = " & typOrderLine.SalesOrderID
            Dim dsType As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsType)
                ' On a query error the error is reported and success stays False, so the caller
                ' rolls the batch back.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    If Val(dsType.Tables(0).Rows(0).Item("NumLines").ToString) = 0 Then
                        Return True
                    ElseIf dsType.Tables(0).Rows(0).Item("NumLines") = 1 Then
                        success = clsSalesOrder.CancelSalesOrder(typOrderLine.SalesOrderID, typConnection, True, True)
                    Else
                        ' The status is read from the database because the removed line carries
                        ' only its order ID, not the order's status.
                        Dim dsStatus As DataSet = typConnection.dbcConnector.GetDataSet("SELECT OperationalStatusID FROM SalesOrder WHERE ID = @ID", New Hashtable From {{"@ID", typOrderLine.SalesOrderID}})
                        Dim lStatusID As Long = CLng(Val(dsStatus.Tables(0).Rows(0).Item("OperationalStatusID").ToString))
                        strSQL = clsSalesOrderLine.GetSQL_RollbackCommitments(typOrderLine.SalesOrderID, 0, lStatusID, typConnection, True, False) & vbNewLine
                        ' Batch detail rows for this line go first, in the same statement batch as
                        ' the line delete and after the commitment rollback.
                        strSQL &= "DELETE FROM SalesOrderBatchDetail WHERE SalesOrderLineID = " & typOrderLine.ID & vbNewLine
                        strSQL &= "DELETE FROM SalesOrderLine WHERE ID = " & typOrderLine.ID
                        success = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If success Then
                            ' Here the line's own ID is passed as the last argument, where
                            ' SaveOrderLines passes -1.
                            success = clsSalesOrderLine.AddRecentProduct(typOrderLine._OrigProductID, typOrderLine.WarehouseID, typConnection, typOrderLine.ID)
                        End If
                        If success Then
                            success = clsSalesOrderLine.ReApplyCommittments(typOrderLine.SalesOrderID, lStatusID, typConnection)
                        End If
                        If success Then
                            ' Totals are recomputed only after the line is gone, so its amounts
                            ' drop out of the sums.
                            success = UpdateOrderTotals(typOrderLine.SalesOrderID, typConnection)
                        End If
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return success
    End Function


End Class
