' Loads purchase order lines from the database into line objects, saves edited lines back, and
' recalculates product costs and stock figures that depend on them. Loading runs through
' GetPurchaseOrderLines or GetSQL_PurchaseOrderLine into Populate_PurchaseOrderLine, which maps
' one row at a time. Saving first rolls back the order's earlier on-order quantities (or clears
' batch, answer and lab-test rows when a receipted order is edited), then writes each line and its
' children and re-adds the quantities. The average-cost, last-cost and revaluation methods rebuild
' ProductCost, Product and WMS_StockRevaluation data after a receipt or reversal. Three shared
' fields cache default-value settings across calls in the process.
Imports DBConnector
Imports Pricing

''' <summary>
''' All members are Shared and take a clsConnectionVars, so every method runs against the caller's
''' connection and transaction; instances of this class carry no state.
''' </summary>
Public Class clsPurchaseOrderLine
    ''' <summary>
    ''' Cache of the "PRODUCT_COST" defaults, created on first use by SavePurchaseOrderLines,
    ''' UpdateAverageCost or UpdateLastCost and then reused by every later call in the process, so a
    ''' setting changed after that point is not re-read here.
    ''' </summary>
    Private Shared _typProdPricingDefault As clsDefaultValueVar
    ''' <summary>
    ''' Cache of the "PURCHASE_ORDER" defaults, created lazily by SavePurchaseOrderLines and kept
    ''' for the life of the process.
    ''' </summary>
    Private Shared _typPURCHASEORDERDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Set to True by SavePurchaseOrderLines when the SHOW_SUPPLIER_PRODUCT_PURCHASE_COSTS default
    ''' equals Yes; no shown code sets it back to False, so once set it stays set for every later
    ''' save in the same process.
    ''' </summary>
    Private Shared _bShowSupplierProductCosts As Boolean = False
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Maps row iRow of the view onto a new line object and returns it. A Nothing view or table is
    ''' reported and a blank object is returned; an iRow at or past Count also returns a blank
    ''' object, but silently. Columns outside the core set are tested with Columns.Contains first,
    ''' because views built from grid definitions may not carry them.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderLine(ByVal dtvLines As DataView, _
                                                      ByVal typConnection As clsConnectionVars, _
                                                      Optional ByVal iRow As Long = 0) As cls_PurchaseOrderLine
        Dim typPurchaseOrderLine As New cls_PurchaseOrderLine
        Dim rowLine As DataRowView
        Try
            ' The connector's last stored exception is passed to the handler here, since no
            ' exception was thrown for this case.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                ' dtvLines is indexed by the Long iRow; callers loop from 0 to Count - 1, so the
                ' index always falls inside the view when reached.
                rowLine = dtvLines(iRow)
                typPurchaseOrderLine.ID = rowLine.Item("ID")
                ' ToString turns a DBNull line number into an empty string instead of failing the
                ' assignment.
                typPurchaseOrderLine.LineNumber = rowLine.Item("LineNumber").ToString
                typPurchaseOrderLine.PurchaseOrderID = rowLine.Item("PurchaseOrderID")
                typPurchaseOrderLine.ProductID = rowLine.Item("ProductID")
                typPurchaseOrderLine.QtyOrdered = rowLine.Item("QtyOrdered")
                typPurchaseOrderLine.ProductUOMID = rowLine.Item("ProductUOMID")
                typPurchaseOrderLine.SOHQtyOrdered = rowLine.Item("SOHQtyOrdered")
                typPurchaseOrderLine.QtyConfirmed = rowLine.Item("QtyConfirmed")
                typPurchaseOrderLine.SOHQtyConfirmed = rowLine.Item("SOHQtyConfirmed")
                typPurchaseOrderLine.QtyReceived = rowLine.Item("QtyReceived")
                typPurchaseOrderLine.SOHQtyReceived = rowLine.Item("SOHQtyReceived")
                typPurchaseOrderLine.QtyBackOrder = rowLine.Item("QtyBackOrder")
                ' The three date columns may be DBNull; in that case the object's date keeps its
                ' default value, which is what the insert and update builders then send through
                ' Date2SQL.
                If Not IsDBNull(rowLine("OriginalDate")) Then
                    typPurchaseOrderLine.OriginalDate = rowLine.Item("OriginalDate")
                End If
                If Not IsDBNull(rowLine("ShippingDate")) Then
                    typPurchaseOrderLine.ShippingDate = rowLine.Item("ShippingDate")
                End If
                typPurchaseOrderLine.LineStatusID = rowLine.Item("LineStatusID")
                If Not IsDBNull(rowLine("ETADate")) Then
                    typPurchaseOrderLine.ETADate = rowLine.Item("ETADate")
                End If
                typPurchaseOrderLine.PurchaseCategoryID = rowLine.Item("PurchaseCategoryID")
                ' CustomerOrderID is optional in the view; when the column is absent the property
                ' keeps its default, which also decides the SalesOrderID fallback below.
                If dtvLines.Table.Columns.Contains("CustomerOrderID") Then
                    typPurchaseOrderLine.CustomerOrderID = rowLine.Item("CustomerOrderID")
                End If
                typPurchaseOrderLine.ManufactJobID = rowLine.Item("ManufactJobID")
                typPurchaseOrderLine.UnitCost = rowLine.Item("UnitCost")
                typPurchaseOrderLine.OrigUnitCost = rowLine.Item("OrigUnitCost")
                typPurchaseOrderLine.Notes = rowLine.Item("Notes").ToString
                typPurchaseOrderLine.OrigPurchaseOrderLineID = rowLine.Item("OrigPurchaseOrderLineID")
                typPurchaseOrderLine.LineExtendedCost = rowLine.Item("LineExtendedCost")
                typPurchaseOrderLine.Tax = rowLine.Item("Tax")
                typPurchaseOrderLine.ExciseID = rowLine.Item("ExciseID")

                typPurchaseOrderLine.ExciseUnit = rowLine.Item("ExciseUnit")
                typPurchaseOrderLine.ExciseRate = rowLine.Item("ExciseRate")
                typPurchaseOrderLine.LineTotal = rowLine.Item("LineTotal")
                typPurchaseOrderLine.TaxID = rowLine.Item("TaxID")
                typPurchaseOrderLine.ProductDesc = rowLine.Item("ProductDesc").ToString
                typPurchaseOrderLine.JobExtMovementID = rowLine("JobExtMovementID")
                typPurchaseOrderLine.LocalUnitCost = rowLine.Item("LocalUnitCost")
                typPurchaseOrderLine.LocalExtendedCost = rowLine.Item("LocalExtendedCost")
                typPurchaseOrderLine.ManualPrice = CType(rowLine("ManualPrice"), YesNoType)
                typPurchaseOrderLine.BatchCardID = rowLine("BatchCardID")
                typPurchaseOrderLine.PromotionPriceID = rowLine("PromotionPriceID")
                typPurchaseOrderLine.PurchaseRequestLineID = rowLine("PurchaseRequestLineID")
                typPurchaseOrderLine.PromoDiscValue = rowLine("PromoDiscValue")
                typPurchaseOrderLine.CurrentStockOnHand = rowLine("CurrentStockOnHand")
                typPurchaseOrderLine.ServiceJobID = rowLine("ServiceJobID")
                typPurchaseOrderLine.LocalLandedUnitCost = rowLine("LocalLandedUnitCost")
                typPurchaseOrderLine.PackageTypeID = rowLine("PackageTypeID")
                typPurchaseOrderLine.SalesOrderID = rowLine("SalesOrderID")
                ' Falls back to the customer order when no sales order is stored. Example:
                ' SalesOrderID 0 and CustomerOrderID 512 give SalesOrderID 512; SalesOrderID 300
                ' is kept whatever CustomerOrderID holds.
                If typPurchaseOrderLine.SalesOrderID = 0 And typPurchaseOrderLine.CustomerOrderID > 0 Then
                    typPurchaseOrderLine.SalesOrderID = typPurchaseOrderLine.CustomerOrderID
                End If
                typPurchaseOrderLine.ImportDutyPct = rowLine("ImportDutyPct")
                typPurchaseOrderLine.PurchaseFreightPct = rowLine("PurchaseFreightPct")
                ' The local duty and freight amounts are recomputed from the percentages instead
                ' of being read from the row. Example: LocalExtendedCost 250.00 and ImportDutyPct
                ' 5 give 250 * 0.05 = 12.50. Math.Round with two digits uses round-half-to-even,
                ' so a midpoint such as 0.125 becomes 0.12.
                typPurchaseOrderLine.ImportDutyAmtLocal = Math.Round(typPurchaseOrderLine.LocalExtendedCost * (typPurchaseOrderLine.ImportDutyPct * 0.01), 2)
                typPurchaseOrderLine.PurchaseFreightAmtLocal = Math.Round(typPurchaseOrderLine.LocalExtendedCost * (typPurchaseOrderLine.PurchaseFreightPct * 0.01), 2)
                typPurchaseOrderLine.SpecialPriceFlag = CType(rowLine("SpecialPriceFlag"), YesNoType)
                typPurchaseOrderLine.DiscountAmount = rowLine("DiscountAmount")
                typPurchaseOrderLine.DiscountPerc = rowLine("DiscountPerc")
                typPurchaseOrderLine.DiscountedUnitCost = rowLine("DiscountedUnitCost")
                typPurchaseOrderLine.WarehouseStockOnHand = rowLine("WarehouseStockOnHand")

                ' The underscore fields hold display and lookup values from joined tables, not
                ' PurchaseOrderLine columns; ProductDesc is read twice, once into each description
                ' field.
                typPurchaseOrderLine._ProductCode = rowLine.Item("ProductCode").ToString
                typPurchaseOrderLine._ProductDescription = rowLine.Item("ProductDesc").ToString
                ' Val of the string form turns DBNull or an empty value into 0 rather than raising
                ' a cast error.
                typPurchaseOrderLine._TraceabilityID = Val(rowLine.Item("TraceabilityID").ToString)
                typPurchaseOrderLine._TaxPercentage = Convert.ToDouble(gcmlFunction.GetValue(rowLine.Item("TaxPercentage").ToString, -1))
                typPurchaseOrderLine._NonInventory = Val(rowLine.Item("NonInventory").ToString)
                typPurchaseOrderLine._UOMID = Val(rowLine.Item("UOMID").ToString)
                typPurchaseOrderLine._ProductGroupID = Val(rowLine.Item("ProductGroupID").ToString)

                ' COARequired and MandQARelease are read only when the select that built the view
                ' supplied them; otherwise the fields keep their defaults.
                If dtvLines.Table.Columns.Contains("COARequired") Then
                    typPurchaseOrderLine._COARequired = Val(rowLine.Item("COARequired").ToString)
                End If
                If dtvLines.Table.Columns.Contains("MandQARelease") Then
                    typPurchaseOrderLine._MandQARelease = Val(rowLine.Item("MandQARelease").ToString)
                End If

                ' BinLocationID, OrigQtyReceived and UOMConvQty need both a column check and a
                ' DBNull check, because the left joins in GetSQL_PurchaseOrderLine return NULL
                ' when no warehouse or UOM row matches.
                If dtvLines.Table.Columns.Contains("BinLocationID") Then
                    If Not IsDBNull(rowLine("BinLocationID")) Then typPurchaseOrderLine._BinLocationID = rowLine("BinLocationID")
                End If
                If dtvLines.Table.Columns.Contains("OrigQtyReceived") Then
                    If Not IsDBNull(rowLine("OrigQtyReceived")) Then typPurchaseOrderLine._OrigQtyReceived = rowLine("OrigQtyReceived")
                End If
                ' _UOMConvQty is later used by CreateStockTransferAdjustTransactions, which looks
                ' the conversion up again only when this value is 0.
                If dtvLines.Table.Columns.Contains("UOMConvQty") Then
                    If Not IsDBNull(rowLine("UOMConvQty")) Then typPurchaseOrderLine._UOMConvQty = rowLine("UOMConvQty")
                End If
                ' Both this column and ProductUOMDesc write _ProductUOMCode; when a view has both,
                ' the description is the value kept because it is assigned second.
                If dtvLines.Table.Columns.Contains("ProductUOMCode") Then
                    typPurchaseOrderLine._ProductUOMCode = rowLine("ProductUOMCode").ToString
                End If
                If dtvLines.Table.Columns.Contains("ProductUOMDesc") Then
                    typPurchaseOrderLine._ProductUOMCode = rowLine("ProductUOMDesc").ToString
                End If
                rowLine = Nothing
            End If
        Catch ex As Exception
            ' Any exception, such as a missing required column or a DBNull in a numeric column, is
            ' reported and the partly filled object is still returned, so callers get a
            ' non-Nothing result either way.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderLine
    End Function

    ''' <summary>
    ''' Fills the order's PurchaseOrderLines array from the grid-defined select and, when asked,
    ''' attaches each line's batch details. The sundry flag picks the select variant, and the batch
    ''' view is read once for the whole order and then filtered per line.
    ''' </summary>
    Public Shared Sub PopulatePurchaseOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                 Optional bIncludeBatches As Boolean = False)
        Try
            Dim actualDvw As DataView
            Dim i As Integer
            Dim bIsSundry As Boolean
            Dim typPurchaseOrderLine As cls_PurchaseOrderLine
            Dim dtvBatches As DataView = Nothing
            Dim typPurchaseOrderBatchDetail As cls_PurchaseOrderBatchDetail

            ' An order is treated as sundry when its OrderTypeID equals the value configured for
            ' ePurchaseOrderType.SundryOrder; that flag switches the select to the variant without
            ' product joins.
            bIsSundry = (typPurchaseOrder.OrderTypeID = CDbl(clsPurchaseOrderTypeVar.GetValue(ePurchaseOrderType.SundryOrder, typConnection)))
            actualDvw = GetPurchaseOrderLines(typPurchaseOrder.ID, bIsSundry, typConnection)
            ' Batch details for every line of the order arrive in one query; the loop below
            ' narrows them with RowFilter rather than querying per line.
            If bIncludeBatches Then dtvBatches = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection)

            ' When loading fails the view is Nothing and the order's existing array is left
            ' untouched.
            If Not actualDvw Is Nothing AndAlso Not actualDvw.Table Is Nothing Then
                ' ReDim sizes the array to Count - 1; an order with no lines gives ReDim(-1),
                ' which yields a zero-length array rather than Nothing.
                ReDim typPurchaseOrder.PurchaseOrderLines(actualDvw.Count - 1)

                For i = 0 To actualDvw.Count - 1
                    typPurchaseOrderLine = Populate_PurchaseOrderLine(actualDvw, typConnection, i)
                    typPurchaseOrder.PurchaseOrderLines(i) = typPurchaseOrderLine
                    If bIncludeBatches Then
                        ' Setting RowFilter replaces the previous line's filter, so
                        ' dtvBatches.Count and the index y below refer only to rows whose
                        ' PurchaseOrderLineID matches this line.
                        dtvBatches.RowFilter = "PurchaseOrderLineID = " & typPurchaseOrderLine.ID
                        For y As Integer = 0 To dtvBatches.Count - 1
                            ' The filtered view is handed to the batch populate method with the
                            ' position y inside the filtered rows, not inside the whole table.
                            typPurchaseOrderBatchDetail = clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(dtvBatches, typConnection, y)
                            typPurchaseOrderLine.BatchDetailLines.Add(typPurchaseOrderBatchDetail)
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Saves all lines of an order inside the caller's transaction and returns False at the first
    ''' failed statement. Order of work: roll back or clear earlier data, snapshot stock, then for
    ''' each line convert quantities, compute landed cost, update product last cost, save the line,
    ''' re-add on-order quantities, save children, link indents and re-cost FIFO sales lines;
    ''' finally stock transfers and external movements.
    ''' </summary>
    Public Shared Function SavePurchaseOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                                  ByVal bEditingReceipted As Boolean, _
                                                  ByVal bIncludeExtraCharges As Boolean, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQLStatement As String = ""
        Dim bResult As Boolean
        Dim i As Integer
        Dim decPurchaseCost As Decimal
        Dim decTotalLandedCost As Decimal

        Try
            Dim decLineCostRatio As Decimal
            Dim lPrincipalID As Object = typPurchaseOrder.PrincipalID

            Dim intCostDecimals As Integer
            Dim bIsForecastOrder As Boolean
            Dim dicSOHQty As New Dictionary(Of Long, Decimal)
            Dim dicWarehouseSOHQty As New Dictionary(Of Long, Decimal)
            Dim decPurchaseOrderType As ePurchaseOrderType = 0

            Dim decExtraChargeCost As Decimal = 0
            Dim typSalesOrder As New cls_SalesOrder
            Dim dsData As DataSet
            Dim lSalesOrderID As Long
            Dim lSalesOrderLineID As Long
            Dim lSOCostMethodID As Long = 0
            Dim sSOCostMethod As String = ""

            ' The client's sales-order cost method is read once; when its code is "FIFO", each
            ' saved line triggers a re-cost of the sales lines that consumed its receipt.
            lSOCostMethodID = clsClientPreferences.GetClientPrefDefaultID("SALES_ORDER_COST_METHOD", typConnection)
            sSOCostMethod = clsParamVar.GetClass(typConnection, "SALES_ORDER_COST_METHOD", lSOCostMethodID).Code

            Dim typSupplierProduct As cls_WMS_SupplierProduct
            Dim decShippingCost As Decimal = 0.0

            Dim typProdAltUOM As New cls_ProdAltUOM

            ' Lazy cache of the purchase order defaults; the first save in a process creates it
            ' with this call's connection.
            If _typPURCHASEORDERDefaults Is Nothing Then _
                _typPURCHASEORDERDefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            ' The default value is compared numerically, via Val, with the configured Yes value; a
            ' match switches on the supplier freight and duty lookup further down.
            If Val(_typPURCHASEORDERDefaults.GetValue("SHOW_SUPPLIER_PRODUCT_PURCHASE_COSTS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = CType(clsYesNoVar.GetValue(typConnection, YesNoType.Yes), Double) Then
                _bShowSupplierProductCosts = True
            End If

            ' NumField1 of the order type parameter holds the ePurchaseOrderType value compared
            ' later with Indent, which is distinct from OrderTypeID itself.
            decPurchaseOrderType = clsParamVar.GetClass(typConnection, "PURCHASE_ORDER_TYPE", typPurchaseOrder.OrderTypeID).NumField1
            ' Forecast orders are flagged so that the on-order update below can target the
            ' forecast quantity instead of the normal one.
            bIsForecastOrder = (typPurchaseOrder.StatusID = Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast, typConnection)))

            If _typProdPricingDefault Is Nothing Then _
                _typProdPricingDefault = New clsDefaultValueVar(typConnection, "PRODUCT_COST")
            ' ' Get the maximum no. of decimals allowed for price cost
            intCostDecimals = Val(_typProdPricingDefault.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            ' The configured cost precision is clamped: blank (Val gives 0) or anything above 6
            ' becomes 6, so "4" stays 4 and "8" becomes 6. Negative values are not caught by this
            ' test.
            If intCostDecimals = 0 Or intCostDecimals > 6 Then
                intCostDecimals = 6
            End If


            ' Editing an already receipted order and saving an unreceipted one need different
            ' clean-up, and both clean-ups must run before any line is written because they read
            ' or delete the rows the loop re-creates.
            If bEditingReceipted Then
                ' ' The Batch Detail entries for this Purchase Order/Credit Note are
                ' ' deleted and re-inserted. This saves trying to match the 
                ' ' amended records with the current ones.
                sSQLStatement = " DELETE FROM [PurchaseOrderBatchDetail] " & _
                                "WHERE [PurchaseOrderID] = " & typPurchaseOrder.ID & vbNewLine & vbNewLine

                ' ' The Answer details are deleted and re-inserted, as above.
                sSQLStatement = sSQLStatement & _
                                " DELETE FROM [PurchaseOrderAnswer] " & _
                                "WHERE [PurchaseOrderID] = " & typPurchaseOrder.ID & vbNewLine

                ' ' Delete any Lab Test Results.
                sSQLStatement = sSQLStatement & _
                                clsPurchaseOrderLabTest.GetSQL_Delete_PurchaseOrderLabTest(typPurchaseOrder.ID, typConnection)
            Else
                ' ' We need to allow for any roll-back originating from
                ' ' editing non-receipted, forecast or Sundry Orders.
                sSQLStatement = GetSQL_RollbackPurchaseOrderLines(typPurchaseOrder.ID, typPurchaseOrder._OrigStatusID, typPurchaseOrder.OrderTypeID, typConnection)
            End If

            ' ' Start a transaction...
            bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
            ' Exit Try skips every line save and returns the False result of the clean-up batch.
            If Not bResult Then
                Exit Try
            End If

            ' ' Loop and save the lines...
            If Not typPurchaseOrder.PurchaseOrderLines Is Nothing Then
                ' ' Get current stock levels...
                If typPurchaseOrder._IsReceipt And Not typPurchaseOrder._IsSundry Then
                    ' Product IDs are gathered from every line, deleted ones included, so the
                    ' stock dictionaries below have an entry for each product the loop can look
                    ' up.
                    Dim lstProductIDs As New List(Of Long)
                    For Each typPurchaseOrderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                        lstProductIDs.Add(typPurchaseOrderLine.ProductID)
                    Next
                    ' Stock totals are read as at the receipt date before any line is saved, and
                    ' stamped on the lines later as the stock held when this receipt was made.
                    dicSOHQty = clsProductWarehouse.GetTotalProductStock(lstProductIDs, typConnection, typPurchaseOrder.ReceiptDate)
                    dicWarehouseSOHQty = clsProductWarehouse.GetProductStock(lstProductIDs, typPurchaseOrder.WarehouseID, typConnection, typPurchaseOrder.ReceiptDate)
                End If
                ' ' Loop and save the lines...
                For Each typPurchaseOrderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                    ' ' Ensure PurchaseOrder ID (in case the header has just been saved).
                    typPurchaseOrderLine.PurchaseOrderID = typPurchaseOrder.ID
                    ' ' Quantity fields are stored in SOH Line UOM, so we
                    ' ' need to convert from the selected UOM to Line UOM
                    If typPurchaseOrder._IsSundry Then
                        ' Sundry lines have no product UOM, so stock-unit quantities are copied
                        ' straight from the entered ones.
                        typPurchaseOrderLine.SOHQtyConfirmed = typPurchaseOrderLine.QtyConfirmed
                        typPurchaseOrderLine.SOHQtyOrdered = typPurchaseOrderLine.QtyOrdered
                        typPurchaseOrderLine.SOHQtyReceived = typPurchaseOrderLine.QtyReceived
                    Else
                        ' Stock-unit quantity equals entered quantity times the UOM conversion.
                        ' Example: 3 boxes with ConversionQty 12 give SOHQtyOrdered 36.
                        ' typProdAltUOM keeps this line's conversion for the QtyReceived check
                        ' further down.
                        typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typPurchaseOrderLine.ProductUOMID, typConnection)
                        typPurchaseOrderLine.SOHQtyConfirmed = typPurchaseOrderLine.QtyConfirmed * typProdAltUOM.ConversionQty
                        typPurchaseOrderLine.SOHQtyOrdered = typPurchaseOrderLine.QtyOrdered * typProdAltUOM.ConversionQty
                        typPurchaseOrderLine.SOHQtyReceived = typPurchaseOrderLine.QtyReceived * typProdAltUOM.ConversionQty
                    End If
                    ' ' Update Orig Unit Cost for future comparisons.
                    If Not (bEditingReceipted Or typPurchaseOrder._IsReceipt) AndAlso Not typPurchaseOrder._bIsImport Then
                        ' For ordinary edits that are not receipts and not imports, OrigUnitCost
                        ' follows UnitCost, so it keeps the last agreed order price for later
                        ' comparison at receipt time.
                        typPurchaseOrderLine.OrigUnitCost = typPurchaseOrderLine.UnitCost
                    End If
                    ' ' Ensure Original Unit Cost is set when we receipt.
                    If typPurchaseOrder._IsReceipt And typPurchaseOrderLine.OrigUnitCost = 0.0 Then
                        typPurchaseOrderLine.OrigUnitCost = typPurchaseOrderLine.UnitCost
                    End If
                    ' When the order has cost detail rows, this line's landed unit cost is the sum
                    ' of details aimed at this line plus order-wide details (PurchaseOrderLineID
                    ' 0), divided by the first non-zero of received, confirmed and ordered stock
                    ' quantity. Example: 30 for this line and 20 order-wide make 50; received 0
                    ' and confirmed 25 give 2.0. Here LocalExtendedCost is not added.
                    If typPurchaseOrder.PurchaseOrderCostDetails.Count > 0 Then
                        decShippingCost = 0
                        For Each typPOCost As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails
                            If typPOCost.PurchaseOrderLineID = typPurchaseOrderLine.ID OrElse typPOCost.PurchaseOrderLineID = 0 Then
                                decShippingCost += typPOCost.CostResult
                            End If
                        Next
                        If Not typPurchaseOrderLine.SOHQtyReceived = 0 Then
                            ' If all three quantities are zero, none of these branches runs and
                            ' LocalLandedUnitCost keeps its previous value.
                            typPurchaseOrderLine.LocalLandedUnitCost = gcmlFunction.RoundNumber(decShippingCost / typPurchaseOrderLine.SOHQtyReceived, intCostDecimals)
                        ElseIf Not typPurchaseOrderLine.SOHQtyConfirmed = 0 Then
                            typPurchaseOrderLine.LocalLandedUnitCost = gcmlFunction.RoundNumber(decShippingCost / typPurchaseOrderLine.SOHQtyConfirmed, intCostDecimals)
                        ElseIf Not typPurchaseOrderLine.SOHQtyOrdered = 0 Then
                            typPurchaseOrderLine.LocalLandedUnitCost = gcmlFunction.RoundNumber(decShippingCost / typPurchaseOrderLine.SOHQtyOrdered, intCostDecimals)
                        End If

                    ElseIf typPurchaseOrder.OrderTypeID <> clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10) Then
                        decLineCostRatio = 0
                        ' A zero subtotal leaves the ratio at 0, so no extra charge is given to
                        ' the line rather than dividing by zero.
                        If typPurchaseOrder.LocalSubTotal <> 0.00 Then
                            decLineCostRatio = typPurchaseOrderLine.LocalExtendedCost / typPurchaseOrder.LocalSubTotal
                        End If
                        decTotalLandedCost = 0
                        decExtraChargeCost = decLineCostRatio * typPurchaseOrder.LocalTotalExtraCharges
                        decShippingCost = 0
                        ' The supplier product's freight and duty percentages are copied only for
                        ' new or ordinary saves; when editing a receipted order the percentages
                        ' already on the line are kept, though the amounts are still recomputed.
                        If (_bShowSupplierProductCosts) Then
                            If Not bEditingReceipted Then
                                typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(typPurchaseOrder.SupplierID, typPurchaseOrderLine.ProductID, typPurchaseOrderLine.ProductUOMID, typConnection)
                                ' No supplier product for this UOM (ID 0) falls back to the
                                ' supplier product stored with UOM 0.
                                If typSupplierProduct.ID = 0 Then ' If we cannot find a record for the right UOM, look for the supplier product without UOM
                                    typSupplierProduct = clsSupplierProduct.GetWMS_SupplierProduct(typPurchaseOrder.SupplierID, typPurchaseOrderLine.ProductID, 0, typConnection)
                                End If
                                typPurchaseOrderLine.PurchaseFreightPct = typSupplierProduct.PurchaseFreightPct
                                typPurchaseOrderLine.ImportDutyPct = typSupplierProduct.ImportDutyPct
                            End If
                            ' Freight and duty amounts are recomputed from the percentages,
                            ' rounded to two places half-to-even, the same way
                            ' Populate_PurchaseOrderLine derives them.
                            typPurchaseOrderLine.PurchaseFreightAmtLocal = Math.Round(typPurchaseOrderLine.LocalExtendedCost * (typPurchaseOrderLine.PurchaseFreightPct * 0.01), 2)
                            typPurchaseOrderLine.ImportDutyAmtLocal = Math.Round(typPurchaseOrderLine.LocalExtendedCost * (typPurchaseOrderLine.ImportDutyPct * 0.01), 2)
                        End If

                        ' Unit purchase cost is the line's local extended cost per stock unit, and
                        ' the landed cost adds extra charges per unit (decShippingCost is 0 on
                        ' this path). Example: 400 over 100 received gives 4; 60 over 100 adds
                        ' 0.6, so landed cost is 4.6. Received quantity wins over ordered;
                        ' confirmed is not used here.
                        If Not typPurchaseOrderLine.SOHQtyReceived = 0 Then
                            decPurchaseCost = gcmlFunction.RoundNumber(typPurchaseOrderLine.LocalExtendedCost / typPurchaseOrderLine.SOHQtyReceived, intCostDecimals)
                            decTotalLandedCost = decPurchaseCost + gcmlFunction.RoundNumber((decExtraChargeCost + decShippingCost) / typPurchaseOrderLine.SOHQtyReceived, intCostDecimals)
                        ElseIf Not typPurchaseOrderLine.SOHQtyOrdered = 0 Then
                            decPurchaseCost = gcmlFunction.RoundNumber(typPurchaseOrderLine.LocalExtendedCost / typPurchaseOrderLine.SOHQtyOrdered, intCostDecimals)
                            decTotalLandedCost = decPurchaseCost + gcmlFunction.RoundNumber((decExtraChargeCost + decShippingCost) / typPurchaseOrderLine.SOHQtyOrdered, intCostDecimals)
                        End If
                        ' bIncludeExtraCharges decides whether the stored landed unit cost carries
                        ' the allocated extra charges or only the purchase cost.
                        If bIncludeExtraCharges Then
                            typPurchaseOrderLine.LocalLandedUnitCost = decTotalLandedCost
                        Else
                            typPurchaseOrderLine.LocalLandedUnitCost = decPurchaseCost
                        End If
                    End If
                    If Not typPurchaseOrder._IsSundry Then
                        ' Product last-cost fields are updated only on a first receipt of a
                        ' positive quantity. Because SOHQtyReceived was just set to QtyReceived
                        ' times a positive ConversionQty, the division below cannot be by zero.
                        If typPurchaseOrderLine.QtyReceived > 0 And typProdAltUOM.ConversionQty > 0 And Not bEditingReceipted Then
                            ' ' When we complete the receipt, update the last purchase date and cost on the product.
                            If bIncludeExtraCharges Then decPurchaseCost = decPurchaseCost + gcmlFunction.RoundNumber(decExtraChargeCost / typPurchaseOrderLine.SOHQtyReceived, 2)

                            ' The product update is skipped when NumField1 of the order's type
                            ' parameter equals 10; this reads the parameter's numeric field, not
                            ' its ID as the other type checks do.
                            If Not CLng(clsParamVar.GetNumericValue(typConnection, "PURCHASE_ORDER_TYPE", ManageParameters.ReturnTypes.ID, typPurchaseOrder.OrderTypeID, ManageParameters.ReturnTypes.NumField1)) = 10 Then
                                sSQLStatement = "UPDATE Product SET "
                                sSQLStatement = sSQLStatement & "LastLandedCost = " & decTotalLandedCost
                                sSQLStatement = sSQLStatement & ", LastSupplierID = " & typPurchaseOrder.SupplierID
                                sSQLStatement = sSQLStatement & ", LastPurchaseDate = " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate)
                                ' Lines with a special price still set landed cost, supplier and
                                ' date, but leave LastPurchaseCost untouched so a one-off price
                                ' does not become the product's normal purchase cost.
                                If typPurchaseOrderLine.SpecialPriceFlag <> YesNoType.Yes Then
                                    sSQLStatement = sSQLStatement & ", LastPurchaseCost = " & decPurchaseCost
                                End If
                                sSQLStatement = sSQLStatement & " WHERE ID = " & typPurchaseOrderLine.ProductID

                                bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
                                ' A failed product update stops the loop with bResult False; the
                                ' steps after the loop also test bResult and are skipped.
                                If Not bResult Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                    ' The stock figures read before the loop are stamped on each receipted line;
                    ' UpdateAverageCost later reads CurrentStockOnHand from these saved lines as
                    ' the stock held before this receipt.
                    If typPurchaseOrder._IsReceipt And Not typPurchaseOrder._IsSundry Then
                        ' ' Set On Hand after the transaction has taken place...
                        typPurchaseOrderLine.CurrentStockOnHand = CDbl(dicSOHQty.Item(typPurchaseOrderLine.ProductID))
                        typPurchaseOrderLine.WarehouseStockOnHand = dicWarehouseSOHQty.Item(typPurchaseOrderLine.ProductID)
                    End If

                    ' ' Save or delete current line...
                    If typPurchaseOrderLine._IsDeleted Then
                        sSQLStatement = GetSQL_Delete_PurchaseOrderLine(typPurchaseOrderLine, typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
                    ElseIf typPurchaseOrderLine.ID > 0 Then
                        sSQLStatement = GetSQL_Update_PurchaseOrderLine(typPurchaseOrderLine, typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
                    Else
                        sSQLStatement = GetSQL_Insert_PurchaseOrderLine(typPurchaseOrderLine, typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
                        typPurchaseOrderLine.ID = typConnection.dbcConnector.Identity
                    End If
                    If Not bResult Then
                        Exit For
                    End If

                    ' For live, non-sundry orders being entered or edited, the ordered stock
                    ' quantity of each remaining line is added back to the warehouse row, pairing
                    ' with the rollback that subtracted the order's earlier quantities. Example:
                    ' 36 stored, edited to 48: rollback takes 36 off and this adds 48, a net rise
                    ' of 12.
                    If Not typPurchaseOrder._IsReceipt And Not typPurchaseOrder._IsSundry And Not bEditingReceipted _
                               And Not typPurchaseOrderLine._IsDeleted Then
                        ' Update the In Transit Qty instead of On Order Qty for purchase orders of type 'In Transit'
                        If typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10) Then
                            sSQLStatement = clsProductWarehouse.GetSQL_UpdateInTransitField(lPrincipalID, typPurchaseOrder.WarehouseID, typPurchaseOrderLine.ProductID, typPurchaseOrderLine.SOHQtyOrdered, typConnection)
                        Else
                            sSQLStatement = clsProductWarehouse.GetSQL_Update_OnOrderField(lPrincipalID, typPurchaseOrder.WarehouseID, typPurchaseOrderLine.ProductID, typPurchaseOrderLine.SOHQtyOrdered, bIsForecastOrder, typConnection)
                        End If
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
                        If Not bResult Then
                            Exit For
                        End If

                        ' Non-traceable products also carry their quantity on a blank batch row
                        ' (empty serial, zero, no dates), which is the same row shape the rollback
                        ' statement reduces in WMS_ProdWHBatch.
                        Dim typTraceability As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(typPurchaseOrderLine._TraceabilityID, typConnection)
                        If Not typTraceability.IsTraceable Then
                            If typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10) Then
                                sSQLStatement = clsProductWarehouseBatch.GetSQL_UpdateInTransitField(typPurchaseOrder.PrincipalID, _
                                    typPurchaseOrder.WarehouseID, typPurchaseOrderLine.ProductID, "", 0, Nothing, Nothing, _
                                    typPurchaseOrderLine.SOHQtyOrdered, typConnection) & vbNewLine
                            Else
                                sSQLStatement = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typPurchaseOrder.PrincipalID, _
                                    typPurchaseOrder.WarehouseID, typPurchaseOrderLine.ProductID, "", 0, Nothing, Nothing, _
                                    typPurchaseOrderLine.SOHQtyOrdered, typConnection) & vbNewLine
                            End If
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQLStatement)
                            If Not bResult Then
                                Exit For
                            End If
                        End If
                    End If
                    ' Batch detail children are stamped with the line and order IDs here because a
                    ' newly inserted line had no ID until the insert above.
                    For i = 0 To typPurchaseOrderLine.BatchDetailLines.Count - 1
                        ' ' Ensure PurchaseOrderLine ID is populated.
                        typPurchaseOrderLine.BatchDetailLines(i).PurchaseOrderLineID = typPurchaseOrderLine.ID
                        typPurchaseOrderLine.BatchDetailLines(i).PurchaseOrderID = typPurchaseOrder.ID
                    Next

                    ' Lab test children get the line ID for the same reason before they are saved.
                    For i = 0 To typPurchaseOrderLine.PurchaseOrderLabTest.Count - 1
                        ' ' Ensure the PurchaseOrderLineID ID field is populated.
                        typPurchaseOrderLine.PurchaseOrderLabTest(i).PurchaseOrderLineID = typPurchaseOrderLine.ID
                    Next

                    ' ' Save/Delete Batch Details lines
                    bResult = clsPurchaseOrderBatchDetail.SaveBatchDetails(typPurchaseOrder, typPurchaseOrderLine, bEditingReceipted, typConnection)
                    If Not bResult Then
                        Exit For
                    End If

                    ' ' Save/Delete Lab Test records
                    bResult = clsPurchaseOrderLabTest.SavePurchaseOrderLabTests(typPurchaseOrder, typPurchaseOrderLine, typConnection)
                    If Not bResult Then Exit For
                    ' For indent orders the linked sales order line gets this line's quantity:
                    ' received quantity when this is a receipt or something was received, ordered
                    ' quantity otherwise, and 0 for a deleted line so the link is cleared. The
                    ' call's result is not checked.
                    If decPurchaseOrderType = ePurchaseOrderType.Indent Then

                        Dim decLineQty As Decimal = typPurchaseOrderLine.QtyOrdered
                        If typPurchaseOrder._IsReceipt Or typPurchaseOrderLine.QtyReceived <> 0.0 Then
                            decLineQty = typPurchaseOrderLine.QtyReceived
                        End If
                        If typPurchaseOrderLine._IsDeleted Then decLineQty = 0.0

                        clsSalesOrderLine.LinkPurchaseOrderToSalesOrderLine(typPurchaseOrder.SalesOrderID,
                                                                            typPurchaseOrder.WarehouseID,
                                                                            typPurchaseOrder.ID,
                                                                            0,
                                                                            typPurchaseOrderLine.ID,
                                                                            typPurchaseOrderLine.ProductID,
                                                                            decLineQty,
                                                                            True,
                                                                            typConnection,
                                                                            "")

                    End If

                    ' Under FIFO costing, the sales orders whose batch details drew stock from
                    ' this line's receipts are found by following the bin receipt, receipt
                    ' transaction and stock transaction (TransactionType 2) records, and each
                    ' sales line's unit cost is recalculated.
                    If sSOCostMethod = "FIFO" And Not typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10) Then
                        sSQLStatement = " Select Distinct "
                        sSQLStatement = sSQLStatement & " SOB.SalesOrderLineID "
                        sSQLStatement = sSQLStatement & " , SOB.SalesOrderID "
                        sSQLStatement = sSQLStatement & " From PurchaseOrderLine POLN "
                        sSQLStatement = sSQLStatement & " Left Join WMS_ProdWHBatchBinReceipt BBR on POLN.ID = BBR.ReferenceDetailLineID "
                        sSQLStatement = sSQLStatement & " Left Join WMS_ProdWHBatchBinReceiptTransaction BRT on BBR.ID = BRT.ProdWHBatchBinReceiptID "
                        sSQLStatement = sSQLStatement & " Left Join WMS_StockTransaction STRN on STRN.ID = BRT.StockTransactionID "
                        sSQLStatement = sSQLStatement & " Inner Join SalesOrderBatchDetail SOB on SOB.ID = STRN.ReferenceDetailLineID And STRN.TransactionType = 2 "
                        sSQLStatement = sSQLStatement & " Where POLN.ID = " & typPurchaseOrderLine.ID

                        ' The query runs within the same connection; the first table is read
                        ' without an empty-check, so a Nothing dataset would raise and be reported
                        ' by the outer catch.
                        dsData = typConnection.dbcConnector.GetDataSet(sSQLStatement)
                        If dsData.Tables(0).Rows.Count > 0 Then
                            For Each row As DataRow In dsData.Tables(0).Rows
                                lSalesOrderID = Val(row("SalesOrderID").ToString)
                                lSalesOrderLineID = Val(row("SalesOrderLineID").ToString)
                                typSalesOrder = clsSalesOrder.GetSalesOrderDetail(lSalesOrderID, typConnection)
                                ' A failed recalculation exits the inner loop with bResult False,
                                ' and the check just after it exits the line loop too.
                                bResult = clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, lSalesOrderLineID)
                                If Not bResult Then
                                    Exit For
                                End If
                            Next
                        End If

                    End If

                    If Not bResult Then
                        Exit For
                    End If
                Next
            Else
                ' A Nothing line array returns False, after the clean-up batch above has already
                ' executed.
                Return False
            End If

            ' Receipts, or edits of receipted orders, whose type matches parameter code 10 also
            ' create stock transactions for the gap between ordered and received quantities.
            If bResult AndAlso (typPurchaseOrder._IsReceipt Or bEditingReceipted) AndAlso typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10) Then
                bResult = CreateStockTransferAdjustTransactions(typPurchaseOrder, typConnection, bEditingReceipted)
            End If

            ' Orders flagged for external movements update job movement totals inside the current
            ' transaction, using the default bWithinTransaction True.
            If bResult And typPurchaseOrder.ExtMovementFlag = YesNoType.Yes Then
                bResult = UpdateExtMovement(typPurchaseOrder, typConnection, True)
            End If

        Catch ex As Exception
            ' After an exception the function returns whatever bResult last held, which may be
            ' True if the failure happened after the last successful statement.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' MUST be executed within a transaction.
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateExtMovement(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars, Optional bWithinTransaction As Boolean = True) As Boolean
        ' bOK starts False and is set only by executed statements, so an order whose lines all
        ' have JobExtMovementID 0 returns False.
        Dim bOK As Boolean
        Dim strSQL As String = ""
        Dim i As Integer
        Dim dsT As DataSet
        Dim lOpID As Long = 0
        Dim dUnitCost As Decimal
        Dim lPOEnteredStatusID As Long = 0

        Try
            ' Only lines on orders in the Entered status count toward the movement's off-site
            ' quantity.
            lPOEnteredStatusID = Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))

            ' When called outside a transaction the method opens its own and commits it at the
            ' end; a failed begin returns False before any update.
            If Not bWithinTransaction Then
                If Not typConnection.dbcConnector.BeginTransaction Then
                    bOK = False
                    GoTo UpdateExtMovement_Exit
                End If
            End If

            ' PurchaseOrderLines must be populated; a Nothing array raises on Length and is
            ' reported by the catch.
            For i = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
                With typPurchaseOrder.PurchaseOrderLines(i)
                    If .JobExtMovementID > 0 Then
                        ' The movement's totals are rebuilt from every purchase order line that
                        ' points at it, not only this order's lines: off-site is the sum ordered
                        ' on Entered orders, processed is the sum received, and total cost is the
                        ' sum of received quantity times unit cost.
                        strSQL = " UPDATE MFG_JobExtMovement SET "
                        strSQL = strSQL & " OffSiteQty = (SELECT isnull(SUM(QtyOrdered), 0) from PurchaseOrderLine "
                        strSQL = strSQL & " Join PurchaseOrder PO on PO.ID = PurchaseOrderLine.PurchaseOrderID "
                        strSQL = strSQL & " where JobExtMovementID = MFG_JobExtMovement.ID AND PO.StatusID = " & lPOEnteredStatusID & " ) "
                        strSQL = strSQL & "  "
                        strSQL = strSQL & ", ProcessedQty =  (SELECT isnull(SUM(QtyReceived), 0) from PurchaseOrderLine where JobExtMovementID = MFG_JobExtMovement.ID)    "
                        strSQL = strSQL & ", TotalCosts = (SELECT isnull(SUM(QtyReceived * UnitCost), 0)  from PurchaseOrderLine where JobExtMovementID = MFG_JobExtMovement.ID) "
                        strSQL = strSQL & " WHERE ID = " & .JobExtMovementID
                        bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not bOK Then
                            Exit For
                        End If

                        ' The operation's unit cost is the movement's total cost per processed
                        ' unit, rounded to four places, falling back to the line's own unit cost.
                        ' Example: 3 received at 2.50 and 1 at 3.10 give 10.60 / 4 = 2.65.
                        lOpID = 0 : dUnitCost = .UnitCost
                        strSQL = " Select  isnull(MAX(OperationID),0) as OperationID, isnull(SUM(TotalCosts), 0) as TotalCosts, isnull(SUM(ProcessedQty),0) as ProcessedQty  "
                        strSQL = strSQL & " FROM MFG_JobExtMovement Where ID =  " & .JobExtMovementID
                        dsT = typConnection.dbcConnector.GetDataSet(strSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dsT) = DBConnector.TrueFalseErrorType.False Then
                            lOpID = dsT.Tables(0).Rows(0).Item("OperationID")
                            ' With nothing processed yet, or a computed cost of 0, the line's
                            ' UnitCost is kept instead.
                            If dsT.Tables(0).Rows(0).Item("ProcessedQty") > 0 Then
                                dUnitCost = Math.Round(dsT.Tables(0).Rows(0).Item("TotalCosts") / dsT.Tables(0).Rows(0).Item("ProcessedQty"), 4)
                                If dUnitCost = 0 Then
                                    dUnitCost = .UnitCost
                                End If
                            End If
                        End If

                        ' The job operation is updated only when the movement names one; its total
                        ' cost is recomputed from its own Quantity at the new unit cost.
                        If lOpID > 0 Then
                            strSQL = " UPDATE MFG_JobOperation SET "
                            strSQL = strSQL & " ProcessUnitCost = " & dUnitCost
                            strSQL = strSQL & ", ProcessTotalCost = Quantity * " & dUnitCost
                            strSQL = strSQL & " WHERE ID = " & lOpID

                            bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                            If Not bOK Then
                                Exit For
                            End If
                        End If
                    End If
                End With
            Next i

            ' Only a self-opened transaction is committed here; if the commit fails it is rolled
            ' back and False is returned.
            If Not bWithinTransaction Then
                If Not typConnection.dbcConnector.CommitTransaction Then
                    typConnection.dbcConnector.RollbackTransaction()
                    bOK = False
                    GoTo UpdateExtMovement_Exit
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

' Both GoTo paths and the normal path end here; an exception leaves bOK at its last value.
UpdateExtMovement_Exit:
        Return bOK

    End Function

    ''' <summary>
    ''' Shared function to update product average cost when last purchase order is entered or deleted.
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="bIsReversal"></param>
    ''' <param name="bIncludeExtraCharges"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateAverageCost(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                             ByVal bIsReversal As Boolean, _
                                             ByVal bIncludeExtraCharges As Boolean, _
                                             ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal bFinaliseCosts As Boolean = False, _
                                                Optional ByVal bDoNotSearchForLaterOrders As Boolean = False) As Boolean

        ' Averages the receipt into the product cost: for each received product, the stock held
        ' before the receipt is valued at the previous cost, the receipt's cost and quantity are
        ' added (or removed for a reversal), and the new average is written either directly or as
        ' a provisional ProductCost record. Changed costs then drive stock revaluation,
        ' redistribution flags and, once, re-costing of later orders.
        Try

            Dim strSQL As String = ""
            Dim i As Integer
            Dim dsT As DataSet
            ' dApplied maps product ID to total received cost and dUnitCost, despite its name,
            ' maps product ID to total received stock quantity.
            Dim dApplied As New Hashtable
            Dim lProdIDList As New List(Of Long)
            Dim dUnitCost As New Hashtable
            Dim bUpdatedCost As Boolean
            Dim decQtyReceived As Decimal
            Dim decLineCost As Decimal
            Dim decExtraCharges As Decimal
            Dim decPrincipalStock As Decimal
            Dim typProductCost As cls_ProductCost
            Dim intCostDecimals As Integer
            Dim decNewCost As Decimal
            Dim lReferenceID As Long
            Dim bProductIsReceipted As Boolean
            Dim decPreviousCost As Decimal
            Dim bRevalue As Boolean


            ' ' Get the maximum no. of decimals allowed for price cost
            If _typProdPricingDefault Is Nothing Then _
                _typProdPricingDefault = New clsDefaultValueVar(typConnection, "PRODUCT_COST")
            ' Same precision clamp as in the save: 0 or above 6 becomes 6.
            intCostDecimals = Val(_typProdPricingDefault.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If intCostDecimals = 0 Or intCostDecimals > 6 Then
                intCostDecimals = 6
            End If

            If bIncludeExtraCharges Then
                decExtraCharges = typPurchaseOrder.LocalTotalExtraCharges
            End If

            For i = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
                With typPurchaseOrder.PurchaseOrderLines(i)
                    ' Deleted lines and lines priced by a promotion are left out of the average.
                    If Not ._IsDeleted And .PromotionPriceID = 0 Then

                        ' ' Get total cost and qty for each product.
                        If dApplied(.ProductID) Is Nothing Then
                            lProdIDList.Add(.ProductID)
                            ' A first line with zero received quantity leaves the entry empty, so
                            ' the next line for that product goes through this branch again and
                            ' its ID is added to lProdIDList a second time.
                            If Not .SOHQtyReceived = 0 Then
                                If _typProdPricingDefault.GetValue_DefaultValue("USE_NON-DISCOUNTED_PRICE") = clsYesNoVar.Yes(typConnection) Then
                                    dApplied(.ProductID) = (CDbl(.LocalLandedUnitCost) * .SOHQtyReceived + .PromoDiscValue)
                                Else
                                    dApplied(.ProductID) = (CDbl(.LocalLandedUnitCost) * .SOHQtyReceived + .PromoDiscValue) - .DiscountAmount
                                End If
                                dUnitCost(.ProductID) = .SOHQtyReceived
                            End If
                        ElseIf Not .SOHQtyReceived = 0 Then
                            dApplied(.ProductID) += (.LocalExtendedCost + .PromoDiscValue)
                            dUnitCost(.ProductID) += .SOHQtyReceived
                        End If
                    End If
                End With
            Next i
            ' ' Get total stock on hand for each product.  This will be used
            ' ' later in the procedure to properly revalue all stock transactions
            strSQL = "SELECT SUM(WMS_ProdWH.SOHQty) + SUM(WMS_ProdwH.WIPQty) AS SOHQty, WMS_ProdWH.ProductID AS ProductID, PurchaseOrderLine.CurrentStockOnHand "
            ' Returns one row per received, non-promotion product on this order: total on-hand
            ' plus work-in-progress across all warehouses, and the largest CurrentStockOnHand
            ' stamped on the order's lines. Products with no WMS_ProdWH row are not returned and
            ' so are not averaged.
            strSQL += " FROM WMS_ProdWH "
            strSQL += " INNER JOIN ( "
            strSQL += "   SELECT ProductID, MAX(CurrentStockOnHand) AS CurrentStockOnHand " &
                      " FROM PurchaseOrderLine "
            strSQL += " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            strSQL += " WHERE PurchaseOrderLine.PurchaseOrderID = " & typPurchaseOrder.ID
            strSQL += " AND PurchaseOrderLine.PromotionPriceID = 0 "
            strSQL += " AND PurchaseOrderLine.QtyReceived <> 0 "
            strSQL += " GROUP BY PurchaseOrderLine.ProductID "
            strSQL += " ) AS PurchaseOrderLine ON PurchaseOrderLine.ProductID = WMS_ProdWH.ProductID "
            strSQL += " GROUP BY WMS_ProdWH.ProductID, PurchaseOrderLine.CurrentStockOnHand " & vbCrLf
            dsT = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only a query error aborts; an empty result simply skips the loop and the method
            ' returns True.
            If typConnection.dbcConnector.DatasetIsEmpty(dsT) = DBConnector.TrueFalseErrorType.Error Then
                Return False
            End If
            strSQL = ""

            For i = 0 To dsT.Tables(0).Rows.Count - 1
                bRevalue = False
                Dim row As DataRow = dsT.Tables(0).Rows.Item(i)

                ' Ordinary saves that are neither receipt nor reversal read the cost effective on
                ' the day before the receipt date; receipts and reversals read the cost effective
                ' on the receipt date itself.
                If (typPurchaseOrder._IsReceipt = False AndAlso bIsReversal = False) Then
                    typProductCost = clsProductCost.GetProductCost(typPurchaseOrder.ReceiptDate.Date.AddDays(-1), row("ProductID"), typConnection.chlHandler, typConnection.prmParameters)
                Else
                    typProductCost = clsProductCost.GetProductCost(typPurchaseOrder.ReceiptDate.Date, row("ProductID"), typConnection.chlHandler, typConnection.prmParameters)
                End If

                ' A product returned by the query but missing from the hashtables reads as
                ' Nothing, which becomes 0 in these Decimal variables.
                decQtyReceived = dUnitCost(CLng(row("ProductID")))
                decLineCost = dApplied(CLng(row("ProductID")))
                decPrincipalStock = CDec(row("CurrentStockOnHand"))

                ' Reversal: with no stamped stock the live stock is used as is; otherwise the
                ' received quantity is added back to the stamp, to rebuild the stock that included
                ' this receipt.
                If bIsReversal Then
                    If decPrincipalStock = 0 Then
                        decPrincipalStock = CDec(row("SOHQty"))
                    Else
                        ' ' When Reversing, ignore the last PO total receipt qty, unless we are after the PO Date
                        ' ' when we pull back the qty that was in stock on the last PO receipt so that we don't 
                        ' ' inadvertently remove stock that came in with another purchase
                        decPrincipalStock += decQtyReceived
                    End If
                Else
                    ' ' Do not update the qty for product receipt.  This has already been increased
                    If decPrincipalStock = 0 Then
                        decPrincipalStock = CDec(row("SOHQty"))
                        decPrincipalStock -= decQtyReceived
                    End If
                End If
                ' decExtraCharges is reused here to hold the value of the stock held before, at
                ' the previous cost.
                decPreviousCost = typProductCost.CostPrice
                decExtraCharges = decPrincipalStock * decPreviousCost

                ' Reversal removes this receipt from the average. Example: 150 held at 4.20 is
                ' 630; taking off 100 units costing 440 leaves 50 units worth 190, a cost of 3.8.
                If bIsReversal Then
                    decQtyReceived = decPrincipalStock - decQtyReceived
                    decLineCost = decExtraCharges - decLineCost
                Else
                    ' ' When receiving goods (new or modified), add current stock (plus previous receipt qty) to the average.
                    If decPrincipalStock > 0 Then
                        decQtyReceived += decPrincipalStock
                        decLineCost += decExtraCharges
                    End If
                End If

                ' A zero or negative resulting quantity writes nothing for this product.
                If decQtyReceived > 0 Then
                    decNewCost = gcmlFunction.RoundNumber(decLineCost / decQtyReceived, intCostDecimals)
                    ' The reference of the cost record just read is saved before it is replaced,
                    ' so the reversal test below can tell whether that record came from this
                    ' order.
                    lReferenceID = typProductCost.ReferenceID
                    typProductCost.ProductID = CLng(row("ProductID"))
                    typProductCost.ReferenceTypeID = clsParamVar.GetID(typConnection, "PRODUCT_COST_TYPE", 1)
                    typProductCost.ReferenceID = typPurchaseOrder.ID
                    ' With the cost update screen enabled and costs not being finalised, costs go
                    ' through provisional records instead of changing Product.CostPrice directly.
                    If Not bFinaliseCosts AndAlso _typProdPricingDefault.GetValue_DefaultValue("USE_PURCHASE_COST_UPDATE_SCREEN") = clsYesNoVar.Yes(typConnection) Then
                        If bIsReversal Then
                            bUpdatedCost = True
                            bRevalue = True
                            ' The provisional or this-order cost record is deleted so the product
                            ' falls back to its earlier cost, and documents dated after the
                            ' receipt are re-priced.
                            If typProductCost.ProvisionalFlag = YesNoType.Yes OrElse lReferenceID = typPurchaseOrder.ID Then
                                ' ' Remove provisional cost record from product cost table as we 
                                ' ' roll the cost back to the previous value
                                strSQL &= clsProductCost.GetSQL_DeleteProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                                ' ' Update POs and Jobs that use this product.
                                strSQL &= GetSQL_UpdateRelatedTablesAfterCostChange(typPurchaseOrder, CLng(row("ProductID")), typConnection)
                            End If
                            ' Totals of this order's line extra charges are subtracted from the
                            ' cost update screen's charge amounts before those line rows are
                            ' deleted; swapping the two statements would leave nothing to
                            ' subtract.
                            strSQL &= " UPDATE PurchaseOrderCostUpdateExtraCharges SET ChargeAmount = ChargeAmount - Lines.TotalAmount FROM PurchaseOrderCostUpdateExtraCharges " & vbNewLine
                            strSQL &= " INNER JOIN (SELECT SUM(ProductCost) AS TotalAmount, ExtraChargeID, PurchaseOrderCostUpdateID "
                            strSQL = strSQL & " FROM PurchaseOrderCostUpdateLineExtraCharge WHERE PurchaseOrderID = " & typPurchaseOrder.ID
                            strSQL &= " GROUP BY ExtraChargeID, PurchaseOrderCostUpdateID) AS Lines ON Lines.ExtraChargeID = PurchaseOrderCostUpdateExtraCharges.ExtraChargeID " & vbNewLine
                            strSQL &= " AND Lines.PurchaseOrderCostUpdateID = PurchaseOrderCostUpdateExtraCharges.PurchaseOrderCostUpdateID " & vbNewLine
                            strSQL = strSQL & " DELETE FROM PurchaseOrderCostUpdateLineExtraCharge WHERE PurchaseOrderID = " & typPurchaseOrder.ID & " "
                        Else

                            ' The provisional record is saved with the CostPrice read above, not
                            ' decNewCost, and bRevalue stays False, so no stock revaluation
                            ' happens until costs are finalised.
                            typProductCost.ProvisionalFlag = YesNoType.Yes
                            typProductCost.EffectiveDate = typPurchaseOrder.ReceiptDate.Date
                            strSQL &= clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                            strSQL &= vbNewLine & " UPDATE PurchaseOrder SET CostsNotUpdated = " & DBConnector.YesNoType.Yes & " WHERE ID = " & typPurchaseOrder.ID
                            typPurchaseOrder.CostsNotUpdated = 1
                        End If
                    Else
                        ' Direct path: the product's cost price is always overwritten with the new
                        ' average, even when it is unchanged.
                        strSQL = strSQL & " UPDATE Product SET CostPrice = " & decNewCost
                        strSQL = strSQL & ", LastCostDate = GetDate() "
                        strSQL &= " WHERE ID = " & row("ProductID") & vbNewLine

                        ' Only a changed cost saves a ProductCost record and triggers revaluation;
                        ' an unchanged cost stops after the product update.
                        If typProductCost.CostPrice <> CDbl(decNewCost) Then
                            bUpdatedCost = True
                            bRevalue = True
                            typProductCost.ProductID = CLng(row("ProductID"))
                            typProductCost.CostPrice = CDbl(decNewCost)
                            typProductCost.EffectiveDate = typPurchaseOrder.ReceiptDate.Date

                            If bFinaliseCosts Then
                                typProductCost.ProvisionalFlag = YesNoType.No
                                strSQL &= vbNewLine & " UPDATE PurchaseOrder SET CostsNotUpdated = " & DBConnector.YesNoType.No & " WHERE ID = " & typPurchaseOrder.ID
                            End If

                            strSQL &= clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                            ' Finalising pushes the final cost into any later provisional records
                            ' for the product so they no longer carry a stale value.
                            If bFinaliseCosts Then
                                strSQL &= vbNewLine & " UPDATE ProductCost SET CostPrice = " & typProductCost.CostPrice &
                                    " WHERE ProductID = " & typProductCost.ProductID
                                strSQL &= " AND ProvisionalFlag = " & DBConnector.YesNoType.Yes &
                                    " AND EffectiveDate > " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)
                            End If

                            ' Documents dated after the receipt are re-priced unless this is a
                            ' receipt dated today, where no later documents can exist yet.
                            If Not typPurchaseOrder._IsReceipt OrElse typPurchaseOrder.ReceiptDate.Date <> Today() Then

                                ' ' Update the sales orderlines that that were shipped on or after the first purchase order date.
                                strSQL &= GetSQL_UpdateRelatedTablesAfterCostChange(typPurchaseOrder, row("ProductID"), typConnection)

                            End If


                        End If
                    End If
                End If

                ' Each product's statements run as one batch before its revaluation, because
                ' SaveStockRevaluations reads the cost records this batch writes.
                If strSQL <> "" Then
                    bProductIsReceipted = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If Not bProductIsReceipted Then
                        Return False
                    End If
                End If

                strSQL = ""
                ' bProductIsReceipted holds the batch result; when no batch ran it keeps its
                ' previous value, so revaluation depends on an earlier product's success.
                If bProductIsReceipted And bRevalue Then
                    ' ' Now that cost has been revalued, 
                    bProductIsReceipted = SaveStockRevaluations(row("ProductID"), typPurchaseOrder, decPreviousCost, decNewCost, bIsReversal, typProductCost.ProvisionalFlag = YesNoType.Yes, typConnection)
                    If Not bProductIsReceipted Then
                        Return False
                    End If
                End If
            Next
            ' Stock distributions of this order are flagged for redistribution; the document type
            ' follows whether the order's financial status matches parameter code 5.
            If bProductIsReceipted And bUpdatedCost Then
                strSQL = "UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & DBConnector.YesNoType.Yes & " WHERE DocumentID = " & typPurchaseOrder.ID
                If typPurchaseOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_FIN_STATUS", 5) Then 'Purchase Order Revalue
                    strSQL = strSQL & " AND DocumentType = " & eStockDistributionType.PurchaseReval
                Else
                    strSQL = strSQL & " AND DocumentType = " & eStockDistributionType.PurchaseOrderReceived
                End If
                bProductIsReceipted = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            ' Purchase orders with final cost records dated after this receipt, for any of the
            ' same products, are reloaded and averaged again so their costs build on the new
            ' value. The nested call passes True for bDoNotSearchForLaterOrders, so this search
            ' goes only one level deep, and its results are not checked.
            If bProductIsReceipted And bUpdatedCost And Not bDoNotSearchForLaterOrders Then

                ' Bug 9544: check if a new PO has been processed with a receipt date before the current po. If so 
                ' apply cost changes from new PO rather than old PO. This can happen if the NEW po has a sundry item.
                ' In this case the sundry layer will require purchase cost from previous order.
                strSQL = "SELECT DISTINCT ReferenceID FROM ProductCost WHERE EffectiveDate > " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate) & " AND ProvisionalFlag = 0 "
                strSQL = strSQL & " AND ReferenceTypeID = " & clsParamVar.GetID(typConnection, "PRODUCT_COST_TYPE", 1)
                strSQL = strSQL & " AND ProductID In (" & String.Join(",", lProdIDList) & ") "
                dsT = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsT)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        For Each row As DataRow In dsT.Tables(0).Rows
                            Dim typPO As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(row("ReferenceID"), typConnection)
                            PopulatePurchaseOrderLines(typPO, typConnection)
                            Call UpdateAverageCost(typPO, False, bIncludeExtraCharges, typConnection, False, True)
                        Next
                End Select
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one batch that re-prices documents dated on or after the receipt from the ProductCost
    ''' history for one product: sales lines, stock adjustments, stock movements, released
    ''' stocktakes, type-10 purchase lines and stock distributions. The caller runs it in its
    ''' transaction.
    ''' </summary>
    Public Shared Function GetSQL_UpdateRelatedTablesAfterCostChange(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String

        Try
            ' A year of 1 means ActualReceiptDate was never set; it is filled from the current
            ' time for a receipt dated today and from the end of the receipt day otherwise. The
            ' passed order object is changed.
            If typPurchaseOrder.ActualReceiptDate.Year = 1 AndAlso typPurchaseOrder.ReceiptDate.Year > 1 Then
                If typPurchaseOrder.ReceiptDate.Date = Today() Then
                    typPurchaseOrder.ActualReceiptDate = Now()
                Else
                    typPurchaseOrder.ActualReceiptDate = clsCommonFunctions.DateEndofDay(typPurchaseOrder.ReceiptDate, typConnection)
                End If
            End If
            ' Each matching sales line takes the latest cost effective on or before its despatch
            ' date, or order date when there is none, along with that record's provisional flag.
            strSQL = "UPDATE SalesOrderLine Set UnitCost = (Select TOP 1 CostPrice FROM ProductCost WHERE ProductID = SalesOrderLine.ProductID "
            strSQL &= " And EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC) "
            strSQL &= ", ProductCostProvisionalFlag = (Select TOP 1 ProvisionalFlag FROM ProductCost WHERE ProductID = SalesOrderLine.ProductID "
            strSQL &= " And EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC) "
            strSQL &= " FROM SalesOrderLine "
            strSQL &= " INNER JOIN SalesOrder On SalesOrder.ID = SalesOrderLine.SalesOrderID "
            ' Sales orders without an actual despatch date compare as 1900-01-01 and so fall
            ' before any real receipt and are not changed; the status filter allows three sales
            ' order physical status codes.
            strSQL = strSQL & " WHERE ISNULL(SalesOrder.ActualDespatchDate, '1900-01-01') >= " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ActualReceiptDate)
            strSQL = strSQL & " AND ProductID = " & lProductID & vbCrLf
            strSQL = strSQL & " AND OperationalStatusID IN (" & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 10)
            strSQL &= ", " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 7)
            strSQL &= ") "
            ' Update ProductCost for Stock Adjustment Lines
            strSQL = strSQL & " UPDATE WMS_StockAdjustmentLine SET ProductCost = (SELECT TOP 1 CostPrice FROM ProductCost WHERE ProductID = WMS_StockTransaction.ProductID "
            strSQL = strSQL & " AND EffectiveDate <= WMS_StockAdjustment.AdjustmentDate ORDER BY EffectiveDate DESC)"
            strSQL = strSQL & " FROM WMS_StockAdjustmentLine " & vbNewLine
            strSQL = strSQL & " INNER JOIN WMS_StockAdjustment ON WMS_StockAdjustment.ID = WMS_StockAdjustmentLine.StockAdjustmentID " & vbNewLine
            strSQL = strSQL & " INNER JOIN WMS_StockTransaction ON WMS_StockAdjustmentLine.StockTransactionID = WMS_StockTransaction.ID " & vbNewLine
            strSQL = strSQL & " WHERE WMS_StockTransaction.ProductID = " & lProductID
            strSQL = strSQL & " AND WMS_StockAdjustment.ActualAdjustmentDate >=" & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ActualReceiptDate)

            ' Update ProductCost for Stock Movement Lines
            strSQL = strSQL & " UPDATE StockMovementLine SET ProductCost = (SELECT TOP 1 CostPrice FROM ProductCost WHERE ProductID = StockMovementLine.ProductID "
            strSQL = strSQL & " AND EffectiveDate <= StockMovement.StockMovementDate ORDER BY EffectiveDate DESC)"
            strSQL = strSQL & " FROM StockMovementLine " & vbNewLine
            strSQL = strSQL & " INNER JOIN StockMovement ON StockMovement.ID = StockMovementLine.StockMovementID "
            strSQL = strSQL & " WHERE StockMovementLine.ProductID = " & lProductID
            strSQL = strSQL & " AND StockMovement.ActualMovementDate >=" & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ActualReceiptDate)
            strSQL = strSQL & " AND StockMovement.StatusID = " & clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 2)


            ' Update ProductCost for Stocktake Lines
            strSQL = strSQL & " UPDATE StocktakeLine SET ProductCost = (SELECT TOP 1 CostPrice FROM ProductCost WHERE ProductID = StocktakeLine.ProductID "
            strSQL = strSQL & " AND EffectiveDate <= Stocktake.LastUpdated ORDER BY EffectiveDate DESC)"
            strSQL = strSQL & " FROM StocktakeLine " & vbNewLine
            strSQL = strSQL & " INNER JOIN Stocktake ON Stocktake.ID = StocktakeLine.StocktakeID "
            strSQL = strSQL & " WHERE StocktakeLine.ProductID = " & lProductID
            strSQL = strSQL & " AND Stocktake.LastUpdated >=" & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ActualReceiptDate)
            ' Update Stocktake Lines only when Status is Released
            strSQL = strSQL & " AND Stocktake.StocktakeStatusID = " & clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", 4)

            'T#0010558: update Local Landed Unit Cost only when PurchaseOrder OrderTypeID = Supplier Manufacture and Status <> Cancelled
            strSQL = strSQL & " UPDATE PurchaseOrderLine SET LocalLandedUnitCost = SalesOrderLine.UnitCost "
            strSQL = strSQL & " FROM PurchaseOrderLine " & vbNewLine
            strSQL = strSQL & " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            strSQL = strSQL & " INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = PurchaseOrder.SalesOrderID AND SalesOrderLine.ProductID = PurchaseOrderLine.ProductID "
            strSQL = strSQL & " WHERE PurchaseOrderLine.ProductID = " & lProductID
            strSQL = strSQL & " AND PurchaseOrder.OrderDate >=" & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)
            strSQL = strSQL & " AND PurchaseOrder.OrderTypeID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10)
            strSQL = strSQL & " AND Purchaseorder.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 3)  'cancelled


            '  Update Stock redistribution lines
            strSQL = strSQL & " UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & DBConnector.YesNoType.Yes & " WHERE DocumentType IN ("
            strSQL = strSQL & eStockDistributionType.OtherIssue & "," & eStockDistributionType.OtherReceipt & "," & eStockDistributionType.PurchaseOrderInvoiced
            strSQL = strSQL & ", " & eStockDistributionType.PurchaseCredit & ", " & eStockDistributionType.SalesReturn & ", " & eStockDistributionType.SalesInvoice
            strSQL = strSQL & ") AND ProductID = " & lProductID & " AND DocumentDate >= " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)


        Catch ex As Exception
            ' On failure the whole batch is replaced by a call to LogCriticalError, so a caller
            ' that appends and executes the result logs the failure rather than running a partial
            ' set of updates.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Revalue on hand stock
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="decPrevCost"></param>
    ''' <param name="decAverageCost"></param>
    ''' <param name="bIsReversal"></param>
    ''' <param name="bWasProvisional"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveStockRevaluations(ByVal lProductID As Long, ByVal typPurchaseOrder As cls_PurchaseOrder,
                                                 ByVal decPrevCost As Decimal, ByVal decAverageCost As Decimal,
                                                 ByVal bIsReversal As Boolean, ByVal bWasProvisional As Boolean,
                                                 ByVal typConnection As clsConnectionVars) As Boolean

        ' Records the change of cost for stock held in other warehouses. Existing revaluation rows
        ' for this order and product are updated in place; otherwise one new row per other
        ' warehouse with stock is inserted.
        Try
            Dim strSQL As String = ""
            Dim bOK As Boolean

            ' For a reversal of a provisional cost, the new cost is read back from ProductCost as
            ' at the receipt date, after UpdateAverageCost has deleted the provisional record in
            ' its batch.
            If bIsReversal And bWasProvisional Then
                decAverageCost = clsProductCost.GetProductCost(typPurchaseOrder.ReceiptDate.Date, lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice
            End If

            ' Revaluation rows already linked to this order and product decide between updating
            ' and inserting.
            Dim lstRevalues As List(Of cls_WMS_StockRevaluation) = clsWMS_StockRevaluation.GetWMS_StockRevaluationList(
                "wHERE WMS_StockReValuation.PurchaseOrderID = " & typPurchaseOrder.ID & " AND WMS_StockReValuation.ProductID = " & lProductID,
                typConnection, True
                )
            If lstRevalues.Count > 0 And typPurchaseOrder._IsReceipt Then
                strSQL = "UPDATE WMS_StockRevaluation SET SOHQty = (WMS_ProdWH.SOHQty "
                If typPurchaseOrder.ReceiptDate.Date <> Today() Then
                    strSQL &= " - ISNULL(Trans.TotalQty, 0) "
                End If
                strSQL &= ")"
                strSQL &= " FROM WMS_StockRevaluation"
                strSQL &= " INNER JOIN  WMS_ProdWH ON WMS_ProdWH.ProductID = WMS_StockRevaluation.ProductID AND WMS_ProdWH.WarehouseID = WMS_StockRevaluation.WarehouseID "
                If typPurchaseOrder.ReceiptDate.Date <> Today() Then
                    strSQL &= " LEFT JOIN (" & vbCrLf
                    strSQL &= "     SELECT SUM(Qty) AS TotalQty, ProductID, WarehouseID FROM WMS_StockTransaction WHERE ProductID = " & lProductID
                    strSQL &= " AND DocumentDate > " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typPurchaseOrder.ReceiptDate, typConnection)) & vbCrLf
                    strSQL &= "   AND WarehouseID <> " & typPurchaseOrder.WarehouseID
                    strSQL &= "     GROUP BY ProductID, WarehouseID" & vbCrLf
                    strSQL &= " ) AS Trans ON Trans.ProductID = WMS_ProdwH.ProductID AND Trans.WarehouseID = WMS_ProdWH.WarehouseID " & vbNewLine
                End If
                strSQL &= " WHERE WMS_StockRevaluation.ID IN("
                Dim bFirst As Boolean = True
                For Each typRevalue As cls_WMS_StockRevaluation In lstRevalues
                    If Not bFirst Then
                        strSQL &= ","
                    End If
                    bFirst = False
                    strSQL &= typRevalue.ID
                Next
                strSQL &= ")"
            End If

            ' Each existing row gets the new cost; its previous cost is replaced only while the
            ' row is not waiting for distribution. Its distribution is flagged again with the
            ' distributed amount reset to 0 so it is redone in full.
            If lstRevalues.Count > 0 Then
                For Each typRevalue As cls_WMS_StockRevaluation In lstRevalues
                    typRevalue.NewCostPrice = decAverageCost
                    If Not typRevalue._NeedsDistribution Then typRevalue.PrevCostPrice = decPrevCost

                    bOK = clsWMS_StockRevaluation.UpdateWMS_StockRevaluation(typRevalue, typConnection, True)
                    strSQL = "UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & DBConnector.YesNoType.Yes &
                        ", DistributedAmount = 0 WHERE DocumentType = " & eStockDistributionType.StockRevaluation &
                        " AND DocumentID = " & typRevalue.ID
                    ' A failed row update skips the distribution update, and either failure
                    ' returns False at once.
                    If bOK Then bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If Not bOK Then
                        Return False
                    End If

                Next
                ' When rows existed, nothing new is inserted.
                Return bOK
            End If
            ' One row per warehouse holding stock is inserted, carrying previous and new cost, the
            ' user who last updated the order, the receipt date and the warehouse's on-hand
            ' quantity.
            strSQL += " INSERT INTO WMS_StockRevaluation(ProductID, PrevCostPrice, UpdatedBy, UpdatedDate, WarehouseID, SOHQty, NewCostPrice, PurchaseOrderID) "
            strSQL = strSQL & " SELECT WMS_ProdWH.ProductID, " & decPrevCost & " AS PrevCostPrice, " & typPurchaseOrder.LastUpdatedByID & " AS UpdatedBy"
            strSQL = strSQL & " , " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate) & " AS UpdatedDate, WMS_ProdWH.WarehouseID, WMS_ProdWH.SOHQty, " & decAverageCost & " AS NewCostPrice, "
            strSQL = strSQL & typPurchaseOrder.ID & " AS PurchaseOrderID "

            strSQL = strSQL & " FROM WMS_ProdWH "
            If typPurchaseOrder.ReceiptDate.Date <> Today() Then
                strSQL &= " LEFT JOIN (" & vbCrLf
                strSQL &= "     SELECT SUM(Qty) AS TotalQty, ProductID, WarehouseID FROM WMS_StockTransaction WHERE ProductID = " & lProductID
                strSQL &= " AND DocumentDate > " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typPurchaseOrder.ReceiptDate, typConnection)) & vbCrLf
                strSQL &= "   AND WarehouseID <> " & typPurchaseOrder.WarehouseID
                strSQL &= "     GROUP BY ProductID, WarehouseID" & vbCrLf
                strSQL &= " ) AS Trans ON Trans.ProductID = WMS_ProdwH.ProductID AND Trans.WarehouseID = WMS_ProdWH.WarehouseID " & vbNewLine
            End If
            strSQL = strSQL & " WHERE WMS_ProdWH.ProductID = " & lProductID
            ' The order's own warehouse is excluded, as are warehouses with zero stock, so only
            ' other stock holdings are revalued here.
            strSQL = strSQL & " AND WMS_ProdWH.WarehouseID <> " & typPurchaseOrder.WarehouseID
            strSQL = strSQL & " AND WMS_ProdWH.SOHQty <> 0"
            bOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            Return bOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the product cost to this receipt's cost per stock unit, without averaging with existing
    ''' stock. Totals per product come from every non-deleted line with a received quantity,
    ''' promotion lines included, plus an optional share of extra charges. Reversal deletes the cost
    ''' record for the receipt date.
    ''' </summary>
    Public Shared Function UpdateLastCost(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                             ByVal bIsReversal As Boolean, _
                                             ByVal bIncludeExtraCharges As Boolean, _
                                             ByVal typConnection As clsConnectionVars, _
                                             Optional ByVal bFinaliseCosts As Boolean = False) As Boolean

        Dim dApplied As New Dictionary(Of Long, Decimal)
        Dim dUnitCost As New Hashtable
        Dim strSQL As String = ""
        Dim i As Integer
        Dim decTotalQty As Decimal
        Dim decTotalCost As Decimal
        Dim decLineCost As Decimal
        Dim typProductCost As cls_ProductCost
        Dim intCostDecimals As Integer
        Dim decNewCost As Decimal
        Dim lProductID As Long

        Try

            ' ' Get the maximum no. of decimals allowed for price cost
            If _typProdPricingDefault Is Nothing Then _
                _typProdPricingDefault = New clsDefaultValueVar(typConnection, "PRODUCT_COST")
            intCostDecimals = Val(_typProdPricingDefault.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            ' Unlike the other cost methods, an unset or out-of-range precision here falls back to
            ' 2 places. Example: a setting of 0 gives 2, and 8 also gives 2.
            If intCostDecimals = 0 Or intCostDecimals > 6 Then
                intCostDecimals = 2
            End If

            ' ' Get total cost and qty for each product.
            For i = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
                With typPurchaseOrder.PurchaseOrderLines(i)
                    If Not ._IsDeleted Then
                        ' Lines with zero received quantity are skipped, and a product's first
                        ' qualifying line creates both dictionary entries.
                        If dApplied.ContainsKey(.ProductID) Then
                            If Not .SOHQtyReceived = 0 Then
                                dApplied(.ProductID) += .LocalExtendedCost
                                dUnitCost(.ProductID) += .SOHQtyReceived
                            End If
                        ElseIf Not .SOHQtyReceived = 0 Then
                            dApplied.Add(.ProductID, .LocalExtendedCost)
                            dUnitCost.Add(.ProductID, .SOHQtyReceived)
                        End If
                    End If
                End With
            Next i

            For Each lProductID In dApplied.Keys

                decTotalQty = dUnitCost(lProductID)
                decTotalCost = dApplied(lProductID)

                If decTotalQty <> 0 Then

                    If bIncludeExtraCharges Then
                        ' ' Calculate extra charges for this product.
                        If typPurchaseOrder.LocalSubTotal = 0.0 Then
                            decLineCost = 0
                        Else
                            ' Extra charges follow the product's part of the local subtotal.
                            ' Example: 400 of 1000 is 0.4, times 150 of charges adds 60, giving
                            ' 460; over 100 units that is 4.6. A zero subtotal adds nothing.
                            decLineCost = decTotalCost / typPurchaseOrder.LocalSubTotal
                        End If

                        decTotalCost = decTotalCost + (decLineCost * typPurchaseOrder.LocalTotalExtraCharges)
                    End If

                    typProductCost = New cls_ProductCost
                    typProductCost.ProductID = lProductID
                    '  If not a reversal....get the new average cost
                    If bIsReversal Then
                        typProductCost.EffectiveDate = typPurchaseOrder.ReceiptDate.Date
                        strSQL = strSQL & clsProductCost.GetSQL_DeleteProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                    Else
                        typProductCost.EffectiveDate = typPurchaseOrder.ReceiptDate.Date
                        ' Overseas orders with the cost update screen enabled, and not finalising,
                        ' get a provisional record and the order is marked CostsNotUpdated; no
                        ' cost price is calculated on this path.
                        If Not bFinaliseCosts AndAlso typPurchaseOrder.OverseasOrder = YesNoType.Yes AndAlso _typProdPricingDefault.GetValue_DefaultValue("USE_PURCHASE_COST_UPDATE_SCREEN") = clsYesNoVar.Yes(typConnection) Then
                            typProductCost.ProvisionalFlag = YesNoType.Yes
                            strSQL = strSQL & vbNewLine & " UPDATE PurchaseOrder SET CostsNotUpdated = " & DBConnector.YesNoType.Yes & " WHERE ID = " & typPurchaseOrder.ID & vbNewLine
                            typPurchaseOrder.CostsNotUpdated = 1
                        Else
                            decNewCost = gcmlFunction.RoundNumber(decTotalCost / decTotalQty, intCostDecimals)
                            typProductCost.CostPrice = decNewCost
                            If bFinaliseCosts Then
                                typProductCost.ProvisionalFlag = YesNoType.No
                                strSQL = strSQL & vbNewLine & " UPDATE PurchaseOrder SET CostsNotUpdated = " & DBConnector.YesNoType.No & " WHERE ID = " & typPurchaseOrder.ID & vbNewLine
                            End If

                        End If
                        strSQL &= clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                        ' Finalising also copies the final cost into the product's later
                        ' provisional records.
                        If bFinaliseCosts Then
                            strSQL &= vbNewLine & " UPDATE ProductCost SET CostPrice = " & typProductCost.CostPrice &
                                " WHERE ProductID = " & typProductCost.ProductID
                            strSQL &= " AND ProvisionalFlag = " & DBConnector.YesNoType.Yes &
                                " AND EffectiveDate > " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)

                        End If

                    End If
                End If
            Next

            ' All products' statements run in one batch; with no statements the method returns
            ' True.
            If strSQL <> "" Then
                Return typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links one purchase order line to a purchase request line through ExecSQL rather than
    ''' ExecTransaction, as a standalone statement.
    ''' </summary>
    Public Shared Function AllocateRequestToLine(ByVal lPurchaseOrderLineID As Long, ByVal lPurchaseRequestLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean

        Try
            Dim strSQL As String = ""

            strSQL = strSQL & " UPDATE PurchaseOrderLine "
            strSQL = strSQL & "    SET PurchaseRequestLineID = " & lPurchaseRequestLineID
            strSQL = strSQL & " WHERE ID = " & lPurchaseOrderLineID

            bOK = typConnection.dbcConnector.ExecSQL(strSQL)
            ' The stored exception is reported and then cleared so that later calls on the
            ' connector do not report it again.
            If Not bOK Then
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function
    ''' <summary>
    ''' Creating Stock Transfer transactions for Purchase Receipt and Stock Adjustment transactions for Credit Receipt
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CreateStockTransferAdjustTransactions(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars, _
                                                            ByVal bEditingReceipted As Boolean, Optional bIsReverse As Boolean = False) As Boolean
        ' Creates stock receipt transactions for the gap between ordered and received quantities
        ' of each line, into the transfer-and-adjustment location of the linked sales order's
        ' warehouse, then updates stock levels. Reversals post the same quantities with their sign
        ' flipped.
        Dim decQty, decTransQty As Decimal
        Dim lLocationID As Long = -1
        Dim lWarehouseID As Long
        Dim strSQL As String
        Dim bReturn As Boolean
        Dim dsBulk As DataSet
        Dim typStockTransaction As cls_WMS_StockTransaction
        Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)

        Try
            For Each typPOLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                decQty = 0.0 : decTransQty = 0.0
                ' On a receipt or reversal the quantity is ordered less received, e.g. 10 ordered
                ' and 7 received give 3; when editing a receipted order it is the original
                ' received less the new received quantity.
                If (typPurchaseOrder._IsReceipt Or bIsReverse) AndAlso typPOLine.QtyReceived <> typPOLine.QtyOrdered Then
                    decQty = typPOLine.QtyOrdered - typPOLine.QtyReceived
                ElseIf Not typPOLine.QtyReceived = typPOLine._OrigQtyReceived And bEditingReceipted Then
                    'editing a credit note
                    decQty = typPOLine._OrigQtyReceived - typPOLine.QtyReceived
                End If

                If decQty <> 0.0 Then    'To handle both reciept and  Credit Receipt of a Purchase Order
                    'Convert decQty to UOMConvQty by multiplying decQty with UOMConvQty
                    If typPOLine._UOMConvQty = 0.0 Then typPOLine._UOMConvQty = clsProdAltUOM.GetProdAltUOM(typPOLine.ProductUOMID, typConnection).ConversionQty
                    ' Transaction quantity is in stock units. Example: 3 times a conversion of 12
                    ' gives 36, rounded to six places.
                    decTransQty = gcmlFunction.RoundNumber(decQty * typPOLine._UOMConvQty, 6)
                    ' The location is looked up once per call, on the first line that needs a
                    ' transaction, and reused for the rest.
                    If lLocationID = -1 Then
                        'get Default BulkLocationId from related Purchase Order->SalesOrder->Warehouse->BulkLocationId
                        strSQL = "SELECT WMS_Warehouse.StkTransferAdjustmentsLocationID, WMS_Warehouse.Code AS WarehouseCode, WMS_Warehouse.ID AS WarehouseID "
                        strSQL = strSQL & " FROM SalesOrder "
                        strSQL = strSQL & " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = SalesOrder.WarehouseID"
                        strSQL = strSQL & " WHERE SalesOrder.ID = " & typPurchaseOrder.SalesOrderID
                        dsBulk = typConnection.dbcConnector.GetDataSet(strSQL)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBulk)
                            Case DBConnector.TrueFalseErrorType.Error
                                Return False
                            Case DBConnector.TrueFalseErrorType.False
                                lLocationID = dsBulk.Tables(0).Rows(0).Item("StkTransferAdjustmentsLocationID")
                                lWarehouseID = dsBulk.Tables(0).Rows(0).Item("WarehouseID")
                                ' A warehouse without a configured location shows a message naming
                                ' the warehouse code and stops without creating any transaction.
                                If lLocationID = 0 Then
                                    typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrderLine_2", MsgBoxStyle.Exclamation, {dsBulk.Tables(0).Rows(0).Item("WarehouseCode").ToString})
                                    Return False
                                End If
                            ' When the linked sales order is not found, the method returns True at
                            ' once and no transactions are created, including any already
                            ' gathered.
                            Case DBConnector.TrueFalseErrorType.True
                                Return True
                        End Select

                    End If
                    'Create Stock Transaction for Product
                    If bIsReverse Then
                        ' Both quantities are negated only after rounding, so the reverse of a
                        ' receipt matches its amount exactly.
                        decQty = decQty * -1 'We change the SIGN of both the Quantities so that RoundNumber isn't an issue
                        decTransQty = decTransQty * -1
                    End If
                    typStockTransaction = New cls_WMS_StockTransaction
                    typStockTransaction.PrincipalID = typPurchaseOrder.PrincipalID
                    typStockTransaction.ProductID = typPOLine.ProductID
                    typStockTransaction.WarehouseID = lWarehouseID
                    typStockTransaction.BinLocationID = lLocationID
                    typStockTransaction.Qty = decTransQty
                    typStockTransaction.TransactionDate = Now
                    typStockTransaction.DocumentDate = typPurchaseOrder.ReceiptDate
                    typStockTransaction.ReferenceID = typPurchaseOrder.ID
                    typStockTransaction.ReferenceDetailLineID = typPOLine.ID
                    typStockTransaction.TransactionType = StockTransType.STOCKRECEIPT
                    typStockTransaction.UserID = typConnection.chlHandler.UserID
                    typStockTransaction.UOMID = typPOLine.ProductUOMID
                    typStockTransaction.TransactionQty = decQty
                    lstStockTrans.Add(typStockTransaction) 'for multiple batches of same product.
                End If
            Next
            If lstStockTrans.Count > 0 Then
                ' Stock levels are updated only after the transactions are inserted; if the insert
                ' fails, levels are left alone and False is returned.
                bReturn = clsStockTransaction.InsertStockTransactions(lstStockTrans, typConnection)
                If bReturn Then bReturn = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTrans, typConnection)
                Return bReturn
            Else
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, which returns False.
        Return False
    End Function

#Region "Get SQL Statements..."
    ' ########################################################################################
    ' #      SQL STATEMENTS TO SELECT, INSERT, UPDATE AND DELETE 
    ' #      PurchaseOrderLine TABLE RECORDS.
    ' ########################################################################################
    Public Shared Function GetSQL_Insert_PurchaseOrderLine(ByVal typPurchaseOrderLine As cls_PurchaseOrderLine, _
                                                           ByVal typConnection As clsConnectionVars) As String
        ' Column names and values are written in matching order, so a new field must be added to
        ' both lists at the same position; ID is left out because the database assigns it and
        ' SavePurchaseOrderLines reads it back.
        Dim strSQL As String = ""
        Try
            With typPurchaseOrderLine
                strSQL = " INSERT INTO [PurchaseOrderLine] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [LineNumber] "
                strSQL = strSQL & ", [PurchaseOrderID] "
                strSQL = strSQL & ", [ProductID] "
                strSQL = strSQL & ", [QtyOrdered] "
                strSQL = strSQL & ", [ProductUOMID] "
                strSQL = strSQL & ", [SOHQtyOrdered] "
                strSQL = strSQL & ", [QtyConfirmed] "
                strSQL = strSQL & ", [SOHQtyConfirmed] "
                strSQL = strSQL & ", [QtyReceived] "
                strSQL = strSQL & ", [SOHQtyReceived] "
                strSQL = strSQL & ", [QtyBackOrder] "
                strSQL = strSQL & ", [OriginalDate] "
                strSQL = strSQL & ", [ShippingDate] "
                strSQL = strSQL & ", [LineStatusID] "
                strSQL = strSQL & ", [ETADate] "
                strSQL = strSQL & ", [PurchaseCategoryID] "
                strSQL = strSQL & ", [CustomerOrderID] "
                strSQL = strSQL & ", [ManufactJobID] "
                strSQL = strSQL & ", [UnitCost] "
                strSQL = strSQL & ", [OrigUnitCost] "
                strSQL = strSQL & ", [Notes] "
                strSQL = strSQL & ", [OrigPurchaseOrderLineID] "
                strSQL = strSQL & ", [LineExtendedCost] "
                strSQL = strSQL & ", [Tax] "
                strSQL = strSQL & ", [ExciseID] "

                strSQL = strSQL & ", [ExciseUnit] "
                strSQL = strSQL & ", [ExciseRate] "
                strSQL = strSQL & ", [LineTotal] "
                strSQL = strSQL & ", [TaxID] "
                strSQL = strSQL & ", [ProductDesc] "

                strSQL = strSQL & ", [JobExtMovementID] "
                strSQL = strSQL & ", [LocalUnitCost] "
                strSQL = strSQL & ", [LocalExtendedCost] "
                strSQL = strSQL & ", [ManualPrice] "
                strSQL = strSQL & ", [BatchCardID] "
                strSQL = strSQL & ", [PromotionPriceID] "
                strSQL = strSQL & ", [PurchaseRequestLineID] "
                strSQL = strSQL & ", [PromoDiscValue] "
                strSQL = strSQL & ", [CurrentStockOnHand] "
                strSQL = strSQL & ", [ServiceJobID] "
                strSQL = strSQL & ", [LocalLandedUnitCost] "
                strSQL = strSQL & ", [SalesOrderID] "
                strSQL = strSQL & ", [PackageTypeID]"
                strSQL = strSQL & ", [ImportDutyPct]"
                strSQL = strSQL & ", [PurchaseFreightPct]"
                strSQL = strSQL & ", [ImportDutyAmtLocal]"
                strSQL = strSQL & ", [PurchaseFreightAmtLocal]"
                strSQL = strSQL & ", [SpecialPriceFlag]"
                strSQL = strSQL & ", [DiscountAmount]"
                strSQL = strSQL & ", [DiscountPerc]"
                strSQL = strSQL & ", [DiscountedUnitCost]"
                strSQL = strSQL & ", [WarehouseStockOnHand] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' Text values go through Str2SQL and dates through Date2SQL; numbers and flags are
                ' appended directly.
                strSQL = strSQL & "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL = strSQL & ", " & .PurchaseOrderID
                strSQL = strSQL & ", " & .ProductID
                strSQL = strSQL & ", " & .QtyOrdered
                strSQL = strSQL & ", " & .ProductUOMID
                strSQL = strSQL & ", " & .SOHQtyOrdered
                strSQL = strSQL & ", " & .QtyConfirmed
                strSQL = strSQL & ", " & .SOHQtyConfirmed
                strSQL = strSQL & ", " & .QtyReceived
                strSQL = strSQL & ", " & .SOHQtyReceived
                strSQL = strSQL & ", " & .QtyBackOrder
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.ShippingDate)
                strSQL = strSQL & ", " & .LineStatusID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.ETADate)
                strSQL = strSQL & ", " & .PurchaseCategoryID
                strSQL = strSQL & ", " & .CustomerOrderID
                strSQL = strSQL & ", " & .ManufactJobID
                strSQL = strSQL & ", " & .UnitCost
                strSQL = strSQL & ", " & .OrigUnitCost
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL = strSQL & ", " & .OrigPurchaseOrderLineID
                strSQL = strSQL & ", " & .LineExtendedCost
                strSQL = strSQL & ", " & .Tax
                strSQL = strSQL & ", " & .ExciseID
                strSQL = strSQL & ", " & .ExciseUnit
                strSQL = strSQL & ", " & .ExciseRate
                strSQL = strSQL & ", " & .LineTotal
                strSQL = strSQL & ", " & .TaxID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)

                strSQL = strSQL & ", " & .JobExtMovementID
                strSQL = strSQL & ", " & .LocalUnitCost
                strSQL = strSQL & ", " & .LocalExtendedCost
                strSQL = strSQL & ", " & .ManualPrice
                strSQL = strSQL & ", " & .BatchCardID
                strSQL = strSQL & ", " & .PromotionPriceID
                strSQL = strSQL & ", " & .PurchaseRequestLineID
                strSQL = strSQL & ", " & .PromoDiscValue
                strSQL = strSQL & ", " & .CurrentStockOnHand
                strSQL = strSQL & ", " & .ServiceJobID
                strSQL = strSQL & ", " & .LocalLandedUnitCost
                strSQL = strSQL & ", " & .SalesOrderID
                strSQL = strSQL & ", " & .PackageTypeID
                strSQL = strSQL & ", " & .ImportDutyPct
                strSQL = strSQL & ", " & .PurchaseFreightPct
                strSQL = strSQL & ", " & .ImportDutyAmtLocal
                strSQL = strSQL & ", " & .PurchaseFreightAmtLocal
                strSQL = strSQL & ", " & .SpecialPriceFlag
                strSQL = strSQL & ", " & .DiscountAmount
                strSQL = strSQL & ", " & .DiscountPerc
                strSQL = strSQL & ", " & .DiscountedUnitCost
                strSQL = strSQL & ", " & .WarehouseStockOnHand

                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the statement becomes a LogCriticalError call, so executing it logs
            ' rather than inserting a partial row.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Sets every stored column of the row with the object's ID; SavePurchaseOrderLines uses it
    ''' only for lines whose ID is above zero.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderLine(ByVal typPurchaseOrderLine As cls_PurchaseOrderLine, _
                                                               ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            With typPurchaseOrderLine
                strSQL = " UPDATE [PurchaseOrderLine] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & " [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL = strSQL & ", [PurchaseOrderID] = " & .PurchaseOrderID
                strSQL = strSQL & ", [ProductID] = " & .ProductID
                strSQL = strSQL & ", [QtyOrdered] = " & .QtyOrdered
                strSQL = strSQL & ", [ProductUOMID] = " & .ProductUOMID
                strSQL = strSQL & ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                strSQL = strSQL & ", [QtyConfirmed] = " & .QtyConfirmed
                strSQL = strSQL & ", [SOHQtyConfirmed] = " & .SOHQtyConfirmed
                strSQL = strSQL & ", [QtyReceived] = " & .QtyReceived
                strSQL = strSQL & ", [SOHQtyReceived] = " & .SOHQtyReceived
                strSQL = strSQL & ", [QtyBackOrder] = " & .QtyBackOrder
                strSQL = strSQL & ", [OriginalDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                strSQL = strSQL & ", [ShippingDate] = " & typConnection.dbcConnector.Date2SQL(.ShippingDate)
                strSQL = strSQL & ", [LineStatusID] = " & .LineStatusID
                strSQL = strSQL & ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)
                strSQL = strSQL & ", [PurchaseCategoryID] = " & .PurchaseCategoryID
                strSQL = strSQL & ", [CustomerOrderID] = " & .CustomerOrderID
                strSQL = strSQL & ", [ManufactJobID] = " & .ManufactJobID
                strSQL = strSQL & ", [UnitCost] = " & .UnitCost
                strSQL = strSQL & ", [OrigUnitCost] = " & .OrigUnitCost
                strSQL = strSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL = strSQL & ", [OrigPurchaseOrderLineID] = " & .OrigPurchaseOrderLineID
                strSQL = strSQL & ", [LineExtendedCost] = " & .LineExtendedCost
                strSQL = strSQL & ", [Tax] = " & .Tax
                strSQL = strSQL & ", [ExciseID] = " & .ExciseID
                strSQL = strSQL & ", [ExciseUnit] = " & .ExciseUnit
                strSQL = strSQL & ", [ExciseRate] = " & .ExciseRate
                strSQL = strSQL & ", [LineTotal] = " & .LineTotal
                strSQL = strSQL & ", [TaxID] = " & .TaxID
                strSQL = strSQL & ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)

                strSQL = strSQL & ", [JobExtMovementID] = " & .JobExtMovementID
                strSQL = strSQL & ", [LocalUnitCost] = " & .LocalUnitCost
                strSQL = strSQL & ", [LocalExtendedCost] = " & .LocalExtendedCost
                strSQL = strSQL & ", [ManualPrice] = " & .ManualPrice
                strSQL = strSQL & ", [BatchCardID] = " & .BatchCardID
                strSQL = strSQL & ", [PromotionPriceID] = " & .PromotionPriceID
                strSQL = strSQL & ", [PurchaseRequestLineID] = " & .PurchaseRequestLineID
                strSQL = strSQL & ", [PromoDiscValue] = " & .PromoDiscValue
                strSQL = strSQL & ", [CurrentStockOnHand] = " & .CurrentStockOnHand
                strSQL = strSQL & ", [ServiceJobID] = " & .ServiceJobID
                strSQL = strSQL & ", [LocalLandedUnitCost] = " & .LocalLandedUnitCost
                strSQL = strSQL & ", [SalesOrderID] = " & .SalesOrderID
                strSQL = strSQL & ", [PackageTypeID] = " & .PackageTypeID
                strSQL = strSQL & ", [ImportDutyPct] = " & .ImportDutyPct
                strSQL = strSQL & ", [PurchaseFreightPct] = " & .PurchaseFreightPct
                strSQL = strSQL & ", [ImportDutyAmtLocal] = " & .ImportDutyAmtLocal
                strSQL = strSQL & ", [PurchaseFreightAmtLocal] = " & .PurchaseFreightAmtLocal
                strSQL = strSQL & ", [SpecialPriceFlag] = " & .SpecialPriceFlag
                strSQL = strSQL & ", [DiscountAmount] = " & .DiscountAmount
                strSQL = strSQL & ", [DiscountPerc] = " & .DiscountPerc
                strSQL = strSQL & ", [DiscountedUnitCost] = " & .DiscountedUnitCost
                strSQL = strSQL & ", [WarehouseStockOnHand] = " & .WarehouseStockOnHand
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                ' The WHERE clause matches on ID alone, so any other column, PurchaseOrderID
                ' included, can be changed by this statement.
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes by ID only; child batch details and lab tests are handled by their own save methods.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderLine(ByVal typPurchaseOrderLine As cls_PurchaseOrderLine, _
                                                           ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [PurchaseOrderLine] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typPurchaseOrderLine.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the single-line select used by the two GetPurchaseOrderLine overloads. Sundry orders
    ''' skip the product, warehouse, UOM and supplier joins and return constant columns under the
    ''' same names, so Populate_PurchaseOrderLine finds the columns it reads in either case.
    ''' sCondition is appended after the joins, so it must carry its own WHERE.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderLine(ByVal bIsSundry As Boolean, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [PurchaseOrderLine].[ID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LineNumber] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PurchaseOrderID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ProductID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[QtyOrdered] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ProductUOMID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[SOHQtyOrdered] "
            strSQL = strSQL & ", [PurchaseOrderLine].[QtyConfirmed] "
            strSQL = strSQL & ", [PurchaseOrderLine].[SOHQtyConfirmed] "
            strSQL = strSQL & ", [PurchaseOrderLine].[QtyReceived] "
            strSQL = strSQL & ", [PurchaseOrderLine].[SOHQtyReceived] "
            strSQL = strSQL & ", [PurchaseOrderLine].[QtyBackOrder] "
            strSQL = strSQL & ", [PurchaseOrderLine].[OriginalDate] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ShippingDate] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LineStatusID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ETADate] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PurchaseCategoryID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[CustomerOrderID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ManufactJobID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[UnitCost] "
            strSQL = strSQL & ", [PurchaseOrderLine].[OrigUnitCost] "
            strSQL = strSQL & ", [PurchaseOrderLine].[Notes] "
            strSQL = strSQL & ", [PurchaseOrderLine].[OrigPurchaseOrderLineID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LineExtendedCost] "
            strSQL = strSQL & ", [PurchaseOrderLine].[Tax] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ExciseID] "

            strSQL = strSQL & ", [PurchaseOrderLine].[ExciseUnit] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ExciseRate] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LineTotal] "
            strSQL = strSQL & ", [PurchaseOrderLine].[TaxID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LocalUnitCost] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LocalExtendedCost] "
            ' For non-sundry orders, sundry products keep the description typed on the line, and
            ' other products use the translated long description, falling back to the base one.
            If bIsSundry Then
                strSQL = strSQL & " , [PurchaseOrderLine].[ProductDesc] "
            Else
                strSQL = strSQL & ", CASE WHEN Product.SundryItem = 1 THEN"
                strSQL = strSQL & "       [PurchaseOrderLine].[ProductDesc] "
                strSQL = strSQL & " ELSE "
                strSQL = strSQL & "       " & "ISNULL(Product_ML.LongDescription, Product.LongDescription) "
                strSQL = strSQL & " END AS ProductDesc "
            End If

            strSQL = strSQL & ", [PurchaseOrderLine].[JobExtMovementID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ManualPrice] "
            strSQL = strSQL & ", [PurchaseOrderLine].[BatchCardID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PromotionPriceID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PurchaseRequestLineID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PromoDiscValue] "
            strSQL = strSQL & ", [PurchaseOrderline].[CurrentStockOnHand] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ServiceJobID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[LocalLandedUnitCost] "
            strSQL = strSQL & ", [PurchaseOrderLine].[SalesOrderID] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PackageTypeID] "
            strSQL = strSQL & ", WMS_SupplierProduct.TariffCode "
            strSQL = strSQL & ", [PurchaseOrderLine].[ImportDutyPct] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PurchaseFreightPct] "
            strSQL = strSQL & ", [PurchaseOrderLine].[ImportDutyAmtLocal] "
            strSQL = strSQL & ", [PurchaseOrderLine].[PurchaseFreightAmtLocal] "

            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Tax", "P_Tax_ML", "TaxCode")
            strSQL = strSQL & ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "Excise", "Excise_ML", "ExciseCode")

            ' The tax parameter's NumField1 is returned as TaxPercentage, which
            ' Populate_PurchaseOrderLine reads into _TaxPercentage.
            strSQL = strSQL & " [P_Tax].NumField1 AS [TaxPercentage] "
            If bIsSundry Then
                strSQL = strSQL & ", '' AS ProductCode "
                strSQL = strSQL & ", '' AS ProductUOMCode "
                strSQL = strSQL & ", 0 AS TraceabilityID "
                strSQL = strSQL & ", 0 AS NonInventory "
                strSQL = strSQL & ", 0 AS [ProductGroupID] "
                strSQL = strSQL & ", 0 AS [BinLocationID] "
                strSQL = strSQL & ", 0 AS [UOMID] "
                strSQL = strSQL & ", 0 AS [UOMConvQty] "
                strSQL = strSQL & ", 0 as [ProdTypeID] "
                strSQL = strSQL & ", '' AS ProductShortDesc "
                strSQL = strSQL & ", 0 AS MinQtyOrdered " & vbNewLine
                strSQL = strSQL & ", 0 AS LeadTime " & vbNewLine
                strSQL = strSQL & ", 0 AS SundryItem " & vbNewLine
            Else
                strSQL = strSQL & ", [Product].[ProductGroupID] "
                strSQL = strSQL & ", [Product].[NonInventoryItem] AS NonInventory"
                strSQL = strSQL & ", [Product].[SundryItem] "
                strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
                strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductShortDesc")
                strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_ProductUOM", "P_ProductUOM_ML", "ProductUOMCode")
                strSQL = strSQL & ", [Product].[TraceabilityID] "
                strSQL = strSQL & ", WMS_ProdWH.BinLocationID "
                strSQL = strSQL & ", [ProductUOM].[UOMID] AS UOMID "
                strSQL = strSQL & ", [ProductUOM].[ConversionQty] AS UOMConvQty "
                strSQL = strSQL & ", [Product].[ProductTypeID] as ProdTypeID "
                ' A supplier minimum of 0 falls back to the warehouse's minimum, and the same test
                ' picks the order multiple; lead time uses its own zero test.
                strSQL = strSQL & ", CASE WHEN WMS_SupplierProduct.MinOrderQty = 0 THEN " & vbNewLine
                strSQL = strSQL & "   WMS_ProdWH.MinOrderQty " & vbNewLine
                strSQL = strSQL & "ELSE " & vbNewLine
                strSQL = strSQL & "   WMS_SupplierProduct.MinOrderQty " & vbNewLine
                strSQL = strSQL & "END AS MinQtyOrdered " & vbNewLine
                strSQL = strSQL & ", CASE WHEN WMS_SupplierProduct.MinOrderQty = 0 THEN " & vbNewLine
                strSQL = strSQL & "   WMS_ProdWH.OrderMultiple " & vbNewLine
                strSQL = strSQL & "ELSE " & vbNewLine
                strSQL = strSQL & "   WMS_SupplierProduct.OrderMultiple " & vbNewLine
                strSQL = strSQL & "END AS OrderMultiple " & vbNewLine
                strSQL = strSQL & ", CASE WHEN WMS_SupplierProduct.LeadTime = 0 THEN " & vbNewLine
                strSQL = strSQL & "   WMS_ProdWH.LeadTime " & vbNewLine
                strSQL = strSQL & "ELSE " & vbNewLine
                strSQL = strSQL & "   WMS_SupplierProduct.LeadTime " & vbNewLine
                strSQL = strSQL & " END AS LeadTime " & vbNewLine
            End If
            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Status", "P_Status_ML", "LineStatusCode")
            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Category", "P_Category_ML", "PurchaseCategoryCode")
            ' The customer order code is order number and back-order number joined by a dash.
            strSQL = strSQL & ", [SalesOrder].[OrderNo] + '-' + [SalesOrder].[BackOrderNo] AS [CustomerOrderCode] "
            strSQL = strSQL & ", MFG_Job.JobNumber AS ManufactJobCode "
            strSQL = strSQL & ", FML_BatchCard.BatchNumber "
            strSQL = strSQL & ", 0 AS LitreUOMID "
            strSQL = strSQL & ", 0 AS LitreConversionQty "

            strSQL = strSQL & ", [SpecialPriceFlag] "
            strSQL = strSQL & ", [DiscountAmount] "
            strSQL = strSQL & ", [DiscountPerc] "
            strSQL = strSQL & ", [DiscountedUnitCost] "
            strSQL = strSQL & ", [WarehouseStockOnHand] "

            strSQL = strSQL & " FROM [PurchaseOrderLine] "
            If Not bIsSundry Then
                strSQL = strSQL & " LEFT JOIN [Product] ON [Product].[ID] = [PurchaseOrderLine].[ProductID] "
                strSQL = strSQL & " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
                strSQL = strSQL & " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
                strSQL = strSQL & " LEFT JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
                strSQL = strSQL & " LEFT JOIN WMS_ProdWH ON (WMS_ProdWH.WarehouseID = [PurchaseOrder].[WarehouseID] "
                strSQL = strSQL & " AND WMS_ProdWH.ProductID = PurchaseOrderLine.ProductID) "
                strSQL = strSQL & " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
                strSQL = strSQL & " [ProductUOM].[ID] = [PurchaseOrderLine].[ProductUOMID]"
                strSQL = strSQL & " LEFT JOIN [Param] AS [P_ProductUOM] ON [P_ProductUOM].[ID] = [ProductUOM].[UOMID] "
                strSQL = strSQL & " LEFT JOIN [Param_ML] AS [P_ProductUOM_ML] ON "
                strSQL = strSQL & " ([P_ProductUOM_ML].[ParamID] = [P_ProductUOM].[ID]"
                strSQL = strSQL & " AND [P_ProductUOM_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
                ' The supplier product must match product, UOM and the order's supplier, so a line
                ' whose UOM has no supplier record gets NULL supplier values.
                strSQL = strSQL & " LEFT JOIN WMS_SupplierProduct ON (PurchaseOrderLine.ProductID = WMS_SupplierProduct.ProductID "
                strSQL = strSQL & " AND PurchaseOrderLine.ProductUOMID = WMS_SupplierProduct.UOMID "
                strSQL = strSQL & " AND PurchaseOrder.SupplierID = WMS_SupplierProduct.SupplierID)"
            End If
            strSQL = strSQL & " LEFT JOIN [Param] AS [Excise] ON [Excise].[ID] = [PurchaseOrderLine].[ExciseID] "
            strSQL = strSQL & " LEFT JOIN [Param_ML] AS [Excise_ML] ON "
            strSQL = strSQL & " ([Excise_ML].[ParamID] = [Excise].[ID]"
            strSQL = strSQL & " AND [Excise_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL = strSQL & " LEFT JOIN [Param] AS [P_Status] ON [P_Status].[ID] = [PurchaseOrderLine].[LineStatusID] "
            strSQL = strSQL & " LEFT JOIN [Param_ML] AS [P_Status_ML] ON "
            strSQL = strSQL & " ([P_Status_ML].[ParamID] = [P_Status].[ID] "
            strSQL = strSQL & " AND [P_Status_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL = strSQL & " LEFT JOIN [Param] AS [P_Category] ON [P_Category].[ID] = [PurchaseOrderLine].[PurchaseCategoryID] "
            strSQL = strSQL & " LEFT JOIN [Param_ML] AS [P_Category_ML] ON ([P_Category_ML].[ParamID] = [P_Category].[ID] "
            strSQL = strSQL & " AND [P_Category_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            strSQL = strSQL & " LEFT JOIN [SalesOrder] ON [SalesOrder].[ID] = [PurchaseOrderLine].[CustomerOrderID] "
            strSQL = strSQL & " LEFT JOIN MFG_Job ON MFG_Job.ID = PurchaseOrderLine.ManufactJobID "
            strSQL = strSQL & " LEFT JOIN [Param] AS [P_Tax] ON [P_Tax].[ID] = [PurchaseOrderLine].[TaxID] "
            strSQL = strSQL & " LEFT JOIN [Param_ML] AS [P_Tax_ML] ON ([P_Tax_ML].[ParamID] = [P_Tax].[ID] "
            strSQL = strSQL & " AND [P_Tax_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL = strSQL & " LEFT JOIN FML_BatchCard ON FML_BatchCard.ID = PurchaseOrderLine.BatchCardID "
            strSQL = strSQL & sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
#End Region

#Region "Get DataView, PurchaseOrderLine Object or PurchaseOrderLine recordset..."
    ''' <summary>
    ''' Builds statements that take this order's currently stored ordered stock quantities off the
    ''' warehouse figures, so the save can add the edited quantities back without counting them
    ''' twice. It must run before the lines are rewritten, because it reads SOHQtyOrdered from the
    ''' stored rows.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPurchaseOrderLines(ByVal lPurchaseOrderID As Long, _
                                                             ByVal lOrigStatusID As Long, _
                                                             ByVal lOrderTypeID As Long, _
                                                             ByVal typConnection As clsConnectionVars, _
                                                             Optional ByVal bDoNotDelete As Boolean = False) As String

        Dim sSQLStatement As String = ""

        Try

            sSQLStatement = sSQLStatement & " UPDATE " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "[WMS_ProdWH] " & vbNewLine
            sSQLStatement = sSQLStatement & " SET" & vbNewLine
            ' The original status, not the new one, chooses the column: forecast orders reduce
            ' FcstOnOrderQty, type-10 orders InTransitQty, and all others OnOrderQty.
            If lOrigStatusID = CType(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast, typConnection), Double) Then
                sSQLStatement = sSQLStatement & "   [FcstOnOrderQty] = [FcstOnOrderQty] - [PurchaseOrders].[SOHQtyOrdered] "
            ElseIf lOrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 10) Then  ' In Transit PO
                sSQLStatement = sSQLStatement & "   [InTransitQty] = [InTransitQty] - [PurchaseOrders].[SOHQtyOrdered] " & vbNewLine
            Else
                sSQLStatement = sSQLStatement & " " & vbTab & "[OnOrderQty] = [OnOrderQty] - [PurchaseOrders].[SOHQtyOrdered] " & vbNewLine
            End If
            sSQLStatement = sSQLStatement & " FROM" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "(" & vbNewLine
            ' Quantities are summed per principal, warehouse and product, so several lines for one
            ' product reduce the warehouse row once by their total.
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "SELECT SUM(SOHQtyOrdered) AS SOHQtyOrdered " &
                                            "        , [PurchaseOrder].PrincipalID " & vbNewLine &
                                            "        , [PurchaseOrder].WarehouseID " &
                                            "        , [PurchaseOrderLine].ProductID " &
                                            " " & vbTab & vbTab & "FROM " & vbNewLine &
                                            " " & vbTab & vbTab & "    [PurchaseOrderLine] " & vbNewLine &
                                            "       INNER JOIN PurchaseOrder ON [PurchaseOrder].ID = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine &
                                            "       WHERE [PurchaseOrder].[ID] = " & lPurchaseOrderID & vbNewLine &
                                            "       GROUP BY PurchaseOrder.PrincipalID, PurchaseOrder.WarehouseID, PurchaseOrderLine.ProductID "
            sSQLStatement = sSQLStatement & " " & vbTab & ") AS PurchaseOrders " & vbNewLine
            sSQLStatement = sSQLStatement & " INNER JOIN" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "[WMS_ProdWH] ON " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "(" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "[PurchaseOrders].[PrincipalID] = [WMS_ProdWH].[PrincipalID] " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "AND" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "[PurchaseOrders].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "AND" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "[PurchaseOrders].ProductID = [WMS_ProdWH].[ProductID] " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & ")" & vbNewLine
            ' The batch-level reduction always targets OnOrderQty, whatever the order's status or
            ' type.
            sSQLStatement = sSQLStatement & " UPDATE " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "[WMS_ProdWHBatch] " & vbNewLine
            sSQLStatement = sSQLStatement & " SET" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "[OnOrderQty] = [OnOrderQty] - [PurchaseOrders].[SOHQtyOrdered] " & vbNewLine
            sSQLStatement = sSQLStatement & " FROM" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "(" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "SELECT SUM(SOHQtyOrdered) AS SOHQtyOrdered " &
                                            "        , [PurchaseOrder].PrincipalID " & vbNewLine &
                                            "        , PurchaseOrder.WarehouseID " &
                                            "        , PurchaseOrderLine.ProductID " &
                                            " " & vbTab & vbTab & "FROM " & vbNewLine &
                                            " " & vbTab & vbTab & "    [PurchaseOrderLine] " & vbNewLine &
                                            "       INNER JOIN PurchaseOrder ON [PurchaseOrder].ID = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine &
                                            "       WHERE [PurchaseOrder].[ID] = " & lPurchaseOrderID & vbNewLine &
                                            "       GROUP BY PurchaseOrder.PrincipalID, PurchaseOrder.WarehouseID, PurchaseOrderLine.ProductID "

            sSQLStatement = sSQLStatement & " " & vbTab & ") AS PurchaseOrders " & vbNewLine
            sSQLStatement = sSQLStatement & " INNER JOIN" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & "[WMS_ProdWHBatch] ON " & vbNewLine
            sSQLStatement = sSQLStatement & " (" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "[PurchaseOrders].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "AND" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "[PurchaseOrders].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] " & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "AND" & vbNewLine
            sSQLStatement = sSQLStatement & " " & vbTab & vbTab & "[PurchaseOrders].ProductID = [WMS_ProdWHBatch].[ProductID] " & vbNewLine
            sSQLStatement = sSQLStatement & "       AND " & vbNewLine
            ' Only the blank batch row (empty serial, no use-by and no manufacture date) is
            ' reduced, the same row non-traceable lines add to during the save.
            sSQLStatement = sSQLStatement & "       [WMS_ProdWHBatch].[Serial_Batch] = '' " &
                                            "       AND " & vbNewLine &
                                            "       [WMS_ProdWHBatch].[UseByDate] IS NULL " &
                                            "       AND " & vbNewLine &
                                            "       [WMS_ProdWHBatch].[MfgDate] IS NULL "
            sSQLStatement = sSQLStatement & " )" & vbNewLine
            ' The batch detail rollback is appended; with bDoNotDelete True the lab test rows are
            ' also kept.
            sSQLStatement = sSQLStatement & clsPurchaseOrderBatchDetail.GetSQL_RollbackPurchaseOrderBatchDetail(lPurchaseOrderID, bDoNotDelete, typConnection) & vbNewLine
            If Not bDoNotDelete Then
                sSQLStatement = sSQLStatement & clsPurchaseOrderLabTest.GetSQL_Delete_PurchaseOrderLabTest(lPurchaseOrderID, typConnection)
            End If
        Catch ex As Exception
            sSQLStatement = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLStatement

    End Function

    ''' <summary>
    ''' Returns an update that moves each linked line's ordered quantity from the job movement's
    ''' off-site quantity back to its ready quantity, e.g. off-site 10 and ready 0 become 6 and 4
    ''' for a 4-unit line.
    ''' </summary>
    Public Shared Function GetSQL_RollbackOffsiteQty(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE MFG_JobExtMovement SET "
            strSQL = strSQL & "  OffsiteQty = OffsiteQty - PurchaseOrderLine.QtyOrdered "
            strSQL = strSQL & " , ReadyQty = ReadyQty + PurchaseOrderLine.QtyOrdered "
            strSQL = strSQL & " FROM MFG_JobExtMovement "
            strSQL = strSQL & " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.JobExtMovementID = MFG_JobExtMovement.ID "
            strSQL = strSQL & " WHERE PurchaseOrderID = " & lPurchaseOrderID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' Returns an update that moves each linked line's received quantity from processed back to
    ''' off-site.
    ''' </summary>
    Public Shared Function GetSQL_RollbackProcessedQty(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE MFG_JobExtMovement SET "
            strSQL = strSQL & "  ProcessedQty = ProcessedQty - PurchaseOrderLine.QtyReceived "
            strSQL = strSQL & " , OffsiteQty = OffsiteQty + PurchaseOrderLine.QtyReceived "
            strSQL = strSQL & " FROM MFG_JobExtMovement "
            strSQL = strSQL & " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.JobExtMovementID = MFG_JobExtMovement.ID "
            strSQL = strSQL & " WHERE PurchaseOrderID = " & lPurchaseOrderID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' Loads all lines of an order using the select stored for the named grid, replacing its
    ''' placeholders with the order ID, the sundry flag and the current language. An empty grid name
    ''' returns Nothing, and so does a query error after it is reported.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLines(ByVal lPurchaseOrderID As Long, _
                                                 ByVal bIsSundry As Boolean, _
                                                 ByVal typConnection As clsConnectionVars, _
                        Optional ByVal sGridName As String = "grdPurchaseOrderProduct") As DataView

        Dim dtvLines As DataView = Nothing
        Dim dsLines As DataSet
        Dim fillResult As DBConnector.TrueFalseErrorType

        Try
            Dim sSQL As String = ""
            If sGridName = "" Then
                Return Nothing
            End If

            Dim typSQLStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection)
            sSQL = typSQLStatement.SQL_Statement
            sSQL = sSQL & " ORDER BY " & typSQLStatement.Order_By

            sSQL = sSQL.Replace("%PurchaseOrderID%", lPurchaseOrderID)
            ' The sundry flag is replaced by the integer form of the configured Yes or No value.
            sSQL = sSQL.Replace("%IsSundry%", CInt(clsCommonFunctions.BooleanToYesNo(bIsSundry, typConnection)))
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            dsLines = typConnection.dbcConnector.GetDataSet(sSQL)
            fillResult = typConnection.dbcConnector.DatasetIsEmpty(dsLines)

            If fillResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

                ' The ID column is made auto-incrementing from the current tick count, so rows
                ' added to this table in memory get IDs that count up from that value.
                Call gcmlFunction.SetDefault(dsLines, "")
                'NOTE: Added to reset the SQL Identity Field (ID) with a default value
                dsLines.Tables(0).Columns("ID").DefaultValue = Nothing
                dsLines.Tables(0).Columns("ID").AutoIncrement = True
                dsLines.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
                ' An empty result still returns a view with Count 0, which
                ' PopulatePurchaseOrderLines turns into an empty array.
                dtvLines = New DataView(dsLines.Tables(0))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvLines

    End Function

    ''' <summary>
    ''' Reads one line by ID; a query error or a missing row both return a blank line object, the
    ''' latter because Populate_PurchaseOrderLine skips an out-of-range row.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLine(ByVal lPurchaseOrderLineID As Long, _
                                                ByVal bIsSundry As Boolean,
                                                ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderLine
        Dim typPurchaseOrderLine As New cls_PurchaseOrderLine
        Dim dsT As DataSet
        Dim fillResult As DBConnector.TrueFalseErrorType

        Try
            Dim strSQL As String = ""
            Dim strCondition As String = ""

            strCondition = " WHERE PurchaseOrderLine.ID = " & lPurchaseOrderLineID

            strSQL = GetSQL_PurchaseOrderLine(bIsSundry, typConnection, strCondition)
            dsT = typConnection.dbcConnector.GetDataSet(strSQL)
            fillResult = typConnection.dbcConnector.DatasetIsEmpty(dsT)

            If fillResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

                Call gcmlFunction.SetDefault(dsT, "")
                'NOTE: Added to reset the SQL Identity Field (ID) with a default value
                dsT.Tables(0).Columns("ID").DefaultValue = Nothing
                dsT.Tables(0).Columns("ID").AutoIncrement = True
                dsT.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
                typPurchaseOrderLine = Populate_PurchaseOrderLine(New DataView(dsT.Tables(0)), typConnection, 0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseOrderLine

    End Function

    ''' <summary>
    ''' Same as the ID overload but with a caller-built condition, which must include its WHERE;
    ''' only the first returned row is mapped.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLine(ByVal sWhere As String, _
                                                ByVal bIsSundry As Boolean,
                                                ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderLine
        Dim typPurchaseOrderLine As New cls_PurchaseOrderLine
        Dim dsT As DataSet
        Dim fillResult As DBConnector.TrueFalseErrorType

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_PurchaseOrderLine(bIsSundry, typConnection, sWhere)
            dsT = typConnection.dbcConnector.GetDataSet(strSQL)
            fillResult = typConnection.dbcConnector.DatasetIsEmpty(dsT)

            If fillResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Call gcmlFunction.SetDefault(dsT, "")
                'NOTE: Added to reset the SQL Identity Field (ID) with a default value
                dsT.Tables(0).Columns("ID").DefaultValue = Nothing
                dsT.Tables(0).Columns("ID").AutoIncrement = True
                dsT.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
                typPurchaseOrderLine = Populate_PurchaseOrderLine(New DataView(dsT.Tables(0)), typConnection, 0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseOrderLine

    End Function

#End Region

End Class
