' Builds sales order SQL and carries out the despatch and cancel workflows, with every database
' call going through the connector and error handler held by the passed clsConnectionVars.
' DespatchOrder turns the order's lines into stock transactions and posts them. It then updates
' stock levels and may mirror the shipped stock into a WMS principal. After that it recalculates
' line unit costs and runs a replenishment procedure. CancelSalesOrder checks the order's
' statuses, opens its own transaction unless the caller already holds one, and resets the quote
' and order. It then reverses stock or commitments, deactivates vouchers, cancels any pro-forma
' invoice and commits or rolls back. Failures are reported through Err_Handler and come back as
' False or as a partly built SQL string.
Option Strict On
Option Explicit On
Imports CentralHandlerLibrary
Imports SystemPublicInterface
Imports DBConnector
Imports ManageParameters

Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails
#Region "SQL & Data Access Area"

    ''' <summary>
    ''' Returns a SELECT of the listed SalesOrder columns. sCondition is appended unchanged after "
    ''' FROM [SalesOrder] ", so it can start directly with WHERE or ORDER BY. It is not escaped, so
    ''' callers must build it safely. With the default empty condition every row is selected. If an
    ''' exception occurs, the error is reported and whatever part of the string was already built is
    ''' returned.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrder(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [OrderNo] "
            sSQL &= ", [BackOrderNo] "
            sSQL &= ", [OrderDate] "
            sSQL &= ", [CustomerID] "
            sSQL &= ", [EmployeeID] "
            sSQL &= ", [CustomerReference] "
            sSQL &= ", [Reference] "
            sSQL &= ", [CustomerPickupFlag] "
            sSQL &= ", [DestinationID] "
            sSQL &= ", [DestinationManAddress] "
            sSQL &= ", [DestinationName] "
            sSQL &= ", [DestinationAddressID] "
            sSQL &= ", [DestinationContactName] "
            sSQL &= ", [DestinationTelephoneNo] "
            sSQL &= ", [DestinationAreaID] "
            sSQL &= ", [DeliveryFlag] "
            sSQL &= ", [DeliveryDate] "
            sSQL &= ", [DeliveryTimeFrom] "
            sSQL &= ", [DeliveryTimeTo] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [DispatchBinID] "
            sSQL &= ", [OperationalStatusID] "
            sSQL &= ", [FinancialStatusID] "
            sSQL &= ", [Instructions] "
            sSQL &= ", [OrderPrinted] "
            sSQL &= ", [DespatchDockedPrinted] "
            sSQL &= ", [AllowPartialBackorders] "
            sSQL &= ", [Operator] "
            sSQL &= ", [SubTotal] "
            sSQL &= ", [LocalSubTotal] "
            sSQL &= ", [TotalExtraCharges] "
            sSQL &= ", [LocalTotalExtraCharges] "
            sSQL &= ", [Tax] "
            sSQL &= ", [LocalTax] "
            sSQL &= ", [TotalAmount] "
            sSQL &= ", [LocalTotalAmount] "
            sSQL &= ", [ExciseDutyAmount] "
            sSQL &= ", [IsExciseExempt] "
            sSQL &= ", [Notes] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [ChargeZoneID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [ConsignmentReference] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [SalesmanID] "
            sSQL &= ", [SalesAreaID] "
            sSQL &= ", [TaxExemptFlag] "
            sSQL &= ", [TaxExempt] "
            sSQL &= ", [InvoiceID] "
            sSQL &= ", [CarrierID] "
            sSQL &= ", [IsDirectInvoice] "
            sSQL &= ", [IsCreditNote] "
            sSQL &= ", [QuoteID] "
            sSQL &= ", [CreditStock] "
            sSQL &= ", [CreditInvoiceID] "
            sSQL &= ", [CreditReasonID] "
            sSQL &= ", [DespatchDate] "
            sSQL &= ", [InvoiceDate] "
            sSQL &= ", [TaxTypeID] "
            sSQL &= ", [DeliveryRequired] "
            sSQL &= ", [AssignedToID] "
            sSQL &= ", [DespatchedByID] "
            sSQL &= ", [NumField1] "
            sSQL &= ", [NumField2] "
            sSQL &= ", [TextField1] "
            sSQL &= ", [TextField2] "
            sSQL &= ", [TextField3] "
            sSQL &= ", [FlagField1] "
            sSQL &= ", [FlagField2] "
            sSQL &= ", [BulkPickSlipID] "
            sSQL &= ", [SubcontractorID] "
            sSQL &= ", [TransportModeID] "
            sSQL &= ", [TotalCartons] "
            sSQL &= ", [IsImported] "
            sSQL &= ", [OrderTypeID] "
            sSQL &= ", [MFGWarehouseID] "
            sSQL &= ", [ProFormaInvoiceID] "
            sSQL &= ", [ExportedDate] "
            sSQL &= ", [OrderChangedDate] "
            sSQL &= ", [MaxNumberUsed] "
            sSQL &= ", [OrderSourceID] "
            sSQL &= ", [IncotermID] "
            sSQL &= ", [ReceiverPort] "
            sSQL &= ", [WeighbridgeDocket] "
            sSQL &= ", [IndentPurchaseOrderID] "
            sSQL &= ", [CurrencyID] "
            sSQL &= ", [ExchangeRate] "
            sSQL &= ", [AllowReceiptByCarton] "
            sSQL &= ", [ActualDespatchDate] "
            sSQL &= ", [StockReOrderID] "
            sSQL &= " FROM [SalesOrder] "

            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the statement; the caller executes it. The extra test on the existing status
    ''' makes this a compare-and-set. For example, (10, 5, 3) gives "UPDATE SalesOrder SET
    ''' FinancialStatusID = 5 WHERE ID = 10 AND FinancialStatusID = 3", so no row changes if another
    ''' process has already moved the order off status 3.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderFinStatus(ByVal lSalesOrderID As Int64, ByVal lStatusID As Int64, ByVal lExistStatusID As Int64, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE SalesOrder SET FinancialStatusID = " & lStatusID
            sSQL &= " WHERE ID = " & lSalesOrderID
            sSQL &= " AND FinancialStatusID = " & lExistStatusID


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets the picking-printed and/or despatch-docket-printed columns to the Yes value for one
    ''' order and returns ExecSQL's result. A column is only ever set here, never cleared. A flag
    ''' passed False leaves its column as it is.
    ''' </summary>
    Public Shared Function UpdateFlags(ByVal lSalesOrderID As Int64, ByVal bPickingPrintedFlag As Boolean, ByVal bDespatchFlag As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String

        Try

            sSQL = "UPDATE SalesOrder SET "
            If bPickingPrintedFlag Then
                sSQL &= " OrderPrinted = " & CInt(YesNoType.Yes)
            End If

            If bDespatchFlag Then
                ' The comma is added only when both columns are being set. With both flags True
                ' the SET list reads "OrderPrinted = <Yes>, DespatchDockedPrinted = <Yes>".
                If bPickingPrintedFlag Then sSQL &= ","
                sSQL &= " DespatchDockedPrinted = " & CInt(YesNoType.Yes)
            End If

            sSQL &= " WHERE ID = " & lSalesOrderID

            UpdateFlags = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateFlags = False
        End Try

    End Function

    ''' <summary>
    ''' Links the sales order to a purchase order whose type parameter has NumField1 = 9. A purchase
    ''' order matches when it is tied to the sales order either on its header or on one of its
    ''' lines. Rows are sorted by PurchaseOrderID descending, so the highest matching purchase order
    ''' ID is stored.
    ''' </summary>
    Public Shared Function UpdateIndentPurchaseOrderID(lSalesOrderID As Long, typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String
        Dim dsDataset As DataSet

        Try
            Dim lPurchaseID As Long = 0

            sSQL = "select POL.PurchaseOrderID, POH.OrderNo, POH.SalesOrderID from PurchaseOrderLine POL "
            sSQL &= "JOIN PurchaseOrder POH on POH.ID = POL.PurchaseOrderID "
            sSQL &= "JOIN Param POTYP on POTYP.ID = POH.OrderTypeID AND POTYP.NumField1 = 9 "
            sSQL &= "where POH.SalesOrderID = " & lSalesOrderID
            sSQL &= " OR POL.SalesOrderID = " & lSalesOrderID
            sSQL &= " Order by POL.PurchaseOrderID Desc "

            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' With no matching rows lPurchaseID stays 0, so the UPDATE clears any earlier link
            ' instead of leaving it in place.
            If dsDataset.Tables(0).Rows.Count > 0 Then
                lPurchaseID = CLng(dsDataset.Tables(0).Rows(0)(0))
            End If

            sSQL = "UPDATE SalesOrder SET IndentPurchaseOrderID = " & lPurchaseID
            sSQL &= " WHERE ID = " & lSalesOrderID

            UpdateIndentPurchaseOrderID = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateIndentPurchaseOrderID = False
        End Try

    End Function

    ''' <summary>
    ''' Posts the stock movements for a despatched order. Each later stage runs only while bSuccess
    ''' is True. The order object is changed in memory: its _CreateStockInWMS and _WMSPrincipalID
    ''' may be set. bAllowNegative is passed only to the main stock level update; the WMS update
    ''' never allows negative stock.
    ''' </summary>
    Public Shared Function DespatchOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal bAllowNegative As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim typStockTransaction() As cls_WMS_StockTransaction
        Dim typTransList As New List(Of cls_WMS_StockTransaction)

        Dim bSuccess As Boolean
        Dim bOrderPicked As Boolean

        Try

            ' Uses the status the order had when loaded, not its current one, to tell
            ' PopulateStockTransactions whether picking has already happened.
            If typSalesOrder._OrigOperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Picked, typConnection) Then
                bOrderPicked = True
            End If

            ' A credit note that does not return stock leaves before any work. Cost recalculation
            ' and the replenishment procedure are therefore skipped too.
            If typSalesOrder.IsCreditNote = YesNoType.Yes And typSalesOrder.CreditStock = YesNoType.No Then
                'nothing to do, so exit
                Return True
            End If

            typStockTransaction = clsSalesOrderLine.PopulateStockTransactions(typSalesOrder, bOrderPicked, typConnection)

            ' An order that yields no stock transactions still counts as a success and goes on to
            ' the WMS, cost and replenish stages.
            If typStockTransaction.Length > 0 Then

                typTransList = typStockTransaction.ToList
                bSuccess = clsStockTransaction.InsertStockTransactions(typTransList, typConnection)

                If bSuccess Then
                    ' Stock levels are updated only after the transaction rows are inserted, so a
                    ' failed insert leaves levels unchanged.
                    bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(typTransList, typConnection, bAllowNegative, False)
                End If

            Else
                bSuccess = True

            End If

            ' When the LINK_IMS_PRODUCTS_TO_WMS preference is Yes, the order is marked for WMS
            ' stock creation. This happens only when its destination area is the configured
            ' WMS_WAREHOUSE_AREA and the customer has a principal with a positive ID. These lines
            ' only ever set the flag to True, so a flag the caller set beforehand is kept.
            Dim lCreateWMSLocation As Long = clsClientPreferences.GetClientPrefDefaultID("LINK_IMS_PRODUCTS_TO_WMS", typConnection)
            If lCreateWMSLocation = clsYesNoVar.Yes(typConnection) Then
                Dim lWMSLocationID As Long
                Dim lPrincipalID As Long
                lWMSLocationID = clsClientPreferences.GetClientPrefDefaultID("WMS_WAREHOUSE_AREA", typConnection)
                lPrincipalID = clsPrincipal.GetPrincipal(typConnection, "WHERE CustomerID = " & typSalesOrder.CustomerID, True).ID
                If typSalesOrder.DestinationAreaID = lWMSLocationID And lPrincipalID > 0 Then
                    typSalesOrder._CreateStockInWMS = True
                    typSalesOrder._WMSPrincipalID = lPrincipalID
                End If
            End If

            If bSuccess And typSalesOrder._CreateStockInWMS Then
                ' Credit notes that return stock reverse earlier WMS receipts. WMS stock is
                ' checked first, and a shortfall returns False directly, skipping the remaining
                ' stages.
                If typSalesOrder.IsCreditNote = YesNoType.Yes AndAlso typSalesOrder.CreditStock = YesNoType.Yes Then
                    'need to check stock levels before trying to reverse the returns
                    If CheckStockLevelsInWMSForReversal(typSalesOrder, typConnection) = False Then
                        Return False
                    End If
                End If
                bSuccess = CreateStockInWMS(typSalesOrder, typConnection, False)
            End If

            If bSuccess Then
                ' Runs only for its effect on line costs; its return value does not change
                ' bSuccess.
                clsSalesOrderLine.CalcLineUnitCost(typSalesOrder, typConnection, 0, False)
            End If

            If bSuccess Then
                ' Runs the replenishment procedure with the order ID appended to the command text.
                bSuccess = typConnection.dbcConnector.ExecTransaction("EXEC dbo.CreateReplenishPurchaseOrder " & typSalesOrder.ID)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Copies shipped quantities into the WMS as stock adjustments under the order's principal.
    ''' Each line's product ID is turned into a product code, and that code is looked up as a
    ''' product owned by _WMSPrincipalID. Lines whose code has no such product (ID 0) are skipped.
    ''' The stock-on-hand UOM and the bin from the principal's product warehouse record apply to
    ''' every batch line of that product. bIsReversal negates the quantities.
    ''' </summary>
    Private Shared Function CreateStockInWMS(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars, ByVal bIsReversal As Boolean) As Boolean
        Try
            Dim typTransaction As cls_WMS_StockTransaction
            Dim lReasonID As Long
            Dim lProductID As Long
            Dim sProductCode As String = ""
            Dim typWMSProdWH As cls_WMS_ProdWH
            Dim lUOMID As Long

            Dim typTransList As New List(Of cls_WMS_StockTransaction)

            ' One reason ID, from INVENTORY_TRANSFER_REASON, is used for every transaction built
            ' below.
            lReasonID = clsClientPreferences.GetClientPrefDefaultID("INVENTORY_TRANSFER_REASON", typConnection)

            For Each typSalesOrderLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                clsCommonFunctions.GetDetail(typSalesOrderLine.ProductID, sProductCode, "", _
                                       AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription", False, "", typConnection.chlHandler, "")
                '35488 - Need to ensure products are NOT created for general set up
                lProductID = clsProduct.GetProductID(sProductCode, typSalesOrder._WMSPrincipalID, typConnection)
                If lProductID > 0 Then
                    lUOMID = clsProdAltUOM.GetProductSOH_UOMID(typConnection, lProductID)
                    typWMSProdWH = clsProductWarehouse.GetWMS_ProdWH(typSalesOrder.WarehouseID, typSalesOrder._WMSPrincipalID, lProductID, typConnection)
                    For Each typBatchDetail As cls_SalesOrderBatchDetail In typSalesOrderLine.BatchDetailLines
                        ' Normal orders post only positive shipped quantities. Credit notes post
                        ' any nonzero quantity, so negative returns come through as negative
                        ' adjustments.
                        If typBatchDetail.QtyShipped > 0 _
                         Or (typSalesOrder.IsCreditNote = YesNoType.Yes And typBatchDetail.QtyShipped <> 0) Then
                            typTransaction = New cls_WMS_StockTransaction
                            typTransaction.PrincipalID = typSalesOrder._WMSPrincipalID
                            typTransaction.WarehouseID = typSalesOrder.WarehouseID
                            typTransaction.ProductID = lProductID
                            typTransaction.BinLocationID = typWMSProdWH.BinLocationID
                            typTransaction.Serial_Batch = typBatchDetail.SerialBatch
                            typTransaction.GradeID = typBatchDetail.GradeID
                            ' Quantities use SOHQtyShipped, the stock-on-hand figure, while the
                            ' filter above tests QtyShipped. For example, a batch line with
                            ' SOHQtyShipped 24 gives Qty 24, or -24 when bIsReversal is True.
                            ' TransactionQty follows the same rule.
                            If bIsReversal Then
                                typTransaction.Qty = typBatchDetail.SOHQtyShipped * -1
                            Else
                                typTransaction.Qty = typBatchDetail.SOHQtyShipped
                            End If
                            typTransaction.TransactionDate = Now
                            typTransaction.TransactionType = StockTransType.STOCKADJUST
                            typTransaction.UserID = typConnection.chlHandler.UserID
                            typTransaction.ReasonID = lReasonID
                            typTransaction.UOMID = lUOMID
                            If bIsReversal Then
                                typTransaction.TransactionQty = typBatchDetail.SOHQtyShipped * -1
                            Else
                                typTransaction.TransactionQty = typBatchDetail.SOHQtyShipped
                            End If
                            typTransaction.DocumentDate = typSalesOrder.DespatchDate
                            typTransaction.UseByDate = typBatchDetail.UseByDate
                            typTransaction.MfgDate = typBatchDetail.MfgDate
                            ' Reference takes the form OrderNo-BackOrderNo, so order 1001 back
                            ' order 2 gives "1001-2".
                            typTransaction.Reference = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo
                            typTransList.Add(typTransaction)
                        End If
                    Next
                End If
            Next

            ' An empty list returns True, so an order with no matching WMS products does not fail
            ' despatch. Otherwise the transactions are inserted first and stock levels are updated
            ' second, with negative stock not allowed.
            If typTransList.Count > 0 Then
                Dim bSuccess As Boolean

                bSuccess = clsStockTransaction.InsertStockTransactions(typTransList, typConnection)


                If bSuccess Then
                    bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(typTransList, typConnection, False, False)
                End If
                Return bSuccess
            Else
                'so no stock transactions need to be created.
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Resolves a sales order for AdvancedTextBox either by ID or by code. The code is OrderNo and
    ''' BackOrderNo joined by a hyphen. On success the ByRef lID and sCode receive the found values
    ''' and sDescription is cleared. It returns False when nothing is found, when more than one
    ''' order matches, or on error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Int64, _
                       ByRef sCode As String, _
                       ByRef sDescription As String, _
                       ByVal sSearch1 As String, _
                       ByVal sSearch2 As String, _
                       ByVal eSearch As AdvancedTextBox.eSearchField, _
                       ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Dim sSQL As String
        Dim dsDataset As DataSet
        Dim iDatasetIsEmpty As DBConnector.TrueFalseErrorType

        Try

            sSQL = ""
            ' A code search wraps the query in a derived table. The outer WHERE can then filter on
            ' the concatenated alias, and TOP 2 is enough to prove whether the match is unique.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                'we are going to restrict the result to two records, and use
                'them to look at the uniqueness of the results
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
            sSQL &= " FROM "
            sSQL &= "   [SalesOrder] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search is a direct key lookup and needs no uniqueness check.
                sSQL &= " WHERE [SalesOrder].[ID] = " & lID
            Else
                'we must be searching by OrderNo
                sSQL &= " ) As [SalesOrder] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' Only a Code search adds a condition. sCode must be the full combined
                        ' value, for example "1001-2", because it is compared against the
                        ' concatenated alias. Str2SQL quotes it for the statement.
                        sSQL &= " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            'run the sql
            dsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

            iDatasetIsEmpty = chlHandler.DatabaseObject.DatasetIsEmpty(dsDataset)

            ' DatasetIsEmpty gives three outcomes. An error is reported and returns False, no rows
            ' returns False, and rows go on to the uniqueness check.
            Select Case iDatasetIsEmpty
                Case DBConnector.TrueFalseErrorType.Error 'HAS ERROR
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True 'NO ROWS 
                    Return False
                Case DBConnector.TrueFalseErrorType.False 'HAS ROWS
                    'get the values
                    If dsDataset.Tables(0).Rows.Count > 1 Then
                        'we haven't been able to uniquely identify a record, so exit
                        Return False
                    End If

                    ' sCode is overwritten with the combined order number from the database. The
                    ' caller therefore gets the stored form even when the search was by ID.
                    sCode = CStr(dsDataset.Tables(0).Rows(0)("OrderNo"))
                    sDescription = ""
                    lID = CLng(dsDataset.Tables(0).Rows(0)("ID"))

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, or when the Select Case matched no branch.
        Return False

    End Function

    ''' <summary>
    ''' Cancels one sales order and undoes its stock, quote, consignment, voucher and pro-forma
    ''' effects. When bWithinTxn is True the caller owns the transaction, and nothing is committed
    ''' or rolled back here. bShowPaymentWarning False skips the payment prompt. The method returns
    ''' False when the order is already cancelled, has any other financial status than NonInvoiced,
    ''' Priced or NonInvoiceable, when the user declines, or when any step fails.
    ''' </summary>
    Public Shared Function CancelSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bShowPaymentWarning As Boolean = True) As Boolean

        Dim sSQL As String
        Dim bSuccess As Boolean

        Dim dsTemp As DataSet
        Dim typSalesOrder As cls_SalesOrder
        Dim typOldSalesOrder As cls_SalesOrder

        Try
            ' The default-value cache is shared across calls and created on first use. It is read
            ' later for the UPDATE_CONSIGNMENT setting.
            If _typDefault Is Nothing Then
                _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            End If

            typSalesOrder = GetSalesOrderDetail(lSalesOrderID, typConnection)

            If typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Cancelled, typConnection) Then
                'WARNING ONLY: This Sales Order has already been cancelled, so there is nothing to do.
                typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Only NonInvoiced, Priced and NonInvoiceable may proceed; the empty Case lets them
            ' through.
            Select Case clsSalesOrderFinancialStatusVariables.GetEnumValue(typSalesOrder.FinancialStatusID, typConnection)
                Case eSalesOrdFinancialStatus.NonInvoiced, eSalesOrdFinancialStatus.Priced, eSalesOrdFinancialStatus.NonInvoiceable
                Case Else
                    'WARNING ONLY: This Sales Order cannot be cancelled, as it has been fully/partially invoiced, so contact your supervisor.
                    typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_2", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            If bShowPaymentWarning Then
                ' "Not <= 0" means the order has a pro-forma invoice. The check looks for a cash
                ' receipt against that invoice that has the status held in NumField1 of the
                ' CASH_RECEIPT_STATUS parameter. If one is found, the user must confirm.
                If Not typSalesOrder.ProFormaInvoiceID <= 0 Then
                    sSQL = "SELECT TOP 1 ID FROM FMS_CashReceiptsHeader WHERE ProFormaInvoiceID = " & typSalesOrder.ProFormaInvoiceID
                    sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ManageParameters.ReturnTypes.NumField1, False)

                    dsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        Case DBConnector.TrueFalseErrorType.False
                            'the sales order has been paid, but hasn't been transferred into the FMS
                            'this warning is disabled once the payment transfers into FMS has been cashed in.
                            'WARNING: "This Sales Order has outstanding payments, before you can cancel it 
                            'you must either cancel the transfer into the FMS or remove the paperwork for 
                            'the payment from the system.  Are you sure you want to cancel this Sales Order ?"
                            If typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_3", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return False
                    End Select
                End If
            End If

            ' A snapshot of the order as loaded. It is handed to CancelAssocMasterBatches after
            ' the database changes have been made.
            typOldSalesOrder = typSalesOrder.Clone(typConnection)

            ' Opens a transaction only when the caller has not already done so. If it cannot be
            ' started, nothing has been changed yet.
            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then Return False
            End If

            'update order
            sSQL = " UPDATE SalesOrder_Quote "
            ' The linked quote is set back to Priced. This statement must run before the order
            ' update in the same batch, because its join depends on SalesOrder.QuoteID, which the
            ' next statement sets to 0.
            sSQL &= " SET "
            sSQL &= " FinancialStatusID = " & clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.Priced, typConnection)
            sSQL &= " FROM SalesOrder_Quote INNER JOIN SalesOrder ON (SalesOrder.QuoteID = SalesOrder_Quote.ID AND SalesOrder.ID = " & lSalesOrderID & ")" & vbCrLf & vbCrLf

            ' Both statuses become Cancelled, and the quote and pro-forma links are cleared.
            ' typSalesOrder still holds the old values, which the later steps depend on.
            sSQL &= " UPDATE SalesOrder "
            sSQL &= " SET OperationalStatusID = " & clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Cancelled, typConnection)
            sSQL &= ", FinancialStatusID = " & clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.Cancelled, typConnection)
            sSQL &= ", LastUserID = " & typConnection.chlHandler.UserID
            sSQL &= ", LastUpdated = GetDate() " & vbCrLf
            sSQL &= ", OrderChangedDate = GetDate() " & vbCrLf
            sSQL &= ", QuoteID = 0 "
            sSQL &= ", ProFormaInvoiceID = 0 "
            sSQL &= " WHERE ID = " & lSalesOrderID

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess And typSalesOrder.SalesOrderLines.Count > 0 Then
                ' Only the first line's consignment is updated, and only when it exists and the
                ' UPDATE_CONSIGNMENT default is Yes.
                If typSalesOrder.SalesOrderLines(0).ConsignmentID > 0 And _typDefault.GetValue_DefaultValue("UPDATE_CONSIGNMENT") = clsYesNoVar.Yes(typConnection) Then
                    bSuccess = clsConsignment.UpdateConsigmmentStatus(typSalesOrder.SalesOrderLines(0).ConsignmentID, eConsignOperStatus.Cancelled, typConnection, eConsignFinStatus.Cancelled, True, False, DateTime.MinValue)
                End If
            End If

            ' The branch uses the status as loaded. A despatched order gets cancelling stock
            ' transactions. Any other order has its stock commitments rolled back and is added to
            ' recent products.
            If typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Despatched, typConnection) Then
                If bSuccess Then
                    bSuccess = CreateCancellingTransactions(typSalesOrder, 0, typConnection, False)
                End If
            Else
                sSQL = clsSalesOrderLine.GetSQL_RollbackCommitments(typSalesOrder.ID, typSalesOrder.DispatchBinID, _
                                                                    typSalesOrder.OperationalStatusID, typConnection, True, False)

                If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bSuccess Then bSuccess = clsSalesOrderLine.AddOrderToRecentProduct(typSalesOrder.ID, typSalesOrder.WarehouseID, typConnection)
            End If

            ' Voucher transactions are deactivated first and the vouchers themselves second; the
            ' second step runs only if the first succeeds.
            If bSuccess Then
                sSQL = clsVoucherTxn.GetSQL_DeactivateVoucher_BySalesOrder(typSalesOrder.ID, eVoucherTxnType.Cancelled, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bSuccess Then
                    sSQL = clsVouchers.GetSQL_DeactivateVoucher_BySalesOrder(typSalesOrder.ID, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' Uses the pro-forma ID from the loaded object, since the database column was already
            ' set to 0. Cash receipts are detached from that invoice and its header is set to
            ' Cancelled, in one batch.
            If bSuccess AndAlso Not typSalesOrder.ProFormaInvoiceID <= 0 Then
                sSQL = "UPDATE FMS_CashReceiptsHeader SET ProFormaInvoiceID = 0, PaymentReference = '' WHERE ProFormaInvoiceID = " & typSalesOrder.ProFormaInvoiceID & vbCrLf
                'CANCEL THE PRO-FORMA INVOICE
                sSQL &= " UPDATE FMS_InvoiceHeader SET StatusID = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)
                sSQL &= " WHERE ID = " & typSalesOrder.ProFormaInvoiceID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Commit or rollback happens here only for a transaction this method opened. When the
            ' caller owns the transaction, a failure is returned as False and left for the caller
            ' to roll back.
            If Not bWithinTxn Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction
                End If

                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            If bSuccess Then
                ' Runs after the commit, so its failure makes the method return False even though
                ' the order itself stays cancelled.
                bSuccess = clsSalesOrderMakeProduct.CancelAssocMasterBatches(typOldSalesOrder, typConnection)
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Rolls back only a transaction this method started; a caller-owned transaction is
            ' left open.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            bSuccess = False
        End Try

        Return bSuccess

    End Function

End Class
