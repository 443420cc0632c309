' Reverses the stock and package effects of a customer order. CreateCancellingTransactions turns
' each of the order's batch detail rows into one or more stock transactions, inserts them, and
' then updates bin stock levels from the same list. UpdateCustomerOrderPackages does one of two
' things: it moves the order's batch details and packages to a given bin, or it voids and deletes
' the packages flagged as created after despatch. It then clears the flags on the remaining
' packages, adjusts pallet loads and removes the after-despatch package links. Both methods report
' exceptions through the connection's error handler instead of throwing them.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters.CustomerOrder
Imports ManageParameters
Imports AdvancedSearch
Imports AdvancedTextBox
Imports PrintPreview

Partial Public Class clsCustomerOrder
    Implements iGetDetails


#Region " Private Methods for Procedures "
    ''' <summary>
    ''' Builds stock transactions from the order's batch details and posts them. dtsLines must hold
    ''' the order lines with ID, ProductID, TraceabilityID and ProductUOMID columns, because every
    ''' batch row is looked up there by CustomerOrderLineID. With bReversePick, each row gives a
    ''' negative STOCKPICK at the despatch bin plus a positive copy at the row's own bin. Without
    ''' it, each row gives a positive STOCKDESPATCH. Returns the result of the insert and
    ''' stock-level calls.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typCustomerOrder As cls_CustomerOrder, _
                                                         ByVal dtsLines As DataSet, _
                                                         ByVal bReversePick As Boolean, _
                                                         ByVal typConnection As clsConnectionVars, _
                                                         ByVal lNewStatusID As Long) As Boolean
        Dim bUseDespatchBin As Boolean = False
        Try
            Dim Counter1 As Integer
            Dim dtsLineBatches As DataSet
            Dim dtsBatches As DataSet
            Dim dvBatches As DataView
            Dim dvLineBins As DataView
            Dim lstTrans As List(Of cls_WMS_StockTransaction) = New List(Of cls_WMS_StockTransaction)(0)
            Dim typTransaction As cls_WMS_StockTransaction
            Dim TraceabilityRule As cls_ProductTraceability = Nothing

            ' Moving the order to Picked makes the despatch transactions hit the order's despatch
            ' bin instead of each row's own bin.
            If lNewStatusID = clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Picked, typConnection) Then
                bUseDespatchBin = True
            End If

            ' Batch details give one transaction source per row. An empty result is reported
            ' through the error handler, using the connector's last exception, and stops the
            ' method before anything is written.
            dtsLineBatches = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLineBatches) = TriState.True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return (False)
            End If

            ' These document batches are only consumed by the special-traceable split below, but
            ' an empty set still aborts the whole method.
            dtsBatches = clsProductBatch.GetDocumentBatches(ReferenceType.CUSTOMERORDER, typCustomerOrder.ID, typConnection)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsBatches) = TriState.True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return (False)
            End If
            dvBatches = New DataView(dtsBatches.Tables(0))
            ' Filtering this view per row finds the row's order line. dvLineBins(0) is then read
            ' without a count check, so a batch row whose line is absent from dtsLines throws and
            ' ends in the Catch.
            dvLineBins = New DataView(dtsLines.Tables(0))

            For Counter1 = 0 To dtsLineBatches.Tables(0).Rows.Count - 1
                typTransaction = New cls_WMS_StockTransaction
                With dtsLineBatches.Tables(0).Rows(Counter1)
                    'Retrieve the transaction from the dataset
                    dvLineBins.RowFilter = "ID = " & .Item("CustomerOrderLineID")
                    ' The traceability rule comes from the order line, not from the batch row, so
                    ' all batches of one line share it.
                    TraceabilityRule = clsProductTraceability.GetProductTraceabilityRule(CLng(dvLineBins(0)("TraceabilityID")), typConnection)

                    typTransaction.PrincipalID = typCustomerOrder.PrincipalID
                    typTransaction.ProductID = CLng(.Item("ProductID"))
                    ' A batch row with ProductID 0 takes its product from the order line.
                    If typTransaction.ProductID = 0 Then
                        typTransaction.ProductID = CLng(dvLineBins.Item(0)("ProductID"))
                    End If
                    typTransaction.WarehouseID = typCustomerOrder.WarehouseID
                    ' Example: with bReversePick True, the first transaction targets
                    ' DispatchBinID. The mirror transaction added later goes back to the row's
                    ' BinLocationID.
                    If bReversePick Or bUseDespatchBin Then
                        typTransaction.BinLocationID = typCustomerOrder.DispatchBinID
                    Else
                        typTransaction.BinLocationID = CLng(.Item("BinLocationID"))
                    End If
                    typTransaction.Serial_Batch = .Item("SerialBatch").ToString
                    typTransaction.GradeID = CLng(.Item("GradeID"))
                    ' Use-by and manufacture dates are set only when present, so a DBNull leaves
                    ' the transaction's own default in place.
                    If Not IsDBNull(.Item("UseByDate")) Then
                        typTransaction.UseByDate = CDate(.Item("UseByDate"))
                    End If
                    If Not IsDBNull(.Item("MfgDate")) Then
                        typTransaction.MfgDate = CDate(.Item("MfgDate"))
                    End If
                    ' Qty comes from SOHQtyShipped and TransactionQty from QtyShipped. Both are
                    ' negated together for a reverse pick, so stock units and order units keep the
                    ' same sign.
                    If bReversePick Then
                        typTransaction.Qty = .Item("SOHQtyShipped") * -1
                    Else
                        typTransaction.Qty = .Item("SOHQtyShipped")
                    End If
                    typTransaction.DocumentDate = typCustomerOrder.DespatchDate
                    ' Year 1 is the default value of an unset Date, so an order without a despatch
                    ' date is dated today.
                    If typTransaction.DocumentDate.Year() = 1 Then typTransaction.DocumentDate = Today
                    typTransaction.TransactionDate = Now
                    If bReversePick Then
                        typTransaction.TransactionType = StockTransType.STOCKPICK
                    Else
                        typTransaction.TransactionType = StockTransType.STOCKDESPATCH
                    End If
                    typTransaction.ReferenceID = typCustomerOrder.ID
                    typTransaction.UserID = typConnection.chlHandler.UserID
                    typTransaction.UOMID = CLng(dvLineBins.Item(0).Item("ProductUOMID"))
                    If bReversePick Then
                        typTransaction.TransactionQty = .Item("QtyShipped") * -1
                    Else
                        typTransaction.TransactionQty = CDbl(.Item("QtyShipped"))
                    End If

                    typTransaction.PackageID = CLng(.Item("PackageID"))

                    ' Rows with zero stock quantity produce no transaction at all, including no
                    ' reverse-pick mirror.
                    If typTransaction.Qty <> 0 Then
                        ' Only despatches of products traced on the way out are split per traced
                        ' batch. Reverse picks and other products are added as a single
                        ' transaction.
                        If Not bReversePick AndAlso TraceabilityRule.IsSpecialTraceable AndAlso (TraceabilityRule.TraceableDuring = eTraceableWhen.InAndOut Or TraceabilityRule.TraceableDuring = eTraceableWhen.OutOnly) Then
                            Dim dblBinQtyRemaining As Decimal = CDec(typTransaction.Qty)

                            ' Filtering dvBatches selects the order line's batch rows that still
                            ' have quantity. The loop writes reduced quantities back into this
                            ' view, so a later batch row of the same line only sees what is left.
                            dvBatches.RowFilter = "DocumentLineID = " & dvLineBins(0)("ID") & " AND Quantity <> 0 "
                            For Each drvLine As DataRowView In dvBatches
                                ' Example: Qty 10 against batch rows of 4 and 8. The first row
                                ' gives a transaction of 4 and drops to 0, leaving 6. The second
                                ' row gives 6, keeps 2, and the loop exits.
                                If drvLine("Quantity") > dblBinQtyRemaining Then
                                    typTransaction.Qty = dblBinQtyRemaining
                                    drvLine("Quantity") = drvLine("Quantity") - dblBinQtyRemaining
                                    dblBinQtyRemaining = 0
                                Else
                                    typTransaction.Qty = drvLine("Quantity")
                                    dblBinQtyRemaining = dblBinQtyRemaining - typTransaction.Qty
                                    drvLine("Quantity") = 0
                                End If
                                typTransaction.NonTraceSerialBatch = drvLine("SerialBatch").ToString
                                typTransaction.TransactionQty = typTransaction.Qty

                                lstTrans.Add(typTransaction)
                                ' The added object is kept in the list, so each later chunk is
                                ' written to a fresh clone. This leaves the earlier entries
                                ' unchanged.
                                typTransaction = typTransaction.Clone(typConnection)

                                If dblBinQtyRemaining = 0 Then Exit For
                            Next
                            ' Quantity not covered by any traced batch row still gets a
                            ' transaction, with an empty NonTraceSerialBatch.
                            If dblBinQtyRemaining > 0 Then
                                typTransaction.Qty = dblBinQtyRemaining
                                typTransaction.NonTraceSerialBatch = ""
                                typTransaction.TransactionQty = dblBinQtyRemaining

                                lstTrans.Add(typTransaction)
                            End If
                        Else
                            'Add it to the list of stock transactions
                            lstTrans.Add(typTransaction)
                        End If

                        ' The mirror is cloned from the transaction just added and negated. It
                        ' puts the quantity back into the row's original bin, offsetting the
                        ' negative entry at the despatch bin.
                        If bReversePick Then
                            typTransaction = typTransaction.Clone(typConnection)
                            'Add the over pick deduction as well
                            typTransaction.Qty *= -1
                            typTransaction.TransactionQty *= -1

                            typTransaction.BinLocationID = CLng(.Item("BinLocationID"))
                            lstTrans.Add(typTransaction)
                        End If
                    End If
                End With
            Next

            'Insert stock transactions
            CreateCancellingTransactions = clsStockTransaction.InsertStockTransactions(lstTrans, typConnection)

            'Set the stock levels appropriately
            If CreateCancellingTransactions Then
                ' Stock levels are updated only after the insert succeeds, from the same
                ' transaction list. bReversePick is passed on to the update.
                CreateCancellingTransactions = clsProductWarehouseBatchBin.UpdateStockLevels(lstTrans, typConnection, False, bReversePick)
            Else
                Exit Function
            End If
            Exit Function
        Catch ex As Exception
            ' Any exception, including a missing order line or traceability rule, is reported here
            ' and the method leaves without further writes.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

    ''' ===============================================================
    ''' <summary>
    ''' Moves the order's packages to the given bin, or removes packages and package lines created after despatch when no bin is given
    ''' </summary>
    ''' ===============================================================
    Private Shared Function UpdateCustomerOrderPackages(ByVal typCustomerOrder As cls_CustomerOrder, _
                                                            ByVal lBinLocationID As Long, _
                                                            ByVal bRemoveAfterDespPackages As Boolean, _
                                                            ByVal bFromPalletloadReverse As Boolean, _
                                                            ByVal typConnection As clsConnectionVars) As Boolean
        ' Each branch sends all of its statements to ExecTransaction as one batch. The follow-up
        ' batch below runs only when the first one succeeds.
        Try
            Dim strsql As String = ""

            ' A positive bin moves the order to that bin. Zero or a negative value instead removes
            ' the packages created after despatch.
            If lBinLocationID > 0 Then
                'Update Batch Details
                strsql = " UPDATE CustomerOrderBatchDetail " & vbNewLine
                ' Each batch detail is re-pointed to the stock record in the target bin with the
                ' same warehouse, product, serial or batch, grade and use-by date. NULL use-by
                ' dates are matched explicitly, because NULL = NULL is not true in SQL.
                strsql &= "    SET CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbNewLine
                strsql &= " FROM CustomerOrderBatchDetail " & vbNewLine
                strsql &= " INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.WarehouseID = " & typCustomerOrder.WarehouseID & vbNewLine
                strsql &= " AND WMS_ProdWHBatchBin.ProductID = CustomerOrderBatchDetail.ProductID " & vbNewLine
                strsql &= " AND WMS_ProdWHBatchBin.Serial_Batch = CustomerOrderBatchDetail.SerialBatch " & vbNewLine
                strsql &= " AND WMS_ProdWHBatchBin.GradeID = CustomerOrderBatchDetail.GradeID " & vbNewLine
                strsql &= " AND (WMS_ProdWHBatchBin.UseByDate = CustomerOrderBatchDetail.UseByDate "
                strsql &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND CustomerOrderBatchDetail.UseByDate IS NULL))" & vbNewLine
                strsql &= " AND (WMS_ProdWHBatchBin.UseByDate = CustomerOrderBatchDetail.UseByDate "
                strsql &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND CustomerOrderBatchDetail.UseByDate IS NULL))" & vbNewLine
                strsql &= " AND WMS_ProdWHBatchBin.BinLocationID = " & lBinLocationID & vbNewLine
                strsql &= " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine & vbNewLine

                'Update the package's physical bin
                strsql &= " UPDATE WMS_Package " & vbNewLine
                ' Every package linked to the order is moved to the target bin, whether or not it
                ' was created after despatch.
                strsql &= "   SET BinLocationID = " & lBinLocationID & vbNewLine
                strsql &= " FROM WMS_Package INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID "
                strsql &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID

                UpdateCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(strsql)

            Else
                'Remove package and package lines if not yet despatched
                strsql = " UPDATE WMS_PackageNumber " & vbNewLine
                ' Package numbers are voided and unlinked first. The join needs the WMS_Package
                ' rows that the later statements delete.
                strsql &= "   SET StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Void, typConnection, ReturnTypes.ID) & vbNewLine
                strsql &= "     , PackageID = 0 " & vbNewLine
                strsql &= " FROM WMS_Package " & vbNewLine
                strsql &= " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strsql &= " INNER JOIN WMS_PackageNumber ON WMS_PackageNumber.ID = WMS_Package.PackageNumberID " & vbNewLine
                strsql &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine
                strsql &= " AND CustomerOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine & vbNewLine

                'Delete package lines
                strsql &= " DELETE FROM WMS_PackageLine " & vbNewLine
                ' Package lines are deleted before their packages, and both deletes are restricted
                ' to packages flagged CreatedAfterDespatch = 1.
                strsql &= " FROM WMS_PackageLine " & vbNewLine
                strsql &= " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_PackageLine.PackageID " & vbNewLine
                strsql &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine
                strsql &= " AND CustomerOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine & vbNewLine

                'Delete Packages
                strsql &= " DELETE FROM WMS_Package " & vbNewLine
                ' Packages created before despatch survive this branch and keep their links.
                strsql &= " FROM WMS_Package " & vbNewLine
                strsql &= " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strsql &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine
                strsql &= " AND CustomerOrderPackage.CreatedAfterDespatch = " & 1 & vbNewLine

                UpdateCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(strsql)
            End If

            ' The follow-up batch touches only packages that are still joined to the order.
            ' Packages deleted above drop out through the INNER JOIN.
            If UpdateCustomerOrderPackages Then
                'Just in case it's some other process - set despatched to 0 for all created packages
                strsql = " UPDATE WMS_Package " & vbNewLine
                ' Clearing IsDespatched and IsReserved applies to every remaining package of the
                ' order, in both branches.
                strsql &= "   SET IsDespatched = " & 0
                strsql &= "     , IsReserved = " & 0
                ' When a target bin is given, every package keeps the bin the first branch gave it.
                ' Otherwise the bin comes from the stock records of the order's batch details, and a
                ' package with no batch detail gets a NULL bin from the LEFT JOIN.
                strsql &= "     , BinLocationID = " & If(lBinLocationID > 0, "WMS_Package.BinLocationID", "BinLines.BinLocationID") & " " & vbNewLine
                strsql &= " FROM WMS_Package " & vbNewLine
                strsql &= " INNER JOIN CustomerOrderPackage ON CustomerOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
                strsql &= " LEFT JOIN ( " & vbNewLine
                strsql &= "   SELECT DISTINCT CustomerOrderBatchDetail.PackageID " & vbNewLine
                strsql &= "     , WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
                strsql &= "   FROM CustomerOrderBatchDetail " & vbNewLine
                strsql &= "   INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID "
                ' Rows with PackageID 0 or less are excluded from the bin lookup.
                strsql &= "   WHERE CustomerOrderID = " & typCustomerOrder.ID & " AND PackageID > 0 "
                strsql &= " ) AS BinLines ON BinLines.PackageID = WMS_Package.ID "
                strsql &= " WHERE CustomerOrderPackage.CustomerOrderID = " & typCustomerOrder.ID & vbNewLine

                ' When called from a pallet load reversal, the pallet load tables are left alone.
                If Not bFromPalletloadReverse Then
                    ' Each pallet load's NumPallets is reduced by the number of its lines that
                    ' hold this order's packages. This must run before those lines are deleted,
                    ' because the count is taken from them.
                    strsql &= " UPDATE WMS_PalletLoad " & vbNewLine
                    strsql &= "   SET NumPallets = WMS_PalletLoad.NumPallets - PalletLines.NumPallets " & vbNewLine
                    strsql &= " FROM WMS_PalletLoad " & vbNewLine
                    strsql &= " INNER JOIN ( "
                    strsql &= "   SELECT PalletLoadID, Count(*)  AS NumPallets "
                    strsql &= "   FROM WMS_PalletLoadLine "
                    strsql &= "   WHERE PackageID IN ( " & vbNewLine
                    strsql &= "      SELECT PackageID " & vbNewLine
                    strsql &= "      FROM CustomerOrderPackage " & vbNewLine
                    strsql &= "      WHERE CustomerOrderID = " & typCustomerOrder.ID & " ) " & vbNewLine
                    strsql &= "   GROUP BY PalletLoadID "
                    strsql &= " ) AS PalletLines ON PalletLines.PalletLoadID = WMS_PalletLoad.ID " & vbNewLine

                    'Delete from palletloadline
                    strsql &= " DELETE FROM WMS_PalletLoadLine WHERE PackageID IN(SELECT PackageID FROM CustomerOrderPackage WHERE CustomerOrderID = " & typCustomerOrder.ID & ") " & vbNewLine
                End If

                'Delete from customerorderpackage
                strsql &= " DELETE FROM CustomerOrderPackage WHERE CustomerOrderID = " & typCustomerOrder.ID & " AND CreatedAfterDespatch = " & 1 & vbNewLine
                ' Only the after-despatch links are removed here. Links for packages that existed
                ' before despatch stay on the order.
                UpdateCustomerOrderPackages = typConnection.dbcConnector.ExecTransaction(strsql)
            End If
        Catch ex As Exception
            ' Exceptions are reported rather than rethrown. The result remains whatever was last
            ' assigned, which is False if no batch completed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
