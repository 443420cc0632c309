' Reverses the stock and cost effects of a received purchase order, and builds queries and
' datasets used to check stock and to distribute order amounts to GL accounts.
' CreateCancellingTransactions loads the order's lines and batch details into the order object. It
' then rolls back cost records using the configured cost update method, posts negative stock
' transactions and updates stock levels, and finally creates stock transfer adjustments for
' transfer orders. WouldReversalMakeStockNegative is a separate pre-check that returns the
' affected product codes through a ByRef string. The GetDistributionDetail overloads total line
' and extra-charge amounts per GL account. The shared fields _lSundryTypeID, _typINVDefaults and
' _typPODefaults are filled on first use and reused on later calls. Errors go to the connection's
' handler and are signalled to the caller by False or Nothing.
Imports System.Reflection
Imports System.Text
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Enums
Imports ManageParameters

Partial Public Class clsPurchaseOrder
    Implements iGetDetails

#Region "Functions"


#Region "FUNCTION: CreateCancellingTransactions"
    ''' <summary>
    ''' Returns True at once for sundry orders and False on any load, cost or stock failure. As a
    ''' side effect, it replaces typPurchaseOrder.PurchaseOrderLines and fills each line's
    ''' BatchDetailLines before the cost update calls, which receive the whole order object.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars, ByVal ePurchaseOrderType As ePurchaseOrderType) As Boolean

        Dim bResult As Boolean
        Dim nLinesLoop As Integer
        Dim nBatchesLoop As Integer

        Dim bIncludeFreight As Boolean = False
        Dim bAllowNegativeStock As Boolean
        Dim eCostUpdateMethod As eCostUpdateMethod
        Try

            ' These general WMS defaults are read again on every call, unlike the inventory
            ' pricing defaults, which are cached in a shared field.
            Dim typDefaults As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            'CREATE ADJUSTMENT & TRANSACTIONS

            If _lSundryTypeID = 0 Then
                ' The ID is looked up once and kept in the shared field; zero means it has not
                ' been resolved yet.
                _lSundryTypeID = typConnection.prmParameters.GetParamID(ADOVar.sParameter_PURCHASE_ORDER_TYPE, SearchParam_Types.Code, clsParamVar.cSundry, SearchParam_SortByTypes.ID)
            End If

            ' Sundry orders are left with nothing to reverse and report success.
            If typPurchaseOrder.OrderTypeID = _lSundryTypeID Then
                Return True
            End If

            ' Val turns an unparsable setting into 0, so any value other than the Yes parameter
            ' leaves negative stock disallowed.
            If CLng(Val(typDefaults.GetValue(ADOVar.sDefault_ALLOW_NEGATIVE, clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                bAllowNegativeStock = True
            Else
                bAllowNegativeStock = False
            End If

            If ePurchaseOrderType = DBStructure.ePurchaseOrderType.Indent Then 'Because Purchase Indents are non-inventory - we do not want to restrict stock levels as we do not update the stock levels
                bAllowNegativeStock = True
            End If

            'Get PO lines

            Dim viewLines As DataView = clsPurchaseOrderLine.GetPurchaseOrderLines(typPurchaseOrder.ID, False, typConnection, "grdPurchaseOrderProduct")
            ' An order with no lines is treated as an error: it is reported and False is returned
            ' before anything is written.
            If clsCommonFunctions.IsDataViewEmpty(viewLines, typConnection) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            'Get PO line batch details
            Dim viewBatchDetails As DataView = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection, "grdPurchaseOrderBatches")
            ' A missing batch view returns False without reporting. An empty table passes, and
            ' then no stock transactions are built.
            If (viewBatchDetails Is Nothing) OrElse (viewBatchDetails.Table Is Nothing) Then
                Return False
            End If

            ' The pricing defaults are created once and shared by every later call.
            If _typINVDefaults Is Nothing Then
                _typINVDefaults = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
            End If

            ' Any previous lines array is discarded. The view is known to be non-empty here, so
            ' the array has at least one slot.
            ReDim typPurchaseOrder.PurchaseOrderLines(viewLines.Count - 1)
            For nLinesLoop = 0 To viewLines.Count - 1
                typPurchaseOrder.PurchaseOrderLines(nLinesLoop) = clsPurchaseOrderLine.Populate_PurchaseOrderLine(viewLines, typConnection, nLinesLoop)

                With typPurchaseOrder.PurchaseOrderLines(nLinesLoop)

                    ' The filter column name is the line table constant followed by "ID". It
                    ' restricts the batch view to the current line, so each line collects only its
                    ' own batches.
                    viewBatchDetails.RowFilter = ADOVar.LANTAVIA_DB_SCHEMA_TABLE_PURCHASE_ORDER_LINE & "ID = " & .ID

                    For nBatchesLoop = 0 To viewBatchDetails.Count - 1
                        ' Batches are appended to whatever BatchDetailLines the populated line
                        ' already holds.
                        .BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(viewBatchDetails, typConnection, nBatchesLoop))
                    Next

                End With
            Next

            ' Stock transfers skip cost record updates entirely. Only the Average and LastCost
            ' methods below change costs.
            If ePurchaseOrderType <> ePurchaseOrderType.StockTransfer Then
                eCostUpdateMethod = clsCostUpdateMethodVar.GetEnumValue(Val(_typINVDefaults.GetValue(ADOVar.sDefault_BUY_COST_UPDATE_METHOD, clsDefaultValueVar.EnumReturnValue.DefaultValue)), typConnection)
                If eCostUpdateMethod = DBStructure.eCostUpdateMethod.Average OrElse eCostUpdateMethod = DBStructure.eCostUpdateMethod.LastCost Then 'Update Cost Record
                    If typPurchaseOrder.OverseasOrder Then
                        ' Freight inclusion depends on the order's OverseasOrder flag. For
                        ' example, an overseas order with the overseas setting Yes includes
                        ' freight, whatever the local setting says.
                        If CLng(Val(_typINVDefaults.GetValue(ADOVar.sDefault_OVERSEAS_INC_FREIGHT, clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                            bIncludeFreight = True
                        End If
                    Else
                        If CLng(Val(_typINVDefaults.GetValue(ADOVar.sDefault_LOCAL_INC_FREIGHT, clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                            bIncludeFreight = True
                        End If
                    End If

                    If eCostUpdateMethod = DBStructure.eCostUpdateMethod.Average Then
                        bResult = clsPurchaseOrderLine.UpdateAverageCost(typPurchaseOrder, True, bIncludeFreight, typConnection)
                    ElseIf eCostUpdateMethod = DBStructure.eCostUpdateMethod.LastCost Then
                        bResult = clsPurchaseOrderLine.UpdateLastCost(typPurchaseOrder, True, bIncludeFreight, typConnection)
                    End If

                    ' A failed cost update stops the method before any stock transaction is
                    ' inserted, so no stock is moved.
                    If Not bResult Then
                        Return False
                    End If

                End If
            End If

            '*********************************************************************************************************
            'Create Stock Transactions
            viewBatchDetails.RowFilter = ""

            ' The batch filter was cleared just above, so this loop visits every batch row of the
            ' order rather than the last line's batches only.
            Dim viewRowView As DataRowView
            Dim stockTransaction As cls_WMS_StockTransaction
            ' The list starts empty and grows by one slot per qualifying batch. For example, three
            ' inventory batches end with Length 3.
            Dim lstTransactions() As cls_WMS_StockTransaction = New cls_WMS_StockTransaction() {}

            For nBatchesLoop = 0 To viewBatchDetails.Count - 1
                viewRowView = viewBatchDetails.Item(nBatchesLoop)
                ' viewLines is narrowed to the batch's parent line. Item(0) below then reads that
                ' single line's product, inventory flag and UOM.
                viewLines.RowFilter = "ID = " & viewRowView.Item(ADOVar.LANTAVIA_DB_Col_PurchaseOrderLineID)

                'Only Create a stock transaction if the product is an inventory product and the qty has changed
                If viewLines.Item(0).Item(ADOVar.LANTAVIA_DB_Col_NonInventory) = YesNoType.No And viewLines.Item(0).Item("QtyReceived") <> 0 Then
                    ' Reached only for inventory lines whose QtyReceived is non-zero; other
                    ' batches produce no transaction.
                    stockTransaction = New cls_WMS_StockTransaction()
                    stockTransaction.PrincipalID = typPurchaseOrder.PrincipalID
                    stockTransaction.ProductID = viewLines.Item(0).Item(ADOVar.LANTAVIA_DB_Col_ProductID)
                    stockTransaction.WarehouseID = typPurchaseOrder.WarehouseID
                    stockTransaction.BinLocationID = viewRowView.Item(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_BinLocationID)
                    stockTransaction.Serial_Batch = viewRowView.Item(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_SerialBatch).ToString()
                    stockTransaction.GradeID = viewRowView.Item(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_GradeID)

                    If Not IsDBNull(viewRowView(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_UseByDate)) Then
                        stockTransaction.UseByDate = viewRowView(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_UseByDate)
                    End If

                    If Not IsDBNull(viewRowView(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_MfgDate)) Then
                        stockTransaction.MfgDate = viewRowView(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_MfgDate)
                    End If

                    ' The reversal is carried only by the sign. A batch with 10 SOH units received
                    ' gives Qty -10, and TransactionQty negates the batch QtyReceived that pairs
                    ' with the line's ProductUOMID.
                    stockTransaction.Qty = viewRowView.Item(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_SOHQtyReceived) * -1
                    ' TransactionDate records when the reversal ran, while DocumentDate keeps the
                    ' order's receipt date.
                    stockTransaction.TransactionDate = Now
                    stockTransaction.DocumentDate = typPurchaseOrder.ReceiptDate
                    ' The type stays STOCKRECEIPT and ReferenceID is the order ID; only the
                    ' negative quantities distinguish these rows from the receipt.
                    stockTransaction.TransactionType = StockTransType.STOCKRECEIPT
                    stockTransaction.ReferenceID = typPurchaseOrder.ID
                    stockTransaction.UserID = typConnection.chlHandler.UserID
                    stockTransaction.UOMID = viewLines(0).Item("ProductUOMID")
                    stockTransaction.TransactionQty = viewRowView(ADOVar.LANTAVIA_DB_Col_PurchaseOrderBatchDetail_QtyReceived) * -1
                    ReDim Preserve lstTransactions(lstTransactions.Length)
                    lstTransactions(lstTransactions.Length - 1) = stockTransaction

                End If
            Next nBatchesLoop

            ' Stock levels are updated only after all transactions insert successfully. When there
            ' are no transactions, the step counts as success.
            If lstTransactions.Length > 0 Then

                bResult = clsStockTransaction.InsertStockTransactions(lstTransactions.ToList(), typConnection)

                If bResult = True Then

                    ' bAllowNegativeStock, which is forced True for indents, decides whether
                    ' levels may be pushed below zero.
                    bResult = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, bAllowNegativeStock, False)
                End If

            Else
                bResult = True
            End If

            '***************************************************************
            'Check to see if we are creating a Stock Transfer Adjust Table
            If bResult And typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, ADOVar.sParameter_PURCHASE_ORDER_TYPE, ePurchaseOrderType.StockTransfer) Then
                ' This runs only if the earlier steps succeeded and the order type matches the
                ' stock transfer parameter. Because the condition uses And, GetID is evaluated
                ' even when bResult is already False.
                bResult = clsPurchaseOrderLine.CreateStockTransferAdjustTransactions(typPurchaseOrder, typConnection, False, bIsReverse:=True)
            End If

        Catch ex As Exception
            ' The error is reported, and the function returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        ' bResult also stays at its value from the stock steps when no transfer adjustment is
        ' needed.
        Return bResult

    End Function
#End Region
    ''' <summary> 
    ''' Checks the stock level for all specified Purchase Order lines affected by the Reversal.
    ''' If STOCK is a non nil positive amount, but is less than the amount being adjusted OUT (i.e purchase order being reversed),
    ''' the product code is added to sAffectedProducts. Returns FALSE only when an error occurs.
    ''' </summary>
    Public Shared Function WouldReversalMakeStockNegative(ByVal lPurchaseOrderID As Long, ByRef sAffectedProducts As String, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String

        Try

            sSQL = ""
            ' Returns one row per order line whose product's warehouse stock record has positive
            ' SOHQty below the line's SOHQtyReceived. For example, SOH 4 against 10 received is
            ' listed, while SOH 0 or SOH 12 is not. Products with no WMS_ProdWH row for the
            ' order's warehouse and principal are not listed.
            sSQL = "SELECT Product.Code from PurchaseOrder "
            sSQL = sSQL & " INNER JOIN PurchaseOrderLine ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL = sSQL & " INNER JOIN Product ON Product.ID = PurchaseOrderLine.ProductID "
            sSQL = sSQL & " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = PurchaseOrderLine.ProductID "
            sSQL = sSQL & " AND WMS_ProdWH.WarehouseID = PurchaseOrder.WarehouseID "
            sSQL = sSQL & " AND WMS_ProdWH.PrincipalID = PurchaseOrder.PrincipalID "
            sSQL = sSQL & " WHERE PurchaseOrder.ID = " & lPurchaseOrderID
            sSQL = sSQL & " AND WMS_ProdWH.SOHQty > 0 "
            sSQL = sSQL & " AND WMS_ProdWH.SOHQty < PurchaseOrderLine.SOHQtyReceived "

            Dim dsStockCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result skips both cases and returns True, leaving sAffectedProducts
            ' unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsStockCheck)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    For Each dr As DataRow In dsStockCheck.Tables(0).Rows
                        ' Codes are added after any text the caller passed in. Each code is
                        ' tab-prefixed, and a CRLF is inserted only when the string is already
                        ' non-empty.
                        If sAffectedProducts <> "" Then
                            sAffectedProducts = sAffectedProducts & vbCrLf
                        End If
                        sAffectedProducts = sAffectedProducts & vbTab & dr.Item("Code").ToString
                    Next
            End Select
            ' True here only means the check ran; the caller must inspect sAffectedProducts to
            ' know whether any product is affected.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, which has already been reported.
        Return False

    End Function

#Region "UpdatePrintedFlag"
    ''' <summary>
    ''' Sets the order's printed flag to the Yes value. Failures are reported but not returned, so
    ''' callers cannot tell whether the update happened.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lPurchaseOrderID As Long,
                                        ByVal typConnection As clsConnectionVars)

        Dim sSQL As String

        Try
            sSQL = ""
            sSQL = "UPDATE " & ADOVar.LANTAVIA_DB_SCHEMA_TABLE_PURCHASE_ORDER
            sSQL = sSQL & " SET " & ADOVar.LANTAVIA_DB_Col_PrintedFlag & " = " & YesNoType.Yes
            sSQL = sSQL & " WHERE ID = " & lPurchaseOrderID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region
    ''' <summary> 
    ''' Loads the used General Ledger Accounts for the given Purchase Order into a Dataset
    ''' for use in the GL Import process
    ''' </summary>
    ''' <returns>A DataSet with one row per GL Account and Currency</returns> 
    Public Shared Function GetDistributionDetail(ByVal lPurchaseOrderID As Long,
                                                 ByVal typConnection As clsConnectionVars) As DataSet

        Try
            Dim sSQL As String = ""
            ' The outer query sums the union of order lines and extra charges, producing one row
            ' per GLAccountID and CurrencyID pair.
            sSQL = " SELECT " & vbNewLine
            sSQL &= "   SUM(Tax) AS Tax " & vbNewLine
            sSQL &= " , SUM(PreDiscountTax) AS PreDiscountTax " & vbNewLine
            sSQL &= " , SUM(PreDiscountAmount) AS PreDiscountAmount " & vbNewLine
            sSQL &= " , SUM(LocalExtendedCost) AS LocalExtendedCost " & vbNewLine
            sSQL &= " , SUM(LineExtendedCost) AS LineExtendedCost " & vbNewLine
            sSQL &= " , SUM(DiscountAmount) AS DiscountAmount " & vbNewLine
            sSQL &= " , GLAccountID " & vbNewLine
            sSQL &= " , CurrencyID " & vbNewLine
            sSQL &= " FROM (" & vbNewLine
            sSQL &= "   SELECT " & vbNewLine
            ' A line's GL account comes from its purchase category parameter's NumField1, while
            ' extra charges use their charge parameter's NumField2.
            sSQL &= "       P_Category.NumField1 AS GLAccountID " & vbNewLine
            sSQL &= "     , POL.Tax " & vbNewLine

            If _typPODefaults Is Nothing Then _typPODefaults = New clsDefaultValueVar(typConnection, ADOVar.sDefault_PURCHASE_ORDER)

            ' With the import-discount default set to Yes, amounts are rebuilt from quantities:
            ' QtyReceived once the status is Receipted, otherwise QtyOrdered.
            If _typPODefaults.GetValue_DefaultValue(ADOVar.sDefault_PURCHASE_ORDER_IMPORT_DISCOUNT) = clsYesNoVar.Yes(typConnection) Then
                Dim sQtyRcvd As String = "CASE WHEN PO_Status.NumField1 = " & ePurchaseOrderStatus.Receipted & " THEN POL.QtyReceived ELSE POL.QtyOrdered END"
                ' For example, 5 received at UnitCost 20 with a 10 tax rate gives 5*(20*10/100) =
                ' 10; adding DiscountAmount 2 and subtracting Tax 8 gives 4.
                sSQL &= "     , " & sQtyRcvd & " * (POL.UnitCost * P_Tax.NumField1 / 100) + POL.DiscountAmount - POL.Tax AS PreDiscountTax" & vbNewLine
                sSQL &= "     , POL.LineTotal AS PreDiscountAmount" & vbNewLine
                sSQL &= "     , " & sQtyRcvd & " * POL.LocalUnitCost AS LocalExtendedCost" & vbNewLine
                sSQL &= "     , " & sQtyRcvd & " * POL.UnitCost AS LineExtendedCost" & vbNewLine
                sSQL &= "     , POL.DiscountAmount" & vbNewLine
            Else
                ' Otherwise the stored extended costs are used and the discount-related columns
                ' are zero.
                sSQL &= "     , 0 AS PreDiscountTax " & vbNewLine
                sSQL &= "     , 0 AS PreDiscountAmount " & vbNewLine
                sSQL &= "     , POL.LocalExtendedCost " & vbNewLine
                sSQL &= "     , POL.LineExtendedCost" & vbNewLine
                sSQL &= "     , 0 AS DiscountAmount" & vbNewLine
            End If

            sSQL &= "     , PO.CurrencyID " & vbNewLine
            sSQL &= "   FROM PurchaseOrderLine POL " & vbNewLine
            sSQL &= "   LEFT JOIN PurchaseOrder PO ON PO.ID = POL.PurchaseOrderID " & vbNewLine
            sSQL &= "   LEFT JOIN Param AS P_Category ON P_Category.ID = POL.PurchaseCategoryID" & vbNewLine
            sSQL &= "   LEFT JOIN Param PO_Status ON PO.StatusID = PO_Status.ID " & vbNewLine
            sSQL &= "   LEFT JOIN Param P_Tax ON POL.TaxID = P_Tax.ID" & vbNewLine
            sSQL &= "   WHERE POL.PurchaseOrderID = " & lPurchaseOrderID & vbNewLine
            sSQL &= "   UNION ALL " & vbNewLine
            sSQL &= "   SELECT " & vbNewLine
            sSQL &= "       P_Charge.NumField2 AS GLAccountID " & vbNewLine
            sSQL &= "     , POEC.Tax " & vbNewLine
            sSQL &= "     , 0 AS PreDiscountTax " & vbNewLine
            sSQL &= "     , 0 AS PreDiscountAmount " & vbNewLine
            sSQL &= "     , POEC.LocalChargeTotal AS LocalExtendedCost " & vbNewLine
            sSQL &= "     , POEC.ChargeTotal AS LineExtendedCost " & vbNewLine
            sSQL &= "     , 0 AS DiscountAmount " & vbNewLine
            sSQL &= "     , PO.CurrencyID " & vbNewLine
            sSQL &= "   FROM PurchaseOrderExtraCharges POEC " & vbNewLine
            sSQL &= "   LEFT JOIN PurchaseOrder PO ON PO.ID = POEC.PurchaseOrderID " & vbNewLine
            sSQL &= "   LEFT JOIN Param AS P_Charge ON P_Charge.ID = POEC.ChargeID " & vbNewLine
            sSQL &= "   WHERE POEC.PurchaseOrderID = " & lPurchaseOrderID & vbNewLine
            ' Only charges whose parameter has FlagField1 = 0 are included in the distribution.
            sSQL &= "   AND P_Charge.FlagField1 = 0 " & vbNewLine
            sSQL &= " ) AS Lines " & vbNewLine
            sSQL &= " GROUP BY GLAccountID, CurrencyID " & vbNewLine

            Dim dsGLDetail As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty dataset is still returned to the caller; only a query error returns
            ' Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsGLDetail)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return Nothing
                Case Else
                    'Continue as normal
            End Select

            Return dsGLDetail

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Takes several orders at once and also groups by WarehouseID, so totals are split per
    ''' warehouse as well as per account and currency.
    ''' </summary>
    Public Shared Function GetDistributionDetail(lstlPurchaseOrderIDs As List(Of Long), typConnection As clsConnectionVars) As DataSet

        Try
            Dim sb As New Text.StringBuilder
            sb.AppendLine("SELECT")
            sb.AppendLine("SUM(Tax) AS Tax")
            sb.AppendLine(", SUM(PreDiscountTax) AS PreDiscountTax")
            sb.AppendLine(", SUM(PreDiscountAmount) AS PreDiscountAmount")
            sb.AppendLine(", SUM(LocalExtendedCost) AS LocalExtendedCost")
            sb.AppendLine(", SUM(LineExtendedCost) AS LineExtendedCost")
            sb.AppendLine(", SUM(DiscountAmount) AS DiscountAmount")
            sb.AppendLine(", GLAccountID")
            sb.AppendLine(", WarehouseID")
            sb.AppendLine(", CurrencyID")
            'detail
            sb.AppendLine("FROM (")
            sb.AppendLine("SELECT P_Category.NumField1 AS GLAccountID")
            sb.AppendLine(", PurchaseOrderLine.Tax")

            If _typPODefaults Is Nothing Then _typPODefaults = New clsDefaultValueVar(typConnection, ADOVar.sDefault_PURCHASE_ORDER)
            If _typPODefaults.GetValue_DefaultValue(ADOVar.sDefault_PURCHASE_ORDER_IMPORT_DISCOUNT) = clsYesNoVar.Yes(typConnection) Then
                Dim sQtyRcvd As String = "CASE WHEN PO_Status.NumField1 = " & ePurchaseOrderStatus.Receipted & " THEN PurchaseOrderLine.QtyReceived ELSE PurchaseOrderLine.QtyOrdered END"
                ' In this overload PreDiscountTax is quantity times LocalUnitCost times the tax
                ' rate, with no discount or tax adjustment. For example, 5 at 20 with rate 10
                ' gives 10.
                sb.AppendLine(", " & sQtyRcvd & " * PurchaseOrderLine.LocalUnitCost * P_Tax.NumField1 / 100 AS PreDiscountTax")
                sb.AppendLine(", PurchaseOrderLine.LineTotal AS PreDiscountAmount")
                sb.AppendLine(", " & sQtyRcvd & " * PurchaseOrderLine.LocalUnitCost AS LocalExtendedCost")
                sb.AppendLine(", " & sQtyRcvd & " * PurchaseOrderLine.UnitCost AS LineExtendedCost")
                sb.AppendLine(", PurchaseOrderLine.DiscountAmount")
            Else
                sb.AppendLine(", 0 AS PreDiscountTax")
                sb.AppendLine(", 0 AS PreDiscountAmount")
                sb.AppendLine(", PurchaseOrderLine.LocalExtendedCost")
                sb.AppendLine(", PurchaseOrderLine.LineExtendedCost")
                sb.AppendLine(", 0 AS DiscountAmount")
            End If

            sb.AppendLine(", PurchaseOrder.WarehouseID")
            sb.AppendLine(", PurchaseOrder.CurrencyID")
            sb.AppendLine("FROM  PurchaseOrderLine")
            sb.AppendLine("LEFT JOIN Param P_Tax ON PurchaseOrderLine.TaxID = P_Tax.ID")
            sb.AppendLine("LEFT JOIN Param P_Category ON P_Category.ID = PurchaseOrderLine.PurchaseCategoryID")
            sb.AppendLine("LEFT JOIN PurchaseOrder ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID")
            sb.AppendLine("LEFT JOIN Param PO_Status ON PurchaseOrder.StatusID = PO_Status.ID")
            ' The IDs are joined with ", " by Aggregate. An empty list makes Aggregate throw, and
            ' the exception is reported and Nothing is returned.
            sb.AppendLine("WHERE PurchaseOrderLine.PurchaseOrderID IN (" & lstlPurchaseOrderIDs.Select(Function(x) x.ToString).Aggregate(Function(x, y) x & ", " & y).ToString & ")")

            'extra charges
            sb.AppendLine("UNION ALL")
            sb.AppendLine("SELECT P_Charge.NumField2 AS GLAccountID")
            sb.AppendLine(", PurchaseOrderExtraCharges.Tax")
            sb.AppendLine(", 0 AS PreDiscountTax")
            sb.AppendLine(", 0 AS PreDiscountAmount")
            ' Column names in a UNION come from the first SELECT, so these charge totals are
            ' summed as LocalExtendedCost and LineExtendedCost.
            sb.AppendLine(", LocalChargeTotal")
            sb.AppendLine(", ChargeTotal")
            sb.AppendLine(", 0 AS DiscountAmount")
            sb.AppendLine(", WarehouseID")
            sb.AppendLine(", CurrencyID")
            sb.AppendLine("FROM PurchaseOrderExtraCharges")
            sb.AppendLine("LEFT JOIN Param P_Charge ON P_Charge.ID = PurchaseOrderExtraCharges.ChargeID")
            sb.AppendLine("LEFT JOIN PurchaseOrder ON PurchaseOrderExtraCharges.PurchaseOrderID = PurchaseOrder.ID")
            sb.AppendLine("WHERE PurchaseOrderExtraCharges.PurchaseOrderID IN (" & lstlPurchaseOrderIDs.Select(Function(x) x.ToString).Aggregate(Function(x, y) x & ", " & y).ToString & ")")
            sb.AppendLine("AND P_Charge.FlagField1 = 0")
            sb.AppendLine(") AS Lines")

            ' Every non-aggregated column in the outer SELECT is listed here, as the grouping
            ' requires.
            sb.AppendLine("GROUP BY GLAccountID, WarehouseID, CurrencyID")

            Dim dsGLDetail As DataSet = typConnection.dbcConnector.GetDataSet(sb.ToString)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsGLDetail)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return Nothing
                Case Else
                    'Continue as normal
            End Select

            Return dsGLDetail

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Builds an INNER JOIN fragment that matches WMS_ProdWHBatchBin rows to the unpackaged stock
    ''' subquery by product, principal, warehouse, bin, batch and both dates.
    ''' </summary>
    Public Shared Function GetSQL_PackageExtraJoins(lPurchaseOrderID As Long, lWarehouseID As Long, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = "INNER JOIN ( " & vbNewLine

            sSQL &= GetSQL_UnpackagedStock(lPurchaseOrderID, lWarehouseID, typConnection)

            sSQL &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            sSQL &= " And JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            sSQL &= " And JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
            sSQL &= " And JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSQL &= " And JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            ' Plain equality is never true for NULL, so two missing dates are matched explicitly.
            ' These two clauses rely on their leading and trailing spaces instead of line breaks.
            sSQL &= " And (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate Or (JoinTable.UseByDate Is NULL And WMS_ProdWHBatchBin.UseByDate Is NULL)) "
            sSQL &= " And (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate Or (JoinTable.MfgDate Is NULL And WMS_ProdWHBatchBin.MfgDate Is NULL)) "
            ' Stock rows whose unpackaged quantity is zero are dropped by the join.
            sSQL &= " And JoinTable.Quantity <> 0 " & vbNewLine

        Catch ex As Exception
            ' On an exception, the fragment is replaced by an EXEC LogCriticalError statement
            ' naming this method, and that text is what gets returned.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

#End Region


End Class
