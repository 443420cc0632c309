' Moves stock order lines between the database and cls_StockOrderLine objects, and keeps the WMS
' on-order figures in step when an order is saved. For reading, GetStockOrderLines runs
' grid-defined SQL and gives new rows negative temporary IDs, then PopulateLines turns each row
' into an object through Populate_StockOrderLine and can attach batch details. For saving,
' SaveStockOrderLines first runs rollback SQL from GetSQL_RollbackStockOrderLines to take the
' stored lines back out of the on-order figures. It then deletes, updates or inserts each line
' with the GetSQL_* builders and applies on-order quantities again. The only shared state is the
' cached non-traceable parameter ID.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Every member is Shared, so the class is used without creating instances. Each method takes a
''' clsConnectionVars and uses its dbcConnector for SQL and its chlHandler for error reporting.
''' </summary>
Public Class clsStockOrderLine

    ''' <summary>
    ''' Cached ID of the PROD_TRACEABILITY parameter row whose three number fields all equal the No
    ''' value. Once it is non-zero, GetSQL_RollbackStockOrderLines stops querying for it and every
    ''' later call in the process reuses it. While no such row exists it stays 0, so the lookup runs
    ''' on every call and the rollback SQL compares TraceabilityID against 0.
    ''' </summary>
    Private Shared _lNonTraceableID As Long

    '************************************************************************************************
    'Date Written:  26 Oct 2005
    'Purpose     :  To create a StockOrderLine object
    'Params      :  Information to populate the type from
    'Returns     :  Populated type holding the StockOrderLine details
    '************************************************************************************************
    Public Shared Function Populate_StockOrderLine(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Long = 0) As cls_StockOrderLine

        ' Created before the Try so that an object is returned in every case: when the view is
        ' missing, when the row is out of range, and when a column read fails part way.
        Dim typStockOrderLine As New cls_StockOrderLine
        Dim dtrStockOrderLine As DataRowView

        Try
            ' OrElse keeps dtvLines.Table from being read when dtvLines is Nothing. The error
            ' passed to Err_Handler here is whatever the connector last recorded, not an exception
            ' raised by this method.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf dtvLines.Count > iRow Then
                ' iRow is a Long but the DataView indexer takes an Integer, hence CInt. A value
                ' above Integer.MaxValue cannot reach this line, because Count is an Integer and
                ' the test above already fails.
                dtrStockOrderLine = dtvLines.Item(CInt(iRow))
                With typStockOrderLine

                    ' Columns assigned directly must exist and hold a value the property type
                    ' accepts. A missing column or a DBNull in a numeric field raises an exception
                    ' that the Catch reports. Every field after that point then keeps its default.
                    .ID = dtrStockOrderLine.Item("ID")
                    ' ToString turns DBNull into an empty string, so text columns read this way
                    ' tolerate nulls.
                    .LineNumber = dtrStockOrderLine.Item("LineNumber").ToString
                    .StockOrderID = dtrStockOrderLine.Item("StockOrderID")
                    .ProductID = dtrStockOrderLine.Item("ProductID")
                    .QtyOrdered = dtrStockOrderLine.Item("QtyOrdered")
                    .ProductUOMID = dtrStockOrderLine.Item("ProductUOMID")
                    .SOHQtyOrdered = dtrStockOrderLine.Item("SOHQtyOrdered")
                    .QtyConfirmed = dtrStockOrderLine.Item("QtyConfirmed")
                    .SOHQtyConfirmed = dtrStockOrderLine.Item("SOHQtyConfirmed")
                    .QtyReceived = dtrStockOrderLine.Item("QtyReceived")
                    .SOHQtyReceived = dtrStockOrderLine.Item("SOHQtyReceived")
                    ' The date columns are copied only when not null; otherwise the property keeps
                    ' its default, and the SQL builders later pass that default to Date2SQL as it
                    ' stands.
                    If IsDBNull(dtrStockOrderLine.Item("OriginalDate")) = False Then
                        .OriginalDate = dtrStockOrderLine.Item("OriginalDate")
                    End If
                    If IsDBNull(dtrStockOrderLine.Item("ShippingDate")) = False Then
                        .ShippingDate = dtrStockOrderLine.Item("ShippingDate")
                    End If
                    .LineStatusID = dtrStockOrderLine.Item("LineStatusID")
                    If IsDBNull(dtrStockOrderLine.Item("ETADate")) = False Then
                        .ETADate = dtrStockOrderLine.Item("ETADate")
                    End If
                    .CustomerOrderID = dtrStockOrderLine.Item("CustomerOrderID")
                    .UnitCost = dtrStockOrderLine.Item("UnitCost")
                    .JobNoID = dtrStockOrderLine.Item("JobNoID")
                    .Notes = dtrStockOrderLine.Item("Notes").ToString
                    .OrigStockOrderLineID = dtrStockOrderLine.Item("OrigStockOrderLineID")
                    .ServiceQuantity = dtrStockOrderLine.Item("ServiceQuantity")
                    .ServiceID = dtrStockOrderLine.Item("ServiceID")
                    .ServiceRate = dtrStockOrderLine.Item("ServiceRate")
                    .FixedServiceAmount = dtrStockOrderLine.Item("FixedServiceAmount")
                    .ServiceUOMID = dtrStockOrderLine.Item("ServiceUOMID")
                    .LineExtendedCost = dtrStockOrderLine.Item("LineExtendedCost")
                    .Tax = dtrStockOrderLine.Item("Tax")
                    .LineTotal = dtrStockOrderLine.Item("LineTotal")
                    .TaxID = dtrStockOrderLine.Item("TaxID")
                    .ProductDesc = dtrStockOrderLine.Item("ProductDesc").ToString
                    .GMPurchaseOrderID = dtrStockOrderLine.Item("GMPurchaseOrderID")
                    .CustomerLineRef = dtrStockOrderLine.Item("CustomerLineRef").ToString
                    .CustomerOrderedQty = dtrStockOrderLine.Item("CustomerOrderedQty")
                    .CustomerOrderedProductCode = dtrStockOrderLine.Item("CustomerOrderedProductCode").ToString
                    .ManualOverride = dtrStockOrderLine.Item("ManualOverride")
                    ' Fields with a leading underscore take values that the line SQL computes or
                    ' joins in, not stored StockOrderLine columns. GetSQL_StockOrderLine, for
                    ' example, returns the literal 0 as QtyBackOrder.
                    ._QtyBackOrder = dtrStockOrderLine.Item("QtyBackOrder")
                    ' Val works on the text form, so a DBNull (empty text) becomes 0 and other
                    ' text yields its leading numeric part. These reads therefore do not throw on
                    ' null.
                    ._TraceabilityID = Val(dtrStockOrderLine.Item("TraceabilityID").ToString)
                    ._TaxPercentage = CDbl(gcmlFunction.GetValue(dtrStockOrderLine.Item("TaxPercentage").ToString, -1))
                    ' ProductCode is the one column checked for presence, so a view built without
                    ' it still populates, leaving the property at its default.
                    If dtvLines.Table.Columns.Contains("ProductCode") Then
                        ._ProductCode = CStr(dtrStockOrderLine.Item("ProductCode").ToString)
                    End If
                    ._ProductGroupID = Val(dtrStockOrderLine.Item("ProductGroupID").ToString)
                    ._ProductWeight = Val(dtrStockOrderLine.Item("ProductWeight").ToString)
                    ._ProductVolume = Val(dtrStockOrderLine.Item("ProductVolume").ToString)
                    .UnitSell = dtrStockOrderLine.Item("UnitSell")
                    .CustomerPONumber = dtrStockOrderLine.Item("CustomerPONumber").ToString
                    .CustomerProductCode = dtrStockOrderLine.Item("CustomerProductCode").ToString
                    .CustomerLineNo = dtrStockOrderLine.Item("CustomerLineNo").ToString
                    .IsReceiveZero = dtrStockOrderLine.Item("IsReceiveZero").ToString
                End With
            End If

        Catch e As Exception
            ' The failure is reported and swallowed. The caller still receives the object, filled
            ' only up to the column that failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return typStockOrderLine

    End Function

    ''' <summary>
    ''' Saves every line of typStockOrder in a fixed order: one rollback statement first, then for
    ''' each line its own delete, update or insert, the on-order updates, the batch detail and
    ''' pre-planning saves, and for imported receipts a receipt advice. Each ExecTransaction call is
    ''' separate, so a failure part way stops the loop with earlier lines already written. The
    ''' return value is the result of the last step that ran.
    ''' </summary>
    Public Shared Function SaveStockOrderLines(ByVal typStockOrder As cls_StockOrder, _
                                               ByVal bEditingReceipted As Boolean, _
                                               ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean
        Dim iLoop As Integer
        Dim sSQLInstruction As String = ""
        Dim lPrincipalID As Long = typStockOrder.PrincipalID
        ' Passed to the rollback builder. When True, the two on-order subtractions there are left
        ' out and only the batch detail rollback SQL is produced.
        Dim bWasException As Boolean = False
        ' Limits the rounding log to the first line that differs in each save.
        Dim bLogged As Boolean = False

        Try
            '//If the original stock order status was receipted we was an exception and couldn't delete all the data
            If typStockOrder._OrigStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, 4, False) Then bWasException = True

            ' The three branches are exclusive and choose the first statement. Editing a receipted
            ' order only clears the order's StockOrderBatchDetail rows. An ordinary order gets the
            ' full rollback SQL. A stock return gets only the batch-detail delete SQL from
            ' clsStockOrderBatchDetail. bWasException was set just above by comparing the order's
            ' original status with the ID that clsParamVar.GetID returns for those arguments.
            If bEditingReceipted = True Then
                sSQLInstruction = " DELETE FROM [StockOrderBatchDetail] WHERE [StockOrderID] = " & typStockOrder.ID & vbNewLine & vbNewLine

            ElseIf typStockOrder.IsStockReturn = YesNoType.No Then
                '//For normal stock orders, call the generic function to remove order information from WMS
                sSQLInstruction = GetSQL_RollbackStockOrderLines(typStockOrder.ID, typConnection, False, bWasException)
            Else
                '//Stock returns can only arise through the RIK so we don't need the generic rollback, they will not move WMS lines anyway
                sSQLInstruction &= clsStockOrderBatchDetail.GetSQL_DeleteStockOrderBatchDetails(typStockOrder.ID, typConnection, False)
            End If

            ' The rollback reads StockOrderLine as it was stored before this save, so it must run
            ' before any line is rewritten. Run afterwards, it would subtract the new quantities
            ' instead of the old ones.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQLInstruction)

            If bResult = False Then
                Return False
            End If

            ' A missing line array counts as failure, even though the rollback above has already
            ' been applied. An empty array skips the loop, and the rollback's result is returned.
            If typStockOrder.StockOrderLines Is Nothing Then Return False

            '****************************************************************************
            'loop thru the Stock Order Lines and insert into the DB if and only if
            'the array holds any non-empty values
            '****************************************************************************
            For iLoop = 0 To typStockOrder.StockOrderLines.Length - 1
                With typStockOrder.StockOrderLines(iLoop)

                    ' Compares the total with gcmlFunction.RoundNumber applied to it. Only the
                    ' first differing line is logged, and the save carries on either way.
                    If .LineTotal <> CDbl(gcmlFunction.RoundNumber(.LineTotal, -1)) And Not bLogged Then
                        LogRoundingIssue(typStockOrder, typStockOrder.StockOrderLines(iLoop), typConnection)
                        bLogged = True
                    End If

                    ' Set before any SQL is built, so both inserted and updated lines carry this
                    ' order's ID.
                    .StockOrderID = typStockOrder.ID

                    ' The stock-on-hand quantities are recomputed from each entered quantity and
                    ' the line's unit of measure before the SQL is built. This way the stored SOH
                    ' columns and the on-order updates below use the same converted figures.
                    .SOHQtyConfirmed = CDbl(clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, CDec(.QtyConfirmed), typConnection))
                    .SOHQtyOrdered = CDbl(clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, CDec(.QtyOrdered), typConnection))
                    .SOHQtyReceived = CDbl(clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, CDec(.QtyReceived), typConnection))

                    ' Deleted lines are removed by ID. A deleted line that was never saved has an
                    ' ID of 0 or less, so its DELETE matches no row. Such lines still reach the
                    ' batch detail and pre-planning saves further down.
                    If ._IsDeleted = True Then
                        '//Delete Stock Order Lines marked for deletion
                        sSQLInstruction = GetSQL_Delete_StockOrderLine(typStockOrder.StockOrderLines(iLoop), typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLInstruction)

                    ' Only lines with an ID of 0 or less are inserted, which includes the negative
                    ' temporary IDs of new grid rows. Any positive ID is updated by that ID.
                    ElseIf .ID > 0 Then
                        '//If we are editing an order which has already been saved then update the Stock Order Line if it has changed
                        sSQLInstruction = GetSQL_Update_StockOrderLine(typStockOrder.StockOrderLines(iLoop), typConnection) & vbNewLine & vbNewLine
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLInstruction)

                    Else
                        '//Insert lines which are new or were added during editing
                        sSQLInstruction = GetSQL_Insert_StockOrderLine(typStockOrder.StockOrderLines(iLoop), typConnection) & vbNewLine & vbNewLine
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLInstruction)
                        ' Identity is read straight after the insert so the line object replaces
                        ' its temporary ID with the database one. The batch detail and
                        ' pre-planning saves below receive the order and this line's index, and so
                        ' work with the new ID.
                        .ID = typConnection.dbcConnector.Identity
                    End If

                    '****************************************************************************
                    'Stop looping thru if any database access fails
                    '****************************************************************************
                    If bResult = False Then Exit For

                    '//Stock Order Lines can be added in an edited order or in a non-RIK Receipt without the lines being put on order so we need to look at the WMS staging tables
                    If typStockOrder._IsReceipt = False And bEditingReceipted = False And ._IsDeleted = False Then

                        '//Update the ProductWarehouse table and ProductWarehouseBatch table to increase the QtyOnOrder if the amount ordered is different to the amount originally ordered
                        If typStockOrder.IsStockReturn = YesNoType.No Then

                            ' On-order quantities are applied only when all of these hold: the
                            ' line is not deleted, the order is not a receipt, it is not being
                            ' edited after receipt, and it is not a stock return. The order's
                            ' current status must also differ from the ID clsParamVar.GetID
                            ' returns here, the same ID the rollback SQL excludes.
                            If Not typStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, 4, False) Then

                                ' Applies the line's whole SOH ordered quantity at
                                ' product-warehouse level. The statement itself comes from
                                ' clsProductWarehouse.
                                sSQLInstruction = clsProductWarehouse.GetSQL_Update_OnOrderField(lPrincipalID, typStockOrder.WarehouseID, .ProductID, .SOHQtyOrdered, False, typConnection, True)
                                bResult = typConnection.dbcConnector.ExecTransaction(sSQLInstruction)
                                If bResult = False Then Exit For

                                ' Starts from the line's whole SOH quantity and subtracts each
                                ' batch that is tracked on the batch table itself. The remainder
                                ' is applied through clsProductWarehouseBatch below. Example: 100
                                ' ordered of a traceable product with batches of 30 and 50 after
                                ' conversion leaves 20.
                                Dim iRemainingOnOrderQty As Decimal = CDec(.SOHQtyOrdered)

                                ' Each batch quantity is converted with the line's ProductUOMID
                                ' and written back to typOrderBatch.SOHQtyOrdered. The batch
                                ' object therefore already holds the converted value when the
                                ' batch details are saved later in this iteration.
                                For Each typOrderBatch As cls_StockOrderBatchDetail In .BatchDetailLines
                                    Dim iSOHBatchQty As Decimal

                                    '//Convert the Quantity to SOH UOM
                                    iSOHBatchQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, CDec(typOrderBatch.QtyOrdered), typConnection)

                                    typOrderBatch.SOHQtyOrdered = CDbl(iSOHBatchQty)

                                    '//If the batch is traceable then update the batch QtyOnOrder too
                                    If clsProductTraceability.GetProductTraceabilityRule(.[_TraceabilityID], typConnection).IsTraceable Then
                                        '//Deduct the quantity of the order line which has just gone to the batch table
                                        iRemainingOnOrderQty -= typOrderBatch.SOHQtyOrdered

                                    ElseIf typOrderBatch.GradeID > 0 Then
                                        '//Non-traceable products with a grade have extra entries on the WMS batch table
                                        '//We therefore need to increase the OnOrderQty on WMS batch table too
                                        iRemainingOnOrderQty -= typOrderBatch.SOHQtyOrdered
                                    End If
                                Next typOrderBatch

                                ' Only a positive remainder is written. When the batches cover the
                                ' whole line quantity, or more, no further batch-level update is
                                ' made.
                                If iRemainingOnOrderQty > 0 Then
                                    '//Update the corresponding WMS_ProdWHBatch record to increase the QtyOnOrder by the amount remaining on the order line if not yet done
                                    '//This handles the situation where the product is non-traceable and doesn't have a record in the StockOrderBatchDetails table
                                    sSQLInstruction = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typStockOrder.PrincipalID, typStockOrder.WarehouseID, .ProductID, "", 0, Nothing, Nothing, CDbl(iRemainingOnOrderQty), typConnection, True) & vbNewLine
                                    bResult = typConnection.dbcConnector.ExecTransaction(sSQLInstruction)
                                    If bResult = False Then Exit For

                                End If

                            End If

                        End If

                    End If

                    ' Runs for every line, deleted ones included, and after the on-order updates.
                    ' The line index lets it work on typStockOrder.StockOrderLines(iLoop).
                    ' Pre-planning is saved only if the batch detail save succeeded.
                    bResult = clsStockOrderBatchDetail.SaveStockOrderBatchDetails(typStockOrder, iLoop, typConnection, bEditingReceipted)
                    If bResult Then bResult = clsStockOrderPrePlanning.SaveStockOrderPrePlanning(typStockOrder, iLoop, typConnection, bEditingReceipted)
                    If bResult = False Then Exit For


                    ' Only imported orders that are being received send a receipt advice. It uses
                    ' the line's received quantity against its GMPurchaseOrderID, together with
                    ' the order's supplier invoice number and ShipVia.
                    If typStockOrder.ImportedFlag = YesNoType.Yes And typStockOrder._IsReceipt = True Then
                        bResult = clsGMStockTransactionAdvice.AddStockReceiptAdvice(.GMPurchaseOrderID, CDec(.QtyReceived), typStockOrder.SupplierInvoiceNo, typStockOrder.ShipVia, typConnection)
                        If bResult = False Then Exit For
                    End If
                End With

            Next iLoop

        Catch e As Exception
            ' An exception ends the save as a failure. Statements already executed before it are
            ' not undone by this method.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Logs the line number, the order ID and a method further up the call stack, located by
    ''' position. Frame 0 is this method and frame 1 is SaveStockOrderLines, so frame 3 is two calls
    ''' above SaveStockOrderLines. If the stack is shallower, GetFrame returns Nothing and the
    ''' resulting exception goes to Err_Handler instead of the log.
    ''' </summary>
    Private Shared Sub LogRoundingIssue(ByVal typStockOrder As cls_StockOrder, ByVal typLine As cls_StockOrderLine, ByVal typConnection As clsConnectionVars)

        Try
            Dim st As New System.Diagnostics.StackTrace()
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(3)
            Dim c As System.Reflection.MethodBase = sf.GetMethod

            Dim sError As String = "Non-rounded line total found on line " & typLine.LineNumber & " for Stock Order ID " & typStockOrder.ID & vbNewLine
            sError &= "The method which Updated / Inserted the order was: " & c.DeclaringType.Name & "." & c.Name

            typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, sError)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Sub

    '************************************************************************************************
    'Name      : UpdateStockOrderLine
    'Written   : 29 Nov 2005
    'Purpose   : Updates an already existing StockOrderLine object
    'Params    : cls_StockOrderLine - Stock Order Line object to be updated
    'Returns   : True on successful update, false else
    '************************************************************************************************
    Public Shared Function UpdateStockOrderLine(ByVal typStockOrderLine As cls_StockOrderLine, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_StockOrderLine(typStockOrderLine, typConnection)

            ' Runs the statement through ExecSQL, whereas SaveStockOrderLines uses
            ' ExecTransaction. On failure the connector's last recorded exception is reported and
            ' False is returned. The SOH quantities are written as they stand on the object, and
            ' neither on-order figures nor batch details are touched.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function


    '************************************************************************************************
    'Name      : InsertStockOrderLine
    'Written   : 29 Nov 2005
    'Purpose   : For inserting a new Stock Order Line
    'Params    : cls_StockOrderLine - Stock Order Line object to be inserted
    'Returns   : True on successful insert, false else
    '************************************************************************************************
    Public Shared Function InsertStockOrderLine(ByVal typStockOrderLine As cls_StockOrderLine, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Insert_StockOrderLine(typStockOrderLine, typConnection)

            ' The new row's identity is not read back, so the object's ID is unchanged after this
            ' call. SaveStockOrderLines reads Identity itself when it needs the new ID.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    '************************************************************************************************
    'Name      : GetSQL_Insert_StockOrderLine
    'Written   : 29 Nov 2005
    'Purpose   : To pass and retrieve the SQL statement for insert
    'Params    : cls_StockOrderLine - Stock Order Line object to be inserted
    'Returns   : SQL statement for the insert
    '************************************************************************************************
    Public Shared Function GetSQL_Insert_StockOrderLine(ByVal typStockOrderLine As cls_StockOrderLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typStockOrderLine

                ' ID is left out of the column list so the database assigns it. Each value below
                ' must stay in the same position as its column here. Text goes through Str2SQL and
                ' dates through Date2SQL, while numbers are joined with & in their default string
                ' form.
                sSQL = " INSERT INTO [StockOrderLine] "
                sSQL &= " ( "
                sSQL &= "  [LineNumber] "
                sSQL &= ", [StockOrderID] "

                sSQL &= ", [ProductID] "
                sSQL &= ", [QtyOrdered] "
                sSQL &= ", [ProductUOMID] "
                sSQL &= ", [SOHQtyOrdered] "

                sSQL &= ", [QtyConfirmed] "
                sSQL &= ", [SOHQtyConfirmed] "

                sSQL &= ", [QtyReceived] "
                sSQL &= ", [SOHQtyReceived] "

                sSQL &= ", [OriginalDate] "
                sSQL &= ", [ShippingDate] "
                sSQL &= ", [LineStatusID] "
                sSQL &= ", [ETADate] "

                sSQL &= ", [CustomerOrderID] "
                sSQL &= ", [UnitCost] "
                sSQL &= ", [JobNoID] "
                sSQL &= ", [Notes] "
                sSQL &= ", [OrigStockOrderLineID] "

                sSQL &= ", [ServiceQuantity] "
                sSQL &= ", [ServiceID] "
                sSQL &= ", [ServiceRate] "
                sSQL &= ", [FixedServiceAmount] "
                sSQL &= ", [ServiceUOMID] "

                sSQL &= ", [LineExtendedCost] "
                sSQL &= ", [Tax] "
                sSQL &= ", [LineTotal] "
                sSQL &= ", [TaxID] "
                sSQL &= ", [ProductDesc] "
                sSQL &= ", [GMPurchaseOrderID] "
                sSQL &= ", [CustomerLineRef] "
                sSQL &= ", [CustomerOrderedQty] "
                sSQL &= ", [CustomerOrderedProductCode] "
                sSQL &= ", [ManualOverride] "
                sSQL &= ", [UnitSell] "
                sSQL &= ", [CustomerPONumber] "
                sSQL &= ", [CustomerProductCode] "
                sSQL &= ", [CustomerLineNo] "
                sSQL &= ", [IsReceiveZero] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= ", " & .StockOrderID

                sSQL &= ", " & .ProductID
                sSQL &= ", " & .QtyOrdered
                sSQL &= ", " & .ProductUOMID
                sSQL &= ", " & .SOHQtyOrdered

                sSQL &= ", " & .QtyConfirmed
                sSQL &= ", " & .SOHQtyConfirmed

                sSQL &= ", " & .QtyReceived
                sSQL &= ", " & .SOHQtyReceived

                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ShippingDate)
                sSQL &= ", " & .LineStatusID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ETADate)

                sSQL &= ", " & .CustomerOrderID
                sSQL &= ", " & .UnitCost
                sSQL &= ", " & .JobNoID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .OrigStockOrderLineID

                sSQL &= ", " & .ServiceQuantity
                sSQL &= ", " & .ServiceID
                sSQL &= ", " & .ServiceRate
                sSQL &= ", " & .FixedServiceAmount
                sSQL &= ", " & .ServiceUOMID

                sSQL &= ", " & .LineExtendedCost
                sSQL &= ", " & .Tax
                sSQL &= ", " & .LineTotal
                sSQL &= ", " & .TaxID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", " & .GMPurchaseOrderID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerLineRef)
                sSQL &= ", " & .CustomerOrderedQty
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerOrderedProductCode)
                sSQL &= ", " & CInt(.ManualOverride)
                sSQL &= ", " & .UnitSell
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerPONumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerProductCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerLineNo)
                sSQL &= ", " & CInt(.IsReceiveZero)
                sSQL &= " ) "

            End With

        Catch e As Exception
            ' On failure, a call to LogCriticalError with this method's name is returned instead
            ' of a half-built statement. A caller that executes the result then runs that
            ' procedure rather than broken SQL. The other builders below follow the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '************************************************************************************************
    'Name      : GetSQL_Update_StockOrderLine
    'Written   : 29 Nov 2005
    'Purpose   : To pass and retrieve the SQL statement for update
    'Params    : cls_StockOrderLine - Stock Order Line object to be updated
    'Returns   : SQL statement for the update
    '************************************************************************************************
    Public Shared Function GetSQL_Update_StockOrderLine(ByVal typStockOrderLine As cls_StockOrderLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typStockOrderLine

                ' Rewrites every listed column from the object and finds the row by .ID, so it
                ' applies only to lines with a positive database ID. CustomerOrderedQty,
                ' CustomerPONumber, CustomerProductCode and CustomerLineNo are written on insert
                ' but are not in this SET list. An update therefore leaves their stored values
                ' unchanged.
                sSQL = " UPDATE [StockOrderLine] "
                sSQL &= " SET "
                sSQL &= "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= ", [StockOrderID] = " & .StockOrderID

                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [QtyOrdered] = " & .QtyOrdered
                sSQL &= ", [ProductUOMID] = " & .ProductUOMID
                sSQL &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered

                sSQL &= ", [QtyConfirmed] = " & .QtyConfirmed
                sSQL &= ", [SOHQtyConfirmed] = " & .SOHQtyConfirmed

                sSQL &= ", [QtyReceived] = " & .QtyReceived
                sSQL &= ", [SOHQtyReceived] = " & .SOHQtyReceived

                sSQL &= ", [OriginalDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                sSQL &= ", [ShippingDate] = " & typConnection.dbcConnector.Date2SQL(.ShippingDate)
                sSQL &= ", [LineStatusID] = " & .LineStatusID
                sSQL &= ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)

                sSQL &= ", [CustomerOrderID] = " & .CustomerOrderID
                sSQL &= ", [UnitCost] = " & .UnitCost
                sSQL &= ", [JobNoID] = " & .JobNoID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [OrigStockOrderLineID] = " & .OrigStockOrderLineID

                sSQL &= ", [ServiceQuantity] = " & .ServiceQuantity
                sSQL &= ", [ServiceID] = " & .ServiceID
                sSQL &= ", [ServiceRate] = " & .ServiceRate
                sSQL &= ", [FixedServiceAmount] = " & .FixedServiceAmount
                sSQL &= ", [ServiceUOMID] = " & .ServiceUOMID

                sSQL &= ", [LineExtendedCost] = " & .LineExtendedCost
                sSQL &= ", [Tax] = " & .Tax
                sSQL &= ", [LineTotal] = " & .LineTotal
                sSQL &= ", [TaxID] = " & .TaxID
                sSQL &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", [GMPurchaseOrderID] = " & .GMPurchaseOrderID
                sSQL &= ", [CustomerLineRef] = " & typConnection.dbcConnector.Str2SQL(.CustomerLineRef)
                sSQL &= ", [CustomerOrderedProductCode] = " & typConnection.dbcConnector.Str2SQL(.CustomerOrderedProductCode)
                sSQL &= ", [ManualOverride] = " & CInt(.ManualOverride)
                sSQL &= ", [UnitSell] = " & .UnitSell

                sSQL &= ", [IsReceiveZero] = " & CInt(.IsReceiveZero)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The ID is appended last, after WHERE. A non-positive ID updates no row and
                ' raises no error at this point.
                sSQL &= .ID

            End With

        Catch e As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '********************************************************************************************
    'Returns a SQL script to delete a single Stock Order Line
    '********************************************************************************************
    Public Shared Function GetSQL_Delete_StockOrderLine(ByVal typStockOrderLine As cls_StockOrderLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            ' Removes only the StockOrderLine row. Batch detail rows for the line are not part of
            ' this statement.
            sSQL = " DELETE [StockOrderLine] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typStockOrderLine.ID

        Catch e As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '************************************************************************************************
    'Name        : GetSQL_StockOrderLine
    'Written     : 26 Aug 2005
    'Purpose     : Returns SQL which can be used to populate a grid
    'Params      : clsConnectionVars
    'Returns     : SQL Statement as a string
    '************************************************************************************************
    Public Shared Function GetSQL_StockOrderLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            ' Several aliases here match names that Populate_StockOrderLine reads: QtyBackOrder,
            ' TaxPercentage, ProductGroupID, TraceabilityID, ProductWeight and ProductVolume.
            ' ProductCode and ProductDesc are requested through GetSQL_MLField. StockOrderLine's
            ' own ProductDesc column is not selected.
            sSQL = " SELECT "
            sSQL &= "  [StockOrderLine].[ID] "
            sSQL &= ", [StockOrderLine].[LineNumber] "
            sSQL &= ", [StockOrderLine].[StockOrderID] "

            sSQL &= ", [StockOrderLine].[ProductID] "
            sSQL &= ", [StockOrderLine].[QtyOrdered] "
            sSQL &= ", [StockOrderLine].[ProductUOMID] "
            sSQL &= ", [StockOrderLine].[SOHQtyOrdered] "

            sSQL &= ", [StockOrderLine].[QtyConfirmed] "
            sSQL &= ", [StockOrderLine].[SOHQtyConfirmed] "

            sSQL &= ", [StockOrderLine].[QtyReceived] "
            sSQL &= ", [StockOrderLine].[SOHQtyReceived] "

            sSQL &= ", [StockOrderLine].[OriginalDate] "
            sSQL &= ", [StockOrderLine].[ShippingDate] "
            sSQL &= ", [StockOrderLine].[LineStatusID] "
            sSQL &= ", [StockOrderLine].[ETADate] "

            sSQL &= ", [StockOrderLine].[CustomerOrderID] "
            sSQL &= ", [StockOrderLine].[UnitCost] "
            sSQL &= ", [StockOrderLine].[JobNoID] "
            sSQL &= ", [StockOrderLine].[Notes] "
            sSQL &= ", [StockOrderLine].[OrigStockOrderLineID] "

            sSQL &= ", [StockOrderLine].[ServiceQuantity] "
            sSQL &= ", [StockOrderLine].[ServiceID] "
            sSQL &= ", [StockOrderLine].[ServiceRate] "
            sSQL &= ", [StockOrderLine].[FixedServiceAmount] "
            sSQL &= ", [StockOrderLine].[ServiceUOMID] "

            sSQL &= ", [StockOrderLine].[LineExtendedCost] "
            sSQL &= ", [StockOrderLine].[Tax] "
            sSQL &= ", [StockOrderLine].[LineTotal] "
            sSQL &= ", [StockOrderLine].[TaxID] "
            sSQL &= ", [StockOrderLine].[GMPurchaseOrderID] "
            sSQL &= ", [StockOrderLine].[CustomerLineRef] "
            sSQL &= ", [StockOrderLine].[CustomerOrderedQty] "
            sSQL &= ", [StockOrderLine].[CustomerOrderedProductCode] "
            sSQL &= ", [StockOrderLine].[ManualOverride] "
            ' A constant 0, so lines loaded through this query start with no back-order quantity.
            sSQL &= ", 0 AS [QtyBackOrder] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "TaxCode")
            ' ISNULL turns missing joined values into 0 or an empty string. Lines without a tax
            ' parameter, product or unit of measure still return usable numbers.
            sSQL &= ", ISNULL([TaxParam].NumField1,0) AS [TaxPercentage] "
            sSQL &= ", ISNULL([Product].[ProductGroupID],0) AS ProductGroupID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")

            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam", "ProductUOMParam_ML", "ProductUOMCode")
            sSQL &= ", ISNULL([ProductUOM].[ConversionQty],0) AS UOMConvQty "
            sSQL &= ", ISNULL([ShippingUOM].[ConversionQty], 0) AS ShippingConvQty "
            sSQL &= ", ISNULL(P_SOHUOM.Code,'') AS SOHUOMCode "
            sSQL &= ", ISNULL([Product].[TraceabilityID],0) AS TraceabilityID"

            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ServiceUOMParam", "ServiceUOMParam_ML", "ServiceUOMCode")

            sSQL &= ", ISNULL([ProductUOM].Weight,0) AS ProductWeight "
            sSQL &= ", ISNULL([ProductUOM].Volume,0) AS ProductVolume "

            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Service", "Service_ML", "ServiceCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "Service", "Service_ML", "ServiceDesc")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "StatusParam", "StatusParam_ML", "LineStatusCode")
            ' Built even when parts are null: with no customer order the result is just '-', and
            ' with an order but no BackOrderNo it is the order number followed by '-'.
            sSQL &= ", ISNULL([CustomerOrder].[OrderNo],'') + '-' + ISNULL([CustomerOrder].[BackOrderNo],'') AS [CustomerOrderCode] "
            sSQL &= ", UnitSell "
            sSQL &= ", [StockOrderLine].CustomerPONumber "
            sSQL &= ", [StockOrderLine].CustomerProductCode "
            sSQL &= ", [StockOrderLine].CustomerLineNo "
            sSQL &= ", [StockOrderLine].IsReceiveZero "

            ' Every join is a LEFT JOIN, so lines whose product, unit of measure, status, tax,
            ' service or customer order is missing are still returned.
            sSQL &= " FROM [StockOrderLine] "

            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [StockOrderLine].[ProductID] "
            sSQL &= " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            ' The language filter sits inside each join condition rather than in a WHERE. A
            ' missing translation therefore leaves nulls instead of dropping the line.
            sSQL &= " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            sSQL &= " LEFT JOIN Param AS P_SOHUOM ON P_SOHUOM.ID = Product.SOH_UOMID "

            sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
            sSQL &= " [ProductUOM].[ID] = [StockOrderLine].[ProductUOMID]"

            sSQL &= " LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON "
            sSQL &= " ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID]"
            sSQL &= " AND [ProductUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            ' The shipping unit is matched through the product's Shipping_UOMID, not the line's
            ' own unit. This gives ShippingConvQty alongside the line's UOMConvQty.
            sSQL &= " LEFT JOIN ProdAltUOM AS ShippingUOM ON ShippingUOM.ProductID = Product.ID AND ShippingUOM.UOMID = Product.Shipping_UOMID "

            sSQL &= " LEFT JOIN [Param] AS [ServiceUOMParam] ON [ServiceUOMParam].[ID] = [StockOrderLine].[ServiceUOMID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [ServiceUOMParam_ML] ON "
            sSQL &= " ([ServiceUOMParam_ML].[ParamID] = [ServiceUOMParam].[ID]"
            sSQL &= " AND [ServiceUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            sSQL &= " LEFT JOIN [Param] AS [StatusParam] ON [StatusParam].[ID] = [StockOrderLine].[LineStatusID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [StatusParam_ML] ON "
            sSQL &= " ([StatusParam_ML].[ParamID] = [StatusParam].[ID] "
            sSQL &= " AND [StatusParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            sSQL &= " LEFT JOIN [CustomerOrder] ON [CustomerOrder].[ID] = [StockOrderLine].[CustomerOrderID] "

            sSQL &= " LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [StockOrderLine].[TaxID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            sSQL &= " AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            sSQL &= " LEFT JOIN [Param] AS [Service] ON [Service].[ID] = [StockOrderLine].[ServiceID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [Service_ML] ON "
            sSQL &= " ([Service_ML].[ParamID] = [Service].[ID] "
            sSQL &= " AND [Service_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            ' sCondition is appended exactly as given, so it must supply its own leading space and
            ' keyword such as WHERE. With the default empty string, every line of every order is
            ' selected.
            sSQL &= sCondition

        Catch e As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds, but does not execute, the SQL that takes an order's stored lines back out of the WMS
    ''' on-order figures and then rolls back its batch detail rows. The script reads StockOrderLine
    ''' and StockOrderBatchDetail as currently stored, so it has to run before the lines are
    ''' rewritten. bDoNotDelete and bWasException are both passed on to the batch detail rollback.
    ''' </summary>
    Public Shared Function GetSQL_RollbackStockOrderLines(ByVal lStockOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotDelete As Boolean = False, Optional ByVal bWasException As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            '//Save a call to the DB for each line if we just do it once now
            If _lNonTraceableID = 0 Then
                Dim sQuery As String = ""
                sQuery = "SELECT TOP 1 ID FROM Param WHERE Param = 'PROD_TRACEABILITY' AND NumField1 = " & clsYesNoVar.No(typConnection)
                sQuery &= " AND NumField2 = " & clsYesNoVar.No(typConnection) & " AND NumField3 = " & clsYesNoVar.No(typConnection)
                Dim dtsIDs As DataSet = typConnection.dbcConnector.GetDataSet(sQuery)

                ' An empty or failed query leaves the cache at 0.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsIDs) = TrueFalseErrorType.False Then
                    _lNonTraceableID = dtsIDs.Tables(0).Rows(0)("ID")
                End If
            End If

            ' Both UPDATE statements below exclude orders whose StatusID equals the ID
            ' clsParamVar.GetID returns for these arguments. For such orders they change nothing,
            ' even when bWasException is False.
            If Not bWasException Then
                '//Remove the OnOrderQty on Prod_WH
                sSQL &= " UPDATE " & vbNewLine
                sSQL &= " 	[WMS_ProdWH] " & vbNewLine
                sSQL &= " SET" & vbNewLine
                ' The subquery sums the SOH ordered quantity per principal, warehouse and product,
                ' so several lines for one product are subtracted as one total. Example: lines of
                ' 40 and 60 for the same product lower that product's OnOrderQty by 100.
                sSQL &= " 	[OnOrderQty] = [OnOrderQty] - [StockOrders].[SOHQtyOrdered] " & vbNewLine
                sSQL &= " FROM" & vbNewLine
                sSQL &= " 	(" & vbNewLine
                sSQL &= " 		SELECT SUM(SOHQtyOrdered) AS SOHQtyOrdered "
                sSQL &= "        , [StockOrder].PrincipalID " & vbNewLine
                sSQL &= "        , StockOrder.WarehouseID "
                sSQL &= "        , StockOrderLine.ProductID "
                sSQL &= " 		FROM " & vbNewLine
                sSQL &= " 		    [StockOrderLine] " & vbNewLine
                sSQL &= "       INNER JOIN StockOrder ON [StockOrder].ID = [StockOrderLine].[StockOrderID] " & vbNewLine
                sSQL &= "       WHERE [StockOrder].[ID] = " & lStockOrderID & vbNewLine
                sSQL &= "       AND StockOrder.StatusID <> " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, 4, False)
                sSQL &= "       GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID "
                sSQL &= " 	) AS StockOrders " & vbNewLine
                sSQL &= " INNER JOIN" & vbNewLine
                sSQL &= " 	[WMS_ProdWH] ON " & vbNewLine
                sSQL &= " 	(" & vbNewLine
                sSQL &= " 		[StockOrders].[PrincipalID] = [WMS_ProdWH].[PrincipalID] " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                sSQL &= " 		[StockOrders].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                sSQL &= " 		[StockOrders].ProductID = [WMS_ProdWH].[ProductID] " & vbNewLine
                sSQL &= " 	)" & vbNewLine


                '//Remove the OnOrderQty on Prod_WH_Batch
                sSQL &= " UPDATE " & vbNewLine
                sSQL &= " 	[WMS_ProdWHBatch] " & vbNewLine
                sSQL &= " SET " & vbNewLine
                sSQL &= " 	[OnOrderQty] = [OnOrderQty] - [StockOrders].[SOHQtyOrdered] " & vbNewLine
                sSQL &= " FROM" & vbNewLine
                sSQL &= " 	(" & vbNewLine
                ' Each line contributes its SOH quantity less the batch detail quantity counted
                ' for traceable products or graded batches. This is the same remainder
                ' SaveStockOrderLines computes when it applies quantities. Example: a traceable
                ' line of 100 with batch details of 30 and 50 contributes 20.
                sSQL &= " 		SELECT SUM(StockOrderLine.SOHQtyOrdered - ISNULL(StockOrderBatchDetail.SOHQtyOrdered, 0)) AS SOHQtyOrdered "
                sSQL &= "        , [StockOrder].PrincipalID " & vbNewLine
                sSQL &= "        , StockOrder.WarehouseID " & vbNewLine
                sSQL &= "        , StockOrderLine.ProductID " & vbNewLine
                sSQL &= " 		FROM " & vbNewLine
                sSQL &= " 		    [StockOrderLine] " & vbNewLine
                sSQL &= "       INNER JOIN StockOrder ON [StockOrder].ID = [StockOrderLine].[StockOrderID] " & vbNewLine
                ' The inner query groups batch details per line, so the LEFT JOIN yields at most
                ' one row per line. Lines without qualifying batch details get 0 from ISNULL and
                ' contribute their full quantity.
                sSQL &= "       LEFT JOIN (" & vbNewLine
                sSQL &= "       	SELECT " & vbNewLine
                sSQL &= "       			  SUM(StockOrderBatchDetail.SOHQtyOrdered) AS SOHQtyOrdered " & vbNewLine
                sSQL &= "       			, StockOrderLineID  " & vbNewLine
                sSQL &= "       	FROM  " & vbNewLine
                sSQL &= "       		StockOrderBatchDetail " & vbNewLine
                sSQL &= "            INNER JOIN [StockOrderLine] ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID " & vbNewLine
                sSQL &= "       	INNER JOIN StockOrder ON [StockOrder].ID = [StockOrderLine].[StockOrderID]  " & vbNewLine
                sSQL &= "       	INNER JOIN Product ON Product.ID = StockorderLine.ProductID  " & vbNewLine
                ' A product counts as traceable when its TraceabilityID differs from the cached
                ' non-traceable ID. While the cache is still 0, every product with a non-zero
                ' TraceabilityID qualifies.
                sSQL &= "       	WHERE (Product.TraceabilityID <> " & _lNonTraceableID & " OR StockOrderBatchDetail.GradeID > 0) " & vbNewLine
                sSQL &= "           AND StockOrder.ID = " & lStockOrderID & vbNewLine
                sSQL &= "           AND StockOrder.StatusID <> " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, 4, False)
                sSQL &= "       	GROUP BY StockOrderBatchDetail.StockOrderLineID " & vbNewLine
                sSQL &= "       ) AS StockOrderBatchDetail ON StockOrderBatchDetail.StockOrderLineID = StockOrderLine.ID " & vbNewLine
                sSQL &= "       WHERE StockOrder.ID = " & lStockOrderID & vbNewLine
                sSQL &= "       AND StockOrder.StatusID <> " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, 4, False)
                sSQL &= "       GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID  " & vbNewLine
                sSQL &= " 	) AS StockOrders " & vbNewLine
                sSQL &= " INNER JOIN" & vbNewLine
                sSQL &= " 	[WMS_ProdWHBatch] ON " & vbNewLine
                sSQL &= " 	(" & vbNewLine
                sSQL &= " 		[StockOrders].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                sSQL &= " 		[StockOrders].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                sSQL &= " 		[StockOrders].ProductID = [WMS_ProdWHBatch].[ProductID] " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                ' Only the batch row with an empty Serial_Batch, GradeID 0 and no use-by or
                ' manufacture date is reduced for each principal, warehouse and product. If no
                ' such row exists, nothing is subtracted at batch level.
                sSQL &= " 		[WMS_ProdWHBatch].[Serial_Batch] = '' " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                sSQL &= "       [WMS_ProdWHBatch].[GradeID] = 0 " & vbNewLine
                sSQL &= " 		AND" & vbNewLine
                sSQL &= " 		[WMS_ProdWHBatch].[UseByDate] IS NULL "
                sSQL &= " 		AND " & vbNewLine
                sSQL &= " 		[WMS_ProdWHBatch].[MfgDate] IS NULL "
                sSQL &= " 	)" & vbNewLine

            End If

            '//Finally delete the Stock Order Batch Detail rows
            sSQL &= clsStockOrderBatchDetail.GetSQL_RollbackStockOrderBatchDetails(lStockOrderID, bDoNotDelete, typConnection, bWasException) & vbNewLine

        Catch e As Exception
            ' Returns only the LogCriticalError call on failure, discarding everything built so
            ' far, including any batch detail rollback.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '************************************************************************************************
    'Name        : GetStockOrderLines
    'Written     : 14 Feb 2006
    'Purpose     : Get the stock order lines
    'Params      : lStockOrderID - Stock Order ID
    '              typConnection - connection info
    'Returns     : Dataview containing the Stock Order Lines
    '************************************************************************************************
    Public Shared Function GetStockOrderLines(ByVal lStockOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sGridName As String = "grdStockOrderProduct") As DataView

        ' Starts as an empty DataView with no table, which is what is returned on error.
        ' PopulateLines treats that missing table as failure.
        Dim dtvStockOrderLine As New DataView

        Try
            Dim sSQL As String = ""

            '//Use the grid definition to get the SQL for the grid 
            sSQL = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection).SQL_Statement

            '//Replace the variables that will be available at run time with the values to get the SQL to execute
            sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)
            ' The stored grid SQL carries %LangID% and %StockOrderID% placeholders. The language
            ' comes from sysInfo rather than typConnection, and the order ID goes in as a plain
            ' number. The SQL stored under sGridName must return every column that
            ' Populate_StockOrderLine reads directly, or populating those lines fails.
            sSQL = sSQL.Replace("%StockOrderID%", lStockOrderID)

            Dim dtsStockOrderLine As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only an error result is reported. An empty result falls into Case Else and yields a
            ' DataView over a table with no rows, which PopulateLines accepts as success.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsStockOrderLine)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    gcmlFunction.SetDefault(dtsStockOrderLine, "")
                    'Make the ID column an auto increment.  Means when DOTNET creates 
                    'a new record in a table, it populates it with a temp number
                    dtsStockOrderLine.Tables(0).Columns("ID").DefaultValue = Nothing
                    ' In ADO.NET a column cannot carry a DefaultValue and be auto-increment at the
                    ' same time, so any default is cleared before AutoIncrement is switched on.
                    dtsStockOrderLine.Tables(0).Columns("ID").AutoIncrement = True
                    ' New rows added to this table get temporary IDs that count down from the
                    ' negated current tick count. These are negative values.
                    dtsStockOrderLine.Tables(0).Columns("ID").AutoIncrementStep = -1
                    ' The negative temporary IDs send these rows down the insert branch of
                    ' SaveStockOrderLines, while rows loaded from the database keep their positive
                    ' IDs and are updated.
                    dtsStockOrderLine.Tables(0).Columns("ID").AutoIncrementSeed = -Now.Ticks 'Skip the row so the seed is an arbitrary number to insure uniqueness
                    dtvStockOrderLine = New DataView(dtsStockOrderLine.Tables(0))
            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return dtvStockOrderLine

    End Function

    '************************************************************************************************
    'Name        : PopulateLines
    'Written     : 26 Oct 2005
    'Purpose     : To populate the array of Stock Order Line objects contained within a Stock Order
    '            : object using the lStockOrderID as the Stock Order object reference
    'Params      : Stock Order object
    '            : Connection info
    '            : Also optionally to populate batch detail info
    'Returns     : TRUE if successful else FALSE
    '************************************************************************************************
    Public Shared Function PopulateLines(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars, Optional ByVal bPopulateBatches As Boolean = False) As Boolean

        Dim typStockOrderLine As cls_StockOrderLine
        Dim dtvOrderLines As DataView

        Try
            Dim dtvBatches As New DataView

            'Get the stock order lines
            dtvOrderLines = GetStockOrderLines(typStockOrder.ID, typConnection, "grdStockOrderProduct")

            ' Batch details for the whole order are loaded in one query and then filtered per line
            ' below, instead of being queried line by line.
            If bPopulateBatches = True Then
                'Get Batch detail too
                dtvBatches = clsStockOrderBatchDetail.GetStockorderBatchDetails(typStockOrder.ID, typConnection, "grdStockOrderBatches")
            End If

            'Check that there were results
            If dtvOrderLines IsNot Nothing AndAlso dtvOrderLines.Table IsNot Nothing Then

                ' ReDim without Preserve replaces any lines the order held before. A row count of
                ' 0 gives ReDim(-1), an empty array, and the loop then does nothing.
                ReDim typStockOrder.StockOrderLines(dtvOrderLines.Count - 1)

                For iLineLoop As Integer = 0 To dtvOrderLines.Count - 1

                    '//Populate the orderline object
                    typStockOrderLine = Populate_StockOrderLine(dtvOrderLines, typConnection, iLineLoop)

                    '//Place in the next array slot
                    typStockOrder.StockOrderLines(iLineLoop) = typStockOrderLine

                    If bPopulateBatches = True Then
                        '//Populate batch object
                        With typStockOrder.StockOrderLines(iLineLoop)

                            '//Filter to get only the results relating to this line
                            dtvBatches.RowFilter = "StockOrderLineID = " & .ID

                            For iLoop As Integer = 0 To dtvBatches.Count - 1
                                ' Batches are appended to the line's existing BatchDetailLines
                                ' collection in the view's order.
                                .BatchDetailLines.Add(clsStockOrderBatchDetail.Populate_StockOrderBatchDetail(dtvBatches, typConnection, iLoop))
                            Next iLoop

                        End With
                    End If
                Next iLineLoop

            Else
                ' False is returned only when no DataView or no table came back. An empty result
                ' still counts as success.
                Return False
            End If

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            ' An exception makes the whole call return False. StockOrderLines is left holding only
            ' the slots that were filled before the failure.
            Return False
        End Try

        Return True

    End Function

End Class
