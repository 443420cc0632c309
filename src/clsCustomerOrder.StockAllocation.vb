Imports CentralHandlerLibrary.CentralisedHandler
Imports CommonLibrary.CommonClasses
Imports CommonLibrary.CommonFunctions
Imports DBConnector
Imports LANTAVIA_Enums
Imports MultilingualResources
Imports PDFHandler.PDFHandler

''' <summary>
''' Partial of the class clsCustomerOrder containing the stock allocation methods of the class.
''' </summary>
Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "      Control Worksheet Methods"

    ''' <summary>
    ''' Allocates the pickable SOH (Batch graded) and pickable Sales SOH quantities to the
    ''' lines of the Customer Order, flags the lines that are short of stock and updates the
    ''' physical status of the order. Call this when a date change is made through Control Worksheets to ensure stock gets 
    ''' allocated to the customer orders. Also call this when a new customer order is created that will 
    ''' be allocated stock, for the same reason.
    ''' </summary>
    ''' <param name="typCustomerOrder">The Customer Order to be allocated stock</param>
    ''' <param name="typConnection">The connection to the database</param>
    ''' <returns>True if the allocation ran successfully, otherwise False</returns>
    Public Shared Function PopulateAllocationsAndStatus(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typProductWarehouse As cls_WMS_ProdWH = Nothing
            Dim lProductUOMID As Long
            Dim decAvailableStock As Decimal, decAllocatetoThisLine As Decimal
            Dim decSOHAlreadyAllocatedToCustomerOrders As Decimal, decSOHQtyPickable As Decimal, decBatchGradedSOHQtyPickable As Decimal, decTotalSOHQtyPickable As Decimal
            Dim decOnOrderQty As Decimal, decStockTakeQty As Decimal, decProductWHUomQty As Decimal
            Dim decOrderedQty As Decimal, decOrderedQtytoAllocate As Decimal
            Dim decTotalSOHPickableUOM As Decimal, decSOHQtyPickableUOM As Decimal, decBatchGradedSOHQtyPickableUOM As Decimal, decSOHAlreadyAllocatedToCustomerOrdersUOM As Decimal, decAvailableStockUOM As Decimal
            Dim decOnOrderQtyUOM As Decimal, decStockTakeQtyUOM As Decimal
            Dim bIsGradedOrder As Boolean
            Dim bShortStock As Boolean = False
            Dim lProcessedProducts As New List(Of Long)
            Dim lstProductLines As List(Of cls_CustomerOrderLine)
            Dim decOrderedShortQty As Decimal
            ' Only the Yes ID of PREVENT_PARTIAL_PICK enables it. Any other value allows partial
            ' allocation.
            Dim lPreventPartialPick As Long = clsClientPreferences.GetClientPrefDefaultID("PREVENT_PARTIAL_PICK", typConnection)
            Dim bPreventPartialPick As Boolean = False
            If lPreventPartialPick = clsYesNoVar.Yes(typConnection) Then
                bPreventPartialPick = True
            End If
            Dim bShouldAllocateStockToException As Boolean
            ' The exception check is made only when the physical status is the one with parameter
            ' value 10. Any other status always allocates.
            If typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 10) Then
                bShouldAllocateStockToException = ShouldAllocateStockToException(typConnection, typCustomerOrder.ID, typCustomerOrder)
            Else
                bShouldAllocateStockToException = True
            End If
            ' Clears every line and batch allocation. True here reports success, not that stock
            ' was allocated.
            If Not bShouldAllocateStockToException Then
                For Each typCheckCustomerOrderLine In typCustomerOrder.CustomerOrderLines
                    typCheckCustomerOrderLine.SOHQtyAllocated = 0
                    For Each typCustomerOrderBatchDetail In typCheckCustomerOrderLine.BatchDetailLines
                        typCustomerOrderBatchDetail.SOHQtyAllocated = 0
                    Next
                Next
                Return True
            End If

            For Each typCustomerOrderLine In typCustomerOrder.CustomerOrderLines
                '   Only get the current product
                If Not lProcessedProducts.Contains(typCustomerOrderLine.ProductID) Then
                    '   Get the current Product Warehouse record
                    typProductWarehouse = clsProductWarehouse.GetWMS_ProdWH(typCustomerOrder.WarehouseID, typCustomerOrder.PrincipalID, typCustomerOrderLine.ProductID, typConnection)
                    '   Get the Sales order already allocated SOH
                    decSOHAlreadyAllocatedToCustomerOrders = typProductWarehouse.ReservedQty
                    decBatchGradedSOHQtyPickable = typProductWarehouse.GradedReservedQty
                    '   Get total SOH qty available (not reserved)
                    decTotalSOHQtyPickable = clsSalesOrderPickBin.GetTotalPickableSOH(typProductWarehouse.ProductID, typCustomerOrder.WarehouseID, typConnection, typCustomerOrder.PrincipalID, True)
                    decSOHQtyPickable = clsSalesOrderPickBin.GetTotalPickableSOH(typProductWarehouse.ProductID, typCustomerOrder.WarehouseID, typConnection, typCustomerOrder.PrincipalID)
                    ' decSOHQtyPickable ends as the sum of both calls, and decTotalSOHQtyPickable
                    ' keeps only the call passing True.
                    decSOHQtyPickable = decSOHQtyPickable + decTotalSOHQtyPickable
                    '   Get the On Order Qty = OnOrder + MFGOrder
                    decOnOrderQty = CDec(typProductWarehouse.OnOrderQty + typProductWarehouse.MFGOnOrderQty)  '   WMS Calc
                    '   Get the Stocktake Qty
                    decStockTakeQty = CDec(typProductWarehouse.StocktakeQty)    '   WMS Calc

                    '   Calculate the total Qty ordered for the product over all its lines
                    decOrderedQty = 0
                    lstProductLines = (From cLine In typCustomerOrder.CustomerOrderLines Where cLine.ProductID = typProductWarehouse.ProductID).ToList
                    For Each typRestLine In lstProductLines
                        ' Takes this order's own earlier ungraded allocation back out of the
                        ' reserved totals, so a re-run does not count the order against itself.
                        ' Example: ReservedQty 100, line originally allocated 30 with 10 graded,
                        ' GradedReservedQty 50: reserved becomes 80 and graded becomes 40.
                        decSOHAlreadyAllocatedToCustomerOrders = decSOHAlreadyAllocatedToCustomerOrders - (typRestLine._OrigSOHQtyAllocated - typRestLine._BatchGradedSOHQty)
                        decBatchGradedSOHQtyPickable = decBatchGradedSOHQtyPickable - typRestLine._BatchGradedSOHQty
                        ' Ordered quantities are summed as they stand in each line's own UOM.
                        decOrderedQty = decOrderedQty + typRestLine.QtyOrdered
                    Next
                    '   This conversion is only done in case the lines in the in the product have different UOMs.
                    '   Do the calc in lowest UOM as alt uoms don't divide evenly therefore 
                    '   decSOHAlreadyAllocatedToCustomerOrders=0.4999999999999999 instead of 0.5
                    For Each typRestLine In lstProductLines
                        ' lProductUOMID carries over between lines and products, so the converted
                        ' totals are refreshed only when the UOM ID differs from the last line
                        ' seen.
                        If typRestLine.ProductUOMID <> lProductUOMID Then
                            lProductUOMID = typRestLine.ProductUOMID
                            decProductWHUomQty = typRestLine._ProductUOMConvQty
                            ' The conversion cached on the line is used first, and the alternate
                            ' UOM record is loaded only when the cache is zero.
                            If decProductWHUomQty = 0 Then
                                decProductWHUomQty = clsProdAltUOM.GetProdAltUOM(lProductUOMID, typConnection).ConversionQty
                            End If
                            ' A zero conversion is skipped because Decimal division by zero
                            ' throws, and the converted totals keep their previous values.
                            ' Example: 240 units with conversion 12 gives 20.
                            If decProductWHUomQty <> 0 Then
                                '   Get uom conversion value 
                                '   Convert all qty's 
                                decSOHAlreadyAllocatedToCustomerOrdersUOM = decSOHAlreadyAllocatedToCustomerOrders / decProductWHUomQty
                                decBatchGradedSOHQtyPickableUOM = decBatchGradedSOHQtyPickable / decProductWHUomQty
                                ' decTotalSOHPickableUOM holds the combined figure from both
                                ' GetTotalPickableSOH calls, while decSOHQtyPickableUOM holds only
                                ' the call passing True.
                                decTotalSOHPickableUOM = decSOHQtyPickable / decProductWHUomQty
                                decSOHQtyPickableUOM = decTotalSOHQtyPickable / decProductWHUomQty
                                decOnOrderQtyUOM = decOnOrderQty / decProductWHUomQty
                                decStockTakeQtyUOM = decStockTakeQty / decProductWHUomQty
                            End If
                        End If

                        ' Grading is taken from this line's own batch details.
                        bIsGradedOrder = False
                        For Each typLineBatch In typRestLine.BatchDetailLines
                            If typLineBatch.GradeID > 0 Then
                                bIsGradedOrder = True
                            End If
                        Next

                        If bIsGradedOrder Then
                            '   Calculate how much Stock there really is in the Product Warehouse record
                            '   If looking for graded stock subtract the graded stock already allocated
                            decAvailableStockUOM = decTotalSOHPickableUOM - decSOHAlreadyAllocatedToCustomerOrdersUOM - decBatchGradedSOHQtyPickableUOM - decStockTakeQtyUOM
                        Else
                            '   If looking for ungraded stock subtract the graded pickable stock
                            decAvailableStockUOM = decTotalSOHPickableUOM - decSOHAlreadyAllocatedToCustomerOrdersUOM - decSOHQtyPickableUOM - decStockTakeQtyUOM
                        End If
                        '   Allocate the lined Qty
                        '   clsGRHdr.CheckTS() sets shortstockflag if this area is changed.
                        If decAvailableStockUOM < typRestLine.QtyOrdered Then
                            ' The test compares against this line's own QtyOrdered, in the line's
                            ' UOM.
                            bShortStock = True
                            typRestLine.ShortStockFlag = YesNoType.Yes
                            ' A short line moves the order from physical status value 2 to value
                            ' 1. Other statuses are left alone.
                            If typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2) Then
                                typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 1)
                            End If
                            If bPreventPartialPick Then ' Prevent partial allocation. If any product in any of the lines is short, remove all allocations for the line.
                                ' With partial picking prevented, the line gets nothing and only
                                ' graded batch details are zeroed. The reserved total is not
                                ' raised, so the next line sees the same stock.
                                typRestLine.SOHQtyAllocated = 0
                                For Each typCustomerOrderBatchDetail In typRestLine.BatchDetailLines
                                    If typCustomerOrderBatchDetail.GradeID > 0 Then
                                        typCustomerOrderBatchDetail.SOHQtyAllocated = 0
                                    End If
                                Next
                            Else
                                '   Allocate the available stock to the line in the lowest UOM
                                If decAvailableStockUOM < 0 Then decAvailableStockUOM = 0
                                typRestLine.SOHQtyAllocated = decAvailableStockUOM * decProductWHUomQty
                                '   Add the newly Allocated Qty to the Total Sales SOH Allocated
                                decSOHAlreadyAllocatedToCustomerOrders = decSOHAlreadyAllocatedToCustomerOrders + typRestLine.SOHQtyAllocated
                                decSOHAlreadyAllocatedToCustomerOrdersUOM = decSOHAlreadyAllocatedToCustomerOrdersUOM + decAvailableStockUOM

                                '   Set the allocated qty for the Batched SOH by assigning as much as we can from the batched SOH
                                For Each typCustomerOrderBatchDetail In typRestLine.BatchDetailLines
                                    If typCustomerOrderBatchDetail.GradeID > 0 Then
                                        '   Only allocate a batch detail line if stock available
                                        If decAvailableStockUOM > 0 Then
                                            ' Each graded batch detail is capped at its own
                                            ' QtyOrdered. decAvailableStockUOM is reduced
                                            ' between batch details.
                                            decAllocatetoThisLine = decAvailableStockUOM
                                            '   Don't allocate more than is on the order
                                            If decAllocatetoThisLine > typCustomerOrderBatchDetail.QtyOrdered Then
                                                decAllocatetoThisLine = typCustomerOrderBatchDetail.QtyOrdered
                                            End If
                                            '   Allocate the stock again in the previous order UOM amount
                                            typCustomerOrderBatchDetail.SOHQtyAllocated = decAllocatetoThisLine * decProductWHUomQty
                                            decAvailableStockUOM = decAvailableStockUOM - decAllocatetoThisLine
                                            ' The running totals in the lowest UOM reach
                                            ' decAvailableStockUOM only when a later line has a
                                            ' different UOM and the converted totals are
                                            ' refreshed.
                                            decBatchGradedSOHQtyPickable = decBatchGradedSOHQtyPickable + typCustomerOrderBatchDetail.SOHQtyAllocated
                                        Else
                                            typCustomerOrderBatchDetail.SOHQtyAllocated = 0
                                        End If

                                    End If
                                Next
                            End If
                        Else
                            '   The line is not short so do not give it short stock flag and allocate original qty
                            typRestLine.ShortStockFlag = YesNoType.No
                            '   Set the allocated qty in the lowest UOM
                            typRestLine.SOHQtyAllocated = CDec(typRestLine.QtyOrdered * decProductWHUomQty)
                            '   Add the newly Allocated Qty to the Total Sales SOH Allocated
                            decSOHAlreadyAllocatedToCustomerOrders = decSOHAlreadyAllocatedToCustomerOrders + typRestLine.SOHQtyAllocated
                            decSOHAlreadyAllocatedToCustomerOrdersUOM = decSOHAlreadyAllocatedToCustomerOrdersUOM + typRestLine.QtyOrdered

                        End If

                    Next

                    ' Marks the product done so later lines of the same product are skipped, since
                    ' the inner loop already handled them.
                    lProcessedProducts.Add(typCustomerOrderLine.ProductID)
                End If

            Next

            ' Moves the order back from value 1 to value 2 only when no product in the whole order
            ' was short.
            If bShortStock = False And typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 1) Then
                typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 2)
            End If

            Return True
        Catch ex As Exception
            ' Changes made to the order before the exception stay on the object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when ALLOCATE_STOCK_PRODUCT_NOT_FOUND is Yes and the order's sole import
    ''' exception is an invalid product code. A caught exception also returns True.
    ''' </summary>
    Public Shared Function ShouldAllocateStockToException(typConnection As clsConnectionVars, lCustomerOrderID As Long, Optional typCustomerOrder As cls_CustomerOrder = Nothing) As Boolean
        Try
            Dim strSQL As String = ""
            Dim lAllocateStockProductNotFoundID As Long = clsClientPreferences.GetClientPrefDefaultID("ALLOCATE_STOCK_PRODUCT_NOT_FOUND", typConnection)
            If lAllocateStockProductNotFoundID <> clsYesNoVar.Yes(typConnection) Then
                Return False
            End If

            Dim bContainsInvalidProductException As Boolean
            ' The exception type ID comes from the parameter's description through Val, so
            ' non-numeric text yields 0.
            Dim lInvalidProductCodeTypeImportID As Long = Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", ManageParameters.ReturnTypes.Code, "INVALID_PRODUCT_CODE"))
            ' An unsaved order (ID below 1) is judged from its in-memory exceptions instead of the
            ' database.
            If lCustomerOrderID < 1 AndAlso typCustomerOrder IsNot Nothing Then
                For Each typException In typCustomerOrder.CustomerOrderImportExceptions

                    If typException.CustomerOrderImportExceptionTypeID = lInvalidProductCodeTypeImportID Then
                        bContainsInvalidProductException = True

                    End If
                Next

                ' Exactly one exception is required. None, or several, returns False.
                If typCustomerOrder.CustomerOrderImportExceptions.Count = 1 Then
                    If bContainsInvalidProductException Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                Return False
            End If

            ' TOP 2 is enough to tell one exception from many, and the descending sort puts an
            ' invalid product code row first.
            strSQL = "SELECT TOP 2 * FROM (SELECT ID, CASE WHEN CustomerOrderImportExceptionTypeID = "
            strSQL &= lInvalidProductCodeTypeImportID
            strSQL &= " THEN " & vbCrLf
            strSQL &= "   1 " & vbCrLf
            strSQL &= " ELSE " & vbCrLf
            strSQL &= "   0 " & vbCrLf
            strSQL &= "  END AS IsInvalidProductCode "
            strSQL = strSQL & " FROM CustomerOrderImportExceptions WHERE CustomerOrderID = " & lCustomerOrderID
            strSQL &= " ) AS ImportExceptions "
            strSQL &= " ORDER BY IsInvalidProductCode DESC"

            Dim dsExceptionDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsExceptionDataSet)
                ' A query error is reported and blocks allocation.
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                Case 0
                    If dsExceptionDataSet.Tables(0).Rows.Count = 1 Then
                        If dsExceptionDataSet.Tables(0).Rows(0).Item("IsInvalidProductCode") = 1 Then
                            Return True
                        End If
                    End If
                    Return False
                Case 1
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        ' Reached after a caught exception or an unmatched result, so allocation then goes ahead.
        Return True
    End Function


    ''' <summary>
    ''' Checks lines in order and returns False with typShortLine set to the first short line. It
    ''' changes no allocation. Unlike the allocation routine, it does not take back this order's
    ''' earlier allocations.
    ''' </summary>
    Public Shared Function DoesOrderHaveSufficientStock(typCustomerOrder As cls_CustomerOrder, ByRef typShortLine As cls_CustomerOrderLine, typConnection As clsConnectionVars) As Boolean
        Try
            Dim typProductWarehouse As cls_WMS_ProdWH = Nothing
            Dim lProductUOMID As Long
            Dim decAvailableStock As Decimal
            Dim decSOHAlreadyAllocatedToCustomerOrders As Decimal, decSOHQtyPickable As Decimal, decBatchGradedSOHQtyPickable As Decimal, decTotalSOHQtyPickable As Decimal
            Dim decOnOrderQty As Decimal, decStockTakeQty As Decimal, decProductWHUomQty As Decimal
            Dim decTotalSOHPickableUOM As Decimal, decSOHQtyPickableUOM As Decimal, decBatchGradedSOHQtyPickableUOM As Decimal, decSOHAlreadyAllocatedToCustomerOrdersUOM As Decimal, decAvailableStockUOM As Decimal
            Dim decOnOrderQtyUOM As Decimal, decStockTakeQtyUOM As Decimal
            Dim bIsGradedOrder As Boolean
            Dim lProcessedProducts As New List(Of Long)
            '   Only get the current product
            For Each typCustomerOrderLine In typCustomerOrder.CustomerOrderLines
                If Not lProcessedProducts.Contains(typCustomerOrderLine.ProductID) Then
                    '   Get the current Product Warehouse record
                    typProductWarehouse = clsProductWarehouse.GetWMS_ProdWH(typCustomerOrder.WarehouseID, typCustomerOrder.PrincipalID, typCustomerOrderLine.ProductID, typConnection)
                    '   Get the Sales order already allocated SOH
                    decSOHAlreadyAllocatedToCustomerOrders = typProductWarehouse.ReservedQty
                    decBatchGradedSOHQtyPickable = typProductWarehouse.GradedReservedQty
                    '   Get total SOH qty available (not reserved)
                    decTotalSOHQtyPickable = clsSalesOrderPickBin.GetTotalPickableSOH(typProductWarehouse.ProductID, typCustomerOrder.WarehouseID, typConnection, typCustomerOrder.PrincipalID, True)
                    decSOHQtyPickable = clsSalesOrderPickBin.GetTotalPickableSOH(typProductWarehouse.ProductID, typCustomerOrder.WarehouseID, typConnection, typCustomerOrder.PrincipalID)
                    decSOHQtyPickable = decSOHQtyPickable + decTotalSOHQtyPickable
                    '   Get the On Order Qty = OnOrder + MFGOrder
                    decOnOrderQty = CDec(typProductWarehouse.OnOrderQty + typProductWarehouse.MFGOnOrderQty)    'WMS CALC
                    '   Get the Stocktake Qty
                    decStockTakeQty = CDec(typProductWarehouse.StocktakeQty)        'WMS CALC

                    For Each typLine In (From cLine In typCustomerOrder.CustomerOrderLines Where cLine.ProductID = typProductWarehouse.ProductID).ToList
                        '   This conversion is only done in case the lines in the in the product have different UOMs.
                        '   Do the calc in lowest UOM as alt uoms don't divide evenly therefore 
                        '   decSOHAlreadyAllocatedToCustomerOrders=0.4999999999999999 instead of 0.5
                        '   Check whether the Order UOM is different from the last time through the loop
                        If typLine.ProductUOMID <> lProductUOMID Then
                            lProductUOMID = typLine.ProductUOMID
                            decProductWHUomQty = typLine._ProductUOMConvQty
                            If decProductWHUomQty = 0 Then
                                decProductWHUomQty = clsProdAltUOM.GetProdAltUOM(lProductUOMID, typConnection).ConversionQty
                            End If
                            If decProductWHUomQty <> 0 Then
                                '   Get uom conversion value 
                                '   Convert all qty's 
                                decSOHAlreadyAllocatedToCustomerOrdersUOM = decSOHAlreadyAllocatedToCustomerOrders / decProductWHUomQty
                                decBatchGradedSOHQtyPickableUOM = decBatchGradedSOHQtyPickable / decProductWHUomQty
                                decTotalSOHPickableUOM = decSOHQtyPickable / decProductWHUomQty
                                decSOHQtyPickableUOM = decTotalSOHQtyPickable / decProductWHUomQty
                                decOnOrderQtyUOM = decOnOrderQty / decProductWHUomQty
                                decStockTakeQtyUOM = decStockTakeQty / decProductWHUomQty
                            End If
                        End If

                        bIsGradedOrder = False
                        For Each typLineBatch In typLine.BatchDetailLines
                            If typLineBatch.GradeID > 0 Then
                                bIsGradedOrder = True
                            End If
                        Next

                        If bIsGradedOrder Then
                            '   Calculate how much Stock there really is in the Product Warehouse record
                            '   If looking for graded stock subtract the graded stock already allocated
                            decAvailableStockUOM = decTotalSOHPickableUOM - decSOHAlreadyAllocatedToCustomerOrdersUOM - decBatchGradedSOHQtyPickableUOM - decStockTakeQtyUOM
                        Else
                            '   If looking for ungraded stock subtract the graded pickable stock
                            decAvailableStockUOM = decTotalSOHPickableUOM - decSOHAlreadyAllocatedToCustomerOrdersUOM - decSOHQtyPickableUOM - decStockTakeQtyUOM
                        End If
                        '   Compare the available stock with the lined Qty
                        '   clsGRHdr.CheckTS() sets shortstockflag if this area is changed.
                        If decAvailableStockUOM < typLine.QtyOrdered Then
                            typShortLine = typLine
                            Return False
                        Else
                            '   Add the ordered Qty to the SOH already allocated in the order UOM
                            decSOHAlreadyAllocatedToCustomerOrdersUOM = decSOHAlreadyAllocatedToCustomerOrdersUOM + typLine.QtyOrdered
                            '   and to the SOH already allocated in the lowest UOM
                            If decProductWHUomQty <> 0 Then
                                ' The lowest-UOM total is only used when a later line changes UOM
                                ' and the converted totals are refreshed.
                                decSOHAlreadyAllocatedToCustomerOrders = decSOHAlreadyAllocatedToCustomerOrders + (typLine.QtyOrdered * decProductWHUomQty)
                            End If
                        End If

                    Next

                    lProcessedProducts.Add(typCustomerOrderLine.ProductID)
                End If

            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            ' On an exception typShortLine may be left as passed in.
            Return False
        End Try
    End Function

#End Region

#Region "Enterprise Methods"

    Public Shared Function UpdateSharedConsignmentFields(ByVal lCustomerOrderID As Long, sInstructions As String, lChargeTypeID As Long, dteDeliveryDate As Date, ByVal typConnection As clsConnectionVars) As Boolean
        ' Stays False if building or running the update throws.
        UpdateSharedConsignmentFields = False
        Try
            Dim strSQL As String = ""
            strSQL = strSQL & " UPDATE CustomerOrder " & vbNewLine
            ' Text and date go through Str2SQL and Date2SQL. The Long IDs are concatenated
            ' directly.
            strSQL = strSQL & "   SET Instructions = " & typConnection.dbcConnector.Str2SQL(sInstructions) & vbNewLine
            strSQL = strSQL & " , ChargeTypeID = " & lChargeTypeID & vbNewLine
            strSQL = strSQL & " , DeliveryDate = " & typConnection.dbcConnector.Date2SQL(dteDeliveryDate)
            strSQL = strSQL & " WHERE ID = " & lCustomerOrderID
            ' Returns whatever ExecTransaction reports. A missing ID is not detected here.
            UpdateSharedConsignmentFields = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

#End Region

End Class
