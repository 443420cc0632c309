' Loads, saves and maintains sales order lines and keeps the warehouse stock commitments, batch
' details, recent-product list and line costs in step with them. Lines are read through
' GetSQL_SalesOrderLine, whose query also returns each stored value a second time under an Orig*
' alias. Populate_SalesOrderLine copies those values into the line object, and SaveSalesOrderLines
' later compares them with the edited values to choose between insert and update and to decide on
' price audits. Saving a normal order first subtracts the order's existing commitments with
' GetSQL_RollbackCommitments, then writes every line and its batch details, and then adds
' commitments back with ReApplyCommittments and UpdateReservations. All SQL is built as text and
' run through the connection's ExecTransaction, ExecSQL or GetDataSet calls, and every method
' passes its exceptions to the connection's error handler.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Windows.Forms
Imports ManageParameters
Imports DBStructure.clsSalesOrderBatchDetail

''' <summary>
''' Every member is Shared except GetDetails, which is the instance method required by
''' AdvancedTextBox.iGetDetails so a lookup text box can resolve a sales order line from an ID or an
''' order number.
''' </summary>
Public Class clsSalesOrderLine
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Reader for the PRODUCT_COST default values, created on the first CalcLineUnitCost call that
    ''' reaches it. Because it is Shared, it is reused by every later call in the process, even one
    ''' made with a different connection.
    ''' </summary>
    Private Shared _typProdPricingDefault As clsDefaultValueVar

    ''' <summary>
    ''' Dataset overload. When DatasetIsEmpty reports an empty dataset or an error, the new empty
    ''' line object is returned instead, after the error has been reported. Otherwise row lRow of
    ''' the first table goes to the DataRow overload. An lRow beyond the last row raises an
    ''' exception, which is caught and reported, and the empty object is returned.
    ''' </summary>
    Public Shared Function Populate_SalesOrderLine(ByVal dtsDataset As DataSet, ByVal lRow As Long, _
                                               ByVal typConnection As clsConnectionVars, Optional bDoNotPopulateExtraFields As Boolean = False) As cls_SalesOrderLine
        Dim typSalesOrderLine As New cls_SalesOrderLine
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    typSalesOrderLine = Populate_SalesOrderLine(dtsDataset.Tables(0).Rows(lRow), typConnection, bDoNotPopulateExtraFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Copies one row into a new line object. Columns read without a Columns.Contains guard must be
    ''' present, or an exception is reported and a partly filled object is returned. Guarded columns
    ''' may be absent, so rows from narrower queries can still be loaded. A DBNull in an unguarded
    ''' typed column fails the conversion in the same way. Only DespatchDate and the guarded extra
    ''' columns check for DBNull first.
    ''' </summary>
    Public Shared Function Populate_SalesOrderLine(ByVal rowLine As DataRow,
                                               ByVal typConnection As clsConnectionVars, Optional bDoNotPopulateExtraFields As Boolean = False) As cls_SalesOrderLine
        Dim typSalesOrderLine As New cls_SalesOrderLine
        Try
            With rowLine
                ' A line without a product returns Nothing rather than an empty object. Callers
                ' that fill arrays, such as GetSalesOrderLines, can therefore hold Nothing
                ' entries.
                If IsDBNull(.Item("ProductID")) Then
                    Return Nothing
                End If
                typSalesOrderLine.ID = .Item("ID")
                typSalesOrderLine.SalesOrderID = .Item("SalesOrderID")
                ' LineNumber is held as text. ToString turns a DBNull into an empty string, and
                ' Comment and Tint are handled the same way.
                typSalesOrderLine.LineNumber = .Item("LineNumber").ToString
                typSalesOrderLine.LineTypeID = .Item("LineTypeID")
                typSalesOrderLine.ProductID = .Item("ProductID")
                typSalesOrderLine.ProductUOMID = .Item("ProductUOMID")
                typSalesOrderLine.QtyOrdered = .Item("QtyOrdered")
                typSalesOrderLine.SOHQtyOrdered = .Item("SOHQtyOrdered")
                typSalesOrderLine.QtyShipped = .Item("QtyShipped")
                typSalesOrderLine.SOHQtyShipped = .Item("SOHQtyShipped")
                typSalesOrderLine.BackOrderQty = .Item("BackOrderQty")
                typSalesOrderLine.LineCompleted = .Item("LineCompleted")
                typSalesOrderLine.UnitCost = .Item("UnitCost")
                typSalesOrderLine.LocalUnitPrice = .Item("LocalUnitPrice")
                typSalesOrderLine.TaxID = .Item("TaxID")
                typSalesOrderLine.ExciseID = .Item("ExciseID")
                typSalesOrderLine.ExciseUnit = .Item("ExciseUnit")
                typSalesOrderLine.ExciseRate = .Item("ExciseRate")
                typSalesOrderLine.TaxRate = .Item("TaxRate")
                typSalesOrderLine.Tax = .Item("Tax")
                typSalesOrderLine.LineExtension = .Item("LineExtension")
                typSalesOrderLine.LocalLineExtension = .Item("LocalLineExtension")
                typSalesOrderLine.LineTotal = .Item("LineTotal")
                typSalesOrderLine.Comment = .Item("Comment").ToString
                typSalesOrderLine.Tint = .Item("Tint").ToString
                typSalesOrderLine.InvoiceLineID = .Item("InvoiceLineID")
                typSalesOrderLine.ConsolidPickingSlipID = .Item("ConsolidPickingSlipID")
                typSalesOrderLine.SOHQuantity = .Item("SOHQuantity")
                typSalesOrderLine.DiscPercentage = .Item("DiscPercentage")
                typSalesOrderLine.DiscountAmount = .Item("DiscountAmount")
                typSalesOrderLine.UnitPrice = .Item("UnitPrice")
                typSalesOrderLine.UnitPriceInclTax = .Item("UnitPriceInclTax")
                ' A null DespatchDate leaves the property at whatever value the new object gives
                ' it. No null is assigned.
                If IsDBNull(.Item("DespatchDate")) = False Then
                    typSalesOrderLine.DespatchDate = .Item("DespatchDate")
                End If
                typSalesOrderLine.SystemPrice = .Item("SystemPrice")
                typSalesOrderLine.ManualPrice = .Item("ManualPrice")
                typSalesOrderLine.CataloguePrice = .Item("CataloguePrice")
                typSalesOrderLine.VoucherID = .Item("VoucherID")
                typSalesOrderLine.WarehouseID = .Item("WarehouseID")
                typSalesOrderLine.OrigSalesOrderLineID = .Item("OrigSalesOrderLineID")
                typSalesOrderLine.ConsignmentID = .Item("ConsignmentID")
                If rowLine.Table.Columns.Contains("FinancialCredit") Then
                    typSalesOrderLine.FinancialCredit = .Item("FinancialCredit")
                End If

                ' ProductCode and ProductDesc go into the underscore fields here as well as in the
                ' extra-fields block. Callers that pass bDoNotPopulateExtraFields = True therefore
                ' still get the code and description.
                typSalesOrderLine._ProductCode = .Item("ProductCode").ToString
                typSalesOrderLine.ProductDesc = .Item("ProductDesc").ToString
                typSalesOrderLine._ProductDesc = .Item("ProductDesc").ToString
                typSalesOrderLine.PromotionPriceID = .Item("PromotionPriceID")
                If rowLine.Table.Columns.Contains("KiloPriced") Then
                    typSalesOrderLine.KiloPriced = .Item("KiloPriced")
                End If
                If rowLine.Table.Columns.Contains("TotalWeightEntered") Then
                    typSalesOrderLine.TotalWeightEntered = .Item("TotalWeightEntered")
                End If
                ' SpecificGravity and VolumeUOMID are read under the TotalVolumeEntered guard. Any
                ' source that has TotalVolumeEntered must also have those two columns.
                If rowLine.Table.Columns.Contains("TotalVolumeEntered") Then
                    typSalesOrderLine.TotalVolumeEntered = .Item("TotalVolumeEntered")
                    typSalesOrderLine.SpecificGravity = .Item("SpecificGravity")
                    typSalesOrderLine.VolumeUOMID = .Item("VolumeUOMID")
                End If

                If rowLine.Table.Columns.Contains("UnitPriceDiscPerc") Then
                    typSalesOrderLine.UnitPriceDiscPerc = .Item("UnitPriceDiscPerc")
                End If
                If rowLine.Table.Columns.Contains("SystemPrice") Then
                    typSalesOrderLine.SystemPrice = .Item("SystemPrice")
                End If
                If rowLine.Table.Columns.Contains("OnCostFreight") Then
                    typSalesOrderLine.OnCostFreight = .Item("OnCostFreight")
                End If
                ' TotalVolume is read under the TotalWeight guard, so these two columns must
                ' appear together.
                If rowLine.Table.Columns.Contains("TotalWeight") Then
                    typSalesOrderLine.TotalWeight = .Item("TotalWeight")
                    typSalesOrderLine.TotalVolume = .Item("TotalVolume")
                End If
                If rowLine.Table.Columns.Contains("PromoDiscValue") Then
                    typSalesOrderLine.PromoDiscValue = .Item("PromoDiscValue")
                End If
                ' PricingEffectiveID has no guard, so every source row must carry it.
                typSalesOrderLine.PricingEffectiveID = .Item("PricingEffectiveID")
                If rowLine.Table.Columns.Contains("SupplierCreditClaimID") Then
                    typSalesOrderLine.SupplierCreditClaimID = .Item("SupplierCreditClaimID")
                End If
                If rowLine.Table.Columns.Contains("LineForSenderReceiverID") Then
                    typSalesOrderLine.LineForSenderReceiverID = .Item("LineForSenderReceiverID")
                End If

                If rowLine.Table.Columns.Contains("ManualCost") Then
                    typSalesOrderLine.ManualCost = .Item("ManualCost")
                End If
                If rowLine.Table.Columns.Contains("ExternalConsignmentReference") Then
                    typSalesOrderLine.ExternalConsignmentReference = .Item("ExternalConsignmentReference").ToString
                End If
                If rowLine.Table.Columns.Contains("ExternalConsignmentStatus") Then
                    typSalesOrderLine.ExternalConsignmentStatus = .Item("ExternalConsignmentStatus").ToString
                End If
                If rowLine.Table.Columns.Contains("NonInventory") Then
                    typSalesOrderLine.NonInventory = .Item("NonInventory")
                End If
                If rowLine.Table.Columns.Contains("ProductCostProvisionalFlag") Then
                    typSalesOrderLine.ProductCostProvisionalFlag = .Item("ProductCostProvisionalFlag")
                End If
                If rowLine.Table.Columns.Contains("PurchaseOrderLineID") Then
                    typSalesOrderLine.PurchaseOrderLineID = .Item("PurchaseOrderLineID")
                End If
                If rowLine.Table.Columns.Contains("HideOnReceipt") Then
                    typSalesOrderLine.HideOnReceipt = .Item("HideOnReceipt")
                End If
                If rowLine.Table.Columns.Contains("ExcludeFromSalesStats") Then
                    typSalesOrderLine.ExcludeFromSalesStats = .Item("ExcludeFromSalesStats")
                End If
                If rowLine.Table.Columns.Contains("PackageTypeID") Then
                    typSalesOrderLine.PackageTypeID = .Item("PackageTypeID")
                End If
                If rowLine.Table.Columns.Contains("DeliveryUnitCost") Then
                    typSalesOrderLine.DeliveryUnitCost = .Item("DeliveryUnitCost")
                End If
                If rowLine.Table.Columns.Contains("RebateUnitCost") Then
                    typSalesOrderLine.RebateUnitCost = .Item("RebateUnitCost")
                End If

                ' These are the columns that GetSQL_SalesOrderLine adds beyond the table's own:
                ' the Orig* snapshot, UOM and tax codes, and product details. A row from a plain
                ' SalesOrderLine select must therefore be loaded with bDoNotPopulateExtraFields =
                ' True. SaveSalesOrderLines depends on this snapshot: _OrigProductID greater than
                ' zero means the line is updated, not inserted.
                If bDoNotPopulateExtraFields = False Then
                    ' The Orig* values are copies of the stored columns, taken at load time.
                    ' SaveSalesOrderLines compares the current values against them to decide on
                    ' audits and on recent-product entries.
                    typSalesOrderLine._OrigQtyOrdered = .Item("OrigQtyOrdered")
                    If IsDBNull(.Item("OrigDespatchDate")) = False Then
                        typSalesOrderLine._OrigDespatchDate = .Item("OrigDespatchDate")
                    End If
                    typSalesOrderLine._OrigQtyShipped = .Item("OrigQtyShipped")
                    typSalesOrderLine._OrigProductID = .Item("OrigProductID")
                    typSalesOrderLine._OrigUnitPrice = .Item("OrigUnitPrice")
                    typSalesOrderLine._OrigManualPrice = .Item("OrigManualPrice")
                    typSalesOrderLine._OrigProductUOMID = .Item("OrigProductUOMID")
                    typSalesOrderLine._OrigDiscPercentage = .Item("OrigDiscPercentage")
                    typSalesOrderLine._ProductCode = .Item("ProductCode").ToString
                    typSalesOrderLine._ProductDesc = .Item("ProductDesc").ToString
                    typSalesOrderLine._ProductUOMCode = .Item("ProductUOMCode").ToString
                    typSalesOrderLine._SOHProductUOMID = .Item("SOHProductUOMID")
                    typSalesOrderLine._SOHProductUOMCode = .Item("SOHProductUOMCode").ToString
                    If IsDBNull(.Item("TraceabilityID")) = False Then
                        typSalesOrderLine._TraceabilityID = .Item("TraceabilityID")
                    End If
                    If IsDBNull(.Item("PackSize")) = False Then
                        typSalesOrderLine._PackSize = .Item("PackSize")
                    End If

                    typSalesOrderLine._TaxCode = .Item("TaxCode").ToString
                    If IsDBNull(.Item("ProductGroupID")) = False Then
                        typSalesOrderLine._ProductGroupID = .Item("ProductGroupID")
                    End If
                    If IsDBNull(.Item("ParamUOMID")) = False Then
                        typSalesOrderLine._ParamUOMID = .Item("ParamUOMID")
                    End If
                    typSalesOrderLine._ExciseCode = .Item("ExciseCode").ToString
                    ' Val over ToString turns a DBNull or an empty value into 0 without raising.
                    ' The main query always returns 0 for ProdWHBatchBinID.
                    typSalesOrderLine._ProdWHBatchBinID = Val(.Item("ProdWHBatchBinID").ToString)
                    typSalesOrderLine._BinLocationID = Val(.Item("BinLocationID").ToString)
                    If IsDBNull(.Item("UOMConvQty")) = False Then
                        typSalesOrderLine._UOMConvQty = .Item("UOMConvQty")
                    End If
                    ' The product's NonInventoryItem flag goes through Val, so a null becomes 0
                    ' before the cast to YesNoType. This is separate from the line-level
                    ' NonInventory field read earlier.
                    typSalesOrderLine._NonInventory = CType(Val(.Item("NonInventoryItem").ToString), YesNoType)
                    ' The line's own ID is kept as _OrigLineID, so the loaded row can still be
                    ' identified if ID is changed later.
                    typSalesOrderLine._OrigLineID = .Item("ID")
                    ' The main query always selects 0 for RequiresDelivery, so a value other than
                    ' 0 can only come from other row sources.
                    typSalesOrderLine._RequiresDelivery = .Item("RequiresDelivery")
                    typSalesOrderLine._SundryItem = .Item("SundryItem")
                End If
                ' The main query does not select ProductWeight. These two fields are filled only
                ' from other sources, and ProductVolume must be present whenever ProductWeight is.
                If rowLine.Table.Columns.Contains("ProductWeight") Then
                    typSalesOrderLine._ProductWeight = .Item("ProductWeight")
                    typSalesOrderLine._ProductVolume = .Item("ProductVolume")
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After a caught exception this returns the partly populated object, not Nothing. Only a
        ' null ProductID gives Nothing.
        Return typSalesOrderLine

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Save the Sales Order Lines
    ''' </summary>
    ''' <param name="typSalesOrder">Sales Order Lines</param>
    ''' <param name="typConnection">DB Connector Class</param>
    ''' <returns>True if success</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function SaveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder,
                                               ByVal typConnection As clsConnectionVars, Optional bDespatch As Boolean = False, Optional ByVal bFinancialOnly As Boolean = False, Optional bDeleteLines As Boolean = False,
                                               Optional ByVal prgProgress As ProgressBar = Nothing, Optional ByVal lblProgress As Label = Nothing, Optional ByVal bDeleteCNLines As Boolean = False) As Boolean
        ' Saving works in three stages. First, existing commitments are rolled back, or for credit
        ' notes the batch rows are cleared. Next, each line is deleted, updated or inserted
        ' together with its batch details. Finally, commitments and reservations are reapplied
        ' from the saved lines. Each database step is its own ExecTransaction call, and the first
        ' failure returns False straight away, so steps already run before it stay executed.
        Dim i As Integer, j As Integer
        Dim sSql As String = ""
        Dim bSuccess As Boolean
        Dim lPrincipalID As Long = -1
        Dim WasPicked As Boolean
        Dim bOrderNonInvType As Boolean
        Dim typProdCost As Pricing.cls_ProductCost
        Try
            ' The order-type lookup runs once. The per-line check in the loops then asks
            ' IsNonInventoryLine using the line's position.
            bOrderNonInvType = IsNonInventoryOrderType(typSalesOrder.OrderTypeID, typConnection)

            ' lblProgress is used without its own check whenever prgProgress is supplied, so the
            ' two must be passed together.
            If Not IsNothing(prgProgress) Then
                prgProgress.Value = 0
                prgProgress.Maximum = typSalesOrder.SalesOrderLines.Length
                prgProgress.Visible = True
                lblProgress.Visible = True
                lblProgress.Text = "0 / " & CType(typSalesOrder.SalesOrderLines.Length, String) & " Lines Picked"
            End If

            Dim lCurrentOpStatus As Long = typSalesOrder.OperationalStatusID
            Dim ForecastStatusID As Long = DBStructure.clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection)

            ' The financial-only path rewrites each stored line and audits manual price changes.
            ' It touches no commitments, batch details or recent-product entries, and it returns
            ' True once all lines are written.
            If bFinancialOnly Then
                For i = 0 To typSalesOrder.SalesOrderLines.Length - 1
                    ' The loop stops at the first line with ID 0. Unsaved lines, and every line
                    ' after one, are left out of a financial-only save.
                    If typSalesOrder.SalesOrderLines(i).ID = 0 Then Exit For

                    With typSalesOrder.SalesOrderLines(i)
                        .SalesOrderID = typSalesOrder.ID
                        .NonInventory = YesNoType.No

                        If bOrderNonInvType Then
                            ' i + 1 is the line's 1-based position. For an order type with setting
                            ' 3 this keeps the first line as an inventory line and marks the rest
                            ' as non-inventory.
                            If IsNonInventoryLine(typSalesOrder.OrderTypeID, i + 1, typConnection) Then
                                .NonInventory = YesNoType.Yes
                            End If

                        End If
                    End With

                    ' GetSQL_Update_SalesOrderLine writes every column from the object. Any field
                    ' that was not loaded is written back as it currently stands.
                    sSql = GetSQL_Update_SalesOrderLine(typSalesOrder.SalesOrderLines(i), typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                    If bSuccess = False Then
                        Return False
                    End If
                    With typSalesOrder.SalesOrderLines(i)
                        ' An audit row is written only when the line is manually priced now or was
                        ' when loaded, and the unit price or the discount percentage differs from
                        ' the loaded snapshot. For example, ManualPrice Yes with _OrigUnitPrice 10
                        ' and UnitPrice 9.5 is audited. A line that was never manually priced is
                        ' not audited, whatever its price changes.
                        If .ManualPrice = YesNoType.Yes Or ._OrigManualPrice = YesNoType.Yes Then
                            If Not ._OrigUnitPrice = CDbl(.UnitPrice) Or Not ._OrigDiscPercentage = .DiscPercentage Then
                                bSuccess = DBStructure.clsSalesOrderLineAudit.InsertSalesOrderLineAudit(typSalesOrder.SalesOrderLines(i), typConnection)
                                If bSuccess = False Then
                                    Return False
                                End If
                            End If
                        End If
                    End With
                Next
                Return True
            Else
                ' For normal orders the stored commitments are subtracted before any line is
                ' rewritten, so the subtraction uses the quantities as they were loaded. With
                ' bDeleteLines the same statement also deletes all of the order's stored lines.
                If typSalesOrder.IsCreditNote = YesNoType.No Then
                    ' WasPicked records the status the order had when it was loaded. It is later
                    ' passed to UpdateReservations.
                    If typSalesOrder._OrigOperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Picked, typConnection) Then
                        WasPicked = True
                    End If

                    sSql = DBStructure.clsSalesOrderLine.GetSQL_RollbackCommitments(typSalesOrder.ID, typSalesOrder.DispatchBinID, typSalesOrder._OrigOperationalStatusID, typConnection, , bDeleteLines)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                    If bSuccess = False Then
                        Return False
                    End If
                Else
                    ' Credit Note
                    ' Rollback the batches as they can be changed
                    sSql = sSql & " DELETE FROM SalesOrderBatchDetail WHERE SalesOrderID = " & typSalesOrder.ID & vbCrLf
                    ' For credit notes only the batch detail rows are cleared. No product
                    ' commitment is rolled back here, and none is reapplied after the loop.
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                    If bSuccess = False Then
                        Return False
                    End If
                End If

                For i = 0 To typSalesOrder.SalesOrderLines.Length - 1
                    With typSalesOrder.SalesOrderLines(i)
                        ' The flag is reset on every save, so it follows the order type's current
                        ' setting, not the value stored on the line.
                        .NonInventory = YesNoType.No

                        If bOrderNonInvType Then
                            If IsNonInventoryLine(typSalesOrder.OrderTypeID, i + 1, typConnection) Then
                                .NonInventory = YesNoType.Yes
                            End If
                        End If

                        ' A deleted line is removed from the database only if it was stored (ID >
                        ' 0). For credit notes it is also removed only when bDeleteCNLines is set.
                        ' Unsaved deleted lines are simply skipped.
                        If ._IsDeleted = True Then
                            If typSalesOrder.SalesOrderLines(i).ID > 0 And (typSalesOrder.IsCreditNote = YesNoType.No Or bDeleteCNLines) Then
                                ' AddRecentProduct is given the line ID, so it reads the product
                                ' from the stored row. It must run before the DELETE below, or it
                                ' finds no product and inserts nothing.
                                bSuccess = DBStructure.clsSalesOrderLine.AddRecentProduct(0, typSalesOrder.WarehouseID, typConnection, .ID)
                                If bSuccess Then
                                    ' Delete
                                    sSql = DBStructure.clsSalesOrderLine.GetSQL_Delete_SalesOrderLine(.ID, typConnection)
                                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                                End If
                                If bSuccess = False Then
                                    Return False
                                End If
                            End If

                        Else
                            .SalesOrderID = typSalesOrder.ID

                            ' Cost is refreshed only at despatch, only for non-credit lines, and
                            ' only when no manual cost was entered. The order's despatch date
                            ' selects the cost.
                            If bDespatch And typSalesOrder.IsCreditNote <> YesNoType.Yes And .ManualCost = YesNoType.No Then
                                typProdCost = Pricing.clsProductCost.GetProductCost(typSalesOrder.DespatchDate, .ProductID, typConnection.chlHandler, typConnection.prmParameters)
                                .UnitCost = typProdCost.CostPrice
                                .ProductCostProvisionalFlag = typProdCost.ProvisionalFlag
                            End If

                            ' Quantities are converted to SOH units with the line UOM's conversion
                            ' quantity. For example, 3 ordered and 2 shipped at a conversion of 12
                            ' give SOHQtyOrdered 36, SOHQtyShipped 24 and, on a normal order,
                            ' SOHQuantity 36.
                            .SOHQtyOrdered = .QtyOrdered * ._UOMConvQty
                            .SOHQtyShipped = .QtyShipped * ._UOMConvQty
                            ' On a credit note SOHQuantity follows the shipped quantity only. On a
                            ' normal order it takes the larger of ordered and shipped, so
                            ' over-shipping raises the committed amount.
                            If typSalesOrder.IsCreditNote = YesNoType.Yes Then
                                .SOHQuantity = .QtyShipped * ._UOMConvQty
                            Else
                                If .QtyOrdered > .QtyShipped Then
                                    .SOHQuantity = .QtyOrdered * ._UOMConvQty
                                Else
                                    .SOHQuantity = .QtyShipped * ._UOMConvQty
                                End If

                            End If

                            ' _OrigProductID is the stored ProductID returned under an alias, so
                            ' every loaded line has it above zero. Lines created in memory keep 0
                            ' and are inserted.
                            If ._OrigProductID > 0 Then
                                ' Update order quantity and details for ALL orders. For Customer Orders, commitment adjustments will be handled later in "UpdateReservations"
                                sSql = GetSQL_Update_SalesOrderLine(typSalesOrder.SalesOrderLines(i), typConnection)
                                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                                If bSuccess = False Then
                                    Return False
                                End If
                            Else
                                ' Insert
                                sSql = GetSQL_Insert_SalesOrderLine(typSalesOrder.SalesOrderLines(i), typConnection)
                                bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                                If bSuccess = False Then
                                    Return False
                                End If
                                ' The identity is read straight after the insert, so the batch
                                ' details below can be linked to the new line's ID.
                                .ID = typConnection.dbcConnector.Identity

                            End If

                            ' The recent-product list is updated only when the product, the
                            ' ordered quantity or the despatch date has changed and the quantity
                            ' is positive. When the product was swapped, the previous product is
                            ' recorded as well. Credit notes never add entries here.
                            If (._OrigProductID <> .ProductID Or ._OrigQtyOrdered <> .QtyOrdered Or ._OrigDespatchDate <> .DespatchDate) And .QtyOrdered > 0 Then
                                If typSalesOrder.IsCreditNote = YesNoType.No Then
                                    bSuccess = DBStructure.clsSalesOrderLine.AddRecentProduct(.ProductID, typSalesOrder.WarehouseID, typConnection)
                                    If bSuccess And ._OrigProductID > 0 And ._OrigProductID <> .ProductID Then
                                        bSuccess = DBStructure.clsSalesOrderLine.AddRecentProduct(._OrigProductID, typSalesOrder.WarehouseID, typConnection)
                                    End If
                                    If bSuccess = False Then
                                        Return False
                                    End If
                                End If
                            End If

                            ' Vouchers attached to lines are activated only when the order is
                            ' despatched.
                            If bDespatch And .VoucherID > 0 Then
                                bSuccess = clsVouchers.ActivateVoucher(.VoucherID, typSalesOrder, True, typConnection)
                            End If
                            With typSalesOrder.SalesOrderLines(i)
                                If .ManualPrice = YesNoType.Yes Or ._OrigManualPrice = YesNoType.Yes Then
                                    If Not ._OrigUnitPrice = CDbl(.UnitPrice) Or Not ._OrigDiscPercentage = .DiscPercentage Then
                                        bSuccess = DBStructure.clsSalesOrderLineAudit.InsertSalesOrderLineAudit(typSalesOrder.SalesOrderLines(i), typConnection)
                                        If bSuccess = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                            End With

                            Dim QtyOrd As Decimal
                            ' Each batch quantity is converted to SOH units through the line's
                            ' ProductUOMID. The batch is then tied to the line's ID, which is new
                            ' for inserted lines, and to the order.
                            For j = 0 To .BatchDetailLines.Count - 1
                                QtyOrd = .BatchDetailLines(j).QtyOrdered
                                QtyOrd = DBStructure.clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, QtyOrd, typConnection)
                                .BatchDetailLines(j).SOHQtyOrdered = QtyOrd

                                QtyOrd = .BatchDetailLines(j).QtyShipped
                                QtyOrd = DBStructure.clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, QtyOrd, typConnection)
                                .BatchDetailLines(j).SOHQtyShipped = QtyOrd

                                .BatchDetailLines(j).SalesOrderLineID = .ID
                                .BatchDetailLines(j).SalesOrderID = typSalesOrder.ID
                            Next

                            ' Batch details are saved line by line, and a failure for any line
                            ' ends the whole save with False.
                            bSuccess = DBStructure.clsSalesOrderBatchDetail.SaveSalesOrderBatchDetais(.BatchDetailLines, typConnection)
                            If bSuccess = False Then
                                Return False
                            End If
                        End If

                    End With
                    ' The progress count advances for every line, deleted ones included, so it
                    ' ends at the array length.
                    If Not IsNothing(prgProgress) Then
                        prgProgress.Value = i + 1
                        lblProgress.Text = CType(i + 1, String) & " / " & CType(typSalesOrder.SalesOrderLines.Length, String) & " Lines Picked"
                        lblProgress.Refresh()
                    End If
                Next

                ''This has to be done after the lines are created, otherwise new lines cannot be picked in the stock tran class
                If bDespatch = False And typSalesOrder.IsCreditNote = YesNoType.No Then
                    ' Commitments are reapplied using the order's current OperationalStatusID,
                    ' while the rollback used the status it had when loaded. A change of status
                    ' therefore moves the commitment, for example from FcstCommittedQty to
                    ' CommittedQty.
                    bSuccess = ReApplyCommittments(typSalesOrder.ID, typSalesOrder.OperationalStatusID, typConnection)

                    If bSuccess = False Then
                        Return False
                    End If

                End If

                ' Reservations are updated only for normal orders that are not being despatched
                ' and whose status is neither of the first two SALES_ORDER_PHYSICAL_STATUS
                ' entries, read by NumField4. lPrincipalID stays -1 throughout.
                If bDespatch = False And typSalesOrder.IsCreditNote = YesNoType.No And
                    typSalesOrder.OperationalStatusID <> clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 1, ManageParameters.ReturnTypes.NumField4, False) _
                    And typSalesOrder.OperationalStatusID <> clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 2, ManageParameters.ReturnTypes.NumField4, False) Then

                    With typSalesOrder
                        bSuccess = UpdateReservations(lPrincipalID, .WarehouseID, .SalesOrderLines, WasPicked, typSalesOrder.DispatchBinID, typConnection)
                    End With
                End If

                If Not IsNothing(prgProgress) Then
                    prgProgress.Visible = False
                    lblProgress.Visible = False
                End If
            End If
            ' The result is whatever the last executed step returned. When the reservation update
            ' is skipped, it is the result of the commitment reapply or of the last line step.
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one product to WMS_RecentOrderedProd. The product is either given directly or, when
    ''' lSalesOrderLineID is positive, read from that stored line inside the same SQL batch. Nothing
    ''' is inserted when the product is null, for example when the line no longer exists, or when
    ''' the product already appears in the table. The existence check looks at ProductID only, so a
    ''' product recorded for another warehouse is not added again.
    ''' </summary>
    Public Shared Function AddRecentProduct(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lSalesOrderLineID As Long = -1) As Boolean
        Try
            Dim sSQL As String = "DECLARE @ProductID AS Bigint " & vbCrLf
            If lSalesOrderLineID > 0 Then
                sSQL = sSQL & "SET @ProductID = (SELECT ProductID FROM SalesOrderLine WHERE ID = " & lSalesOrderLineID & ")" & vbCrLf
            Else
                sSQL = sSQL & " SET @ProductID = " & lProductID & vbCrLf
            End If
            sSQL = sSQL & "IF @ProductID IS NOT NULL AND NOT EXISTS(SELECT ID FROM WMS_RecentOrderedProd WHERE ProductID = @ProductID) " & vbCrLf
            sSQL = sSQL & "   INSERT INTO WMS_RecentOrderedProd(ProductID, WarehouseID) VALUES(@ProductID, " & lWarehouseID & ")"
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves every line of an order to another warehouse. Commitments are rolled back against the
    ''' old warehouse, each batch detail is pointed at the matching batch in the new warehouse, each
    ''' line's WarehouseID is updated, and commitments are then reapplied. Because the rollback and
    ''' the reapply both read WarehouseID from the stored lines, the rollback has to come before the
    ''' UPDATE and the reapply after it. The line objects in memory keep their old WarehouseID.
    ''' </summary>
    Public Shared Function MoveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder, ByVal lNewWarehouseID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim i As Integer, j As Integer
        Dim sSql As String = ""
        Dim bSuccess As Boolean
        Dim lProductID As Long, lPrincipalID As Long = -1, lNewProdWHBatchID As Long
        Try
            Dim ForecastStatusID As Long = DBStructure.clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection)
            Dim lCurrentOpStatus As Long = typSalesOrder.OperationalStatusID


            ' Dispatch bin 0 is passed and bDeleteLines is False, so the stored lines stay in
            ' place while their commitments are removed.
            sSql = GetSQL_RollbackCommitments(typSalesOrder.ID, 0, typSalesOrder.OperationalStatusID, typConnection, , False)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            If bSuccess = False Then
                Return False
            End If

            For i = 0 To typSalesOrder.SalesOrderLines.Length - 1
                ' update serial/batch 
                lProductID = typSalesOrder.SalesOrderLines(i).ProductID
                For j = 0 To typSalesOrder.SalesOrderLines(i).BatchDetailLines.Count - 1
                    With typSalesOrder.SalesOrderLines(i).BatchDetailLines(j)
                        ' The batch is looked up in the new warehouse by serial/batch, grade,
                        ' use-by date and manufacturing date under principal -1. The returned ID
                        ' then replaces the batch detail's SerialBatchID.
                        lNewProdWHBatchID = clsProductWarehouseBatch.GetWMS_ProdWHBatchID(lPrincipalID, lProductID, lNewWarehouseID, .SerialBatch, .GradeID, .UseByDate, .MfgDate, typConnection)
                        .SerialBatchID = lNewProdWHBatchID
                    End With
                Next


                bSuccess = DBStructure.clsSalesOrderBatchDetail.SaveSalesOrderBatchDetais(typSalesOrder.SalesOrderLines(i).BatchDetailLines, typConnection)

                ' The line's warehouse is changed only after its batch details were saved. A
                ' failure in either step ends the move with False, and lines already moved stay
                ' moved.
                If bSuccess = True Then
                    ' update line warehouse
                    sSql = "UPDATE SalesOrderLine SET WarehouseID = " & lNewWarehouseID & " WHERE ID = " & typSalesOrder.SalesOrderLines(i).ID
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
                End If
                If bSuccess = False Then
                    Return False
                End If

            Next

            ''This has to be done after the lines are created, otherwise new lines cannot be picked in the stock tran class
            bSuccess = ReApplyCommittments(typSalesOrder.ID, typSalesOrder.OperationalStatusID, typConnection)
            If bSuccess = False Then
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds the INSERT for one line from the object's fields. The column list and the VALUES list
    ''' are matched by position, so any column added to one must be added to the other at the same
    ''' place. Text goes through Str2SQL and dates through Date2SQL. Numeric fields are joined to
    ''' the string by Visual Basic's default conversion.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, _
                                           ByVal typConnection As clsConnectionVars) As String
        Dim sSQLStr As String = ""
        Try
            With typSalesOrderLine
                sSQLStr = " INSERT INTO [SalesOrderLine] "
                sSQLStr &= " ( "
                sSQLStr &= "  [SalesOrderID] "
                sSQLStr &= ", [LineNumber] "
                sSQLStr &= ", [LineTypeID] "
                sSQLStr &= ", [ProductID] "
                sSQLStr &= ", [ProductUOMID] "
                sSQLStr &= ", [QtyOrdered] "
                sSQLStr &= ", [SOHQtyOrdered] "
                sSQLStr &= ", [QtyShipped] "
                sSQLStr &= ", [SOHQtyShipped] "
                sSQLStr &= ", [BackOrderQty] "
                sSQLStr &= ", [LineCompleted] "
                sSQLStr &= ", [UnitCost] "
                sSQLStr &= ", [LocalUnitPrice] "
                sSQLStr &= ", [TaxID] "
                sSQLStr &= ", [ExciseID] "
                sSQLStr &= ", [ExciseUnit] "
                sSQLStr &= ", [ExciseRate] "
                sSQLStr &= ", [TaxRate] "
                sSQLStr &= ", [Tax] "
                sSQLStr &= ", [LineTotal] "
                sSQLStr &= ", [LineExtension] "
                sSQLStr &= ", [LocalLineExtension] "
                sSQLStr &= ", [Comment] "
                sSQLStr &= ", [Tint] "
                sSQLStr &= ", [InvoiceLineID] "
                sSQLStr &= ", [ConsolidPickingSlipID] "
                sSQLStr &= ", [SOHQuantity] "
                sSQLStr &= ", [DiscPercentage] "
                sSQLStr &= ", [DiscountAmount] "
                sSQLStr &= ", [UnitPrice] "
                sSQLStr &= ", [UnitPriceInclTax] "
                sSQLStr &= ", [DespatchDate] "
                sSQLStr &= ", [ManualPrice] "
                sSQLStr &= ", [CataloguePrice] "
                sSQLStr &= ", [VoucherID] "
                sSQLStr &= ", [WarehouseID] "
                sSQLStr &= ", [ConsignmentID] "
                sSQLStr &= ", [OrigSalesOrderLineID] "
                sSQLStr &= ", [FinancialCredit] "
                sSQLStr &= ", [ProductDesc] "
                sSQLStr &= ", [PromotionPriceID] "

                sSQLStr &= ", [UnitPriceDiscPerc] "
                sSQLStr &= ", [SystemPrice] "
                sSQLStr &= ", [OnCostFreight] "
                sSQLStr &= ", [TotalWeight] "
                sSQLStr &= ", [TotalVolume] "
                sSQLStr &= ", [PromoDiscValue] "
                sSQLStr &= ", [KiloPriced] "
                sSQLStr &= ", [TotalWeightEntered] "
                sSQLStr &= ", [PricingEffectiveID] "
                sSQLStr &= ", [SupplierCreditClaimID] "

                sSQLStr &= ", [LineForSenderReceiverID] "
                sSQLStr &= ", [ManualCost] "
                sSQLStr &= ", [ExternalConsignmentReference] "
                sSQLStr &= ", [ExternalConsignmentStatus] "
                sSQLStr &= ", [NonInventory] "
                sSQLStr &= ", [ProductCostProvisionalFlag] "
                sSQLStr &= ", [PurchaseOrderLineID] "
                sSQLStr &= ", [HideOnReceipt] "
                sSQLStr &= ", [ExcludeFromSalesStats] "

                sSQLStr &= ", [TotalVolumeEntered] "
                sSQLStr &= ", [SpecificGravity] "
                sSQLStr &= ", [VolumeUOMID] "
                sSQLStr &= ", [PackageTypeID] "
                sSQLStr &= ", [DeliveryUnitCost] "
                sSQLStr &= ", [RebateUnitCost] "

                sSQLStr &= " ) "
                sSQLStr &= " VALUES "
                sSQLStr &= " ( "
                sSQLStr &= "  " & .SalesOrderID
                ' LineNumber is text on the object and is quoted like the other string fields.
                sSQLStr &= ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQLStr &= ", " & .LineTypeID
                sSQLStr &= ", " & .ProductID
                sSQLStr &= ", " & .ProductUOMID
                sSQLStr &= ", " & .QtyOrdered
                sSQLStr &= ", " & .SOHQtyOrdered
                sSQLStr &= ", " & .QtyShipped
                sSQLStr &= ", " & .SOHQtyShipped
                sSQLStr &= ", " & .BackOrderQty
                sSQLStr &= ", " & .LineCompleted
                sSQLStr &= ", " & .UnitCost
                sSQLStr &= ", " & .LocalUnitPrice
                sSQLStr &= ", " & .TaxID
                sSQLStr &= ", " & .ExciseID
                sSQLStr &= ", " & .ExciseUnit
                sSQLStr &= ", " & .ExciseRate
                sSQLStr &= ", " & .TaxRate
                sSQLStr &= ", " & .Tax
                sSQLStr &= ", " & .LineTotal
                sSQLStr &= ", " & .LineExtension
                sSQLStr &= ", " & .LocalLineExtension
                sSQLStr &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQLStr &= ", " & typConnection.dbcConnector.Str2SQL(.Tint)
                sSQLStr &= ", " & .InvoiceLineID
                sSQLStr &= ", " & .ConsolidPickingSlipID
                sSQLStr &= ", " & .SOHQuantity
                sSQLStr &= ", " & .DiscPercentage
                sSQLStr &= ", " & .DiscountAmount
                sSQLStr &= ", " & .UnitPrice
                sSQLStr &= ", " & .UnitPriceInclTax
                ' DespatchDate is always written, so a line without a despatch date stores
                ' whatever Date2SQL produces for the object's default date.
                sSQLStr &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                sSQLStr &= ", " & .ManualPrice
                sSQLStr &= ", " & .CataloguePrice
                sSQLStr &= ", " & .VoucherID
                sSQLStr &= ", " & .WarehouseID
                sSQLStr &= ", " & .ConsignmentID
                sSQLStr &= ", " & .OrigSalesOrderLineID
                sSQLStr &= ", " & .FinancialCredit
                sSQLStr &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQLStr &= ", " & .PromotionPriceID

                sSQLStr &= ", " & .UnitPriceDiscPerc
                sSQLStr &= ", " & .SystemPrice
                sSQLStr &= ", " & .OnCostFreight
                sSQLStr &= ", " & .TotalWeight
                sSQLStr &= ", " & .TotalVolume
                sSQLStr &= ", " & .PromoDiscValue
                sSQLStr &= ", " & .KiloPriced
                sSQLStr &= ", " & .TotalWeightEntered
                sSQLStr &= ", " & .PricingEffectiveID
                sSQLStr &= ", " & .SupplierCreditClaimID


                sSQLStr &= ", " & .LineForSenderReceiverID
                sSQLStr &= ", " & .ManualCost
                sSQLStr &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalConsignmentReference)
                sSQLStr &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalConsignmentStatus)
                sSQLStr &= ", " & .NonInventory
                sSQLStr &= ", " & .ProductCostProvisionalFlag
                sSQLStr &= ", " & .PurchaseOrderLineID
                sSQLStr &= ", " & .HideOnReceipt
                sSQLStr &= ", " & .ExcludeFromSalesStats
                sSQLStr &= ", " & .TotalVolumeEntered
                sSQLStr &= ", " & .SpecificGravity
                sSQLStr &= ", " & .VolumeUOMID
                sSQLStr &= ", " & .PackageTypeID
                sSQLStr &= ", " & .DeliveryUnitCost
                sSQLStr &= ", " & .RebateUnitCost

                ' The statement has no identity select of its own. The caller reads
                ' dbcConnector.Identity after running it.
                sSQLStr &= " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' When an exception occurs, the partly built text is returned after it has been reported.
        ' Callers that execute it will then get a database error.
        Return sSQLStr
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every listed column of one line from the object, keyed by ID.
    ''' Fields that Populate_SalesOrderLine skipped because the source row lacked them are still
    ''' written, with the object's current values. Unlike the insert, column order here does not
    ''' matter.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, _
                                               ByVal typConnection As clsConnectionVars) As String
        Dim sSQLStr As String = ""
        Try
            With typSalesOrderLine
                sSQLStr = " UPDATE [SalesOrderLine] "
                sSQLStr &= " SET "
                sSQLStr = sSQLStr & " [SalesOrderID] = " & .SalesOrderID
                sSQLStr = sSQLStr & ", [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQLStr = sSQLStr & ", [LineTypeID] = " & .LineTypeID
                sSQLStr = sSQLStr & ", [ProductID] = " & .ProductID
                sSQLStr = sSQLStr & ", [ProductUOMID] = " & .ProductUOMID
                sSQLStr = sSQLStr & ", [QtyOrdered] = " & .QtyOrdered
                sSQLStr = sSQLStr & ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                sSQLStr = sSQLStr & ", [QtyShipped] = " & .QtyShipped
                sSQLStr = sSQLStr & ", [SOHQtyShipped] = " & .SOHQtyShipped
                sSQLStr = sSQLStr & ", [BackOrderQty] = " & .BackOrderQty
                sSQLStr = sSQLStr & ", [LineCompleted] = " & .LineCompleted
                sSQLStr = sSQLStr & ", [UnitCost] = " & .UnitCost
                sSQLStr = sSQLStr & ", [LocalUnitPrice] = " & .LocalUnitPrice
                sSQLStr = sSQLStr & ", [TaxID] = " & .TaxID
                sSQLStr = sSQLStr & ", [ExciseID] = " & .ExciseID
                sSQLStr = sSQLStr & ", [ExciseUnit] = " & .ExciseUnit
                sSQLStr = sSQLStr & ", [ExciseRate] = " & .ExciseRate
                sSQLStr = sSQLStr & ", [TaxRate] = " & .TaxRate
                sSQLStr = sSQLStr & ", [Tax] = " & .Tax
                sSQLStr = sSQLStr & ", [LineExtension] = " & .LineExtension
                sSQLStr = sSQLStr & ", [LocalLineExtension] = " & .LocalLineExtension
                sSQLStr = sSQLStr & ", [LineTotal] = " & .LineTotal
                sSQLStr = sSQLStr & ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQLStr = sSQLStr & ", [Tint] = " & typConnection.dbcConnector.Str2SQL(.Tint)
                sSQLStr = sSQLStr & ", [InvoiceLineID] = " & .InvoiceLineID
                sSQLStr = sSQLStr & ", [ConsolidPickingSlipID] = " & .ConsolidPickingSlipID
                sSQLStr = sSQLStr & ", [SOHQuantity] = " & .SOHQuantity
                sSQLStr = sSQLStr & ", [DiscPercentage] = " & .DiscPercentage
                sSQLStr = sSQLStr & ", [DiscountAmount] = " & .DiscountAmount
                sSQLStr = sSQLStr & ", [UnitPrice] = " & .UnitPrice
                sSQLStr = sSQLStr & ", [UnitPriceInclTax] = " & .UnitPriceInclTax
                sSQLStr = sSQLStr & ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                sSQLStr = sSQLStr & ", [ManualPrice] = " & .ManualPrice
                sSQLStr = sSQLStr & ", [CataloguePrice] = " & .CataloguePrice
                sSQLStr = sSQLStr & ", [VoucherID] = " & .VoucherID
                sSQLStr = sSQLStr & ", [WarehouseID] = " & .WarehouseID
                sSQLStr = sSQLStr & ", [ConsignmentID] = " & .ConsignmentID
                sSQLStr = sSQLStr & ", [OrigSalesOrderLineID] = " & .OrigSalesOrderLineID
                sSQLStr = sSQLStr & ", [FinancialCredit] = " & .FinancialCredit
                sSQLStr = sSQLStr & ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQLStr = sSQLStr & ", [PromotionPriceID] = " & .PromotionPriceID

                sSQLStr = sSQLStr & ", [UnitPriceDiscPerc] = " & .UnitPriceDiscPerc
                sSQLStr = sSQLStr & ", [SystemPrice] = " & .SystemPrice
                sSQLStr = sSQLStr & ", [OnCostFreight] = " & .OnCostFreight
                sSQLStr = sSQLStr & ", [TotalWeight] = " & .TotalWeight
                sSQLStr = sSQLStr & ", [TotalVolume] = " & .TotalVolume
                sSQLStr = sSQLStr & ", [PromoDiscValue] = " & .PromoDiscValue
                sSQLStr = sSQLStr & ", [KiloPriced] = " & .KiloPriced
                sSQLStr = sSQLStr & ", [TotalWeightEntered] = " & .TotalWeightEntered
                sSQLStr = sSQLStr & ", [PricingEffectiveID] = " & .PricingEffectiveID
                sSQLStr = sSQLStr & ", [SupplierCreditClaimID] = " & .SupplierCreditClaimID

                sSQLStr = sSQLStr & ", [LineForSenderReceiverID] = " & .LineForSenderReceiverID
                sSQLStr = sSQLStr & ", [ManualCost] = " & .ManualCost
                sSQLStr = sSQLStr & ", [ExternalConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ExternalConsignmentReference)
                sSQLStr = sSQLStr & ", [ExternalConsignmentStatus] = " & typConnection.dbcConnector.Str2SQL(.ExternalConsignmentStatus)
                sSQLStr = sSQLStr & ", [NonInventory] = " & .NonInventory
                sSQLStr = sSQLStr & ", [ProductCostProvisionalFlag] = " & .ProductCostProvisionalFlag
                sSQLStr = sSQLStr & ", [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                sSQLStr = sSQLStr & ", [HideOnReceipt] = " & .HideOnReceipt
                sSQLStr = sSQLStr & ", [ExcludeFromSalesStats] = " & .ExcludeFromSalesStats

                sSQLStr = sSQLStr & ", [TotalVolumeEntered] = " & .TotalVolumeEntered
                sSQLStr = sSQLStr & ", [SpecificGravity] = " & .SpecificGravity
                sSQLStr = sSQLStr & ", [VolumeUOMID] = " & .VolumeUOMID
                sSQLStr = sSQLStr & ", [PackageTypeID] = " & .PackageTypeID
                sSQLStr = sSQLStr & ", [DeliveryUnitCost] = " & .DeliveryUnitCost
                sSQLStr = sSQLStr & ", [RebateUnitCost] = " & .RebateUnitCost

                sSQLStr = sSQLStr & " WHERE "
                sSQLStr = sSQLStr & " [ID] "
                sSQLStr = sSQLStr & " = "
                ' The row is chosen only by the object's ID. An object that was never saved (ID 0)
                ' updates no row.
                sSQLStr = sSQLStr & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLStr
    End Function

    ''' <summary>
    ''' Builds the single-row delete by line ID. Only the SalesOrderLine row is removed here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderLine(ByVal lSalesOrderLineID As Long, _
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim sReturnSQL As String = ""
        Try
            sReturnSQL = "DELETE FROM SalesOrderLine WHERE ID = " & lSalesOrderLineID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnSQL
    End Function

    ''' <summary>
    ''' Builds the main line query. The inner select is wrapped in a derived table that is again
    ''' named SalesOrderLine, so sCondition can use the output column names without a table prefix,
    ''' for example "WHERE SalesOrderID = 5 ORDER BY ID". sCondition is appended as given and must
    ''' carry its own WHERE or ORDER BY. An empty sCondition returns every line.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderLine(ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal sCondition As String = "", _
                                        Optional bInclProductImage As Boolean = False) As String
        Dim sSQLStr As String = ""
        Try
            sSQLStr = " SELECT * FROM ("
            sSQLStr = sSQLStr & " SELECT "
            sSQLStr = sSQLStr & "  [SalesOrderLine].[ID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SalesOrderID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LineNumber] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LineTypeID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ProductID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ProductUOMID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[QtyOrdered] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SOHQtyOrdered] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[QtyShipped] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SOHQtyShipped] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[BackOrderQty] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LineCompleted] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[UnitCost] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LocalUnitPrice] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[TaxID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ExciseID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ExciseUnit] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ExciseRate] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[TaxRate] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[Tax] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LineTotal] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LineExtension] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LocalLineExtension] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[Comment] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[Tint] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[InvoiceLineID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ConsolidPickingSlipID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SOHQuantity] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[DiscPercentage] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[DiscountAmount] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[UnitPrice] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[DespatchDate] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ManualPrice] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[CataloguePrice] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[UnitPriceInclTax] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[VoucherID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[WarehouseID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ConsignmentID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[OrigSalesOrderLineID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[FinancialCredit] "
            ' Sundry items keep the description stored on the line. Other products show the
            ' product's long description in the current language, or the base long description
            ' when no translation exists.
            sSQLStr = sSQLStr & ", CASE WHEN Product.SundryItem = 1 THEN "
            sSQLStr = sSQLStr & "       [SalesOrderLine].[ProductDesc] "
            sSQLStr = sSQLStr & "ELSE "
            sSQLStr = sSQLStr & "       ISNULL(Product_ML.LongDescription, Product.LongDescription) "
            sSQLStr = sSQLStr & " END AS ProductDesc "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[PromotionPriceID] "

            sSQLStr = sSQLStr & ", [SalesOrderLine].[UnitPriceDiscPerc] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SystemPrice] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[OnCostFreight] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[TotalWeight] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[TotalVolume] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[PromoDiscValue] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[KiloPriced] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[TotalWeightEntered] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[PricingEffectiveID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SupplierCreditClaimID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[LineForSenderReceiverID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ManualCost] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ExternalConsignmentReference]" & vbCrLf
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ExternalConsignmentStatus]" & vbCrLf
            ' ColorRow, LitreUOMID, LitreConversionQty, RequiresDelivery, RequiresDeliveryDesc and
            ' ListPrice are fixed values in this query. No joined table supplies them.
            sSQLStr = sSQLStr & ", '' as ColorRow "
            sSQLStr = sSQLStr & ", [Product].[KiloPriced] as ProductKiloPriced  "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[NonInventory] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ProductCostProvisionalFlag] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[PurchaseOrderLineID] "
            sSQLStr = sSQLStr & ", isnull(PurchaseOrder.OrderNo, '') as PurchaseOrderNo "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[TotalVolumeEntered] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[SpecificGravity] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[VolumeUOMID] "
            ' Each Orig* alias repeats a stored column. Populate_SalesOrderLine keeps these as the
            ' loaded snapshot, against which later edits are compared.
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ProductID] AS [OrigProductID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[UnitPriceDiscPerc] AS PrevUnitPriceDiscPerc"

            sSQLStr = sSQLStr & ", [Product].[PackSize] "
            sSQLStr = sSQLStr & ", [Product].[NonInventoryItem]  AS NonInventoryItem "
            sSQLStr = sSQLStr & ", [Product].[AlwaysPackaged] "
            sSQLStr = sSQLStr & ", [Product].[ProductGroupID] "
            sSQLStr = sSQLStr & ", [Product].[ProductStyleID] "
            sSQLStr = sSQLStr & ", [Product].[ShortDescription] AS ProductShortDesc "
            If bInclProductImage = True Then
                sSQLStr = sSQLStr & ", [Product].[ProductImage] "
            End If

            ' GetSQL_MLField is given the table and _ML alias names used in the FROM clause below.
            ' Renaming a join means changing these calls as well.
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam", "ProductUOMParam_ML", "ProductUOMCode")
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "TaxCode")
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Excise", "Excise_ML", "ExciseCode")
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseCode")

            sSQLStr = sSQLStr & ", [Product].[TraceabilityID] "
            sSQLStr = sSQLStr & ", ISNULL([Product].[SundryItem], 0) AS SundryItem "
            sSQLStr = sSQLStr & ", [ProductUOM].[ConversionQty] AS UOMConvQty "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[QtyOrdered] AS [OrigQtyOrdered] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[DespatchDate] AS [OrigDespatchDate] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[QtyShipped] AS [OrigQtyShipped] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[UnitPrice] AS [OrigUnitPrice] "
            sSQLStr = sSQLStr & ", [SalesorderLine].[ManualPrice] AS [OrigManualPrice] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[ProductUOMID] AS [OrigProductUOMID] "
            sSQLStr = sSQLStr & ", [SalesOrderLine].[DiscPercentage] AS [OrigDiscPercentage] "
            ' OrigSOHQuantity is 0 on credit notes and the stored SOHQuantity otherwise.
            sSQLStr = sSQLStr & ", CASE WHEN SalesOrder.IsCreditNote = 1 THEN " & vbCrLf
            sSQLStr = sSQLStr & "       0 " & vbCrLf
            sSQLStr = sSQLStr & "  ELSE " & vbCrLf
            sSQLStr = sSQLStr & "       [SalesOrderLine].[SOHQuantity]"
            sSQLStr = sSQLStr & "  END AS [OrigSOHQuantity] "

            sSQLStr = sSQLStr & ", [WMS_ProdWH].[BinLocationID] "
            sSQLStr = sSQLStr & ", ISNULL(WMS_BinLocation.Code, ' ') as DefaultBinCode "

            ' Available stock is SOH less committed, MFG committed and stocktake quantities. For
            ' example, 100 − 20 − 5 − 10 = 65. GetSalesOrderLinesDataset later recomputes and
            ' rescales this column.
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty"
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[StocktakeQty] "
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[MinOrderQty] "
            sSQLStr = sSQLStr & ", [WMS_ProdWH].[OrderMultiple] "
            ' ProdWHBatchBinID is always 0 from this query.
            sSQLStr = sSQLStr & ", CAST(0 AS BigInt) AS ProdWHBatchBinID "


            ' A line with a shipped quantity of zero or more is flagged 1. Only a negative shipped
            ' quantity gives 0.
            sSQLStr = sSQLStr & ", CASE WHEN [SalesOrderLine].[QtyShipped] >= 0 THEN " & vbCrLf
            sSQLStr = sSQLStr & "       1 " & vbCrLf
            sSQLStr = sSQLStr & "  ELSE " & vbCrLf
            sSQLStr = sSQLStr & "       0 " & vbCrLf
            sSQLStr = sSQLStr & "  END AS DebitLine "

            sSQLStr = sSQLStr & ", 0 AS LitreUOMID "
            sSQLStr = sSQLStr & ", 0 AS LitreConversionQty "
            sSQLStr = sSQLStr & ", ProductUOM.UOMID AS ParamUOMID "
            sSQLStr = sSQLStr & ", ProductUOM_SOH.ID AS SOHProductUOMID "
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam_SOH", "ProductUOMParam_SOH_ML", "SOHProductUOMCode")
            sSQLStr = sSQLStr & ", 0 AS RequiresDelivery "
            sSQLStr = sSQLStr & ", '' AS RequiresDeliveryDesc "

            ' The customer's own product code is used when one exists. Otherwise the parent
            ' customer's code is used.
            sSQLStr = sSQLStr & ", CASE WHEN CustProd.ProductCode IS NULL THEN " & vbCrLf
            sSQLStr = sSQLStr & "       ParentCustProd.ProductCode " & vbCrLf
            sSQLStr = sSQLStr & "  ELSE " & vbCrLf
            sSQLStr = sSQLStr & "       CustProd.ProductCode " & vbCrLf
            sSQLStr = sSQLStr & "  END AS [CustProdCode] "

            sSQLStr = sSQLStr & ", CASE WHEN CustProd.ProductDescription IS NULL THEN " & vbCrLf
            sSQLStr = sSQLStr & "       ParentCustProd.ProductDescription " & vbCrLf
            sSQLStr = sSQLStr & "  ELSE " & vbCrLf
            sSQLStr = sSQLStr & "       CustProd.ProductDescription " & vbCrLf
            sSQLStr = sSQLStr & "  END AS [CustProdDesc] "

            sSQLStr = sSQLStr & ", SenderReceiver.Code AS [LineForSenderReceiverCode]"

            ' A non-empty external consignment reference takes priority over the number of the
            ' linked TMS consignment.
            sSQLStr = sSQLStr & ", CASE WHEN [SalesOrderLine].[ExternalConsignmentReference] > ''  THEN " & vbCrLf
            sSQLStr = sSQLStr & "  [SalesOrderLine].[ExternalConsignmentReference]" & vbCrLf
            sSQLStr = sSQLStr & "  ELSE " & vbCrLf
            sSQLStr = sSQLStr & "  [TMS_Consignment].[Consignment_Number] " & vbCrLf
            sSQLStr = sSQLStr & "  END AS [Consignment_Number] "
            sSQLStr = sSQLStr & ", CAST(0 AS Decimal(18,6)) AS ListPrice " & vbCrLf
            sSQLStr &= ", [SalesOrderLine].[HideOnReceipt] " & vbCrLf
            sSQLStr &= ", [SalesOrderLine].[ExcludeFromSalesStats] " & vbCrLf
            sSQLStr &= ", [SalesOrderLine].[PackageTypeID] " & vbCrLf
            sSQLStr &= ", [SalesOrderLine].[DeliveryUnitCost] " & vbCrLf
            sSQLStr &= ", [SalesOrderLine].[RebateUnitCost] " & vbCrLf


            sSQLStr = sSQLStr & " FROM [SalesOrderLine] "
            sSQLStr = sSQLStr & " LEFT JOIN [SalesOrder] ON SalesOrder.ID = SalesOrderLine.SalesOrderID"
            sSQLStr = sSQLStr & " LEFT JOIN Debtor ON Debtor.ID = SalesOrder.CustomerID "
            sSQLStr = sSQLStr & " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = SalesOrderLine.WarehouseID "
            ' The stock row is matched with principal -1 only, so at most the -1 principal's row
            ' per product and warehouse feeds the stock columns.
            sSQLStr = sSQLStr & " AND WMS_ProdWH.ProductID = SalesOrderLine.ProductID AND WMS_ProdWH.PrincipalID = " & -1 & " )"
            sSQLStr = sSQLStr & " LEFT JOIN [WMS_BinLocation] ON (WMS_BinLocation.ID = WMS_ProdWH.BinLocationID) "
            sSQLStr = sSQLStr & " LEFT JOIN [Product] ON [Product].[ID] = [SalesOrderLine].[ProductID] "
            sSQLStr = sSQLStr & " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            sSQLStr = sSQLStr & " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            ' ProductUOM is the line's own alternative UOM and supplies UOMConvQty. ProductUOM_SOH
            ' is the product's alternative UOM whose UOMID equals the product's SOH_UOMID.
            sSQLStr = sSQLStr & " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
            sSQLStr = sSQLStr & " [ProductUOM].[ID] = [SalesOrderLine].[ProductUOMID]"
            sSQLStr = sSQLStr & " LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] "
            sSQLStr = sSQLStr & " LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON "
            sSQLStr = sSQLStr & " ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID]"
            sSQLStr = sSQLStr & " AND [ProductUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQLStr = sSQLStr & " LEFT JOIN [ProdAltUOM] AS [ProductUOM_SOH] ON "
            sSQLStr = sSQLStr & " [ProductUOM_SOH].[ProductID] = [Product].[ID] AND [ProductUOM_SOH].[UOMID] = [Product].[SOH_UOMID] "
            sSQLStr = sSQLStr & " LEFT JOIN [Param] AS [ProductUOMParam_SOH] ON [ProductUOMParam_SOH].[ID] = [ProductUOM_SOH].[UOMID] "
            sSQLStr = sSQLStr & " LEFT JOIN [Param_ML] AS [ProductUOMParam_SOH_ML] ON "
            sSQLStr = sSQLStr & " ([ProductUOMParam_SOH_ML].[ParamID] = [ProductUOMParam_SOH].[ID]"
            sSQLStr = sSQLStr & " AND [ProductUOMParam_SOH_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            sSQLStr = sSQLStr & " LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderLine].[TaxID] "
            sSQLStr = sSQLStr & " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            sSQLStr = sSQLStr & " AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQLStr = sSQLStr & " LEFT JOIN [Param] AS [Excise] ON [Excise].[ID] = [SalesOrderLine].[ExciseID] "
            sSQLStr = sSQLStr & " LEFT JOIN [Param_ML] AS [Excise_ML] ON "
            sSQLStr = sSQLStr & " ([Excise_ML].[ParamID] = [Excise].[ID]"
            sSQLStr = sSQLStr & " AND [Excise_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            sSQLStr = sSQLStr & " LEFT JOIN [WMS_CustomerProduct] AS [CustProd] ON (" & vbCrLf
            sSQLStr = sSQLStr & " [CustProd].[ProductID] = [Product].[ID] "
            sSQLStr = sSQLStr & " AND [CustProd].[Active] = " & YesNoType.Yes
            ' CustProd matches an active entry for the order's customer. It also matches the
            ' parent's entry, but only when the customer is a child account (ParentID > 0) with no
            ' active entry of its own for this product.
            sSQLStr = sSQLStr & " AND ([CustProd].[CustomerID] = SalesOrder.CustomerID OR (Debtor.ParentID > 0 AND [CustProd].[CustomerID] = Debtor.ParentID AND debtor.id not in (select [CustomerID] from wms_customerproduct where productid = product.id  and active = 1)))"
            sSQLStr = sSQLStr & " ) " & vbCrLf

            sSQLStr = sSQLStr & " LEFT JOIN [WMS_CustomerProduct] AS [ParentCustProd] ON (" & vbCrLf
            sSQLStr = sSQLStr & " [ParentCustProd].[ProductID] = [Product].[ID] "
            sSQLStr = sSQLStr & " AND [ParentCustProd].[Active] = " & YesNoType.Yes
            ' ParentCustProd uses the same parent-only rule without the customer's own entry. When
            ' CustProd found nothing, this supplies the fallback code and description.
            sSQLStr = sSQLStr & " AND (Debtor.ParentID > 0 AND [ParentCustProd].[CustomerID] = Debtor.ParentID AND debtor.id not in (select [CustomerID] from wms_customerproduct where productid = product.id and active = 1))"
            sSQLStr = sSQLStr & " ) " & vbCrLf

            sSQLStr &= " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = SalesOrderLine.WarehouseID " & vbCrLf
            sSQLStr &= " LEFT JOIN WMS_Warehouse_ML ON WMS_Warehouse_ML.WMS_WarehouseID = WMS_Warehouse.ID "
            sSQLStr &= " AND WMS_Warehouse_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            sSQLStr = sSQLStr & " LEFT JOIN SenderReceiver ON SenderReceiver.ID = SalesOrderLine.LineForSenderReceiverID"
            sSQLStr = sSQLStr & " LEFT JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [SalesOrderLine].[ConsignmentID] " & vbCrLf
            sSQLStr = sSQLStr & " LEFT JOIN PurchaseOrderLine POL ON POL.ID = [SalesOrderLine].[PurchaseOrderLineID] " & vbCrLf
            sSQLStr = sSQLStr & " LEFT JOIN PurchaseOrder ON PurchaseOrder.ID = POL.PurchaseOrderID " & vbCrLf
            ' The derived table's alias is what lets sCondition and callers filter on names such
            ' as SalesOrderID, ID or OrigProductID.
            sSQLStr = sSQLStr & " ) AS [SalesOrderLine] "
            sSQLStr = sSQLStr & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLStr
    End Function


    ''' <summary>
    ''' Builds one SQL batch that removes an order's commitments. It subtracts the summed
    ''' SOHQuantity of its stored lines from product-warehouse stock and from the plain batch row.
    ''' If requested, it then deletes the lines. Last, it appends the batch-detail commitment
    ''' rollback and the reservation rollback. The caller runs the whole text as one
    ''' ExecTransaction.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitments(ByVal lSalesOrderID As Long, ByVal lDispatchBinID As Long, ByVal lOrigStatusID As Long, _
                                                      ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotDelete As Boolean = False, Optional bDeleteLines As Boolean = False) As String
        Dim sSQLStr As String = ""
        Try
            ' The picked flag compares the original status with the Picked status ID. It is handed
            ' only to the reservation rollback below.
            Dim bWasPicked As Boolean = lOrigStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Picked, typConnection)

            sSQLStr = sSQLStr & "  UPDATE "
            sSQLStr = sSQLStr & " [WMS_ProdWH] " & vbCrLf
            sSQLStr = sSQLStr & " SET " & vbCrLf
            ' An order that was a forecast had its lines committed in FcstCommittedQty. Every
            ' other status uses CommittedQty.
            If lOrigStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection) Then
                sSQLStr = sSQLStr & " [FcstCommittedQty] = [FcstCommittedQty] - [SalesOrderLine].[SOHQuantity] " & vbCrLf
            Else
                sSQLStr = sSQLStr & " [CommittedQty] = [CommittedQty] - [SalesOrderLine].[SOHQuantity] " & vbCrLf
            End If
            sSQLStr = sSQLStr & " FROM " & vbCrLf
            sSQLStr = sSQLStr & "  ( " & vbCrLf
            sSQLStr = sSQLStr & "       [WMS_ProdWH] " & vbCrLf
            sSQLStr = sSQLStr & "   	INNER JOIN " & vbCrLf
            ' Lines are summed per product and warehouse before the update. For example, two lines
            ' of product 5 in warehouse 1 with SOHQuantity 10 and 4 take 14 off that stock row in
            ' a single step.
            sSQLStr = sSQLStr & "        ( SELECT " & vbCrLf
            sSQLStr = sSQLStr & "            Sum([SalesOrderLine].[SOHQuantity]) AS SOHQuantity, " & vbCrLf
            sSQLStr = sSQLStr & " 		     [SalesOrderLine].[ProductID], " & vbCrLf
            sSQLStr = sSQLStr & "            [SalesOrderLine].[WarehouseID], " & vbCrLf
            'commitments for credit lines do not include principal 
            sSQLStr = sSQLStr & "            " & -1 & " AS [PrincipalID] " & vbCrLf
            sSQLStr = sSQLStr & "          FROM " & vbCrLf
            sSQLStr = sSQLStr & "             [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & " 		   WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID & vbCrLf
            sSQLStr = sSQLStr & " 		   GROUP BY [ProductID], [WarehouseID] " & vbCrLf
            sSQLStr = sSQLStr & " 	     ) AS [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & "  	    ON " & vbCrLf
            sSQLStr = sSQLStr & "  	    ( " & vbCrLf
            sSQLStr = sSQLStr & "  		   [WMS_ProdWH].[PrincipalID] = [SalesOrderLine].[PrincipalID] AND " & vbCrLf
            sSQLStr = sSQLStr & "  		   [SalesOrderLine].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND " & vbCrLf
            sSQLStr = sSQLStr & "  		   [SalesOrderLine].[ProductID] = [WMS_ProdWH].[ProductID] " & vbCrLf
            sSQLStr = sSQLStr & "       ) " & vbCrLf
            sSQLStr = sSQLStr & "  ) " & vbCrLf

            ' On WMS_ProdWHBatch only the row with an empty Serial_Batch and null use-by and
            ' manufacturing dates is reduced. Batch-specific rows are handled by
            ' clsSalesOrderBatchDetail.
            sSQLStr = sSQLStr & "  UPDATE "
            sSQLStr = sSQLStr & " [WMS_ProdWHBatch] " & vbCrLf
            sSQLStr = sSQLStr & " SET " & vbCrLf
            sSQLStr = sSQLStr & " [CommittedQty] = [CommittedQty] - [SalesOrderLine].[SOHQuantity] " & vbCrLf
            sSQLStr = sSQLStr & " FROM " & vbCrLf
            sSQLStr = sSQLStr & "  ( " & vbCrLf
            sSQLStr = sSQLStr & "       [WMS_ProdWHBatch] " & vbCrLf
            sSQLStr = sSQLStr & "   	INNER JOIN " & vbCrLf
            sSQLStr = sSQLStr & "        ( SELECT " & vbCrLf
            sSQLStr = sSQLStr & "            Sum([SalesOrderLine].[SOHQuantity]) as SOHQuantity, " & vbCrLf
            sSQLStr = sSQLStr & "             " & -1 & " AS PrincipalID, "
            sSQLStr = sSQLStr & "             SalesOrderLine.WarehouseID, "
            sSQLStr = sSQLStr & "             SalesOrderLine.ProductID "
            sSQLStr = sSQLStr & "          FROM " & vbCrLf
            sSQLStr = sSQLStr & "             [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & " 		   WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID & vbCrLf
            sSQLStr = sSQLStr & "          GROUP BY [ProductID], WarehouseID " & vbCrLf
            sSQLStr = sSQLStr & " 	     ) AS [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & "  	    ON " & vbCrLf
            sSQLStr = sSQLStr & "  	    ( " & vbCrLf
            sSQLStr = sSQLStr & "  		   [WMS_ProdWHBatch].[PrincipalID] = [SalesOrderLine].[PrincipalID] "
            sSQLStr = sSQLStr & "  		   AND [WMS_ProdWHBatch].[ProductID] = [SalesOrderLine].[ProductID] "
            sSQLStr = sSQLStr & "  		   AND [WMS_ProdWHBatch].[WarehouseID] = [SalesOrderLine].[WarehouseID] "
            sSQLStr = sSQLStr & "  		   AND [WMS_ProdWHBatch].[Serial_Batch] = '' "
            sSQLStr = sSQLStr & "          AND [WMS_ProdWHBatch].[UseByDate] IS NULL "
            sSQLStr = sSQLStr & "          AND [WMS_ProdWHBatch].[MfgDate] IS NULL "
            sSQLStr = sSQLStr & "       ) " & vbCrLf
            sSQLStr = sSQLStr & "  ) " & vbCrLf

            ' The DELETE comes after both updates, which read the order's lines, so the
            ' subtraction still sees them.
            If bDeleteLines Then
                '' if bDeleteLines=false the lines are deleted later in the SaveSOLines
                sSQLStr = sSQLStr & " DELETE FROM SalesOrderLine WHERE SalesOrderID = " & lSalesOrderID & vbCrLf
            End If

            ' The batch-detail rollback statements are appended after the line statements and
            ' travel in the same batch.
            sSQLStr = sSQLStr & clsSalesOrderBatchDetail.GetSQL_RollbackCommitments(lSalesOrderID, typConnection) & vbCrLf

            sSQLStr = sSQLStr & clsSalesOrderBatchDetail.GetSQL_RollbackReservations(lSalesOrderID, bWasPicked, lDispatchBinID, bDoNotDelete, typConnection, lOrigStatusID) & vbCrLf

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQLStr


    End Function

    ''' <summary>
    ''' Inserts one row per distinct product of the order into WMS_RecentOrderedProd, all under the
    ''' given warehouse. Unlike AddRecentProduct, no check is made here for products already in the
    ''' table.
    ''' </summary>
    Friend Shared Function AddOrderToRecentProduct(ByVal lSalesOrderID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = " INSERT INTO WMS_RecentOrderedProd(ProductID, WarehouseID) "
            sSQL &= " SELECT DISTINCT ProductID, " & lWarehouseID & " FROM SalesOrderLine WHERE SalesOrderID = " & lSalesOrderID
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the Sales Order Lines
    ''' </summary>
    ''' <param name="lSalesOrderID">Sales Order ID</param>
    ''' <param name="typConnection">DB Connector Class</param>
    ''' <returns>Populated cls_SalesOrderLine() array of Sales Order Lines</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSalesOrderLines(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional bGetBatchDetail As Boolean = False) As cls_SalesOrderLine()
        ' The array starts with zero elements, so an empty order or an error returns an empty
        ' array rather than Nothing.
        Dim typSalesOrderLines() As cls_SalesOrderLine = Nothing
        ReDim typSalesOrderLines(-1)
        Try
            ' The lines come from GetSalesOrderLinesDataset. Its stock columns have this order's
            ' own commitment taken out and are rescaled to each line's UOM, although the line
            ' object does not read those columns.
            Dim dtsSalesOrderLine As DataSet = GetSalesOrderLinesDataset(lSalesOrderID, typConnection)
            Dim IsEmpty As TrueFalseErrorType

            ' Execute SQL Statement
            IsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsSalesOrderLine)
            Select Case IsEmpty
                Case TrueFalseErrorType.False
                    ReDim typSalesOrderLines(dtsSalesOrderLine.Tables(0).Rows.Count - 1)
                    For i As Integer = 0 To dtsSalesOrderLine.Tables(0).Rows.Count - 1
                        typSalesOrderLines(i) = Populate_SalesOrderLine(dtsSalesOrderLine, i, typConnection)
                        ' With bGetBatchDetail each line runs its own batch-detail query, so the
                        ' cost grows with the line count.
                        If bGetBatchDetail Then
                            With typSalesOrderLines(i)
                                .BatchDetailLines = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(.ID, typConnection)
                            End With
                        End If

                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLines
    End Function
    ''' <summary>
    ''' Loads specific lines by ID, in ID order, with product images included. The IDs are joined
    ''' into an IN list that is used as the condition of the main query.
    ''' </summary>
    Public Shared Function GetSalesOrderLines(ByVal lstOrderLineIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine()
        Dim typSalesOrderLines() As cls_SalesOrderLine = Nothing
        ReDim typSalesOrderLines(-1)
        Try
            Dim sWhereClause As String = "WHERE ID IN("
            For i = 0 To lstOrderLineIDs.Count - 1
                If i > 0 Then sWhereClause &= ", "
                sWhereClause &= lstOrderLineIDs(i)
            Next
            sWhereClause &= ") ORDER BY ID"
            Dim sSQLStr As String = GetSQL_SalesOrderLine(typConnection, sWhereClause, True)
            Dim dtsLine As DataSet = typConnection.dbcConnector.GetDataSet(sSQLStr)
            Dim IsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsLine)
            ' On a query error the empty array is returned after the error is reported. An empty
            ' result falls through and also yields an empty array.
            If IsEmpty = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException,
                    MsgBoxStyle.Critical)
                Return typSalesOrderLines
            End If
            ' Same default handling as GetSalesOrderLinesDataset, but here the stock columns are
            ' not rescaled.
            gcmlFunction.SetDefault(dtsLine, "")
            gcmlFunction.MakeDefault(dtsLine, "")
            ReDim typSalesOrderLines(dtsLine.Tables(0).Rows.Count - 1)
            For i = 0 To dtsLine.Tables(0).Rows.Count - 1
                typSalesOrderLines(i) = Populate_SalesOrderLine(dtsLine, i, typConnection, False)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLines
    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the SalesOrderLine Type variable which includes product code and description
    ''' </summary>
    ''' <param name="lSalesOrderLineID">Salesorderline ID</param>
    ''' <returns>cls_SalesOrderLine non-array class</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSalesOrderLine(ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine
        ' Builds an ID condition and hands it to the string overload below.
        Dim typSalesOrderLine As New cls_SalesOrderLine
        Try
            typSalesOrderLine = GetSalesOrderLine(" WHERE [ID] = " & lSalesOrderLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLine
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Returns the cls_SalesOrderLine Type variable matching the search clause
    ''' </summary>
    ''' <param name="sSearchClause">Search Clause for the Sales Order Line</param>
    ''' <param name="typConnection">DB Connector Class</param>
    ''' <returns>Populated cls_SalesOrderLine</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSalesOrderLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine

        ' Runs the main query with any condition and populates from the first row only. A
        ' condition matching several lines still returns just the first, and no match returns the
        ' new empty object.
        Dim typSalesOrderLine As New cls_SalesOrderLine

        Try
            Dim sSQLStr As String = GetSQL_SalesOrderLine(typConnection, sSearchClause)

            typSalesOrderLine = Populate_SalesOrderLine(typConnection.dbcConnector.GetDataSet(sSQLStr), 0, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLine
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the Sales Order Lines Dataset
    ''' </summary>
    ''' <param name="lSalesOrderID">Sales Order ID</param>
    ''' <param name="typConnection">DB Connector Class</param>
    ''' <returns>Dataset of the Sales Order Lines</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSalesOrderLinesDataset(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bIsForecast As Boolean = False,
                                                     Optional ByVal bInclProdImage As Boolean = False, Optional ByVal bIsDespatched As Boolean = False) As DataSet
        ' Returns an order's lines as a dataset, with the stock columns adjusted for display. For
        ' each product and warehouse, this order's own commitment is taken out of the committed
        ' figure (unless bIsForecast or bIsDespatched is set), available stock is recomputed, and
        ' the figures are divided by each line's UOM conversion.
        Try
            Dim dtsSalesOrderLine As DataSet
            Dim sSQLStr As String


            ' Product images are always requested here, whatever bInclProdImage says.
            sSQLStr = GetSQL_SalesOrderLine(typConnection, "WHERE SalesOrderID = " & lSalesOrderID & " ORDER BY ID", True)

            ' Execute SQL Statement
            dtsSalesOrderLine = typConnection.dbcConnector.GetDataSet(sSQLStr)
            Dim IsEmpty As TrueFalseErrorType

            ' Check for Error
            IsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsSalesOrderLine)
            Select Case IsEmpty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' Case Else covers both an empty result and a filled one. The defaults are applied
                ' even when there are no rows.
                Case Else
                    gcmlFunction.SetDefault(dtsSalesOrderLine, "")
                    gcmlFunction.MakeDefault(dtsSalesOrderLine, "")

                    Dim myDV As DataView
                    Dim myRowDV As DataView
                    myDV = New DataView(dtsSalesOrderLine.Tables(0))
                    ' Sorting by product and warehouse makes each group contiguous. The outer loop
                    ' can then act on the first row of each group and skip the rest.
                    myDV.Sort = "ProductID, WarehouseID"

                    myRowDV = New DataView(dtsSalesOrderLine.Tables(0))
                    myRowDV.Sort = "ProductUOMID"
                    Dim i As Integer, j As Integer
                    Dim lProdID As Long, lWarehouseID As Long
                    Dim AvailQty, StockCommittedQty, StockSOHQty, SOHQty, StockOnOrderQty, StocktakeQty As Decimal
                    Dim lastProdUOMID As Long
                    Dim OnOrderQAqtyPer1, AvailableQAqtyPer1, SOHQAqtyPer1, StockCommittedQAqtyPer1 As Decimal, stocktakeqtyper1 As Decimal
                    Dim UOMConvQty As Decimal
                    For i = 0 To myDV.Count - 1
                        ' lProdID and lWarehouseID start at 0, so the first row always opens a new
                        ' group.
                        If myDV(i).Item("ProductID") <> lProdID Or myDV(i).Item("WarehouseID") <> lWarehouseID Then
                            lProdID = myDV(i).Item("ProductID")
                            lWarehouseID = myDV(i).Item("WarehouseID")
                            AvailQty = myDV(i).Item("AvailQty")
                            StockCommittedQty = myDV(i).Item("StockCommittedQty")
                            StockSOHQty = myDV(i).Item("StockSOHQty")
                            StockOnOrderQty = myDV(i).Item("StockOnOrderQty")
                            stocktakeqtyper1 = myDV(i).Item("StocktakeQty")
                            StocktakeQty = stocktakeqtyper1
                            ' The row view is narrowed to the current product and warehouse group.
                            ' Its sort by ProductUOMID keeps lines with the same UOM together.
                            myRowDV.RowFilter = "ProductID = " & lProdID & " AND WarehouseID = " & lWarehouseID

                            'forecast commitment is not physical commitment so should not be included in calculation
                            ' Subtract Commmitted Qty of Current Order (since the sales order lines are added also)
                            If bIsForecast = False And bIsDespatched = False Then
                                For j = 0 To myRowDV.Count - 1
                                    ' Subtracting each line's SOHQuantity removes this order's own
                                    ' commitment, so the order's lines do not count against
                                    ' themselves.
                                    StockCommittedQty = StockCommittedQty - myRowDV(j).Item("SOHQuantity")
                                Next
                            End If

                            ' For example, SOH 120 and committed 50, of which this order holds 24,
                            ' give committed 26 and available 94. The stocktake quantity is not
                            ' deducted in this recomputation.
                            AvailQty = StockSOHQty - StockCommittedQty 'includes MFG Committed
                            lastProdUOMID = 0
                            For j = 0 To myRowDV.Count - 1

                                ' The per-unit values are recomputed only when the UOM changes
                                ' within the group. A zero conversion quantity skips the division
                                ' and no divide-by-zero occurs.
                                If lastProdUOMID <> myRowDV(j).Item("ProductUOMID") Then
                                    lastProdUOMID = myRowDV(j).Item("ProductUOMID")
                                    UOMConvQty = myRowDV(j).Item("UOMConvQty")
                                    If Not UOMConvQty = 0 Then
                                        OnOrderQAqtyPer1 = AvailQty / UOMConvQty
                                        AvailableQAqtyPer1 = StockCommittedQty / UOMConvQty
                                        SOHQAqtyPer1 = StockSOHQty / UOMConvQty
                                        StockCommittedQAqtyPer1 = StockOnOrderQty / UOMConvQty
                                        stocktakeqtyper1 = StocktakeQty / UOMConvQty

                                    End If
                                End If

                                ' Every row of the group gets the figures in its own UOM.
                                ' Continuing the example, a box of 12 shows available 94 / 12 ≈
                                ' 7.83, committed 26 / 12 ≈ 2.17 and SOH 10.
                                myRowDV(j).Item("AvailQty") = OnOrderQAqtyPer1
                                myRowDV(j).Item("StockCommittedQty") = AvailableQAqtyPer1
                                myRowDV(j).Item("StockSOHQty") = SOHQAqtyPer1
                                myRowDV(j).Item("StockOnOrderQty") = StockCommittedQAqtyPer1
                                myRowDV(j).Item("StocktakeQty") = stocktakeqtyper1

                            Next

                        End If
                    Next

                    ' AcceptChanges marks the rescaled values as unchanged, so they are not
                    ' treated as pending edits of the loaded rows.
                    dtsSalesOrderLine.AcceptChanges()
            End Select

            ' The ID column becomes auto-increment, seeded from the current clock ticks. Rows
            ' added to the table later get generated IDs that start from that seed.
            dtsSalesOrderLine.Tables(0).Columns("ID").DefaultValue = Nothing
            dtsSalesOrderLine.Tables(0).Columns("ID").AutoIncrement = True
            dtsSalesOrderLine.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
            Return dtsSalesOrderLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' The catch path returns Nothing, for example when the query failed and the dataset
            ' has no table to configure.
            Return Nothing
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates the reservations of the sales order lines
    ''' </summary>
    ''' <param name="typConnection">DB Connector Class</param>
    ''' <returns>True if success</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateReservations(ByVal lPrincipalID As Long, ByVal lWarehouseID As Long, ByVal typSalesOrderLines() As cls_SalesOrderLine,
                                              ByVal bWasPicked As Boolean, ByVal lDispatchBinID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Gathers the reservation SQL of every line into one batch and runs it in a single
        ' ExecTransaction. When no line produces any SQL, True is returned without a database
        ' call.
        Try
            Dim i As Integer
            Dim sSQLStr As String = ""

            For i = 0 To typSalesOrderLines.Length - 1
                sSQLStr = sSQLStr & clsSalesOrderBatchDetail.GetSQL_UpdateReservations(typSalesOrderLines(i), lWarehouseID, lPrincipalID, bWasPicked, lDispatchBinID, typConnection)
            Next


            If sSQLStr.Length > 0 Then
                Return typConnection.dbcConnector.ExecTransaction(sSQLStr)
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create the stock transactions for despatched sales orders
    ''' </summary>
    ''' <param name="bWasPicked"></param>
    ''' <param name="typConnection">DB Connector Class</param>
    ''' <returns>Array of stock transactions</returns>
    ''' <remarks>
    ''' Override the despatch date issue for sales order back dating (Mantis 3517)
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PopulateStockTransactions(ByVal typSalesOrder As cls_SalesOrder, ByVal bWasPicked As Boolean, ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction()
        ' Builds one stock despatch transaction per batch detail of every line that moves stock.
        ' Lines are skipped when deleted, marked as financial credits, or flagged non-inventory on
        ' either the product or the line. The quantities are negative. For example, 2 boxes of 12
        ' shipped give TransactionQty −2 in the line UOM and Qty −24 in SOH units.
        Dim i As Integer, j As Integer
        Dim lPrincipalID As Long = -1
        Dim typStockTran As cls_WMS_StockTransaction = Nothing
        Dim typStocktransactions() As cls_WMS_StockTransaction = Nothing
        Try
            ReDim typStocktransactions(-1)


            For i = 0 To typSalesOrder.SalesOrderLines.Length - 1
                With typSalesOrder.SalesOrderLines(i)
                    If Not ._IsDeleted And Not .FinancialCredit = YesNoType.Yes And ._NonInventory = YesNoType.No And .NonInventory = YesNoType.No Then
                        For j = 0 To .BatchDetailLines.Count - 1
                            typStockTran = New cls_WMS_StockTransaction
                            With typStockTran
                                .PrincipalID = -1
                                .ProductID = typSalesOrder.SalesOrderLines(i).ProductID
                                .GradeID = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).GradeID
                                ' A picked order is despatched from the order's warehouse and
                                ' dispatch bin. Otherwise the line's warehouse and the batch's own
                                ' bin are used.
                                If bWasPicked Then
                                    .WarehouseID = typSalesOrder.WarehouseID
                                    .BinLocationID = typSalesOrder.DispatchBinID
                                Else
                                    .WarehouseID = typSalesOrder.SalesOrderLines(i).WarehouseID
                                    .BinLocationID = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j)._BinLocationID
                                End If

                                ' A zero bin falls back to the default bin of the product's
                                ' warehouse record. That record is looked up with the order's
                                ' warehouse, not the line's.
                                If .BinLocationID = 0 Then
                                    Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typSalesOrder.WarehouseID, lPrincipalID, typSalesOrder.SalesOrderLines(i).ProductID, typConnection)
                                    .BinLocationID = typProdWH.BinLocationID
                                End If
                                .ReferenceID = typSalesOrder.ID
                                .ReferenceDetailLineID = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).ID
                                .UOMID = typSalesOrder.SalesOrderLines(i).ProductUOMID
                                .UseByDate = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).UseByDate
                                .MfgDate = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).MfgDate
                                .Qty = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).SOHQtyShipped * -1
                                .TransactionQty = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).QtyShipped * -1
                                .Serial_Batch = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).SerialBatch
                                .TransactionDate = Now
                                ' TransactionDate is the current time, while DocumentDate carries
                                ' the order's despatch date. A back-dated despatch therefore keeps
                                ' its document date.
                                .DocumentDate = typSalesOrder.DespatchDate
                                .TransactionType = DBStructure.StockTransType.STOCKDESPATCH
                                .UserID = typConnection.chlHandler.UserID
                                .PackageID = typSalesOrder.SalesOrderLines(i).BatchDetailLines(j).PackageID
                            End With
                            ' The array grows by one element for each transaction. An exception
                            ' returns the transactions built up to that point.
                            ReDim Preserve typStocktransactions(typStocktransactions.Length)
                            typStocktransactions(typStocktransactions.Length - 1) = typStockTran
                        Next
                    End If
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktransactions
    End Function

    ''' <summary>
    ''' Recomputes line unit costs from the cost of the stock actually issued, when the configured
    ''' cost method is FIFO. Each batch is costed as the quantity-weighted average of its receipt
    ''' costs, and each line as the weighted average of its batches. Both are rounded to the
    ''' configured precision and written to the database and to the line objects. A non-zero
    ''' SOLineID limits the work to that one line.
    ''' </summary>
    Public Shared Function CalcLineUnitCost(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars,
                                            Optional ByVal SOLineID As Long = 0, Optional ByVal bIsReversal As Boolean = False) As Boolean
        Dim bSucces As Boolean = True
        Try

            ' get the cost method and the precision of the product costing result
            Dim lDefaultID As Long = 0
            lDefaultID = clsClientPreferences.GetClientPrefDefaultID("SALES_ORDER_COST_METHOD", typConnection)
            Dim typCostMethodParam As cls_Param = clsParamVar.GetClass(typConnection, "SALES_ORDER_COST_METHOD", lDefaultID, False)
            ' For any cost method other than FIFO, nothing is changed and True is returned.
            If Not typCostMethodParam.Code = "FIFO" Then Return True

            If IsNothing(_typProdPricingDefault) Then
                _typProdPricingDefault = New clsDefaultValueVar(typConnection, "PRODUCT_COST")
            End If
            Dim iPrecision As Integer = CInt(Val(_typProdPricingDefault.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            ' A precision of 0 or above 6 is treated as 6.
            If iPrecision = 0 Or iPrecision > 6 Then iPrecision = 6

            Dim dcProductCost As Decimal = 0
            Dim dctmpCost As Decimal
            Dim dcLineTotalCost As Decimal = 0, dcTotalQty As Decimal = 0
            Dim sSQL As String = ""
            Dim dtsCost As DataSet

            Dim typProdCost As Pricing.cls_ProductCost
            Dim SOdespatchdate As Date
            Dim dcLatestCost As Decimal
            Dim iCostProvisional As Integer
            For Each SOLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                iCostProvisional = 0
                With SOLine
                    If SOLineID > 0 And Not .ID = SOLineID Then Continue For

                    ' A line with a manual cost keeps it and only gets its provisional flag
                    ' cleared. The costing below runs for every other line.
                    If .ManualCost = YesNoType.Yes Then
                        sSQL = "UPDATE SalesOrderLine SET ProductCostProvisionalFlag = 0 "
                        sSQL = sSQL & " WHERE ID = " & SOLine.ID
                        bSucces = typConnection.dbcConnector.ExecSQL(sSQL)
                        Continue For
                    End If

                    ' The same skip rules as PopulateStockTransactions apply, so only lines that
                    ' move stock are costed.
                    If ._IsDeleted Or .FinancialCredit = YesNoType.Yes Or ._NonInventory <> YesNoType.No Or .NonInventory <> YesNoType.No Then Continue For

                    ''set the costdate for getting the product cost
                    dcLineTotalCost = 0
                    dcTotalQty = 0

                    ' The cost date is the first of these later than 1900-01-01: the order's
                    ' despatch date, the line's despatch date, the delivery date. Failing all
                    ' three, the order date is used.
                    If typSalesOrder.DespatchDate > #1/1/1900# Then
                        SOdespatchdate = typSalesOrder.DespatchDate
                    ElseIf SOLine.DespatchDate > #1/1/1900# Then
                        SOdespatchdate = SOLine.DespatchDate
                    ElseIf typSalesOrder.DeliveryDate > #1/1/1900# Then
                        SOdespatchdate = typSalesOrder.DeliveryDate
                    Else
                        SOdespatchdate = typSalesOrder.OrderDate
                    End If

                    ' get the default unitcost value
                    typProdCost = Pricing.clsProductCost.GetProductCost(SOdespatchdate, .ProductID, typConnection.chlHandler, typConnection.prmParameters)
                    ' The product cost for that date is the default. It is used for receipts not
                    ' tied to a purchase line and whenever no quantity can be weighted.
                    dcProductCost = typProdCost.CostPrice
                    dcLatestCost = dcProductCost

                    ''get the unitcost from the purchase line that the batch was received against
                    If SOLine.BatchDetailLines.Count = 0 Then
                        ' Batch details are loaded from the database when the line object has
                        ' none.
                        .BatchDetailLines = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(SOLine.ID, typConnection)
                    End If
                    ' A line with no batches takes the landed unit cost of the most relevant
                    ' received purchase line and is marked provisional. The default cost is used
                    ' when no received purchase line exists.
                    If SOLine.BatchDetailLines.Count = 0 Then
                        sSQL = " Select Top 1 LocalLandedUnitCost "
                        sSQL = sSQL & " From PurchaseOrderLine POL "
                        sSQL = sSQL & " Left Join PurchaseOrder PO on PO.ID = POL.PurchaseOrderID "
                        sSQL = sSQL & " Where POL.ProductID = " & SOLine.ProductID & " and POL.QtyReceived > 0 "
                        ' Purchase orders with CostsNotUpdated false come first, then the latest
                        ' receipt date, so finalised costs are preferred over newer provisional
                        ' ones.
                        sSQL = sSQL & " Order by PO.CostsNotUpdated asc, PO.ReceiptDate desc "
                        dtsCost = typConnection.dbcConnector.GetDataSet(sSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsCost) = TrueFalseErrorType.False Then
                            dcLatestCost = Val(dtsCost.Tables(0).Rows(0)("LocalLandedUnitCost").ToString)
                        End If
                        sSQL = "UPDATE SalesOrderLine SET UnitCost = " & dcLatestCost
                        sSQL = sSQL & " , ProductCostProvisionalFlag = 1 " ' set it to provisional
                        sSQL = sSQL & " WHERE ID = " & SOLine.ID
                        bSucces = typConnection.dbcConnector.ExecSQL(sSQL)

                        ' The object is updated together with the database, so callers see the new
                        ' cost without reloading.
                        SOLine.UnitCost = dcLatestCost
                        SOLine.ProductCostProvisionalFlag = YesNoType.Yes
                        Continue For
                    End If

                    For Each Batch As cls_SalesOrderBatchDetail In SOLine.BatchDetailLines
                        ' Reads the receipt rows behind this batch's stock transaction of type 2.
                        ' Each row carries its negated quantity, the landed cost of its purchase
                        ' line, and that purchase order's CostsNotUpdated flag.
                        sSQL = "Select (BRT.SOHQty * -1) as SOHQty, bbr.ReferenceTypeID  "
                        ' extends the old receipt logic without breaking existing stock code => receipts not via SO or PO
                        sSQL = sSQL & ", BBRTranstype.Numfield1 as RctTyp "
                        sSQL = sSQL & ", BBRTransType.Description as RctTypDescription "
                        sSQL = sSQL & ", STRN.TransactionType as StkTrnType "
                        sSQL = sSQL & ", isnull(poln.ID,0) as PurchaseOrderLineID "
                        sSQL = sSQL & ", isnull(poln.locallandedunitcost,0) as LocalLandedUnitCost "
                        sSQL = sSQL & ", isnull(POH.CostsNotUpdated,0) as CostsNotUpdated "

                        sSQL = sSQL & " from WMS_ProdWHBatchBinReceiptTransaction  BRT "
                        sSQL = sSQL & " join WMS_StockTransaction  STRN on STRN.ID = BRT.StockTransactionID  and STRN.TransactionType = 2 "
                        sSQL = sSQL & " join WMS_ProdWHBatchBinReceipt  BBR on BBR.ID = BRT.ProdWHBatchBinReceiptID "
                        sSQL = sSQL & " LEFT JOIN Param AS BBRTransType ON BBRTransType.ID = BBR.ReferenceTypeID "
                        ' The purchase order header is joined only when the receipt's reference
                        ' type has NumField1 = 1. Other receipts therefore report CostsNotUpdated
                        ' as 0.
                        sSQL = sSQL & " LEFT JOIN PurchaseOrder POH ON POH.ID = BBR.ReferenceID and BBRTransType.NumField1 = 1 "
                        sSQL = sSQL & "  LEFT JOIN PurchaseOrderLine POLN ON POLN.ID = BBR.ReferenceDetailLineID "
                        sSQL = sSQL & " where STRN.ReferenceDetailLineID = " & Batch.ID

                        dtsCost = typConnection.dbcConnector.GetDataSet(sSQL)
                        Dim dcBatchQtyInStock As Decimal = 0, dcBatchTotalCost As Decimal = 0
                        Dim QtyOrdered As Decimal = 0


                        dcBatchQtyInStock = 0
                        dcBatchTotalCost = 0

                        dcLatestCost = dcProductCost
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsCost) = TrueFalseErrorType.False Then
                            For Each rowCost As DataRow In dtsCost.Tables(0).Rows
                                QtyOrdered = rowCost("SOHQty")
                                dctmpCost = rowCost("LocalLandedUnitCost")
                                dcLatestCost = dctmpCost
                                ' unit price of PO is zero assume it is a stockadjustment or issue so use the default cost
                                If Val(rowCost("PurchaseOrderLineID")) = 0 Then
                                    dcLatestCost = dcProductCost
                                End If
                                ' For example, 10 units at 2.00 from a purchase line plus 5 units
                                ' without one, at a default cost of 3.00, total 35.00 over 15
                                ' units. The batch cost is 2.333333 at precision 6.
                                dcBatchTotalCost = dcBatchTotalCost + (QtyOrdered * dcLatestCost)
                                dcBatchQtyInStock = dcBatchQtyInStock + QtyOrdered
                                ' One receipt with CostsNotUpdated set is enough to mark the whole
                                ' line provisional. Once set, the flag stays set for the remaining
                                ' batches of that line.
                                If Val(rowCost("CostsNotUpdated")) > 0 Then
                                    iCostProvisional = 1
                                End If
                            Next
                        End If

                        ' A batch with no weighted quantity keeps the default cost and adds
                        ' nothing to the line totals.
                        If Not dcBatchQtyInStock = 0 Then
                            dctmpCost = Math.Round(dcBatchTotalCost / dcBatchQtyInStock, iPrecision)
                            dcLatestCost = dctmpCost
                        End If

                        sSQL = "UPDATE SalesOrderBatchDetail SET SOHUnitCost = " & dcLatestCost & " WHERE ID = " & Batch.ID
                        bSucces = typConnection.dbcConnector.ExecSQL(sSQL)
                        ' The line total is built from the rounded batch costs, weighted by each
                        ' batch's quantity.
                        dcLineTotalCost = dcLineTotalCost + (dcLatestCost * dcBatchQtyInStock)
                        dcTotalQty = dcTotalQty + dcBatchQtyInStock

                    Next
                    dctmpCost = dcProductCost  ''set the cost to the default unit cost value when correcting
                    ' For example, batches of 15 units at 2.333333 and 5 units at 3.00 give
                    ' 49.999995 over 20 units, which is 2.5 after rounding.
                    If Not dcTotalQty = 0 Then
                        dctmpCost = Math.Round(dcLineTotalCost / dcTotalQty, iPrecision)
                    End If
                    sSQL = "UPDATE SalesOrderLine SET UnitCost = " & dctmpCost
                    sSQL = sSQL & " , ProductCostProvisionalFlag = " & iCostProvisional
                    sSQL = sSQL & " WHERE ID = " & SOLine.ID
                    bSucces = typConnection.dbcConnector.ExecSQL(sSQL)

                    SOLine.UnitCost = dctmpCost
                    SOLine.ProductCostProvisionalFlag = iCostProvisional
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The result is whatever the most recent ExecSQL call reported, or True when no update
        ' ran.
        Return bSucces
    End Function
    ''' <summary>
    ''' Returns the receipt breakdown behind the batch details of one line, or of the whole order
    ''' when SOLineID is 0. Each row gives the receipt quantity, the purchase line's landed cost and
    ''' the purchase order number. No cost is computed here.
    ''' </summary>
    Public Shared Function LineUnitCost_Dataset(ByVal SalesOrderID As Long, ByVal SOLineID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsCost As New DataSet
        Try
            Dim lDefaultID As Long = 0
            lDefaultID = clsClientPreferences.GetClientPrefDefaultID("SALES_ORDER_COST_METHOD", typConnection)
            Dim stCostMethod As String = clsParamVar.GetClass(typConnection, "SALES_ORDER_COST_METHOD", lDefaultID, False).Code
            Dim sSQL As String = "Select  "
            sSQL = sSQL & " BRT.ID, SOB.ID as SOBatchDetailID, SOB.SalesOrderLineID,   (BRT.SOHQty * -1) as SOHQty "
            ' extends the old receipt logic without breaking existing stock code => receipts not via SO or PO
            sSQL = sSQL & ", bbr.ReferenceTypeID as BBRReferenceTypeID "
            sSQL = sSQL & ", BBRTranstype.Numfield1 as BBRRctTyp"
            sSQL = sSQL & ", BBRTransType.Description as RctTypDescription "
            sSQL = sSQL & ", BBR.ReceiptDate as BBRReceiptDate "
            sSQL = sSQL & ", STRN.TransactionType as StkTrnType "
            sSQL = sSQL & ", isnull(poln.ID,0) as PurchaseOrderLineID"
            sSQL = sSQL & ", isnull(poln.locallandedunitcost,0) as LocalLandedUnitCost"
            sSQL = sSQL & ", ISNULL(POH.OrderNo,'') as PurchaseOrderNo"

            sSQL = sSQL & " from SalesOrderBatchDetail  SOB "
            sSQL = sSQL & " Right join WMS_StockTransaction  STRN on STRN.ReferenceDetailLineID = SOB.ID  and STRN.TransactionType = 2"
            sSQL = sSQL & " right join WMS_ProdWHBatchBinReceiptTransaction  BRT on  BRT.StockTransactionID  = STRN.ID "
            sSQL = sSQL & " join WMS_ProdWHBatchBinReceipt  BBR on BBR.ID = BRT.ProdWHBatchBinReceiptID "

            sSQL = sSQL & " LEFT JOIN Param AS BBRTransType ON BBRTransType.ID = BBR.ReferenceTypeID "
            sSQL = sSQL & " LEFT JOIN PurchaseOrderLine POLN ON POLN.ID = BBR.ReferenceDetailLineID "
            sSQL = sSQL & " LEFT JOIN PurchaseOrder POH ON POH.ID = POLN.PurchaseOrderID "

            sSQL = sSQL & " WHERE "
            If SOLineID > 0 Then
                sSQL = sSQL & " SOB.SalesOrderLineID = " & SOLineID
            Else
                sSQL = sSQL & " SOB.SalesOrderID = " & SalesOrderID
            End If

            dtsCost = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsCost
    End Function

    ''' <summary>
    ''' Returns the order's highest LineNumber as a number. When the order has no lines, MAX yields
    ''' a null and Val of its empty text gives 0. A query error also returns 0.
    ''' </summary>
    Public Shared Function GetLargestLineNo(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As Integer
        Try
            Dim sSQL As String = "SELECT MAX(LineNumber) AS LineNumber FROM SalesOrderLine WHERE SalesOrderID = " & lSalesOrderID
            Dim dtsLine As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLine)
                Case TrueFalseErrorType.False
                    Return Val(dtsLine.Tables(0).Rows(0).Item("LineNumber").ToString)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Reads the non-inventory setting of the order type, stored in NumField1 of the Param row that
    ''' the order type's NumField2 points to. With setting 2 every line is non-inventory. With
    ''' setting 3 every line except the first is non-inventory. Any other setting, a missing type or
    ''' an order type ID of 0 or less gives False.
    ''' </summary>
    Public Shared Function IsNonInventoryLine(ByVal lSalesOrderTypeID As Long, ByVal lLineNo As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Dim sSql As String
            Dim dtsTemp As DataSet, iNonInvTypeENum As Integer
            iNonInvTypeENum = 0
            ' An unset order type never has non-inventory lines.
            If lSalesOrderTypeID <= 0 Then Return False

            sSql = "SELECT ISNULL(SOTNON.NumField1, 0) as NonInventoryENum "
            sSql = sSql & " from Param as SOT "
            sSql = sSql & " join Param as SOTNON on sotnon.id = SOT.Numfield2 "
            sSql = sSql & " WHERE SOT.ID = " & lSalesOrderTypeID
            sSql = sSql & " AND SOTNON.NumField1 > 1 " '' 2 last line or 3 defined lines non-inventory
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = TrueFalseErrorType.False Then
                iNonInvTypeENum = Val(dtsTemp.Tables(0).Rows(0)("NonInventoryENum").ToString)
            End If
            If iNonInvTypeENum = 2 Then Return True
            If iNonInvTypeENum = 3 Then
                ' 3 = defined lines are non-inventory on first delivery and inv on subsequent deliveries
                If lLineNo <= 1 Then Return False
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same lookup as IsNonInventoryLine without the filter. Any setting above 1 marks the order
    ''' type as having non-inventory lines.
    ''' </summary>
    Public Shared Function IsNonInventoryOrderType(ByVal lSalesOrderTypeID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSql As String
            Dim dtsTemp As DataSet, iNonInvTypeENum As Integer
            iNonInvTypeENum = 0
            If lSalesOrderTypeID <= 0 Then Return False

            sSql = "SELECT ISNULL(SOTNON.NumField1, 0) as NonInventoryENum "
            sSql = sSql & " from Param as SOT "
            sSql = sSql & " join Param as SOTNON on sotnon.id = SOT.Numfield2 "
            sSql = sSql & " WHERE SOT.ID = " & lSalesOrderTypeID
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTemp) = TrueFalseErrorType.False Then
                iNonInvTypeENum = Val(dtsTemp.Tables(0).Rows(0)("NonInventoryENum").ToString)
            End If
            If iNonInvTypeENum > 1 Then Return True
            'last line or 3 defined lines non-inventory  
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns True when at least one line of the order, or only the given line when
    ''' lSalesOrderLineID is positive, has an external consignment status of Started or Completed in
    ''' either spelling listed. An order ID of 0 or less returns False even when a line ID is given.
    ''' </summary>
    Public Shared Function IsGPSActive(ByVal lSalesOrderID As Long, ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            If lSalesOrderID <= 0 Then Return False
            Dim sSQL As String = "SELECT ExternalConsignmentStatus From SalesOrderLine  "
            sSQL = sSQL & " WHERE ExternalConsignmentStatus IN ( 'Started', 'Completed', 'STARTED', 'COMPLETED')"
            If lSalesOrderLineID > 0 Then
                sSQL = sSQL & " AND ID = " & lSalesOrderLineID
            Else
                sSQL = sSQL & " AND SalesOrderID = " & lSalesOrderID
            End If
            Dim dtsSalesOrderLine As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsSalesOrderLine) = TrueFalseErrorType.False Then
                If IsDBNull(dtsSalesOrderLine.Tables(0).Rows(0).Item(0)) Then ' this might never happen now
                    Return False
                End If
                Dim strGPSTSTATUS As String = dtsSalesOrderLine.Tables(0).Rows(0).Item(0).ToString
                Return True
            End If
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' ReApply Commitments after despatch
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function ReApplyCommittments(ByVal lSalesOrderID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Adds back the commitments of an order's stored lines, the mirror image of the first part
        ' of GetSQL_RollbackCommitments. Line quantities are summed per product and warehouse onto
        ' product-warehouse stock and the plain batch row. The batch-specific commitments from
        ' GetSQL_ReApplyBatchCommit follow, and everything runs as one ExecTransaction.
        Try
            ' The status passed in decides the target. Forecast adds to FcstCommittedQty and every
            ' other status to CommittedQty. Picked chooses the batch-commit variant.
            Dim bForecast As Boolean = lStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection)
            Dim bIsPicked As Boolean = lStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Picked, typConnection)

            Dim sSQLStr As String
            ' NOTE: IF Principal in first where clause also needs to be added to second where clause
            ' NOTE: WMS_ProdWHBatch First where is there to stop problem if more than one Principal ( Currently fixed at -1)
            sSQLStr = "  UPDATE "
            sSQLStr = sSQLStr & " [WMS_ProdWH] " & vbCrLf
            sSQLStr = sSQLStr & " SET " & vbCrLf
            If bForecast Then
                sSQLStr = sSQLStr & " [FcstCommittedQty] = [FcstCommittedQty] + [SalesOrderLine].[SOHQuantity] " & vbCrLf
            Else
                sSQLStr = sSQLStr & " [CommittedQty] = [CommittedQty] + [SalesOrderLine].[SOHQuantity] " & vbCrLf
            End If
            sSQLStr = sSQLStr & " FROM " & vbCrLf
            sSQLStr = sSQLStr & "    [WMS_ProdWH] " & vbCrLf
            sSQLStr = sSQLStr & " INNER JOIN " & vbCrLf
            sSQLStr = sSQLStr & " ( SELECT " & vbCrLf
            sSQLStr = sSQLStr & "      Sum([SalesOrderLine].[SOHQuantity]) AS SOHQuantity, " & vbCrLf
            sSQLStr = sSQLStr & " 	   [SalesOrderLine].[ProductID], " & vbCrLf
            sSQLStr = sSQLStr & "      [SalesOrderLine].[WarehouseID], " & vbCrLf
            sSQLStr = sSQLStr & "      " & -1 & " AS [PrincipalID] " & vbCrLf
            sSQLStr = sSQLStr & "   FROM " & vbCrLf
            sSQLStr = sSQLStr & "      [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & " 	WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID & vbCrLf
            sSQLStr = sSQLStr & " 	GROUP BY [ProductID], [WarehouseID] " & vbCrLf
            sSQLStr = sSQLStr & " ) AS [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & " ON ( " & vbCrLf
            sSQLStr = sSQLStr & "  	[WMS_ProdWH].[PrincipalID] = [SalesOrderLine].[PrincipalID] AND " & vbCrLf
            sSQLStr = sSQLStr & "  	[SalesOrderLine].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND " & vbCrLf
            sSQLStr = sSQLStr & "  	[SalesOrderLine].[ProductID] = [WMS_ProdWH].[ProductID] " & vbCrLf
            sSQLStr = sSQLStr & " ) " & vbCrLf

            sSQLStr = sSQLStr & " UPDATE "
            sSQLStr = sSQLStr & "       [WMS_ProdWHBatch] " & vbCrLf
            sSQLStr = sSQLStr & " SET " & vbCrLf
            sSQLStr = sSQLStr & "       [CommittedQty] = [CommittedQty] + [SalesOrderLine].[SOHQuantity] " & vbCrLf
            sSQLStr = sSQLStr & " FROM " & vbCrLf
            sSQLStr = sSQLStr & "       [WMS_ProdWHBatch] " & vbCrLf
            sSQLStr = sSQLStr & " INNER JOIN " & vbCrLf
            sSQLStr = sSQLStr & " ( SELECT " & vbCrLf
            sSQLStr = sSQLStr & "       Sum([SalesOrderLine].[SOHQuantity]) as SOHQuantity, " & vbCrLf
            sSQLStr = sSQLStr & "       " & -1 & " AS PrincipalID, "
            sSQLStr = sSQLStr & "       SalesOrderLine.WarehouseID, "
            sSQLStr = sSQLStr & "       SalesOrderLine.ProductID "
            sSQLStr = sSQLStr & "   FROM " & vbCrLf
            sSQLStr = sSQLStr & "       [SalesOrderLine] " & vbCrLf
            sSQLStr = sSQLStr & " 	WHERE [SalesOrderLine].[SalesOrderID] = " & lSalesOrderID & vbCrLf
            sSQLStr = sSQLStr & "   GROUP BY [ProductID], WarehouseID " & vbCrLf
            sSQLStr = sSQLStr & " ) AS [SalesOrderLine]"
            sSQLStr = sSQLStr & " ON " & vbCrLf
            sSQLStr = sSQLStr & " ( " & vbCrLf
            sSQLStr = sSQLStr & "  	[WMS_ProdWHBatch].[PrincipalID] = [SalesOrderLine].[PrincipalID] "
            sSQLStr = sSQLStr & "  	AND [WMS_ProdWHBatch].[ProductID] = [SalesOrderLine].[ProductID] "
            sSQLStr = sSQLStr & "  	AND [WMS_ProdWHBatch].[WarehouseID] = [SalesOrderLine].[WarehouseID] "
            sSQLStr = sSQLStr & "  	AND [WMS_ProdWHBatch].[Serial_Batch] = '' "
            sSQLStr = sSQLStr & "   AND [WMS_ProdWHBatch].[UseByDate] IS NULL "
            sSQLStr = sSQLStr & "   AND [WMS_ProdWHBatch].[MfgDate] IS NULL "
            sSQLStr = sSQLStr & " ) " & vbCrLf
            ' The batch-specific statements are appended to the same batch, so the product and
            ' batch commitments are applied together.
            sSQLStr = sSQLStr & GetSQL_ReApplyBatchCommit(lSalesOrderID, bIsPicked, typConnection)

            Return typConnection.dbcConnector.ExecTransaction(sSQLStr)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ' This will actually apply to all cases so can be used to update the UpdateReservations method
    Public Shared Function GetSQL_ReApplyBatchCommit(ByVal lSalesOrderID As Long, ByVal bIsPicked As Boolean, ByVal typConnection As clsConnectionVars) As String
        ' Builds the SQL that adds each batch detail's quantity to the committed quantity of its
        ' batch. The quantity is the larger of SOH shipped and SOH ordered; for example, 6 ordered
        ' and 8 shipped commit 8. Batch details of the same batch are summed first.
        Dim sSQLStr As String = ""
        Try
            If bIsPicked Then
                ' For picked orders the batch is resolved in the warehouse of the order's dispatch
                ' bin, held in @DespatchWHID.
                sSQLStr &= " DECLARE @DespatchWHID AS Bigint "
                sSQLStr &= " SET @DespatchWHID = (SELECT WarehouseID FROM WMS_BinLocation WHERE ID = "
                sSQLStr &= "(SELECT DispatchBinID FROM SalesOrder WHERE ID = " & lSalesOrderID & "))"
                sSQLStr = sSQLStr & "  UPDATE "
                sSQLStr = sSQLStr & " [WMS_ProdWHBatch] " & vbCrLf
                sSQLStr = sSQLStr & " SET " & vbCrLf
                sSQLStr = sSQLStr & " [CommittedQty] = [CommittedQty] + [SalesOrderBatchDetail].[SOHQuantity] " & vbCrLf
                sSQLStr = sSQLStr & " FROM " & vbCrLf
                sSQLStr = sSQLStr & "  ( " & vbCrLf
                sSQLStr = sSQLStr & "       [WMS_ProdWHBatch] " & vbCrLf
                sSQLStr = sSQLStr & "   	INNER JOIN " & vbCrLf
                sSQLStr = sSQLStr & "        ( SELECT " & vbCrLf
                sSQLStr = sSQLStr & "            Sum(CASE WHEN [SalesOrderBatchDetail].[SOHQtyShipped] > [SalesOrderBatchDetail].[SOHQtyOrdered] THEN" & vbCrLf
                sSQLStr = sSQLStr & "               [SalesOrderBatchDetail].[SOHQtyShipped] " & vbCrLf
                sSQLStr = sSQLStr & "            ELSE " & vbCrLf
                sSQLStr = sSQLStr & "               [SalesOrderBatchDetail].[SOHQtyOrdered] " & vbCrLf
                sSQLStr = sSQLStr & "            END) as SOHQuantity, " & vbCrLf
                sSQLStr = sSQLStr & "            Batch.ID AS SerialBatchID "
                sSQLStr = sSQLStr & "          FROM " & vbCrLf
                sSQLStr = sSQLStr & "             [SalesOrderBatchDetail] " & vbCrLf
                sSQLStr = sSQLStr & "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = SalesOrderBatchDetail.ProdWHBatchBinID " & vbCrLf
                ' A batch matches the bin record on product, principal, serial/batch and grade.
                ' Use-by and manufacturing dates must also match, with two nulls counting as
                ' equal.
                sSQLStr = sSQLStr & "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & vbCrLf
                sSQLStr = sSQLStr & "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID "
                sSQLStr = sSQLStr & "          AND (Batch.UseByDate = Bin.UseByDate OR (Batch.UseByDate IS NULL AND Bin.UseByDate IS NULL)) "
                sSQLStr = sSQLStr & "          AND (Batch.MfgDate = Bin.MfgDate OR (Batch.MfgDate IS NULL AND Bin.MfgDate IS NULL)) "
                sSQLStr = sSQLStr & "          AND Batch.WarehouseID = @DespatchWHID "
                ' In the picked variant a batch detail with no matching batch in the despatch
                ' warehouse groups under a null ID and is dropped by the inner join.
                sSQLStr = sSQLStr & " 		   WHERE [SalesOrderBatchDetail].[SalesOrderID] = " & lSalesOrderID & vbCrLf
                sSQLStr = sSQLStr & " 		   GROUP BY Batch.ID " & vbCrLf
                sSQLStr = sSQLStr & " 	     ) AS [SalesOrderBatchDetail] " & vbCrLf
                sSQLStr = sSQLStr & "  	    ON " & vbCrLf
                sSQLStr = sSQLStr & "  	    ( " & vbCrLf
                sSQLStr = sSQLStr & "  		   [WMS_ProdWHBatch].[ID] = [SalesOrderBatchDetail].[SerialBatchID]"
                sSQLStr = sSQLStr & "       ) " & vbCrLf
                sSQLStr = sSQLStr & "  ) " & vbCrLf

            Else
                sSQLStr = sSQLStr & "  UPDATE "
                sSQLStr = sSQLStr & " [WMS_ProdWHBatch] " & vbCrLf
                sSQLStr = sSQLStr & " SET " & vbCrLf
                sSQLStr = sSQLStr & " [CommittedQty] = [CommittedQty] + [SalesOrderBatchDetail].[SOHQuantity] " & vbCrLf
                sSQLStr = sSQLStr & " FROM " & vbCrLf
                sSQLStr = sSQLStr & "  ( " & vbCrLf
                sSQLStr = sSQLStr & "       [WMS_ProdWHBatch] " & vbCrLf
                sSQLStr = sSQLStr & "   	INNER JOIN " & vbCrLf
                sSQLStr = sSQLStr & "        ( SELECT " & vbCrLf
                sSQLStr = sSQLStr & "            Sum(CASE WHEN [SalesOrderBatchDetail].[SOHQtyShipped] > [SalesOrderBatchDetail].[SOHQtyOrdered] THEN" & vbCrLf
                sSQLStr = sSQLStr & "               [SalesOrderBatchDetail].[SOHQtyShipped] " & vbCrLf
                sSQLStr = sSQLStr & "            ELSE " & vbCrLf
                sSQLStr = sSQLStr & "               [SalesOrderBatchDetail].[SOHQtyOrdered] " & vbCrLf
                sSQLStr = sSQLStr & "            END) as SOHQuantity, " & vbCrLf
                ' For unpicked orders the batch is resolved in the bin's own warehouse. When no
                ' bin or batch matches, the batch detail's stored SerialBatchID is used instead.
                sSQLStr = sSQLStr & "            CASE WHEN Batch.ID IS NOT NULL THEN" & vbCrLf
                sSQLStr = sSQLStr & "               Batch.ID " & vbCrLf
                sSQLStr = sSQLStr & "            ELSE " & vbCrLf
                sSQLStr = sSQLStr & "               [SalesOrderBatchDetail].[SerialBatchID] "
                sSQLStr = sSQLStr & "            END AS SerialBatchID "
                sSQLStr = sSQLStr & "          FROM " & vbCrLf
                sSQLStr = sSQLStr & "             [SalesOrderBatchDetail] " & vbCrLf
                sSQLStr = sSQLStr & "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = SalesOrderBatchDetail.ProdWHBatchBinID " & vbCrLf
                sSQLStr = sSQLStr & "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & vbCrLf
                sSQLStr = sSQLStr & "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID "
                sSQLStr = sSQLStr & "          AND (Batch.UseByDate = Bin.UseByDate OR (Batch.UseByDate IS NULL AND Bin.UseByDate IS NULL)) "
                sSQLStr = sSQLStr & "          AND (Batch.MfgDate = Bin.MfgDate OR (Batch.MfgDate IS NULL AND Bin.MfgDate IS NULL)) "
                sSQLStr = sSQLStr & "          AND Batch.WarehouseID = Bin.WarehouseID "
                sSQLStr = sSQLStr & " 		   WHERE [SalesOrderBatchDetail].[SalesOrderID] = " & lSalesOrderID & vbCrLf
                sSQLStr = sSQLStr & " 		   GROUP BY CASE WHEN Batch.ID IS NOT NULL THEN Batch.ID ELSE [SalesOrderBatchDetail].[SerialBatchID] END " & vbCrLf
                sSQLStr = sSQLStr & " 	     ) AS [SalesOrderBatchDetail] " & vbCrLf
                sSQLStr = sSQLStr & "  	    ON " & vbCrLf
                sSQLStr = sSQLStr & "  	    ( " & vbCrLf
                sSQLStr = sSQLStr & "  		   [WMS_ProdWHBatch].[ID] = [SalesOrderBatchDetail].[SerialBatchID]"
                sSQLStr = sSQLStr & "       ) " & vbCrLf
                sSQLStr = sSQLStr & "  ) " & vbCrLf
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLStr
    End Function

    ''' <summary>
    ''' Resolves a single sales order line for the lookup text box. The search is by line ID, or by
    ''' order number when the code field is searched, optionally narrowed to a product given as a
    ''' number in sSearch1. On exactly one match the ByRef values are filled and True is returned.
    ''' No match, several matches or an error return False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim sSQLStr As String = ""
            Dim dtsDetails As DataSet
            sSQLStr = sSQLStr & " SELECT "
            sSQLStr = sSQLStr & "  [SalesOrderLine].[ID] "
            sSQLStr = sSQLStr & ", [SalesOrder].[OrderNo] + '-' + [SalesOrder].[BackOrderNo] AS [OrderNo] "
            sSQLStr &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSQLStr = sSQLStr & " FROM "
            sSQLStr = sSQLStr & " [SalesOrderLine] "
            sSQLStr = sSQLStr & " LEFT JOIN [SalesOrder] ON [SalesOrder].[ID] = [SalesOrderLine].[SalesOrderID] "
            sSQLStr = sSQLStr & " LEFT JOIN Debtor ON Debtor.ID = Salesorder.CustomerID "
            sSQLStr = sSQLStr & " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            sSQLStr = sSQLStr & " AND Debtor_ML.LanguageID = " & chlHandler.Language.CurrentLanguageID & ")"

            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    sSQLStr = sSQLStr & " WHERE SalesOrderLine.ID = " & lID
                Case AdvancedTextBox.eSearchField.Code
                    ' The code search matches OrderNo only, while the code handed back is
                    ' OrderNo-BackOrderNo. An order with several lines gives several rows and
                    ' returns False, unless the product filter leaves exactly one.
                    sSQLStr = sSQLStr & " WHERE SalesOrder.OrderNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                Case AdvancedTextBox.eSearchField.Description
                    sSQLStr = sSQLStr & " WHERE SalesOrderLine.ID = -1 " 'necessary to avoid error in next line
            End Select
            ' Val makes a non-numeric or empty sSearch1 equal 0, which adds no product filter.
            If Val(sSearch1) > 0 Then sSQLStr = sSQLStr & " AND SalesOrderLine.ProductID = " & Val(sSearch1)
            dtsDetails = chlHandler.DatabaseObject.GetDataSet(sSQLStr)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' More than one row counts as ambiguous, and nothing is written to the ByRef
                    ' values.
                    Dim i As Integer = dtsDetails.Tables(0).Rows.Count
                    If i > 1 Then Return False
                    sCode = dtsDetails.Tables(0).Rows(0).Item("OrderNo")
                    sDescription = dtsDetails.Tables(0).Rows(0).Item("DebtorNo").ToString
                    ' ID is written last, so on success all three ByRef values describe the same
                    ' row.
                    lID = dtsDetails.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks or sets the link between a purchase order line and the sales line for the same
    ''' product on a sales order. With bLink False it only validates and returns an error code:
    ''' "PRODUCT", "LINKED_TO_OTHER", "WAREHOUSE" or "QUANTITY". An empty string means there is no
    ''' objection. With bLink True it writes the link for a positive quantity, or clears links to
    ''' the purchase line for a zero quantity.
    ''' </summary>
    Public Shared Function LinkPurchaseOrderToSalesOrderLine(ByVal lSalesOrderID As Long, ByVal lPurchaseWHID As Long, ByVal lPurchaseOrderID As Long, ByVal lSalesOrderLineID As Long, _
        ByVal lPurchaseOrderLineID As Long, ByVal lProductID As Long, ByVal QtyOrdered As Decimal, ByVal bLink As Boolean, ByVal typConnection As clsConnectionVars, _
         Optional ByRef sSO_PurchaseOrderNo As String = "") As String
        Try
            Dim sSQL As String, dtsProduct As DataSet
            Dim lLineID As Long, lLinkedLine As Long, lWarehouseID As Long
            Dim dcQtyOrdered As Decimal, dcQtyShipped As Decimal = 0


            ' Lines already linked to a purchase line sort first, then by ID, and only the first
            ' row is used. Several lines of the same product are therefore judged by the linked
            ' one, or by the oldest.
            sSQL = "Select SOL.ID, SOL.QtyOrdered, SOL.QtyShipped, SOL.PurchaseOrderLineID, ISNULL(PO.OrderNo + '-' + PO.BackOrderNo, '') as PurchaseOrderNo "
            sSQL = sSQL & " , SOH.WarehouseID as SalesWHID "
            sSQL = sSQL & " FROM SalesOrderLine SOL "
            sSQL = sSQL & " JOIN SalesOrder SOH on SOH.ID = SOL.SalesOrderID  "
            sSQL = sSQL & " LEFT JOIN PurchaseOrderLine POL on POL.ID = SOL.PurchaseOrderLineID "
            sSQL = sSQL & " LEFT JOIN PurchaseOrder PO on PO.ID = POL.PurchaseOrderID "
            sSQL = sSQL & " WHERE SOL.ProductID = " & lProductID
            sSQL = sSQL & " AND SOL.SalesOrderID = " & lSalesOrderID
            sSQL = sSQL & " ORDER BY SOL.PurchaseOrderLineID DESC, SOL.ID "
            dtsProduct = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsProduct)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    ' An order without a line for this product returns "PRODUCT" whether the call
                    ' validates or links.
                    Return "PRODUCT"
                Case TrueFalseErrorType.True
                    Return "PRODUCT"
                Case TrueFalseErrorType.False
                    If dtsProduct.Tables(0).Rows.Count = 0 Then
                        If bLink = False And Not QtyOrdered = 0 Then
                            Return "PRODUCT"
                        End If
                    Else
                        lLineID = Val(dtsProduct.Tables(0).Rows(0).Item("ID").ToString)
                        dcQtyOrdered = Val(dtsProduct.Tables(0).Rows(0).Item("QtyOrdered").ToString)
                        dcQtyShipped = Val(dtsProduct.Tables(0).Rows(0).Item("QtyShipped").ToString)
                        lLinkedLine = Val(dtsProduct.Tables(0).Rows(0).Item("PurchaseOrderLineID").ToString)
                        sSO_PurchaseOrderNo = dtsProduct.Tables(0).Rows(0).Item("PurchaseOrderNo").ToString
                        lWarehouseID = Val(dtsProduct.Tables(0).Rows(0).Item("SalesWHID").ToString)

                    End If

                    If lLinkedLine > 0 And Not lLinkedLine = lPurchaseOrderLineID Then Return "LINKED_TO_OTHER" ' the sales order and product already linked to another purchase line
                    If Not lPurchaseWHID = lWarehouseID Then Return "WAREHOUSE" ' make sure the sales so warehouse is the same as purchase wh
                    ' For example, a purchase quantity of 10 against a sales line ordered 10 and
                    ' shipped 0 passes. The same line shipped 8 returns "QUANTITY", because a
                    ' non-zero shipped quantity must also equal the purchase quantity.
                    If bLink = False And Not QtyOrdered = 0 Then ' quantity on this PO and on SO must match if PO quantity is greater than 0
                        If Not dcQtyShipped = 0 And Not QtyOrdered = dcQtyShipped Then
                            Return "QUANTITY"
                        End If
                        If Not dcQtyOrdered = QtyOrdered Then
                            Return "QUANTITY"
                        End If
                    End If

            End Select
            ' A validation call ends here with no database change.
            If bLink = False Then Return ""

            If Not QtyOrdered = 0 Then
                ' A non-zero Long counts as True here, so the update runs whenever a sales line
                ' was found.
                If lLineID Then
                    sSQL = "UPDATE SalesOrderLine SET PurchaseOrderLineID = " & lPurchaseOrderLineID
                    sSQL = sSQL & " WHERE ID = " & lLineID
                    ' The result of ExecTransaction is not checked, so the method returns an empty
                    ' string even if the update failed.
                    typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            Else
                If lPurchaseOrderLineID > 0 Then ' Q purchase line linked to this sales line so set to unlink when 0 qty and purchase order line ID passed
                    sSQL = "UPDATE SalesOrderLine SET PurchaseOrderLineID = 0 "
                    sSQL = sSQL & " WHERE PurchaseOrderLineID = " & lPurchaseOrderLineID
                    typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If
            Return ""

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After a caught exception an empty string is returned, the same value as success.
        Return ""
    End Function

End Class
