' Reverses, picks and moves sales orders by building T-SQL batches as strings and running them
' through typConnection's connector. UpdateSalesOrderPackages undoes an order's package and pallet
' records in two batches. CreateCancellingTransactions rebuilds the order's lines in memory and
' posts stock transactions that put despatched quantities back into bins. PickSalesOrder first
' checks the record lock and the warehouse pick settings, then collects every write into one SQL
' string and runs it once, either inside the caller's transaction or as a complete transaction of
' its own. MoveSalesOrderLines runs all of its checks before it opens an explicit transaction, and
' then commits or rolls back both the line move and the order stamp together.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports PdfSharp.Pdf
Imports System.Math
Imports System.Net.Mail
Imports System.Reflection
Imports System.Net.WebRequestMethods
Imports DevExpress.Schedule.Core.Native
Imports ICS_Enums.EnumConstants
Imports AdvancedSearch
Imports Pricing
Imports Newtonsoft.Json
Imports ICSharpCode.SharpZipLib.Zip.Compression

Partial Public Class clsSalesOrder
    Implements iGetDetails


    ''' <summary>
    ''' Works in two stages. Stage one depends on lBinLocationID: above 0, it points the order's
    ''' batch detail rows and packages at that bin; otherwise, it voids and deletes the packages
    ''' flagged CreatedAfterDespatch for this order. Stage two always builds a second batch that
    ''' un-despatches the remaining packages, adjusts pallet loads and drops the order's
    ''' SalesOrderPackage links, but it only runs when stage one succeeded.
    ''' </summary>
    Private Shared Function UpdateSalesOrderPackages(ByVal typSalesOrder As cls_SalesOrder _
                                                    , ByVal lBinLocationID As Long _
                                                    , ByVal bRemoveAfterDespPackages As Boolean _
                                                    , ByVal bFromPalletloadReverse As Boolean _
                                                    , ByVal typConnection As clsConnectionVars _
                                                    ) As Boolean
        ' Starts False, so an exception thrown before the first ExecTransaction returns False, and
        ' the second batch is gated on this value.
        Dim bOK As Boolean
        Dim sSQL As String

        Try
            sSQL = ""
            'We've already taken off the quantities that are being removed in clsSalesOrderDespatch where the old packages are assigned to new picks on the screen
            'We can therefore just delete the records
            If lBinLocationID > 0 Then 'Only do the below if we have a bin location (i.e. inventory managed), otherwise BinLocationID 0 will overwrite PRODWH.BinLocationID for all products
                ' Because this is an inner-joined UPDATE, only detail rows with a matching
                ' batch-bin row in the given bin change. For example, with bin 7, a detail row for
                ' product 5, batch "A", grade 2 takes the ID of the WMS_ProdWHBatchBin row for the
                ' order's warehouse, product 5, batch "A", grade 2 and bin 7.
                sSQL = "UPDATE SalesOrderBatchDetail SET SalesOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbCrLf
                sSQL &= "FROM SalesOrderBatchDetail " & vbCrLf
                sSQL &= "INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.WarehouseID = " & typSalesOrder.WarehouseID & vbCrLf
                sSQL &= " AND WMS_ProdWHBatchBin.ProductID = SalesOrderBatchDetail.ProductID " & vbCrLf
                sSQL &= " AND WMS_ProdWHBatchBin.Serial_Batch = SalesOrderBatchDetail.SerialBatch " & vbCrLf
                sSQL &= " AND WMS_ProdWHBatchBin.GradeID = SalesOrderBatchDetail.GradeID " & vbCrLf
                'Handle cases where UseByDates are null or not null
                sSQL &= " AND (WMS_ProdWHBatchBin.UseByDate = SalesOrderBatchDetail.UseByDate "
                sSQL &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND SalesOrderBatchDetail.UseByDate IS NULL))" & vbCrLf
                sSQL &= " AND (WMS_ProdWHBatchBin.UseByDate = SalesOrderBatchDetail.UseByDate "
                sSQL &= "     OR (WMS_ProdWHBatchBin.UseByDate IS NULL AND SalesOrderBatchDetail.UseByDate IS NULL))" & vbCrLf
                sSQL &= " AND WMS_ProdWHBatchBin.BinLocationID = " & lBinLocationID & vbCrLf
                sSQL &= " WHERE SalesOrderBatchDetail.SalesOrderID = " & typSalesOrder.ID & vbCrLf & vbCrLf
                ' Runs in the same batch, so every package linked to the order moves into the
                ' given bin along with its detail rows.
                sSQL &= "UPDATE WMS_Package SET BinLocationID = " & lBinLocationID & vbCrLf
                sSQL &= "FROM WMS_Package INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID "
                sSQL &= "WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                ' call to clear out bin location
                'void the package numbers BUT ONLY if they were created for this sales order after despatch
                sSQL = " UPDATE WMS_PackageNumber SET StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Void, typConnection) & vbCrLf
                sSQL &= ", PackageID = 0 " & vbCrLf
                sSQL &= " FROM WMS_Package " & vbCrLf
                sSQL &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbCrLf
                sSQL &= " INNER JOIN WMS_PackageNumber ON WMS_PackageNumber.ID = WMS_Package.PackageNumberID " & vbCrLf
                sSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbCrLf
                sSQL &= " AND SalesOrderPackage.CreatedAfterDespatch = " & BoolToInt(True) & vbCrLf & vbCrLf

                sSQL &= " DELETE FROM WMS_PackageLine " & vbCrLf
                sSQL &= " FROM WMS_PackageLine " & vbCrLf
                sSQL &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_PackageLine.PackageID " & vbCrLf
                sSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbCrLf
                sSQL &= " AND SalesOrderPackage.CreatedAfterDespatch = " & BoolToInt(True) & vbCrLf & vbCrLf

                sSQL &= " DELETE FROM WMS_Package " & vbCrLf
                sSQL &= " FROM WMS_Package " & vbCrLf
                sSQL &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbCrLf
                sSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbCrLf
                sSQL &= " AND SalesOrderPackage.CreatedAfterDespatch = " & BoolToInt(True) & vbCrLf
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'mark any remaining packages as not despatched (undo).
            sSQL = "UPDATE WMS_Package SET IsDespatched = " & BoolToInt(False) & ", IsReserved = " & BoolToInt(False)
            sSQL &= " , BinLocationID = ISNULL(BinLines.BinLocationID, WMS_Package.BinLocationID) " & vbCrLf
            sSQL &= " FROM WMS_Package INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbCrLf
            sSQL &= " LEFT JOIN (SELECT DISTINCT SalesOrderBatchDetail.PackageID, WMS_ProdWHBatchBin.BinLocationID FROM SalesOrderBatchDetail "
            sSQL &= " INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = SalesOrderBatchDetail.ProdWHBatchBinID "
            ' Only detail rows with PackageID above 0 feed the bin lookup, so a package that has
            ' no packed lines keeps its current bin.
            sSQL &= " WHERE SalesOrderID = " & typSalesOrder.ID & " AND PackageID > 0) AS BinLines ON BinLines.PackageID = WMS_Package.ID "
            sSQL &= " WHERE SalesOrderPackage.SalesOrderID = " & typSalesOrder.ID & vbCrLf
            ' This block must sit before the SalesOrderPackage delete further down, because both
            ' of its subqueries read those links to find the order's packages.
            If Not bFromPalletloadReverse Then ' only remove these records if NOT reversing a palletload reverse, otherwise the package IDs will not be there.
                'must update PalletLoad NumPallets
                sSQL &= " UPDATE WMS_PalletLoad SET NumPallets = WMS_PalletLoad.NumPallets - PalletLines.NumPallets "
                sSQL &= " FROM WMS_PalletLoad "
                sSQL &= " INNER JOIN ( "
                sSQL &= "   SELECT PalletLoadID, Count(*)  AS NumPallets "
                sSQL &= "   FROM WMS_PalletLoadLine "
                sSQL &= "   WHERE PackageID IN(SELECT PackageID FROM SalesOrderPackage WHERE SalesOrderID = " & typSalesOrder.ID & ") " & vbCrLf
                sSQL &= "   GROUP BY PalletLoadID "
                sSQL &= " ) AS PalletLines ON PalletLines.PalletLoadID = WMS_PalletLoad.ID " & vbCrLf
                sSQL &= " DELETE FROM WMS_PalletLoadLine WHERE PackageID IN(SELECT PackageID FROM SalesOrderPackage WHERE SalesOrderID = " & typSalesOrder.ID & ") " & vbCrLf
            End If
            ' Runs last in the batch, because every earlier statement finds the order's packages
            ' through these rows.
            sSQL &= " DELETE FROM SalesOrderPackage WHERE SalesOrderID = " & typSalesOrder.ID & vbCrLf
            ' When stage one failed, bOK is False, the second batch never runs, and False is
            ' returned.
            If bOK Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            ' The error is reported and bOK is returned as it stood when the exception was thrown.
            Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Passes the order's ID and its current OperationalStatusID to the line-level routine and
    ''' returns that routine's result, or False when an exception is caught.
    ''' </summary>
    Private Shared Function ReApplyCommittments(ByVal typSalesOrder As cls_SalesOrder _
                    , ByVal bIsForecast As Boolean _
                    , ByVal typConnection As clsConnectionVars _
                    ) As Boolean

        Dim bOK As Boolean = True

        Try
            bOK = clsSalesOrderLine.ReApplyCommittments(typSalesOrder.ID, typSalesOrder.OperationalStatusID, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Loads the order's lines and batch detail rows, and rebuilds typSalesOrder.SalesOrderLines
    ''' with their BatchDetailLines on the object passed in. Each batch detail row becomes a
    ''' STOCKDESPATCH transaction into a bin, and with bReversePick a negated copy is also posted
    ''' against the order's DispatchBinID. All transactions are inserted in one call and stock
    ''' levels are updated from the same list. StockInWMS records are created only when every step
    ''' succeeded and the order's _CreateStockInWMS flag is set.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typSalesOrder As cls_SalesOrder _
                                                       , ByVal lBinLocationID As Long _
                                                       , ByVal typConnection As clsConnectionVars _
                                                       , Optional ByVal bReversePick As Boolean = False _
                                                       ) As Boolean

        Dim bOK As Boolean
        Dim typWMS_StockTransaction As cls_WMS_StockTransaction
        Dim typWMS_ReverseTransaction As cls_WMS_StockTransaction

        Try

            'Return stock to general stock on hand
            'get all lines on order
            Dim lstTransactionsToInsert As New List(Of cls_WMS_StockTransaction)

            ' Only an Error result aborts. An empty dataset carries on, and the ReDim below then
            ' gives a zero-length line array.
            Dim dtsLines As DataSet = clsSalesOrderLine.GetSalesOrderLinesDataset(typSalesOrder.ID,
                                                                                  typConnection, False, False, False)
            Dim lNumRows As Integer

            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType.Error Then
                Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
                     MsgBoxStyle.Critical)
                Return False
            End If
            ' get all batch lines on order
            Dim dtsBatchLines As DataSet = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder _
                                                      , typConnection, False)
            ' Both views wrap the full tables; their RowFilter is reset for each line or each
            ' batch row below.
            Dim dvwBatchLines As New DataView(dtsBatchLines.Tables(0))
            Dim dvwLines As New DataView(dtsLines.Tables(0))

            If typConnection.dbcConnector.DatasetIsEmpty(dtsBatchLines) = TrueFalseErrorType.Error Then
                Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
                     MsgBoxStyle.Critical)
                Return False
            End If

            'create typSalesOrder.SalesOrderLines(x).BatchDetails(y)
            ReDim typSalesOrder.SalesOrderLines(dtsLines.Tables(0).Rows.Count - 1)
            For lNumRows = 0 To dtsLines.Tables(0).Rows.Count - 1
                typSalesOrder.SalesOrderLines(lNumRows) = clsSalesOrderLine.Populate_SalesOrderLine(dtsLines,
                                                                                                    lNumRows,
                                                                                                    typConnection,
                                                                                                    False)
                ' Populate_SalesOrderBatchDetail reads row i of this filtered view, so only the
                ' batch rows for the current line are attached to it.
                dvwBatchLines.RowFilter = "SalesOrderLineID = " & typSalesOrder.SalesOrderLines(lNumRows).ID
                Dim i As Integer
                For i = 0 To dvwBatchLines.Count - 1
                    typSalesOrder.SalesOrderLines(lNumRows).BatchDetailLines.Add(
                        clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvwBatchLines, typConnection, i))
                Next i
            Next

            ' Walks the unfiltered batch table, so every batch detail row on the order yields
            ' exactly one transaction, plus a negated copy when bReversePick is set and the item
            ' is an inventory item.
            For lNumRows = 0 To dtsBatchLines.Tables(0).Rows.Count - 1
                typWMS_StockTransaction = New cls_WMS_StockTransaction
                Dim drwBatchLine As DataRow = dtsBatchLines.Tables(0).Rows(lNumRows)
                ' Narrows the lines view to the batch row's parent line. dvwLines(0) below assumes
                ' that line is present in dtsLines.
                dvwLines.RowFilter = "ID = " & drwBatchLine.Item("SalesOrderLineID")

                ' Principal -1 matches the WMS_ProdWH lookup below and the principal filters used
                ' in PickSalesOrder.
                typWMS_StockTransaction.PrincipalID = -1
                typWMS_StockTransaction.ProductID =
                    dvwLines(0).Item("ProductID") 'used data view instead of unfiltered
                typWMS_StockTransaction.WarehouseID = typSalesOrder.WarehouseID

                ' The bin is chosen in this order: an explicit lBinLocationID, then the batch
                ' row's BinLocationID, then the product's default bin in WMS_ProdWH. For example,
                ' with lBinLocationID 0, a NULL batch bin and a WMS_ProdWH bin of 12, the
                ' transaction goes to bin 12.
                If lBinLocationID > 0 Then
                    'please pass in a bin location that we know about
                    typWMS_StockTransaction.BinLocationID = lBinLocationID
                Else
                    If IsDBNull(drwBatchLine.Item("BinLocationID")) Then
                        Dim typWMS_ProdWH As cls_WMS_ProdWH
                        Dim sCriteria As String = " WHERE PrincipalID = " & -1
                        sCriteria &= " AND WarehouseID = " & typWMS_StockTransaction.WarehouseID
                        sCriteria &= " AND ProductID = " & typWMS_StockTransaction.ProductID
                        typWMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, sCriteria, False)
                        typWMS_StockTransaction.BinLocationID = typWMS_ProdWH.BinLocationID
                    Else
                        typWMS_StockTransaction.BinLocationID = drwBatchLine.Item("BinLocationID")
                    End If
                End If
                typWMS_StockTransaction.Serial_Batch = drwBatchLine.Item("SerialBatch").ToString
                typWMS_StockTransaction.GradeID = drwBatchLine.Item("GradeID")
                ' Dates are copied only when present, so NULL dates leave the transaction's
                ' defaults untouched.
                If Not IsDBNull(drwBatchLine.Item("UseByDate")) Then _
                                            typWMS_StockTransaction.UseByDate = drwBatchLine.Item("UseByDate")
                If Not IsDBNull(drwBatchLine.Item("MfgDate")) Then _
                                            typWMS_StockTransaction.MfgDate = drwBatchLine.Item("MfgDate")
                ' Qty comes from SOHQtyShipped, while TransactionQty comes from QtyShipped and is
                ' paired with the line's ProductUOMID.
                typWMS_StockTransaction.Qty = drwBatchLine.Item("SOHQtyShipped")
                typWMS_StockTransaction.TransactionDate = Now
                ' DocumentDate is the order's despatch date. ReferenceID and ReferenceDetailLineID
                ' tie the transaction back to the order and to this batch detail row.
                typWMS_StockTransaction.DocumentDate = typSalesOrder.DespatchDate
                typWMS_StockTransaction.TransactionType = StockTransType.STOCKDESPATCH
                typWMS_StockTransaction.ReferenceID = typSalesOrder.ID
                typWMS_StockTransaction.UserID = typConnection.chlHandler.UserID
                typWMS_StockTransaction.UOMID = dvwLines(0).Item("ProductUOMID") 'used data view instead of unfiltered
                typWMS_StockTransaction.TransactionQty = drwBatchLine.Item("QtyShipped")
                typWMS_StockTransaction.PackageID = drwBatchLine.Item("PackageID")
                typWMS_StockTransaction.ReferenceDetailLineID = CLng(drwBatchLine.Item("ID"))

                'If we haven't bought this item, don't go adding stock to the warehouse
                If Val(dvwLines(0)("NonInventoryItem").ToString) = 0 And _
                   Val(dvwLines(0)("NonInventory").ToString) = 0 Then 'We don't "return" non-inventory items into stock
                    'create an un-despatch stocktransaction from the warehouse general

                    If bReversePick Then
                        ' 52798 Also take out the reversing transaction (-ive of the one going in)
                        ' if this is being called from the sales order reverse pick, otherwise, if non-serialised
                        ' product has been firstly merged(from despatch) and then unmerged.  On unmerging, unmerge
                        ' transactions do not get reversed because UM_SalesOrderLineID = ID in TxnMatching.
                        ' On the Change Serial Number, an ASN is not generated and the reverse picking is enabled.
                        typWMS_ReverseTransaction = typWMS_StockTransaction.Clone(typConnection)
                        ' For example, a batch row shipping 5 queues -5 against the order's
                        ' DispatchBinID, ahead of +5 into the bin chosen above.
                        typWMS_ReverseTransaction.Qty *= -1
                        typWMS_ReverseTransaction.TransactionQty *= -1
                        typWMS_ReverseTransaction.BinLocationID = typSalesOrder.DispatchBinID
                        lstTransactionsToInsert.Add(typWMS_ReverseTransaction) ' Remove from the bin
                    End If 'If bReversePick


                    lstTransactionsToInsert.Add(typWMS_StockTransaction) 'Add to the bin
                End If 'If Val(dvwLines(0).Item("NonInventoryItem").ToString) = 0
            Next

            ' No queued transactions counts as success, so the StockInWMS step can still run.
            If lstTransactionsToInsert.Count > 0 Then
                bOK = clsStockTransaction.InsertStockTransactions(lstTransactionsToInsert, typConnection)

                If bOK Then
                    ' Stock levels are updated from the same list only after the insert succeeds.
                    bOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactionsToInsert, typConnection, False, False)
                End If

            Else
                bOK = True
            End If

            'create stockInWMS records for all transactions uploaded.
            If bOK Then
                ' Only insert into StockInWMS if SOH changed  (sales order can only unship/unpick subitems.  Items CS put onhold have negative qty, no change to SOH so should
                'do nothing
                If typSalesOrder._CreateStockInWMS Then
                    bOK = CreateStockInWMS(typSalesOrder, typConnection, True)
                End If
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK

    End Function 'CreateCancellingTransactions


    ''' <summary>
    ''' Validates the record lock and the warehouse pick settings. When the warehouse has operator
    ''' picking switched off, it picks the whole order automatically in SQL, and it always sets the
    ''' order's status to PickJobGenerated. With bWithinTxn, messages come back in sErrorMsg instead
    ''' of being shown, and the SQL runs through ExecTransaction instead of CompleteTransaction.
    ''' bDatabaseError is only set by the final execution, so a validation refusal returns False
    ''' while leaving it False.
    ''' </summary>
    Public Shared Function PickSalesOrder(ByVal lSalesOrderID As Long,
                                          ByVal lWarehouseID As Long,
                                          ByVal sOrderNo As String,
                                          ByVal bWithinTxn As Boolean,
                                          typConnection As clsConnectionVars,
                                          Optional ByRef bDatabaseError As Boolean = False,
                                          Optional ByRef sErrorMsg As String = "") As Boolean

        Dim sSQL As String
        Dim bOK As Boolean
        Dim sMessage As String
        Dim dtsExisting As DataSet

        Try
            sSQL = ""

            sMessage = ""
            ' _lLockTypeID is a shared field, so the parameter lookup runs once and later calls
            ' reuse the result. A lookup that yields 0 is simply tried again on the next call.
            If _lLockTypeID = 0 Then
                _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                        SearchParam_Types.NumField1,
                                                        91,
                                                        SearchParam_SortByTypes.ID).ToString)
            End If

            'Check the Record Lock first
            Dim typRecordLock = clsRecordLock.Populate(_lLockTypeID, lSalesOrderID,
                                                       typConnection, "")
            ' Only a True result (locked) refuses the pick, and the lock holder message is passed
            ' on. An Error result from CheckLock is not treated as locked, and processing
            ' continues.
            If clsRecordLock.CheckLock(typRecordLock, False, typConnection, sMessage, "", False, False, 0) = TrueFalseErrorType.True Then
                If bWithinTxn Then
                    sErrorMsg = typConnection.chlHandler.GetMLMessage("clsSalesOrder_1", {sOrderNo, sMessage})
                Else
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_1", MsgBoxStyle.Exclamation, {sOrderNo, sMessage})
                End If
                Return False
            End If

            'Check if Pick enabled on Warehouse
            Dim typWarehouse = clsWarehouse.GetWarehouse(typConnection, lWarehouseID, False, False)

            ' With operator picking off, the automatic pick needs SingleBinProduct to be non-zero.
            ' With operator picking on, this whole block is skipped and only the status update is
            ' run.
            If typWarehouse.OperatorPickFlag = YesNoType.No Then
                If typWarehouse.SingleBinProduct = 0 Then
                    If bWithinTxn Then
                        sErrorMsg = typConnection.chlHandler.GetMLMessage("clsSalesOrder_3", {sOrderNo})
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_3", MsgBoxStyle.Exclamation, sOrderNo)
                    End If
                    Return False
                End If
                'moved check to higher points to reduce processing time on additional product lines
                'We only want to process Batch-Controlled (Serial or Batch) products,
                'not non-inventory items
                sSQL = "SELECT SalesOrderLine.ID FROM SalesOrderLine "
                sSQL &= " INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID "
                sSQL &= " INNER JOIN Param AS P_Trace ON P_Trace.ID = Product.TraceabilityID "
                sSQL &= " WHERE (P_Trace.NumField1 = " & clsYesNoVar.GetValue(typConnection, YesNoType.Yes)
                sSQL &= " OR P_Trace.NumField2 = " & clsYesNoVar.GetValue(typConnection, YesNoType.Yes)
                sSQL &= " OR P_Trace.NumField3 = " & clsYesNoVar.GetValue(typConnection, YesNoType.Yes) & ")"
                sSQL &= " AND SalesOrderLine.SalesOrderID = " & lSalesOrderID

                dtsExisting = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExisting)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        If bWithinTxn Then
                            sErrorMsg = typConnection.chlHandler.GetMLMessage("clsSalesOrder_2", {sOrderNo})
                        Else
                            typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_2", MsgBoxStyle.Exclamation, sOrderNo)
                        End If
                        Return False
                    Case TrueFalseErrorType.Error
                        Call typConnection.chlHandler.Err_Handler _
                                (MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                End Select

                'Update the Sales Order Lines with the Ordered quantities
                sSQL = " UPDATE SalesOrderLine "
                sSQL &= "   SET QtyShipped = QtyOrdered"
                sSQL &= "    , SOHQtyShipped = SOHQtyOrdered "
                sSQL &= "  WHERE SalesOrderID = " & lSalesOrderID & vbCrLf

                'Insert records into SalesOrderBatchDetail
                sSQL &= " INSERT INTO SalesOrderBatchDetail "
                sSQL &= "  (SalesOrderID, SalesOrderLineID, ProdWHBatchBinID, QtyShipped, SOHQtyShipped, ProductID, SerialBatch) "
                sSQL &= " SELECT " & lSalesOrderID & " AS SalesOrderID "
                sSQL &= ", SalesOrderLine.ID "
                ' The LEFT JOINs keep lines that have no WMS_ProdWH or batch-bin row. Such lines
                ' get ProdWHBatchBinID 0, and the reservation below only touches batch-bin rows
                ' whose ID matches.
                sSQL &= ", CASE WHEN WMS_ProdWHBatchBin.ID IS NULL THEN "
                sSQL &= "       0 "                                           '0 if the bin doesn't exist
                sSQL &= "  ELSE "
                sSQL &= "       WMS_ProdWHBatchBin.ID "                       'The bin's ID if it exists
                sSQL &= "  END AS ProdWHBatchBinID "
                sSQL &= ", SalesOrderLine.QtyShipped "
                sSQL &= ", SalesOrderLine.SOHQtyShipped "
                sSQL &= ", SalesOrderLine.ProductID "
                ' The automatic pick uses each product's default bin with an empty SerialBatch,
                ' which is why lines for batch-controlled products were refused above.
                sSQL &= ", '' AS SerialBatch "
                sSQL &= " FROM SalesOrderLine "
                sSQL &= " LEFT JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID "
                sSQL &= " LEFT JOIN WMS_ProdWH ON (WMS_ProdWH.ProductID = SalesOrderLine.ProductID "
                sSQL &= "   AND WMS_ProdWH.WarehouseID = SalesOrder.WarehouseID "
                sSQL &= "   AND WMS_ProdWH.PrincipalID = " & -1 & ")"
                sSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON ("
                sSQL &= "       WMS_ProdWHBatchBin.PrincipalID = " & -1
                sSQL &= "   AND WMS_ProdWHBatchBin.WarehouseID = SalesOrder.WarehouseID "
                sSQL &= "   AND WMS_ProdWHBatchBin.ProductID = SalesOrderLine.ProductID "
                sSQL &= "   AND WMS_ProdWHBatchBin.BinLocationID = WMS_ProdWH.BinLocationID "
                sSQL &= " ) "
                sSQL &= " WHERE SalesOrderLine.SalesOrderID = " & lSalesOrderID & vbCrLf

                'Reserve the quantities
                sSQL &= " UPDATE WMS_ProdWHbatchBin "
                sSQL &= "   SET ReservedQty = ReservedQty + Lines.SOHQtyShipped "
                sSQL &= " FROM WMS_ProdWHBatchBin INNER JOIN ( "
                sSQL &= "       SELECT SUM(SOHQtyShipped) AS SOHQtyShipped "
                sSQL &= "            , SalesOrderBatchDetail.ProdWHBatchBinID "
                sSQL &= "       FROM SalesOrderBatchDetail "
                sSQL &= "       WHERE SalesOrderID = " & lSalesOrderID
                sSQL &= "       GROUP BY ProdWHBatchBinID "
                sSQL &= " ) AS Lines ON Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbCrLf
            End If

            'Update the Sales Order
            sSQL &= " UPDATE SalesOrder "
            sSQL &= "   SET OperationalStatusID = " & clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.PickJobGenerated, typConnection)
            sSQL &= "     , LastUserID = " & typConnection.chlHandler.UserID
            sSQL &= "     , LastUpdated = GetDate() "
            sSQL &= " WHERE ID = " & lSalesOrderID & vbCrLf

            ' The whole accumulated batch runs in a single call, so the line, detail, reservation
            ' and status changes are submitted together.
            If bWithinTxn Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

            bDatabaseError = Not bOK
            Return bOK

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Requires the order to be Entered or Confirmed, loads the selected lines with their batch
    ''' details, and aborts with a message if there are no lines or any product is not set up in the
    ''' new warehouse. Only after those checks does it open a transaction, move the lines and stamp
    ''' the order. The transaction is committed when both steps succeed and rolled back otherwise.
    ''' Nothing is returned, and all outcomes are reported through the handler.
    ''' </summary>
    Public Shared Sub MoveSalesOrderLines(ByVal lSalesOrderID As Long, ByVal lstLines As List(Of Long),
                                          ByVal lNewWarehouseID As Long, ByVal typConnection As clsConnectionVars)

        Dim sSQL As String = ""
        Dim bOK As Boolean = False

        Try
            Dim typSalesOrder As cls_SalesOrder = GetSalesOrder(lSalesOrderID, typConnection, True)

            'check if SalesOrder in correct state to be moved.
            Select Case clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection)
                Case eSalesOrdPhysicalStatus.Confirmed, eSalesOrdPhysicalStatus.Entered
                    ' all OK - falling through
                Case Else
                    typConnection.chlHandler.MLMsg_Handler("MoveSalesOrder_1", Microsoft.VisualBasic.MsgBoxStyle.Exclamation)
                    Exit Sub
            End Select

            'Get ALL salesOrderLines that are going to move, pass in lstLines so we know which batchdetails to get (if applicable)
            typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lstLines, typConnection)

            Dim i As Integer
            Dim j As Integer

            Dim lstBatchDetails As List(Of cls_SalesOrderBatchDetail)
            Dim typSalesOrderBatchDetail As cls_SalesOrderBatchDetail


            'get batchData Dataset
            Dim dtsBatchData As DataSet = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder, typConnection, False)
            Dim dvwBatchDetails As New DataView(dtsBatchData.Tables(0))
            'create LINES.BatchDetails collections

            For i = 0 To typSalesOrder.SalesOrderLines.Count - 1
                dvwBatchDetails.RowFilter = "SalesOrderLineID = " & typSalesOrder.SalesOrderLines(i).ID
                For j = 0 To dvwBatchDetails.Count - 1
                    typSalesOrderBatchDetail = clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvwBatchDetails,
                                                                                                       typConnection, j)
                    typSalesOrder.SalesOrderLines(i).BatchDetailLines.Add(typSalesOrderBatchDetail)
                Next
            Next

            'check if all products are available in lNewWarehouseID
            If typSalesOrder.SalesOrderLines.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("MoveSalesOrder_2", Microsoft.VisualBasic.MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' Stops at the first product missing from the new warehouse and shows its code.
            ' Because this runs before BeginTransaction, the abort leaves no writes behind.
            For i = 0 To typSalesOrder.SalesOrderLines.Count - 1
                With typSalesOrder.SalesOrderLines(i)
                    If Not clsProductWarehouse.IsValidProductInProdWH(.ProductID, lNewWarehouseID, typConnection, False) Then
                        'product not setup in new warehouse - advise and abort
                        Dim sProductCode = ""
                        Call (New clsProduct()).GetDetails(.ProductID, sProductCode, "", "", "", eSearchField.ID, typConnection.chlHandler)
                        typConnection.chlHandler.MLMsg_Handler("MoveSalesOrder_3", Microsoft.VisualBasic.MsgBoxStyle.Exclamation, sProductCode)
                        Exit Sub
                    End If
                End With
            Next

            ' From here on the line move and the order stamp share one transaction, so a failure
            ' in either undoes both.
            typConnection.dbcConnector.BeginTransaction()
            bOK = clsSalesOrderLine.MoveSalesOrderLines(typSalesOrder, lNewWarehouseID, typConnection)

            If bOK Then
                sSQL &= " UPDATE SalesOrder "
                sSQL &= "   SET LastUserID = " & typConnection.chlHandler.UserID
                sSQL &= " , LastUpdated = GetDate() "
                ' OrderChangedDate is stamped along with LastUpdated.
                sSQL &= ", OrderChangedDate = GetDate()"
                sSQL &= " WHERE ID = " & lSalesOrderID
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If
            ' A connector error is reported once and then cleared, so that a later call does not
            ' report it again.
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()

                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    Call typConnection.chlHandler.Err_Handler _
                        (MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler _
                    (MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
        End Try

    End Sub


End Class
